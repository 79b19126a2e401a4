' Turns database rows into JSON objects for bank accounts, investment survey answers and
' identification documents. Each class derives from clOpenDataObject and passes its settings and
' row to the base constructor. Classes that need values beyond plain field copies override
' SetSpecialFields to derive them from row fields. Properties carry FieldID codes and JsonProperty
' names. Bank accounts are loaded per target by a query whose joins depend on the target's table
' id, and each row that passes the required-field check becomes one object.
Imports Newtonsoft.Json
Imports mimevel.interfaces
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Bankdaten
''' </summary>
''' <remarks>Sammelbezeichnung xtrans B2</remarks>
Public Class clVellezoBankAccount
  Inherits clOpenDataObject
  Sub New()
    MyBase.New()
  End Sub
  
  Sub New(oSettings As clOpenDataSettings,
          oRow As clRowData)
    MyBase.New(oSettings, oRow)
  End Sub

  ''' <summary>
  ''' Two values are derived here. When B2807 equals 1, IBAN is cleared, so the account is
  ''' serialized with a null iban even if the row holds one. Sharedaccount becomes True whenever
  ''' B23B0 is non-empty, whatever its content, and False only for an empty field. B2807 is also the
  ''' field mapped to Type.
  ''' </summary>
  Protected Overloads Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings,
                                                     oRow As clRowData)

    If oRow.FieldData("B2807", Nothing).ValueInteger = 1 Then
      ' Barkasse => keine IBAN
      IBAN = Nothing
    End If

    ' Das Flag kann auch leer sein
    Sharedaccount = Not oRow.FieldData("B23B0", Nothing).Empty

  End Sub

  ''' <summary>
  ''' Liefert die BankAccount-Objekte zum Target
  ''' </summary>
  Public Shared Function GetBankAccountsForTarget(oSettings As clOpenDataSettings,
                                                  oTarget As clRowIdentifier) As List(Of clVellezoBankAccount)
    ' The list is returned even when nothing is loaded, so callers get an empty list and never
    ' Nothing.
    Dim colAccounts As New List(Of clVellezoBankAccount)

    ' If the settings turn bank accounts off, or B2000 is in ExcludeFields, no query runs and the
    ' result stays empty.
    If Not oSettings.WithOutBankAccounts AndAlso Not oSettings.ExcludeFields.Contains("B2000") Then
      Dim oQry As New clSQLQueryNew(xtbl.KV.Table, enSqlFlags.None)
      oQry.Fields.AddRange(xtbl.KV.Table.Fields)
      ' Only rows whose B2807 is 0 or 1 are read. A value of 1 later loses its IBAN in
      ' SetSpecialFields.
      oQry.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B2807", New Integer() {0, 1}))

      ' The target's table id decides how rows are narrowed. B0 filters B26B0 directly by key. 10
      ' inner-joins AD and KU. 50 joins AD and BE through an explicit map entry. 20 joins AD, KU
      ' and VT. Each of the joined cases then filters with the target's row identifier. Any other
      ' table id adds no target condition, so only the B2807 filter applies.
      If oTarget.TableID = "B0" Then
        oQry.Where.AddSimplePart("B26B0", oTarget.Key)
      ElseIf oTarget.TableID = "10" Then
        oQry.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
        oQry.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
        oQry.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
      ElseIf oTarget.TableID = "50" Then
        oQry.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
        ' BE is joined with its own JoinMapEntry linking B0000 to 506B0 and B0999 to 50999, rather
        ' than the plain join used for the other tables.
        oQry.From.AddTable(xtbl.BE.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("B0", "50", "B0000", "506B0", "B0999", "50999", Nothing, True, False, True, False, False, False))
        oQry.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
      ElseIf oTarget.TableID = "20" Then
        oQry.From.AddTable(xtbl.AD.Table, JOIN_TYPE.INNER_JOIN)
        oQry.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
        oQry.From.AddTable(xtbl.VT.Table, JOIN_TYPE.INNER_JOIN)
        oQry.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
      End If

      ' Rows come from the settings' DataBlock. A row that fails CheckRowForRequiredFields against
      ' the settings' MetaInfo is skipped without notice.
      For Each oRow As clRowData In oQry.GetRowDataList(oSettings.DataBlock)
        If CheckRowForRequiredFields(oRow, oSettings.MetaInfo, Nothing) Then
          Dim oAccount As clVellezoBankAccount = New clVellezoBankAccount(oSettings, oRow)

          colAccounts.Add(oAccount)
        End If

      Next
    End If

    Return colAccounts

  End Function

  <JsonProperty("accountHolder")>
  <FieldID("B2800")>
  Public Property Accountholder As String

  <JsonProperty("bic")>
  <FieldID("B2801")>
  Public Property BIC As String

  <JsonProperty("iban")>
  <FieldID("B2802")>
  Public Property IBAN As String

  <JsonProperty("bank")>
  <FieldID("B2803")>
  Public Property Bank As String

  <JsonProperty("country")>
  <FieldID("B2806")>
  Public Property Country As String

  <JsonProperty("currency")>
  <FieldID("B2809")>
  Public Property Currency As String

  <JsonProperty("sharedAccount")>
  <FieldID("B2810")>
  Public Property Sharedaccount As Boolean

  <JsonProperty("type")>
  <FieldID("B2807")>
  Public Property Type As String

  ''' <summary>
  ''' Delegates to the base class and only fixes the JSON name "customfields".
  ''' </summary>
  <JsonProperty("customfields")>
  Public Overloads Overrides Property CustomFields As clCustomField()
    Get
      Return MyBase.CustomFields
    End Get
    Set(value As clCustomField())
      MyBase.CustomFields = value
    End Set
  End Property

  ''' <summary>
  ''' This override only keeps MimevelFields out of the JSON.
  ''' </summary>
  <JsonIgnore>
  Public Overloads Overrides Property MimevelFields As clMimevelField()
    Get
      Return MyBase.MimevelFields
    End Get
    Set(value As clMimevelField())
      MyBase.MimevelFields = value
    End Set
  End Property

  ''' <summary>
  ''' Used as this object's table id.
  ''' </summary>
  Public Overrides ReadOnly Property TableID As String
    Get
      Return "B2"
    End Get
  End Property

