' Maps wallet rows queried from the KV table to the OpenData XML/JSON wallet form and back. Wallet
' rows are told apart by B2807 = 2, which GetSpecialFields writes on import and
' GetWalletsForTarget filters on for export. Export finds the wallets reachable from a target
' record through joins chosen by the target's table. When only contract accounts are wanted, it
' uses the GetZweckkontenList database function instead, and it attaches the usages found for each
' wallet. Import may only attach a wallet to a B0 target.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

<Serializable, XmlType(TypeName:="wallet")>
Public Class clOpenDataWallet
    Inherits clOpenDataObject

    Sub New()
    End Sub

    Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        'Achtung do nix machn
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "B2"
        End Get
    End Property

    <XmlElement(ElementName:="walletholder")>
    <JsonProperty("walletholder")>
    <FieldID("B2800")>
    Public Property Accountholder As String

    <XmlElement(ElementName:="currency")>
    <JsonProperty("currency")>
    <FieldID("B2809")>
    Public Property Currency As String

    <XmlElement(ElementName:="walletaddress")>
    <JsonProperty("walletaddress")>
    <FieldID("B2805")>
    Public Property WalletAddress As String

    <XmlElement(ElementName:="blockchain")>
    <JsonProperty("blockchain")>
    <FieldID("B2803")>
    Public Property Blockchain As String

    <XmlElement(ElementName:="xpectofield")>
    <JsonProperty("xpectofields")>
    Public Overrides Property MimevelFields() As clMimevelField()
        Get
            Return MyBase.MimevelFields()
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields() = value
        End Set
    End Property

    ''' <summary>
    ''' Backing list for Usages. It stays Nothing until the setter runs, so until then the getter
    ''' returns Nothing rather than an empty array.
    ''' </summary>
    Private mColUsages As List(Of clOpenDataAccountUsage)
    <XmlElement(ElementName:="usage")>
    <JsonProperty("usages")>
    Public Property Usages() As clOpenDataAccountUsage()
        Get
            Return Me.mColUsages?.ToArray
        End Get
        Set(value As clOpenDataAccountUsage())
            ' The setter replaces the whole content; passing Nothing leaves an empty list.
            If mColUsages Is Nothing Then mColUsages = New List(Of clOpenDataAccountUsage)
            Me.mColUsages.Clear()
            If value IsNot Nothing Then Me.mColUsages.AddRange(value)
        End Set
    End Property

    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields() As clCustomField()
        Get
            Return MyBase.CustomFields()
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields() = value
        End Set
    End Property

    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim colRes As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)

        colRes.Add(New clRowData.clFieldData("B2807", 2))
        Return colRes
    End Function

    Shared Function GetWalletsForTarget(oSettings As clOpenDataSettings, oTarget As clRowIdentifier) As List(Of clOpenDataWallet)
        Dim colRes As New List(Of clOpenDataWallet)

        ' Nothing is returned unless wallet export is enabled and B2000 is not excluded.
        If oSettings.ExportWallets AndAlso Not oSettings.ExcludeFields.Contains("B2000") Then
            Dim sqlQuery As New clSQLQueryNew(xtbl.KV.Table, enSqlFlags.None)
            sqlQuery.Fields.AddRange(xtbl.KV.Table.Fields)
            sqlQuery.Where.AddSimplePart("B2807", 2)
            ' With OnlyContractBankAccounts, non-contract targets get no wallets.
            If oSettings.OnlyContractBankAccounts AndAlso oTarget.TableID <> "20" Then
                Return colRes
            ElseIf oSettings.OnlyContractBankAccounts Then
                Dim listParams As New List(Of System.Data.Common.DbParameter)
                ' The contract's first 20610 value, looked up by contract key and owner, gives the
                ' KU record whose wallets the database function restricts to.
                Dim oMg As clRowIdentifier = New clRowIdentifier(MakeText(oSettings.DataBlock.GetDom("20610", enDOMFunction.DOMFirst, {"20000", oTarget.Key}, {"20999", oTarget.Owner})), xtbl.KU.Table)
                If oMg.IsEmpty Then
                    Return colRes
                End If
                listParams.Add(mdGlobals.DBLayer.NewParameter("@MgNr", oMg.Key))
                listParams.Add(mdGlobals.DBLayer.NewParameter("@Owner", oMg.Owner))
                listParams.Add(mdGlobals.DBLayer.NewParameter("@Produkt", oTarget.Owner))
                listParams.Add(mdGlobals.DBLayer.NewParameter("@VertragsNr", oTarget.Key))
                Dim strSql As String = "SELECT KV_ID FROM GetZweckkontenList(@MgNr, @Owner, @Produkt, @VertragsNr)"
                ' The key list returned by the function becomes an IN condition on B2000.
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B2000", oSettings.DataBlock.GetDataEngine.GetListFromQuery(strSql, False, False, listParams.ToArray, True, -1)))
            ElseIf oTarget.TableID = "B0" Then
                sqlQuery.Where.AddSimplePart("B26B0", oTarget.Key)
            ElseIf oTarget.TableID = "10" Then
                ' Targets other than B0 are reached through joins over AD and the target's table,
                ' with the target's identifier as the condition; for 20 the chain runs through KU
                ' to VT.
                sqlQuery.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            ElseIf oTarget.TableID = "50" Then
                sqlQuery.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            ElseIf oTarget.TableID = "20" Then
                sqlQuery.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            End If

            For Each row In sqlQuery.GetRowDataList(oSettings.DataBlock)
                If CheckRowForRequiredFields(row, oSettings.MetaInfo) Then
                    Dim nextWallet As New clOpenDataWallet(oSettings, row)
                    ' Usages are loaded for each wallet row and the target before the wallet is
                    ' added.
                    nextWallet.Usages = clOpenDataAccountUsage.GetOpendataAccountUsagesForTarget(oSettings, row, oTarget).ToArray()

                    colRes.Add(nextWallet)
                End If
            Next
        End If

        Return colRes
    End Function

    Protected Overrides Sub SetReferences(oSettings As eAgentur.clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)
        ' A missing target is also rejected; the message then holds no table ID.
        If riTarget IsNot Nothing AndAlso riTarget.TableID = "B0" Then
            oRow.SetFieldData("B26B0", riTarget.Key, False)
        Else
            Throw New clOpenDataException(_TF("Set Referenz Wallet falsche TableID {0}", riTarget?.TableID))
        End If
    End Sub
End Class
