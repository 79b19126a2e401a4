Public Class clTextModule
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return xtbl.TB.TableID
        End Get
    End Property

    <FieldID("7F000")> Public Property ID As String
    <FieldID("7F800")> Public Property Name As String
    <FieldID("7F803")> Public Property Category As String

    Public Sub New()

    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    ''' <summary>
    ''' nCount is the caller's running counter across all modules of one report. It rises only for
    ''' checked modules, so sort numbers have no gaps: checked, unchecked, checked gives 1 and 2.
    ''' Unchecking deletes any existing usage row.
    ''' </summary>
    Public Shared Sub SaveTextModule(oDataBlock As clDataBlock, strReport As String, bChecked As Boolean, riTB As clRowIdentifier, ByRef nCount As Integer)
        Dim oQuery = New clSQLQueryNew(xtbl.TV.Table, enSqlFlags.None)
        oQuery.Where.AddSimplePart("7I67F", riTB.Key)
        oQuery.Where.AddSimplePart("7I999", riTB.Owner)
        oQuery.Where.AddSimplePart("7I690", strReport)
        Dim rdTextVerwendung As clRowData = oQuery.GetFirstRowData(oDataBlock)
        'check checkbox value
        If bChecked Then
            'if checked is an entry in TV for the module add sort number by nCount standing for the number of summed up previous checked sub modules 
            'and save TV with sort number
            nCount += 1
            If Not rdTextVerwendung Is Nothing Then
                rdTextVerwendung.SetFieldData("7I800", nCount)
                rdTextVerwendung.Save(oDataBlock)
            Else
                'if checked but no entry in TV due to no default sort number then add new TV with sort number
                Dim rdNew = clRowData.GetRowForAddNew(oDataBlock, xtbl.TV.Table, riTB.Owner)
                rdNew.SetFieldData("7I67F", riTB.Key)
                rdNew.SetFieldData("7I690", strReport)
                rdNew.SetFieldData("7I800", nCount)
                rdNew.Save(oDataBlock)
            End If
        Else
            'if unchecked then if an entry in TV exists due to default sort number then delete it.
            If rdTextVerwendung IsNot Nothing Then rdTextVerwendung.Delete(oDataBlock)
        End If
    End Sub

    ''' <summary>
    ''' Stores a query that lists the report's text blocks ordered by the sort numbers from
    ''' SaveTextModule. Single quotes in the report key are doubled, and a Nothing key becomes an
    ''' empty string.
    ''' </summary>
    Public Shared Sub SetTextQuery(oDataBlock As clDataBlock, riReport As clRowIdentifier, rdTextReport As clRowData)
        'put together textquery 90003
        Dim strTextQuery As String = String.Format("SELECT TB_Text, TB_Name
FROM Config_RE_Reports
INNER JOIN crm_TV_TextVerwendung ON TV_Report = RE_ID AND TV_Owner = RE_Owner
INNER JOIN crm_TB_Textbausteine ON TB_ID = TV_TextbausteinID AND TB_Owner = TV_Owner
WHERE TB_ID IN 
	(SELECT TB_ID
	FROM crm_TV_TextVerwendung
	LEFT JOIN crm_TB_Textbausteine ON TB_ID = TV_TextbausteinID AND TB_Owner = TV_Owner) AND RE_ID = '{0}' 
ORDER BY TV_Sort", If(riReport.Key, "").Replace("'", "''"))
        ' The query only takes effect once the report row is saved.
        rdTextReport.SetFieldData(xtbl.RE.Query, strTextQuery)
        rdTextReport.Save(oDataBlock)
    End Sub
End Class