End Class

''' <summary>
''' Anlageerfahrungen
''' </summary>
''' <remarks>Sammelbezeichnung xtrans 15</remarks>
Public Class clVellezoInvestmentSurvey
  Inherits clOpenDataObject
  Sub New()
    MyBase.New()
  End Sub
  Sub New(oSettings As clOpenDataSettings,
          oRow As clRowData)
    MyBase.New(oSettings, oRow)
  End Sub

  ''' <summary>
  ''' Tabellenname
  ''' </summary>
  ''' <returns></returns>
  Public Overrides ReadOnly Property TableID As String
    Get
      Return "15"
    End Get
  End Property

  ''' <summary>
  ''' Both backing lists are created if missing and then cleared, so calling this again replaces the
  ''' earlier results instead of appending to them. The investment block runs only when all four
  ''' fields 15801, 15803, 15804 and 15805 exist, although only 15801 is read.
  ''' </summary>
  Protected Overloads Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)

    If mColInvestmentExperience Is Nothing Then mColInvestmentExperience = New List(Of clVellezoInvestmentExperience)
    mColInvestmentExperience.Clear()

    If mColInvestorExperience Is Nothing Then mColInvestorExperience = New List(Of clVellezoInvestorExperience)
    mColInvestorExperience.Clear()

    Dim iValue As Integer

    ' -------------------------------------------------------------------------
    ' InvestmentExperience
    ' -------------------------------------------------------------------------
    If oRow.ContainsField("15801") AndAlso
       oRow.ContainsField("15803") AndAlso
       oRow.ContainsField("15804") AndAlso
       oRow.ContainsField("15805") Then

      ' Makes one entry for each enum member whose integer is 0, 3, 4, 5, 8, 10 or 17. A listed
      ' number with no matching enum member yields no entry. Knowledge comes from IsBitSet on the
      ' single integer in 15801, tested with the member's integer, so one stored number carries
      ' every flag.
      For Each enValue As enOpenDataInvestmentType In [Enum].GetValues(GetType(enOpenDataInvestmentType)).Cast(Of enOpenDataInvestmentType)()
        If MakeInt(enValue).IsAnyOf(New Integer() {0, 3, 4, 5, 8, 10, 17}) Then
          Dim oInv As New clVellezoInvestmentExperience
          oInv.Type = MakeInt(enValue)
          oInv.knowledge = IsBitSet(oRow.FieldData("15801", Nothing).ValueInteger, MakeInt(enValue))
          mColInvestmentExperience.Add(oInv)
        End If

      Next

    End If

    ' -------------------------------------------------------------------------
    ' InvestorExperience
    ' -------------------------------------------------------------------------
    iValue = oRow.FieldData("15820", Nothing).ValueInteger
    ' The checks differ by field. AE1, AE2, AE3, AE5 and AE7 accept 0 because they test for more
    ' than -1. AE4, AE6 and AE8 require more than 0. For example, 15820 = 0 adds AE1 with
    ' MakeText(0), while 15806 = 0 adds no AE4. Entries are added in AE1 to AE8 order, and AE3
    ' reads 15807, not a 1582x field.
    If iValue > -1 Then
      ' "AE1" Durchführung effektenbezogener Wertpapierdienstleist..
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE1", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15821", Nothing).ValueInteger
    If iValue > -1 Then
      ' "AE2" Verständnis der mit Kapitalanalgeinstrumenten verbundenen Risiken
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE2", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15807", Nothing).ValueInteger
    If iValue > -1 Then
      ' "AE3" sonstige Erfahrungen
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE3", MakeText(iValue)))
    End If

    ' Anlagehorizont
    iValue = oRow.FieldData("15806", Nothing).ValueInteger
    If iValue > 0 Then
      ' "AE4" Anlagehorizont
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE4", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15822", Nothing).ValueInteger
    If iValue > -1 Then
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE5", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15823", Nothing).ValueInteger
    If iValue > 0 Then
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE6", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15824", Nothing).ValueInteger
    If iValue > -1 Then
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE7", MakeText(iValue)))
    End If

    iValue = oRow.FieldData("15825", Nothing).ValueInteger
    If iValue > 0 Then
      mColInvestorExperience.Add(New clVellezoInvestorExperience("AE8", MakeText(iValue)))
    End If

  End Sub

  ''' <summary>
  ''' The getter returns a new array from the list, or Nothing if the list was never created. The
  ''' setter replaces the list's contents, and assigning Nothing leaves it empty.
  ''' </summary>
  <JsonProperty("investmentExperience")>
  Public Property Investmentexperience As clVellezoInvestmentExperience()
    Get
      Return mColInvestmentExperience?.ToArray
    End Get
    Set(value As clVellezoInvestmentExperience())
      If mColInvestmentExperience Is Nothing Then mColInvestmentExperience = New List(Of clVellezoInvestmentExperience)

      mColInvestmentExperience.Clear()
      If value IsNot Nothing Then mColInvestmentExperience.AddRange(value)
    End Set
  End Property
  ''' <summary>
  ''' Backing list shared by this property and SetSpecialFields.
  ''' </summary>
  Private mColInvestmentExperience As List(Of clVellezoInvestmentExperience)
  ''' <summary>
  ''' Works like Investmentexperience: the getter copies the list to an array, and the setter clears
  ''' the list and then adds the new values.
  ''' </summary>
  <JsonProperty("investorExperience")>
  Public Property InvestorExperience As clVellezoInvestorExperience()
    Get
      Return mColInvestorExperience?.ToArray
    End Get
    Set(value As clVellezoInvestorExperience())
      If mColInvestorExperience Is Nothing Then mColInvestorExperience = New List(Of clVellezoInvestorExperience)

      mColInvestorExperience.Clear()
      If value IsNot Nothing Then mColInvestorExperience.AddRange(value)
    End Set
  End Property
  Private mColInvestorExperience As List(Of clVellezoInvestorExperience)
  ''' <summary>
  ''' Delegates to the base class and only fixes the JSON name "customfields".
  ''' </summary>
  <JsonProperty("customfields")>
  Public Overloads Overrides Property CustomFields As clCustomField()
    Get
      Return MyBase.CustomFields
    End Get
    Set(value As clCustomField())
      MyBase.CustomFields = value
    End Set
  End Property

  ''' <summary>
  ''' Delegates to the base class and keeps MimevelFields out of the JSON.
  ''' </summary>
  <JsonIgnore>
  Public Overloads Overrides Property MimevelFields As clMimevelField()
    Get
      Return MyBase.MimevelFields
    End Get
    Set(value As clMimevelField())
      MyBase.MimevelFields = value
    End Set
  End Property

