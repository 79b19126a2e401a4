''' <summary>
''' Wraps a row of the accounting-target table, whose fields "6W801", "6W800" and "6W802" hold the
''' key, table and owner of the record that the target points at; TargetIdentifier reads and writes
''' those three fields as one clRowIdentifier. SearchName looks up that record's caption once and
''' caches it until TargetIdentifier is assigned again. GetSaldo passes this row's own key and owner
''' to mdAccounting.GetSaldoWithTarget. The shared GetAccountingTarget finds the row that points at
''' a given record, optionally filtered by a mandator in "6W999", and creates and saves one when
''' none matches. SearchAccountingTarget lets the user pick a record from the tables already
''' referenced and then resolves it through GetAccountingTarget.
''' </summary>
Public Class clAccountingTarget
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "6W"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.new(oDataBlock, oRow)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
        MyBase.new(oDataBlock, oID)
    End Sub

    ''' <summary>
    ''' Cache for SearchName; mbSearchNameFilled says whether the cache is current, and the
    ''' TargetIdentifier setter clears it so the next read looks the caption up again.
    ''' </summary>
    Private mstrSeachName As String
    Private mbSearchNameFilled As Boolean

    <FieldID("6W801")>
    Public Property TargetID As String


    <FieldID("6W800")>
    Public Property TargetTable As String

    <FieldID("6W802")>
    Public Property TargetOwner As String

    ''' <summary>
    ''' A new identifier is built on every read as soon as any one of the three fields is non-empty,
    ''' so a partly filled link still yields one; Nothing comes back only when all three are empty.
    ''' </summary>
    Public Property TargetIdentifier As clRowIdentifier
        Get
            If mdTools.IsNotEmpty(TargetTable) OrElse mdTools.IsNotEmpty(TargetID) OrElse mdTools.IsNotEmpty(TargetOwner) Then
                Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
            Else
                Return Nothing
            End If
        End Get
        Set(oTarget As clRowIdentifier)
            If oTarget Is Nothing Then
                TargetID = Nothing
                TargetTable = Nothing
                TargetOwner = Nothing
            Else
                TargetID = oTarget.Key
                TargetTable = oTarget.TableID
                TargetOwner = oTarget.Owner
            End If
            mbSearchNameFilled = False
        End Set
    End Property

    Public ReadOnly Property SearchName As String
        Get
            If Not mbSearchNameFilled Then
                ' An identifier that is missing or fails IsValidIdentifier leaves the cached
                ' caption unchanged, but the flag is still set, so no lookup is retried until the
                ' target changes.
                If TargetIdentifier IsNot Nothing AndAlso mdTools.IsValidIdentifier(TargetIdentifier) Then
                    mstrSeachName = DataBlock.GetRecordCaption(TargetIdentifier)
                End If
                mbSearchNameFilled = True
            End If
            Return mstrSeachName
        End Get
    End Property

    ''' <summary>
    ''' Uses this row's Key and Owner, not those of the linked record; the currency defaults to
    ''' "PRC", and omitted dates arrive as the default Date value.
    ''' </summary>
    Public Function GetSaldo(strAccountingMandator As String, nType As Integer, Optional UntilDate As Date = Nothing, Optional FromDate As Date = Nothing, Optional strCurrency As String = "PRC") As Decimal
        Return mdAccounting.GetSaldoWithTarget(DataBlock, strAccountingMandator, nType, UntilDate, FromDate, Key, Owner, strCurrency)
    End Function

    Public Shared Function GetAccountingTarget(oDataBlock As clDataBlock, riTarget As clRowIdentifier, Optional strAccountingMandator As String = Nothing) As clAccountingTarget
        ' Rejects a target that is itself an accounting-target row, so targets never point at one
        ' another.
        If riTarget IsNot Nothing AndAlso riTarget.TableID = "6W" Then
            Throw New ArgumentException("it is not allowed to ask for a accountingtarget of a accountingtarget")
        End If

        Dim q As New clSQLQueryNew(xtbl.BZ.Table)
        ' Matches the target's key, owner and table against "6W801", "6W802" and "6W800", in that
        ' order.
        q.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "6W801", "6W802", "6W800"))
        If mdTools.IsNotEmpty(strAccountingMandator) Then
            q.Where.AddSimplePart("6W999", strAccountingMandator)
        End If

        Dim oRow As clRowData = q.GetFirstRowData(oDataBlock)

        ' With no match, a new row with an autocounter key gets the three parts of the target and
        ' is saved before it is wrapped, so the caller always gets a stored row.
        If oRow Is Nothing Then
            oRow = oDataBlock.GetNewRowWithAutocounter(xtbl.BZ.Table)
            oRow.SetFieldData("6W801", riTarget.Key)
            oRow.SetFieldData("6W800", riTarget.TableID)
            oRow.SetFieldData("6W802", riTarget.Owner)
            oRow.Save(oDataBlock)
        End If

        Return New clAccountingTarget(oDataBlock, oRow)
    End Function

    Public Shared Function SearchAccountingTarget(oDataBlock As clDataBlock, Optional strAccountingMandator As String = Nothing) As clAccountingTarget
        Dim qNames As New clSQLQueryNew(xtbl.BZ.Table)
        qNames.Fields.Add("6W800")
        qNames.Distinct = True
        ' Gets the distinct table IDs in "6W800", that is, every table that already has at least
        ' one accounting target.
        Dim values = oDataBlock.GetDataEngine().GetListFromQuery(qNames, False, Nothing, Nothing, True, -1)
        If values IsNot Nothing Then
            Dim strTables As New List(Of String)
            Dim strDocCheck As New List(Of String)

            For Each v In values
                strTables.Add(MakeText(v))
                Dim tEntry As TableMap.Entry = TableMap(MakeText(v))
                If mdTools.IsNotEmpty(strAccountingMandator) Then
                    ' Builds one filter per table from its key field, "6W801" and "6W800"; with a
                    ' mandator it adds a clause on "60999" with that value. strDocCheck stays
                    ' aligned index by index with strTables.
                    strDocCheck.Add(clDataEngine.ParseWhereClause(oDataBlock, tEntry.KeyField.FieldID & ",{DOM,6W801,DALL,6W800," & tEntry.TableID & "+6W000,{DOM,6066W,DALL,60999," & strAccountingMandator & "}}"))
                Else
                    strDocCheck.Add(clDataEngine.ParseWhereClause(oDataBlock, tEntry.KeyField.FieldID & ",{DOM,6W801,DALL,6W800," & tEntry.TableID & "}"))
                End If
            Next

            If strTables.Count > 0 Then
                Dim oID As clRowIdentifier = frmSearch.SearchItem(oDataBlock, strTables.ToArray, _T("Kontenträger suchen..."), True, strDocCheck.ToArray())
                If oID IsNot Nothing Then
                    Return GetAccountingTarget(oDataBlock, oID)
                End If
            End If
        End If

        ' Returned when no tables are referenced or the search dialog gives back no record.
        Return Nothing
    End Function

End Class
