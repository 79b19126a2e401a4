''' <summary>
''' Maps a row of table R7 onto typed properties bound to field IDs, and loads the mandator row on
''' first use of Mandator, caching it afterwards. GetMissingRisksDataTable builds SQL listing
''' base-risk and mandator pairs with no risk yet. It splits the comma-separated type lists through
''' XML, and a pair matches when the base-risk owner equals MO_Vertrieb and one base-risk type is
''' among the mandator's types. The RI_ID IS NULL condition keeps only unmatched pairs, and quotes
''' are doubled, so O'Neil becomes O''Neil. UpdateRisks saves each returned row as a new RI record
''' with an auto-counter key, stopping if the user cancels.
''' </summary>
Public Class clRisk : Inherits clRowObjectsBase
    Private _ID As String
    <FieldID("R7000")> Public Property ID As String
        Get
            Return Me._ID
        End Get
        Set
            Me._ID = Value
        End Set
    End Property

    Private _Description As String
    <FieldID("R7800")> Public Property Description As String
        Get
            Return Me._Description
        End Get
        Set
            Me._Description = Value
        End Set
    End Property

    Private _Responsible As String
    <FieldID("R7698")> Public Property Responsible As String
        Get
            Return Me._Responsible
        End Get
        Set
            Me._Responsible = Value
        End Set
    End Property

    Private _BaseRiskId As String
    <FieldID("R76R0")> Public Property BaseRiskId As String
        Get
            Return Me._BaseRiskId
        End Get
        Set
            Me._BaseRiskId = Value
        End Set
    End Property

    Private _MandatorId As String
    <FieldID("R76H0")> Public Property MandatorId As String
        Get
            Return Me._MandatorId
        End Get
        Set
            Me._MandatorId = Value
        End Set
    End Property

    Private _Interval As Integer
    <FieldID("R7803")> Public Property Interval As Integer
        Get
            Return Me._Interval
        End Get
        Set
            Me._Interval = Value
        End Set
    End Property


    Private rdMO As clRowData
    Public ReadOnly Property Mandator As clRowData
        Get
            If rdMO IsNot Nothing Then
                Return rdMO
            End If
            rdMO = Me.DataBlock.QueryRow(New clRowIdentifier(Me.MandatorId, xtbl.MO.Table), False)
            Return rdMO
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "R7"
        End Get
    End Property

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    Public Shared Function GetMissingRisksDataTable(ByVal oDataBlock As clDataBlock, ByVal strMandators As String(), Optional ByVal bIsThirdParty As Boolean = False) As DataTable
        Dim strQuery As String = $"SELECT DISTINCT RI_BasisRisikoID = RB_ID, RI_MandatorID = MO_ID, RI_Username = Coalesce(MO_Responsible, '{Replace(mdGlobals.User.LogonUserID, "'", "''")}'), RI_RisikoKategorieID = RK_ID, RI_Owner = RB_Owner, RI_Wesentlich = RB_Wesentlich, RI_Inaktiv = RB_Inaktiv, RI_Intervall = RB_Intervall, RI_Passiv = RB_Passiv, RI_ManagementStrategy = RB_ManagementStrategy
FROM AIFM_RB_RisikoBasis
LEFT JOIN (SELECT RisikoBasisID, LTrim(RTrim(Split.a.value('.', 'VARCHAR(100)'))) 'Value' 
	FROM  
	(     
	     SELECT RisikoBasisID = RB_ID, Cast ('<M>' + REPLACE(RB_Type, ',', '</M><M>') + '</M>' AS XML) AS Data
	     FROM AIFM_RB_RisikoBasis
	) AS A 
	CROSS APPLY Data.nodes ('/M') AS Split(a)) rbtypes ON RisikoBasisID = RB_ID
INNER JOIN Agentur_MO_Mandator ON RB_Owner = MO_Vertrieb AND rbtypes.value IN (SELECT DISTINCT LTrim(RTrim(Split.a.value('.', 'VARCHAR(100)'))) 'Value' 
	FROM  
	(     
	     SELECT Cast('<M>' + REPLACE(MO_Type, ',', '</M><M>') + '</M>' AS XML) AS Data
	) AS A 
	CROSS APPLY Data.nodes ('/M') AS Split(a))
LEFT JOIN AIFM_RI_Risiko ON RI_BasisRisikoID = RB_ID AND RI_MandatorID = MO_ID AND RI_Owner = RB_Owner
LEFT JOIN AIFM_RK_RisikoKategorien ON RK_ID = RB_KategorieID AND RK_Owner = RB_Owner
INNER JOIN crm_LL_LookupListen ON LL_Key = MO_Type AND LL_Group = 'Mandatortypes'
WHERE RI_ID IS NULL"
        If bIsThirdParty Then
            strQuery &= vbNewLine & "AND (LL_Category = 'thirdparty' OR LL_Category = 'any')"
        End If

        strQuery &= vbNewLine & "AND MO_ID IN (" & String.Join(", ", strMandators.Select(Function(id) $"'{Replace(id, "'", "''")}'")) & ")"
        Return oDataBlock.GetDataEngine.GetDataTableFromQuery(strQuery, True, Nothing, -1)
    End Function

    Public Shared Sub UpdateRisks(ByVal oDataBlock As clDataBlock, ByVal oDt As DataTable, ByVal oProgress As clProgressCallback)
        For Each dr As DataRow In oDt.Rows
            oProgress.IncrementQuick(1)
            If oProgress.UserTerminated Then
                Exit Sub
            End If
            Dim oRd As New clRowData(dr)
            oRd.SetAutoCounterKey(xtbl.RI.Table, oDataBlock)
            oRd.Status = clRowData.enRowStatus.enPreparedForAdding
            oRd.Save(oDataBlock, Nothing, Nothing)
        Next
    End Sub
End Class