End Class


''' <summary>
''' Holds one investment type as the integer of its enum member, plus whether its bit was set in
''' 15801.
''' </summary>
Public Class clVellezoInvestmentExperience
  <JsonProperty("type")>
  Public Property Type As Integer 'enOpenDataInvestmentType

  <JsonProperty("knowledge")>
  Public Property knowledge As Boolean

End Class

''' <summary>
''' Serialized to XML under the type name "identification" as well as to JSON.
''' </summary>
<Serializable>
<XmlTypeAttribute(TypeName:="identification")>
Public Class clVellezoIdentification
  Inherits clOpenDataObject
  Sub New()
    MyBase.New()
  End Sub

  Sub New(oSettings As clOpenDataSettings,
          oRow As clRowData)
    MyBase.New(oSettings, oRow)
  End Sub

  ''' <summary>
  ''' Tabellenname
  ''' </summary>
  ''' <returns></returns>
  Public Overrides ReadOnly Property TableID As String
    Get
      Return "B3"
    End Get
  End Property

  <JsonProperty("documentNr")>
  <FieldID("B3800")>
  Public Property Documentnr As String
  ''' <summary>
  ''' Holds the raw two-letter code from B3801. It is kept out of JSON and XML, which see it only
  ''' through the integer DocumentType.
  ''' </summary>
  <JsonIgnore>
  <XmlIgnore>
  <FieldID("B3801")>
  Public Property DocumentTypeString As String

  <JsonProperty("documentType")>
  Public Property DocumentType As Integer ' enOpenDataDocumentType
    Get
      ' Maps each known code to 0 through 12. Both MP and MD give 10. Any other code, including
      ' Nothing or an empty string, gives 99.
      Dim iType As Integer
      If DocumentTypeString = "PA" Then
        iType = 0
      ElseIf DocumentTypeString = "RP" Then
        iType = 1
      ElseIf DocumentTypeString = "AT" Then
        iType = 2
      ElseIf DocumentTypeString = "VP" Then
        iType = 3
      ElseIf DocumentTypeString = "VR" Then
        iType = 4
      ElseIf DocumentTypeString = "RS" Then
        iType = 5
      ElseIf DocumentTypeString = "RF" Then
        iType = 6
      ElseIf DocumentTypeString = "RA" Then
        iType = 7
      ElseIf DocumentTypeString = "SP" Then
        iType = 8
      ElseIf DocumentTypeString = "DP" Then
        iType = 9
      ElseIf DocumentTypeString = "MP" Then
        iType = 10
      ElseIf DocumentTypeString = "MD" Then
        iType = 10
      ElseIf DocumentTypeString = "FE" Then
        iType = 11
      ElseIf DocumentTypeString = "GU" Then
        iType = 12
      Else
        iType = 99
      End If
      Return iType
    End Get
    Set(value As Integer)
      ' The reverse mapping is not a perfect round trip. 10 always writes MP, so an MD read as 10
      ' comes back as MP. 99 writes XX, which reads back as 99. Any other number writes an empty
      ' string, so setting 42 and then reading gives 99.
      If value = 0 Then
        DocumentTypeString = "PA"
      ElseIf value = 1 Then
        DocumentTypeString = "RP"
      ElseIf value = 2 Then
        DocumentTypeString = "AT"
      ElseIf value = 3 Then
        DocumentTypeString = "VP"
      ElseIf value = 4 Then
        DocumentTypeString = "VR"
      ElseIf value = 5 Then
        DocumentTypeString = "RS"
      ElseIf value = 6 Then
        DocumentTypeString = "RF"
      ElseIf value = 7 Then
        DocumentTypeString = "RA"
      ElseIf value = 8 Then
        DocumentTypeString = "SP"
      ElseIf value = 9 Then
        DocumentTypeString = "DP"
      ElseIf value = 10 Then
        DocumentTypeString = "MP"
      ElseIf value = 11 Then
        DocumentTypeString = "FE"
      ElseIf value = 12 Then
        DocumentTypeString = "GU"
      ElseIf value = 99 Then
        DocumentTypeString = "XX"
      Else
        DocumentTypeString = ""
      End If
    End Set
  End Property

  ''' <summary>
  ''' ValidFrom and ValidTo go through clOpenDataDateConverter. They are left out of the JSON while
  ''' still at Date's default value.
  ''' </summary>
  <JsonProperty("validFrom", DefaultValueHandling:=DefaultValueHandling.Ignore)>
  <JsonConverter(GetType(clOpenDataDateConverter))>
  <FieldIDs("B3802")>
  <DataMember(EmitDefaultValue:=False)>
  Public Property ValidFrom As Date

  <JsonProperty("validUntil", DefaultValueHandling:=DefaultValueHandling.Ignore)>
  <JsonConverter(GetType(clOpenDataDateConverter))>
  <FieldIDs("B3803")>
  <DataMember(EmitDefaultValue:=False)>
  Public Property ValidTo As Date

  <JsonProperty("issuer")>
  <FieldID("B3804")>
  Public Property Issuer As String

  ''' <summary>
  ''' Submitted is also left out at Date's default value. It has no custom converter, so it uses
  ''' Json.NET's standard date format.
  ''' </summary>
  <JsonProperty("submitted", DefaultValueHandling:=DefaultValueHandling.Ignore)>
  <FieldIDs("B3809")>
  <DataMember(EmitDefaultValue:=False)>
  Public Property Submitted As Date

  <JsonProperty("code")>
  <FieldID("B3811")>
  Public Property Code As String

  ''' <summary>
  ''' Delegates to the base class and only fixes the JSON name "customfields".
  ''' </summary>
  <JsonProperty("customfields")>
  Public Overloads Overrides Property CustomFields As clCustomField()
    Get
      Return MyBase.CustomFields
    End Get
    Set(value As clCustomField())
      MyBase.CustomFields = value
    End Set
  End Property

  ''' <summary>
  ''' Delegates to the base class and keeps MimevelFields out of the JSON.
  ''' </summary>
  <JsonIgnore>
  Public Overloads Overrides Property MimevelFields As clMimevelField()
    Get
      Return MyBase.MimevelFields
    End Get
    Set(value As clMimevelField())
      MyBase.MimevelFields = value
    End Set
  End Property
End Class
