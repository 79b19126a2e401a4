' Represents one assignment of a property to a target row, given by table, key and owner, together
' with its value string, validity range and optional source row. Instance members read the
' property definition on demand through the DataBlock, matching its 7N000 field to PropertyID, and
' they convert Value to and from typed values by the definition's field type. The shared methods
' form the main path: a property name is resolved to an ID, creating the definition if asked, and
' SetPropertyByPropertyID then finds or creates the assignment valid on a given date, fills it and
' saves it. Other shared methods test for assignments, read values and build value-list queries.
' Once set, the target of an assignment cannot be changed.
Imports eAgentur.Fachkomponenten
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports mimevel.common.Exceptions

''' <summary>
''' Instances come from three constructors: an empty one, one tied to a data block for a new row,
''' and one wrapping an existing row. The target setters below keep an assignment bound to the
''' target it was first given.
''' </summary>
<mdColumnStyle.OptIn> Public Class clProperty
    Inherits clCheckableNotifyRowObjectsBase

    ''' <summary>
    ''' Separator that GetProperties places between property names.
    ''' </summary>
    Public Const PropertyDelim As String = ", "

    Public Overrides ReadOnly Property TableID As String
        Get
            ' This code matches the 7M prefix of the FieldID attributes on the stored properties
            ' of this class.
            Return "7M"
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Used by SetPropertyByPropertyID when no matching assignment exists and a new row must be
    ''' built.
    ''' </summary>
    Private Sub New(Datablock As clDataBlock)
        MyBase.New(Datablock)
    End Sub

    Public Sub New(Datablock As clDataBlock, oRow As clRowData)
        MyBase.New(Datablock, oRow)
    End Sub

    <mdColumnStyle.ColumnStyle(" ", "", -1, "")>
    Public ReadOnly Property Icon As Image
        Get
            ' The icon depends on the target's table, not on the property, so every assignment to
            ' the same table shows the same image.
            Return mdGlobals.IconStore.GetImageSmall(TargetTable, clIconStore.enIconState.NormalIcon)
        End Get
    End Property

    ''' <summary>
    ''' Eigener Datensatzidentifikator
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldID("7M000")> Public Property ID As String

    ''' <summary>
    ''' Die Eigenschafts-ID
    ''' </summary>
    <mdColumnStyle.NoColumn, FieldID("7M67N")> Public Property PropertyID As String
    ''' <summary>
    ''' Der Eigenschaftswert
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Wert", "", -1, "")> <FieldID("7M803")> Public Property Value As String

    <mdColumnStyle.NoColumn> Public Property BooleanValue As Boolean
        Get
            ' Only "0" and an empty value count as false. Any other text, such as "1" or "x",
            ' counts as true.
            If Me.Value = "0" OrElse mdTools.IsEmpty(Me.Value) Then
                Return False
            End If

            Return True
        End Get
        Set(value As Boolean)
            If value Then
                ' The setter writes only the canonical "1" or "0", so a value written through here
                ' always reads back unchanged.
                Me.Value = "1"
            Else
                Me.Value = "0"
            End If
        End Set
    End Property


    ''' <summary>
    ''' Der Name der Eigenschaft aus Tabelle 80 (nicht gespeichert)
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Eigenschaft", "", -1, "")> Public ReadOnly Property PropertyName As String
        Get
            ' This and the four definition properties below each run their own GetDomFirst lookup
            ' on every read, keyed by the current PropertyID. Their results are not stored, and
            ' they return nothing useful until PropertyID is set.
            Return mdTypes.MakeText(Me.DataBlock.GetDomFirst("7N800", New String()() {New String() {"7N000", PropertyID}}))
        End Get
    End Property

    ''' <summary>
    ''' Die Gruppe der Eigenschaft
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Gruppe", "", -1, "")> Public ReadOnly Property PropertyGroup As String
        Get
            Return mdTypes.MakeText(Me.DataBlock.GetDomFirst("7N805", New String()() {New String() {"7N000", PropertyID}}))
        End Get
    End Property

    ''' <summary>
    ''' Der Datentyp der aus Tabelle 80 (nicht gespeichert)
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Datentyp", "", -1, "")> Public ReadOnly Property PropertyType As mdFieldmap.enFieldType
        Get
            ' The integer held in field 7N801 is treated as an enFieldType member. SetValue and
            ' GetValue pick their conversion from it.
            Return mdTypes.MakeInt(Me.DataBlock.GetDomFirst("7N801", New String()() {New String() {"7N000", PropertyID}}))
        End Get
    End Property

    ''' <summary>
    ''' Gibt an ob der Wert der Eigenschaft freies Eingabefeld ist, oder Selectbox ist (nicht gespeichert)
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Freie Eingabe", "", -1, "")> Public ReadOnly Property PropertyFreeEntry As Boolean
        Get
            ' When this is false, Value holds the key of a predefined value, and GetValue returns
            ' it without conversion.
            Return mdTypes.MakeBool(Me.DataBlock.GetDomFirst("7N802", New String()() {New String() {"7N000", PropertyID}}))
        End Get
    End Property

    ''' <summary>
    ''' Die Beschriftung der Eigenschaft (nicht gespeichert)
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Beschreibung", "", -1, "")> Public ReadOnly Property PropertyFieldCaption As String
        Get
            Return mdTypes.MakeText(Me.DataBlock.GetDomFirst("7N803", New String()() {New String() {"7N000", PropertyID}}))
        End Get
    End Property

    ''' <summary>
    ''' Beginn Gültigkeit der Eigenschaft
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Gültig von", "", -1, "")> <FieldID("7M805")> Public Property ValidFrom As Date?

    ''' <summary>
    ''' Ende Gültigkeit der Eigenschaft
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Gültig bis", "", -1, "")> <FieldID("7M806")> Public Property ValidTo As Date?

    <mdColumnStyle.ColumnStyle("Bemerkung", "", -1, "")> <FieldID("7M804")> Public Property Description As String

    Private pTargetID As String
    <mdColumnStyle.ColumnStyle("Ziel-ID", "", -1, "")> <FieldID("7M801")> Public Property TargetID As String
        Get
            Return pTargetID
        End Get
        Set(value As String)
            ' Write-once rule: an empty value is ignored, a first non-empty value is stored, and
            ' setting the same value again is allowed. Setting a different non-empty value after
            ' the first throws. For example, "A" followed by "B" throws, while "A" followed by ""
            ' leaves "A" in place.
            If Not mdTools.IsEmpty(value) AndAlso mdTools.IsEmpty(pTargetID) Then pTargetID = value Else If Not mdTools.IsEmpty(value) AndAlso Not mdTools.IsEmpty(pTargetID) AndAlso Not value.Equals(pTargetID) Then Throw New MimevelException("Die ZielID der Eigenschaft darf nicht verändert werden.")
        End Set
    End Property

    Private pTargetTable As String
    <mdColumnStyle.ColumnStyle("Ziel-Tabelle", "", -1, "")> <FieldID("7M800")> Public Property TargetTable As String
        Get
            Return pTargetTable
        End Get
        Set(value As String)
            ' Same write-once rule as TargetID, applied to the target table.
            If Not mdTools.IsEmpty(value) AndAlso mdTools.IsEmpty(pTargetTable) Then pTargetTable = value Else If Not mdTools.IsEmpty(value) AndAlso Not mdTools.IsEmpty(pTargetTable) AndAlso Not value.Equals(pTargetTable) Then Throw New MimevelException("Die Zieltabelle der Eigenschaft darf nicht verändert werden.")
        End Set
    End Property

    Private pTargetOwner As String
    <mdColumnStyle.ColumnStyle("Ziel-Owner", "", -1, "")> <FieldID("7M802")> Public Property TargetOwner As String
        Get
            Return pTargetOwner
        End Get
        Set(value As String)
            ' Same write-once rule as TargetID, applied to the target owner.
            If Not mdTools.IsEmpty(value) AndAlso mdTools.IsEmpty(pTargetOwner) Then pTargetOwner = value Else If Not mdTools.IsEmpty(value) AndAlso Not mdTools.IsEmpty(pTargetOwner) AndAlso Not value.Equals(pTargetOwner) Then Throw New MimevelException("Der ZielOwner der Eigenschaft darf nicht verändert werden.")
        End Set
    End Property

    ''' <summary>
    ''' Bezeichner des Eigentschaftswert (nur für freie Eingabe)
    ''' </summary>
    <mdColumnStyle.ColumnStyle("Bezeichner", "", -1, "")> <FieldID("7M930")> Public Property [Search] As String

    ''' <summary>
    ''' Quell ID
    ''' </summary>
    <mdColumnStyle.NoColumn> <FieldID("7M808")> Public Property SourceID As String

    ''' <summary>
    ''' Quell Table
    ''' </summary>
    <mdColumnStyle.NoColumn> <FieldID("7M807")> Public Property SourceTable As String

    ''' <summary>
    ''' Quell OwnerString
    ''' </summary>
    <mdColumnStyle.NoColumn> <FieldID("7M809")> Public Property SourceOwner As String

    <mdColumnStyle.NoColumn> Public Property Target As clRowIdentifier
        Get
            ' An empty table makes the target read as an empty identifier, even when the key or
            ' owner fields hold values.
            If mdTools.IsEmpty(TargetTable) Then Return New clRowIdentifier
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            ' When the target is already complete, it is never changed through here. An empty
            ' value, or one equal to the current target, is ignored silently, and a different one
            ' throws.
            If Not mdTools.IsEmpty(Me.TargetID) AndAlso Not mdTools.IsEmpty(Me.TargetTable) AndAlso Not mdTools.IsEmpty(Me.TargetOwner) Then
                If Not value.IsEmpty AndAlso Not Me.Target.IsEmpty AndAlso Not value.Equals(Me.Target) Then
                    Throw New MimevelException("Die Zuordnung der Eigenschaft darf nicht geleert werden")
                End If
            Else
                ' Passing Nothing to an incomplete target leaves it as it is.
                If value Is Nothing Then
                    'Do nothing
                Else
                    ' Each of the three parts must be non-empty before any part is written, so a
                    ' rejected value leaves the fields untouched.
                    If Not mdTools.IsValidIdentifier(value) Then
                        Throw New MimevelException("Kein gültiger Identifier übergeben.")
                    End If
                    If mdTools.IsEmpty(value.Key) Then
                        Throw New MimevelException("Die Targetkey der Eigenschaft darf nicht leer sein.")
                    End If
                    If mdTools.IsEmpty(value.TableID) Then
                        Throw New MimevelException("Die TargetTable der Eigenschaft darf nicht leer sein.")
                    End If
                    If mdTools.IsEmpty(value.Owner) Then
                        Throw New MimevelException("Der Owner der Eigenschaft darf nicht leer sein.")
                    End If
                    ' Writes straight to the backing fields and skips the write-once setters. Any
                    ' parts of an incomplete target that were set earlier are overwritten here.
                    Me.pTargetID = value.Key
                    Me.pTargetTable = value.TableID
                    Me.pTargetOwner = value.Owner
                End If
            End If
        End Set
    End Property

    <mdColumnStyle.NoColumn> Public Property Source As clRowIdentifier
        Get
            ' Same rule as Target: without a source table, the source reads as an empty
            ' identifier.
            If mdTools.IsEmpty(SourceTable) Then Return New clRowIdentifier
            Return New clRowIdentifier(SourceID, SourceOwner, SourceTable)
        End Get
        Set(value As clRowIdentifier)
            ' Unlike Target, the source can be cleared with Nothing or replaced at any time.
            If value Is Nothing Then
                Me.SourceID = Nothing
                Me.SourceTable = Nothing
                Me.SourceOwner = Nothing
            Else
                Me.SourceID = value.Key
                Me.SourceTable = value.TableID
                Me.SourceOwner = value.Owner
            End If
        End Set
    End Property

    ''' <summary>
    ''' Erweitertes Grid ID
    ''' </summary>
    <mdColumnStyle.NoColumn> <FieldID("7M912")> Public Property ExtID As String

    ''' <summary>
    ''' Setzt benutzerfreundlich den Property Value.
    ''' Hier findet die gültigkeitsprüfung statt.
    ''' Sowie die umformatierung der Datatypes in String-Values.
    ''' </summary>
    ''' <param name="oValue"></param>
    Public Sub SetValue(oValue As Object)
        ' The conversion reads PropertyType, so PropertyID must be set before calling this.
        If oValue Is Nothing Then
            Me.Value = Nothing
        Else
            Select Case Me.PropertyType
                Case mdFieldmap.enFieldType.enBool
                    Me.BooleanValue = mdTypes.MakeBool(oValue)
                Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                    ' Dates and timestamps are stored in the database text format from
                    ' mdDate.FormatDBDateTime.
                    Me.Value = mdDate.FormatDBDateTime(mdTypes.MakeDate(oValue, Nothing))
                Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enFloat
                    ' Numbers are formatted with the invariant culture, so a Double of 3.5 is
                    ' stored as "3.5" and not "3,5" under a German culture. GetValue relies on
                    ' this when it parses floats.
                    Me.Value = String.Format(CultureInfo.InvariantCulture, "{0}", oValue)
                Case Else
                    Me.Value = mdTypes.MakeText(oValue)
            End Select
        End If
    End Sub

    Public Function GetValue() As Object
        ' Both a missing value and a select-box value come back as the raw string. Conversion
        ' applies only to free-entry properties.
        If Me.Value Is Nothing Then Return Me.Value
        If Not Me.PropertyFreeEntry Then Return Me.Value

        Select Case Me.PropertyType
            Case mdFieldmap.enFieldType.enBool
                Return Me.BooleanValue
            Case mdFieldmap.enFieldType.enFloat
                Dim dblValue As Double
                ' The invariant parse is tried first to match what SetValue writes: "3.5" parses
                ' directly. "3,5" fails because Float style does not allow thousands separators,
                ' so it falls back to MakeDouble.
                If Not Double.TryParse(Me.Value, Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo, dblValue) Then
                    dblValue = mdTypes.MakeDouble(Me.Value, Nothing)
                End If
                Return dblValue
            Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
                Return mdTypes.MakeInt(Me.Value)
            Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                Return mdTypes.MakeDate(Me.Value, Nothing)
            Case Else
                Return Me.Value
        End Select
    End Function

    Public Sub SetPropertyByPropertyName(strPropertyName As String, Optional bCreate As Boolean = False, Optional riSource As clRowIdentifier = Nothing)
        ' The target must be set first, because the property definition is searched by name within
        ' the target's table.
        If mdTools.IsEmpty(Me.Target.TableID) Then
            Throw New MimevelException("Property cannot bet set by name when target is empty")
        End If

        ' On a miss, GetPropertyIDByPropertyName returns the name itself. An empty result here
        ' therefore comes from an empty name rather than from an unknown one.
        Dim strPropertyID As String = GetPropertyIDByPropertyName(Me.DataBlock, strPropertyName, Me.Target.TableID, bCreate)

        If mdTools.IsEmpty(strPropertyID) Then
            Throw New MimevelException(String.Format("Empty PropertyID for property {0} of table {1}", strPropertyName, Me.Target.TableID))
        End If
        Me.PropertyID = strPropertyID

        ' An existing source is kept when riSource is omitted.
        If riSource IsNot Nothing Then
            Me.Source = riSource
        End If
    End Sub

    Public Shared Function GetPropertyIDByPropertyName(oDataBlock As clDataBlock, strPropertyName As String, strTargetTableID As String, Optional bCreate As Boolean = False) As String
        ' Looks for the definition whose name (7N800) and target table (7N804) both match. The
        ' same name can therefore exist once per target table.
        Dim strPropertyID As String = mdTypes.MakeText(oDataBlock.GetDomFirst("7N000", New String()() {New String() {"7N800", strPropertyName}, New String() {"7N804", strTargetTableID}}))
        If String.IsNullOrEmpty(strPropertyID) AndAlso bCreate Then
            ' A new definition gets an autocounter key in the PC table. It is created as a
            ' free-entry string property and saved at once, and its key becomes the returned ID.
            Dim oNewRow As clRowData = oDataBlock.GetNewRowWithAutocounter(xtbl.PC.Table, Nothing)
            oNewRow.SetFieldData("7N800", strPropertyName, False)
            oNewRow.SetFieldData("7N804", strTargetTableID, False)
            oNewRow.SetFieldData("7N801", mdFieldmap.enFieldType.enString, False)
            oNewRow.SetFieldData("7N802", True, False)
            oNewRow.Save(oDataBlock, Nothing, Nothing)
            strPropertyID = oNewRow.Key
        End If

        If Not String.IsNullOrEmpty(strPropertyID) Then
            Return strPropertyID
        Else
            ' Falls back to the name when nothing is found and bCreate is false. Callers then use
            ' the name as if it were an ID in their queries.
            Return strPropertyName
        End If
    End Function

    Friend Shared Function GetPropertyNameByPropertyID(oDataBlock As clDataBlock, strPropertyID As String) As String
        ' Unlike the name-to-ID lookup, this one also restricts the owner field 7N999 to the
        ' default owner of the PC table.
        Return mdTypes.MakeText(oDataBlock.GetDomFirst("7N800", New String()() {New String() {"7N000", strPropertyID}, New String() {"7N999", xtbl.PC.Table.DefaultOwner}}))
    End Function

    Public Shared Function SetProperty(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dVon As Date = Nothing, Optional dBis As Date = Nothing, Optional riSource As clRowIdentifier = Nothing, Optional oValue As Object = Nothing) As clProperty
        ' Always passes bCreate as True, so setting a property by an unknown name also creates its
        ' definition.
        Dim strPropertyID As String = GetPropertyIDByPropertyName(oDataBlock, strProperty, oTarget.TableID, True)
        Return SetPropertyByPropertyID(oDataBlock, oTarget, strPropertyID, dVon, dBis, riSource, oValue)
    End Function

    Public Shared Function SetPropertyByPropertyID(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strPropertyID As String, Optional dVon As Date = Nothing, Optional dBis As Date = Nothing, Optional riSource As clRowIdentifier = Nothing, Optional oValue As Object = Nothing) As clProperty
        ' A date left at Nothing is Date's default value and adds no date filter, so any
        ' assignment of the property then matches. HasProperty resolves the string as a name. When
        ' no name matches, it gets the ID back unchanged and passes it on to
        ' HasPropertyByPropertyID.
        If (HasProperty(oDataBlock, oTarget, strPropertyID, dVon) OrElse HasProperty(oDataBlock, oTarget, strPropertyID, dBis)) AndAlso oValue Is Nothing Then
            ' When no value is given and an assignment already exists on either date, that row is
            ' returned without saving, and its dates and source stay as they are.
            If HasProperty(oDataBlock, oTarget, strPropertyID, dVon) Then Return GetPropertyByPropertyID(oDataBlock, oTarget, strPropertyID, dVon) Else Return GetPropertyByPropertyID(oDataBlock, oTarget, strPropertyID, dBis)
        Else
            ' dBis takes precedence over dVon when searching for an existing row to update. If
            ' neither date is set, the first assignment found is used.
            Dim oProperty As clProperty = GetPropertyByPropertyID(oDataBlock, oTarget, strPropertyID, If(dBis <> Nothing, dBis, dVon))
            If oProperty Is Nothing Then oProperty = New clProperty(oDataBlock)
            ' The Target setter accepts this for a new row. For an existing row it accepts it only
            ' when oTarget is empty or equal to the current target; otherwise it throws.
            oProperty.Target = oTarget
            oProperty.PropertyID = strPropertyID
            ' Dates are only ever added or overwritten here, never cleared.
            If dVon <> Nothing Then oProperty.ValidFrom = dVon
            If dBis <> Nothing Then oProperty.ValidTo = dBis
            If riSource IsNot Nothing Then
                oProperty.Source = riSource
            End If
            If oValue Is Nothing = False Then
                ' The definition is loaded from the PC table by ID to decide between free entry
                ' and a predefined value.
                Dim oPropertyType As New clPropertyType(oDataBlock, New clRowIdentifier(strPropertyID, xtbl.PC.Table))
                If oPropertyType.FreeEntry Then
                    oProperty.SetValue(oValue)
                Else
                    ' For a select box, the stored value is the 7P000 key of a row in the PW
                    ' table. oValue may match either that key or its 7P800 text, via the OR filter
                    ' below.
                    Dim qValue As New clSQLQueryNew(xtbl.PW.Table, enSqlFlags.None)
                    qValue.Fields.Add("7P000")
                    qValue.Where.AddSimplePart("7P67N", oProperty.Key)
                    qValue.Where.AddSimplePart("7P999", oProperty.Owner)
                    Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                    oFilter.AddSimplePart("7P000", oValue)
                    oFilter.AddSimplePart("7P800", oValue)
                    qValue.Where.Parts.Add(oFilter)
                    Dim strValue = oDataBlock.GetDataEngine.GetStrFromQuery(qValue, False, Nothing)
                    If mdTools.IsNotEmpty(strValue) Then
                        oProperty.Value = strValue
                    Else
                        ' No matching predefined value means the assignment is not saved.
                        Throw New ArgumentException(_TF("Die ID des Eigenschaftwertes für den Wert {0} der Eigenschaft {1} ({2}) kann nicht ermittelt werden.", oValue, oPropertyType.Property, oProperty.Key))
                    End If
                End If
            End If

            ' Saving happens only on this path. The early-return path above performs no writes.
            oProperty.Save()
            Return oProperty
        End If
    End Function

    ''' <summary>
    ''' Name-based wrapper that never creates a definition.
    ''' </summary>
    Public Shared Function HasProperty(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dStichtag As Date = Nothing) As Boolean
        Dim strPropertyID As String = GetPropertyIDByPropertyName(oDataBlock, strProperty, oTarget.TableID, False)
        Return HasPropertyByPropertyID(oDataBlock, oTarget, strPropertyID, dStichtag)
    End Function

    Public Shared Function HasPropertyByPropertyID(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dStichtag As Date = Nothing) As Boolean
        Dim q As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
        q.Where.AddSimplePart("7M800", oTarget.TableID)
        q.Where.AddSimplePart("7M801", oTarget.Key)
        q.Where.AddSimplePart("7M802", oTarget.Owner)
        q.Where.AddSimplePart("7M67N", strProperty)
        If dStichtag <> Nothing Then
            ' Open-ended validity: an empty 7M805 or 7M806 counts as unbounded on that side. A row
            ' with a start date and no end date therefore matches every date on or after the
            ' start.
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M805", dStichtag), enClause_Operator.Clause_EqualorLessorNull))
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M806", dStichtag), enClause_Operator.Clause_EqualorGreaterorNull))
        End If
        ' Any matching row makes this true. The check relies on GetListFromQuery returning Nothing
        ' when nothing is found, which GetProperties checks as well.
        Return oDataBlock.DataEngine.GetListFromQuery(q, True, False, Nothing, True, -1) IsNot Nothing
    End Function

    Public Shared Function GetPropertyByPropertyID(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dStichtag As Date = Nothing) As clProperty
        Dim q As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
        q.Where.AddSimplePart("7M800", oTarget.TableID)
        q.Where.AddSimplePart("7M801", oTarget.Key)
        q.Where.AddSimplePart("7M802", oTarget.Owner)
        q.Where.AddSimplePart("7M67N", strProperty)
        If dStichtag <> Nothing Then
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M805", dStichtag), enClause_Operator.Clause_EqualorLessorNull))
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M806", dStichtag), enClause_Operator.Clause_EqualorGreaterorNull))
        End If
        ' The query sets no sort order, so when several assignments match, the row returned is the
        ' first one the data engine yields.
        Dim oRow As clRowData = q.GetFirstRowData(oDataBlock)
        If oRow Is Nothing Then Return Nothing Else Return New clProperty(oDataBlock, oRow)
    End Function

    ''' <summary>
    ''' Name-based wrapper. An unknown name is passed on unchanged as the ID.
    ''' </summary>
    Public Shared Function GetPropertyValue(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dStichtag As Date = Nothing) As String
        Dim strPropertyID As String = GetPropertyIDByPropertyName(oDataBlock, strProperty, oTarget.TableID, False)
        Return GetPropertyValueByPropertyID(oDataBlock, oTarget, strPropertyID, dStichtag)
    End Function

    Public Shared Function GetPropertyValueByPropertyID(oDataBlock As clDataBlock, oTarget As clRowIdentifier, strProperty As String, Optional dStichtag As Date = Nothing) As String
        ' The first query joins the definition (PC), the assignment (PJ) and the predefined values
        ' (PW) through AddTable, and reads the value text 7P800.
        Dim q As New clSQLQueryNew(xtbl.PC.Table, enSqlFlags.None)
        q.From.AddTable(xtbl.PJ.Table, JOIN_TYPE.INNER_JOIN)
        q.From.AddTable(xtbl.PW.Table, JOIN_TYPE.INNER_JOIN)
        q.Fields.Add("7P800")
        q.Where.AddSimplePart("7M800", oTarget.TableID)
        q.Where.AddSimplePart("7M801", oTarget.Key)
        q.Where.AddSimplePart("7M802", oTarget.Owner)
        q.Where.AddSimplePart("7M67N", strProperty)
        If dStichtag <> Nothing Then
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M805", dStichtag), enClause_Operator.Clause_EqualorLessorNull))
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M806", dStichtag), enClause_Operator.Clause_EqualorGreaterorNull))
        End If

        Dim strReturn As String = mdTypes.MakeText(oDataBlock.ExecLayer.ExecuteScalar(q.GetSQL, Nothing, -1, True))

        ' If the join yields a text, as it does for a select-box value, that text is returned in
        ' place of the stored key.
        If (Not String.IsNullOrEmpty(strReturn)) Then
            Return strReturn
        End If

        ' Otherwise, the raw stored value 7M803 is read from the assignment row with the same
        ' target and date filter. This covers values that the join does not resolve.
        q = New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
        q.Fields.Add("7M803")
        q.Where.AddSimplePart("7M800", oTarget.TableID)
        q.Where.AddSimplePart("7M801", oTarget.Key)
        q.Where.AddSimplePart("7M802", oTarget.Owner)
        q.Where.AddSimplePart("7M67N", strProperty)
        If dStichtag <> Nothing Then
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M805", dStichtag), enClause_Operator.Clause_EqualorLessorNull))
            q.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("7M806", dStichtag), enClause_Operator.Clause_EqualorGreaterorNull))
        End If
        Return mdTypes.MakeText(oDataBlock.ExecLayer.ExecuteScalar(q.GetSQL, Nothing, -1, True))
    End Function

    Public Shared Function GetProperties(oDataBlock As clDataBlock, oTarget As clRowIdentifier) As String
        Dim strText As String = ""
        Dim q As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
        q.From.AddTable(xtbl.PC.Table, JOIN_TYPE.INNER_JOIN)
        q.Fields.Add("7N800")
        q.Where.AddSimplePart("7M800", oTarget.TableID)
        q.Where.AddSimplePart("7M801", oTarget.Key)
        q.Where.AddSimplePart("7M802", oTarget.Owner)
        ' Collects the names of all properties assigned to the target, with no date filter and no
        ' sort order.
        Dim dat As Object(,) = oDataBlock.DataEngine.GetListFromQuery(q, True, False, Nothing, True, -1)
        If dat IsNot Nothing Then
            For i As Integer = LBound(dat, 1) To UBound(dat, 1)
                ' Each name is prefixed with the delimiter. For names A and B this builds ", A,
                ' B", and the Mid call below starts at character 3 to give "A, B".
                strText = strText & PropertyDelim & mdTypes.MakeText(dat(i, 0))
            Next
            GetProperties = mdToolsPrivate.Mid(strText, Len(PropertyDelim) + 1, Integer.MaxValue)
        Else
            ' Empty when the target has no assignments.
            GetProperties = ""
        End If
    End Function

    Public Shared Function GetTargetProperties(oDataBlock As clDataBlock, oTarget As clRowIdentifier, Optional oFilter As clSQLQueryNew.clFilter = Nothing) As List(Of clProperty)
        Dim oPropertyList As New List(Of clProperty)
        Dim q As New clSQLQueryNew(xtbl.PC.Table, enSqlFlags.None)
        ' A left join from the definitions, so every definition for the target's table is
        ' returned, including those not yet assigned to this target. The target condition sits in
        ' the join filter, not the WHERE clause, to keep those unassigned definitions.
        q.From.AddTable(xtbl.PJ.Table, JOIN_TYPE.LEFT_JOIN)
        q.From.Joins("7M").JoinFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget, "7M801", "7M802", "7M800"))
        q.Fields.Add("7N000")
        q.Fields.AddRange(xtbl.PJ.Table.Fields)
        If oFilter IsNot Nothing Then
            ' The caller's filter is wrapped in its own AND group, so its parts cannot merge with
            ' the table condition added next.
            Dim oFilterpart = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            oFilterpart.Parts.Add(oFilter)
            q.Where.Parts.Add(oFilterpart)
        End If
        q.Where.AddSimplePart("7N804", oTarget.TableID)
        oDataBlock.GetDataEngine().GetRowDataList(q.GetSQL(), Nothing, True, True).ForEach(Sub(oPropertyRow)
                                                                                               Dim oProperty As New clProperty(oDataBlock, oPropertyRow)
                                                                                               ' For an unassigned definition, the assignment
                                                                                               ' columns come back empty. PropertyID is then filled
                                                                                               ' from the definition key, which leaves an unsaved
                                                                                               ' assignment ready to be set.
                                                                                               If oProperty.PropertyID Is Nothing Then oProperty.PropertyID = oPropertyRow.FieldData("7N000", Nothing).ValueString
                                                                                               oPropertyList.Add(oProperty)
                                                                                           End Sub)
        Return oPropertyList
    End Function

    Public Shared Function GetPropertyValuesSQLByPropertyName(strPropertyName As String, strTargetTableID As String) As clSQLQueryNew
        ' Only builds the query and does not run it. It selects the key 7P000 and field 7P801 of
        ' the predefined values for the named property within the target table.
        Dim q As New clSQLQueryNew(xtbl.PW.Table, enSqlFlags.None)
        q.Fields.Add("7P000")
        q.Fields.Add("7P801")
        q.From.AddTable(xtbl.PC.Table, JOIN_TYPE.INNER_JOIN)
        q.Where.AddSimplePart("7N800", strPropertyName)
        q.Where.AddSimplePart("7N804", strTargetTableID)
        Return q
    End Function

    Public Shared Function GetPropertyValuesSQLByPropertyID(oDataBlock As clDataBlock, strPropertyId As String, strTargetTableID As String) As clSQLQueryNew
        ' The name is looked up with the default-owner restriction. If no name is found, the value
        ' query filters on an empty name.
        Dim strPropertyName As String = GetPropertyNameByPropertyID(oDataBlock, strPropertyId)
        Return GetPropertyValuesSQLByPropertyName(strPropertyName, strTargetTableID)
    End Function

End Class
