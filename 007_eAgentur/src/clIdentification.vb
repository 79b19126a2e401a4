''' <summary>
''' Holds one identification-document record, with each property tagged by a field code of table B3,
''' and offers lookups that start from that record. SearchName is read lazily from the loaded row
''' and cached. GetFile reaches the archived file through EventReference. GetIdentProviderSettings
''' picks a web setting, first from the IR table and otherwise from the Verified bits. The nested
''' usage class reads a C4 row, loads the identification it points to and that identification's
''' address, and exposes their values as display columns.
''' </summary>
<TableID("B3")>
Public Class clIdentification
    Inherits clRowObjectsBase
    ''' <summary>
    ''' Records that the lazy read of B3930 has run, so a value stored empty in the row is not read
    ''' again on each access.
    ''' </summary>
    Private mbSearchNameFilled As Boolean
    Private mstrSearchName As String
    <FieldID("B3610")>
    Public Property CustomerID As String
    <FieldID("B3650")>
    Public Property CarerID As String
    <FieldID("B36B0")>
    Public Property AddressID As String
    <FieldID("B367L")>
    Public Property EventReference As String
    <FieldID("B3800")>
    Public Property DocumentNr As String
    <FieldID("B3801")>
    Public Property DocumentType As String
    <FieldID("B3802")>
    Public Property ValidFrom As Date?
    <FieldID("B3803")>
    Public Property ValidUntil As Date?
    <FieldID("B3804")>
    Public Property Issuer As String
    <FieldID("B3805")>
    Public Property Issued As String
    <FieldID("B3806")>
    Public Property Partner As Boolean
    <FieldID("B3807")>
    Public Property IssuerCountry As String
    <FieldID("B3808")>
    Public Property Verified As Integer
    <FieldID("B3809")>
    Public Property Submitted As Date?
    <FieldID("B3810")>
    Public Property Comment As String
    <FieldID("B3811")>
    Public Property CaseID As String 'Hier wird ID der Anforderung im Kommunikationsportal abgelegt
    <FieldID("B3812")>
    Public Property CaseUrl As String 'Link zum Kommunikationsportal
    <FieldID("B3813")>
    Public Property CaseStatus As String 'Status im Kommunikationsportal
    <FieldID("B3815")>
    Public Property CaseExpiration As Date? 'Gültigkeit des Vorgangs
    <FieldID("B3814")>
    Public Property ChangedData As String
    Public Sub New()
        MyBase.New()
        Me.mbSearchNameFilled = False
        Me.mstrSearchName = Nothing
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        Me.mbSearchNameFilled = False
        Me.mstrSearchName = Nothing
    End Sub
    ''' <summary>
    ''' Fetches the row for oRI from the data block and copies its fields into the properties after
    ''' resetting the lazy SearchName state.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        Me.mbSearchNameFilled = False
        Me.mstrSearchName = Nothing
        Me.FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock)
        Me.mbSearchNameFilled = False
        Me.mstrSearchName = Nothing
        Me.FillObject(oRow)
    End Sub

    <FieldID("B3930")>
    Public Property SearchName As String
        Get
            ' Reads from the row only when no value is cached, no earlier read happened and the
            ' row status is enReady. A non-empty value assigned through the setter therefore
            ' suppresses the read, while assigning an empty one before the first Get still lets
            ' the stored value load.
            If mdTools.IsEmpty(Me.mstrSearchName) AndAlso Not Me.mbSearchNameFilled AndAlso Me.Row.Status = clRowData.enRowStatus.enReady Then
                Me.mstrSearchName = Me.Row.FieldData("B3930", Me.DataBlock).ValueString
                Me.mbSearchNameFilled = True
            End If
            Return Me.mstrSearchName
        End Get
        Set(ByVal AValue As String)
            Me.mstrSearchName = AValue
        End Set
    End Property

    Public Function GetFile() As clFile
        ' Without an event reference there is no file. Otherwise the archive manager for that ER
        ' row supplies its primary file.
        If String.IsNullOrEmpty(Me.EventReference) Then
            Return Nothing
        Else
            Dim oManager As New clArchiveManager(Me.DataBlock, New clRowIdentifier(Me.EventReference, eAgentur.xtbl.ER.Table))
            Return oManager.PrimaryFile
        End If
    End Function

    Public Function GetIdentProviderSettings() As clSettings.clWebSetting
        Dim oWebSetting As clSettings.clWebSetting = Nothing
        ' Selects IR rows whose C7800/C7802/C7801 match this record's Identifier, whose C7803 is
        ' IDnow or PostIdent and whose C7804 is filled. The first match's C7803 and C7804 choose
        ' the web setting.
        Dim oSql As New clSQLQueryNew(eAgentur.xtbl.IR.Table, enSqlFlags.None)
        oSql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Me.Identifier, "C7800", "C7802", "C7801"))
        oSql.Where.Parts.Add(New clSQLQueryNew.clConditionIn("C7803", New String() {"IDnow", "PostIdent"}))
        oSql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("C7804"))
        Dim oRow As clRowData = oSql.GetFirstRowData(Me.DataBlock)
        If oRow IsNot Nothing Then
            oWebSetting = clSettings.clWebSettings.GetWebSetting(oRow.FieldData("C7803", Nothing).ValueString, oRow.FieldData("C7804", Nothing).ValueString)
        End If

        ' The category fallback runs only when no IR row matched, a CaseID exists and Verified is
        ' positive. If a row matched but yielded Nothing, no fallback is tried. Bit 2 is tested
        ' before bit 6, so with both set PostIdent wins. If the category has no active setting,
        ' the result stays Nothing.
        If oRow Is Nothing AndAlso mdTools.IsNotEmpty(Me.CaseID) AndAlso Me.Verified > 0 Then
            If mdTools.IsBitSet(Me.Verified, 2) Then
                ' Any and First use the same filter, so First only runs when an active setting
                ' exists.
                If clSettings.clWebSettings.GetWebSettingsOfCategory("PostIdent").Any(Function(oSetting) Not oSetting.Deactivated) Then
                    oWebSetting = clSettings.clWebSettings.GetWebSettingsOfCategory("PostIdent").Where(Function(oSetting) Not oSetting.Deactivated).First
                End If
            ElseIf mdTools.IsBitSet(Me.Verified, 6) Then
                If clSettings.clWebSettings.GetWebSettingsOfCategory("IDnow").Any(Function(oSetting) Not oSetting.Deactivated) Then
                    oWebSetting = clSettings.clWebSettings.GetWebSettingsOfCategory("IDnow").Where(Function(oSetting) Not oSetting.Deactivated).First
                End If
            End If
        End If
        Return oWebSetting
    End Function

    ''' <summary>
    ''' Wraps a C4 row that ties a ContractID to an Identification key and joins it to that
    ''' identification and its address for column display.
    ''' </summary>
    Public Class clIdentificationUsage
        Inherits clRowObjectsBase
        Private mstrMainCase As String = ""
        Private moIdentification As clIdentification
        Private moIdentificationAddress As clAddress
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
            MyBase.New(oDataBlock, oRow)
            ' Relies on Identification already holding the key when the base constructor returns.
            ' The address lookup then uses AddressID from the just-loaded identification, so the
            ' two steps cannot be swapped.
            Me.moIdentification = New clIdentification(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(Me.Identification, eAgentur.xtbl.LE.Table), True))
            Me.moIdentificationAddress = New clAddress(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(Me.moIdentification.AddressID, eAgentur.xtbl.AD.Table), True))
        End Sub

        ''' <summary>
        ''' Overrides the table code to C4 and keeps it out of the displayed columns.
        ''' </summary>
        <mdColumnStyle.NoColumn>
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "C4"
            End Get
        End Property

        ''' <summary>
        ''' Takes the person's name from field B0890 of the linked address, not from B3930 of the
        ''' identification.
        ''' </summary>
        <mdColumnStyle.ColumnStyle("Person", "", 120, "")>
        Public ReadOnly Property SearchName As String
            Get
                Return Me.moIdentificationAddress.GetFieldData("B0890", Nothing).ValueString
            End Get
        End Property

        ''' <summary>
        ''' Shows the address's GebDat under the birth-date column despite the property name.
        ''' </summary>
        <mdColumnStyle.ColumnStyle("Geburtsdatum", "", 120, "")>
        Public ReadOnly Property RelatedCaseSubject As Date?
            Get
                Return Me.moIdentificationAddress.GebDat
            End Get
        End Property

        ''' <summary>
        ''' This and the columns below pass values through from the loaded identification. They need
        ''' the two-argument constructor, since the parameterless one never sets moIdentification.
        ''' </summary>
        <mdColumnStyle.ColumnStyle("Ausgestellt am", "", -1, "")>
        Public ReadOnly Property ValidFrom As Date?
            Get
                Return Me.moIdentification.ValidFrom
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Gültig bis", "", -1, "")>
        Public ReadOnly Property ValidUntil As Date?
            Get
                Return Me.moIdentification.ValidUntil
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Dokument-Typ", "", -1, "")>
        Public ReadOnly Property DocType As String
            Get
                Return Me.moIdentification.DocumentType
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Dokument-Nr", "", -1, "")>
        Public ReadOnly Property DocNr As String
            Get
                Return Me.moIdentification.DocumentNr
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Ausstellungsland", "", -1, "")>
        Public ReadOnly Property IssuerCountry As String
            Get
                Return Me.moIdentification.IssuerCountry
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Ausstellungsort", "", -1, "")>
        Public ReadOnly Property Issued As String
            Get
                Return Me.moIdentification.Issued
            End Get
        End Property

        <mdColumnStyle.ColumnStyle("Ausgestellt von", "", -1, "")>
        Public ReadOnly Property Issuer As String
            Get
                Return Me.moIdentification.Issuer
            End Get
        End Property

        ''' <summary>
        ''' Stored C4 fields that are kept out of the grid. Identification is the key the
        ''' constructor uses to load the LE row.
        ''' </summary>
        <mdColumnStyle.NoColumn>
        <FieldID("C4800")>
        Public Property ContractID As String

        <mdColumnStyle.NoColumn>
        <FieldID("C4805")>
        Public Property Identification As String

    End Class


End Class
