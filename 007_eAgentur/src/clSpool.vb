''' <summary>
''' Maps one row of table C5 to typed properties, each bound to a column by its FieldID attribute,
''' and adds the spool-specific operations on top of the row base class. Save(datablock2) writes the
''' entry through a caller-given data block, Merge folds several entries into one entry whose PDF
''' combines their documents, Recipient looks up the address lazily, and Verify stamps the entry
''' only once.
''' </summary>
<TableID("C5")>
Public Class clSpool
	Inherits clRowObjectsBase

	''' <summary>
	''' Backing store for Recipient, filled on its first read unless the setter already supplied a
	''' value.
	''' </summary>
	Private mRecipient As clPossibleObjectsList.clRecipient
    Public uploadedDocumentInputID As String
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
        MyBase.New(oDataBlock, oID)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "C5"
        End Get
    End Property

#Region "Properties"

    <FieldID("C5000")>
    Public Property ID As String

    <FieldID("C56B0")>
    Public Property AddressID As String

    <FieldID("C5800")>
    Public Property Providertyp As String

    <FieldID("C5801")>
    Public Property Startdatum As Date

    <FieldID("C5802")>
    Public Property BatchID As String

    <FieldID("C5803")>
    Public Property JobID As String

    ''' <summary>
    ''' Holds a status string of the form "code - text", such as the spooler's status constants;
    ''' queries filter on this column, C5804.
    ''' </summary>
    <FieldID("C5804")>
    Public Property JobStatus As String

    <FieldID("C5805")>
    Public Property QuellobjektID As String

    <FieldID("C5806")>
    Public Property DocumentData As Byte()

    <FieldID("C5807")>
    Public Property DocumentDataType As String

    <FieldID("C5808")>
    Public Property DocumentPath As String

    <FieldID("C5809")>
    Public Property AdditionalInfos As String

    <FieldID("C5810")>
    Public Property ZusatzID As String

    <FieldID("C5811")>
    Public Property History As String

    <FieldID("C5812")>
    Public Property Message As String

    <FieldID("C5813")>
    Public Property PrintJob As String

    <FieldID("C5814")>
    Public Property Sender As String

    <FieldID("C5816")>
    Public Property LetterReason As String

    <FieldID("C5930")>
    Public Property Bezeichner As String

    <FieldID("C5903")>
    Public Property Created As Date?

    <FieldID("C5904")>
    Public Property CreatedBy As String

    <FieldID("C5910")>
    Public Property Verified As Date?

    <FieldID("C5911")>
    Public Property VerifiedBy As String

    ''' <summary> Feld-IDs der Spooler-Tabelle für Abfragen.</summary>
    Public Class enColspooler
        ''' <summary>
        ''' These IDs repeat the FieldID values of the properties above for use in queries, so both
        ''' must be changed together.
        ''' </summary>
        Public Const ID As String = "C5000"
        Public Const Startdatum As String = "C5801"
        Public Const BatchId As String = "C5802"
        Public Const JobStatus As String = "C5804"
    End Class

#End Region

    Public Overloads Function Save() As String
        Return MyBase.Save()
    End Function
    ''' <summary>
    ''' Writes through datablock2 instead of the object's own data block, then re-reads the stored
    ''' row from datablock2 and refills the properties, so the returned key and any counter values
    ''' match what was written.
    ''' </summary>
    Public Overloads Function Save(datablock2 As clDataBlock) As String
        Me.FillRowFromProperties()
        ' An empty owner gets the table default, except for tables owned by product or mandator.
        If String.IsNullOrEmpty(Me.Row.Owner) AndAlso Me.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso Me.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator Then Me.Row.Owner = Me.Table.DefaultOwner()
        If Me.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
            ' The auto-counter key has to be assigned before AddNewData inserts the row.
            If Me.Row.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then Me.Row.SetAutoCounterKey(Me.Row.Table, datablock2)
            clDataEngine.AddNewData(datablock2, Me.Row)
        Else
            Me.Row.Status = clRowData.enRowStatus.enReady
            clDataEngine.UpdateData(datablock2, Me.Row)
        End If
        Me.Row = datablock2.GetRow(Me.Row).Clone()
        Me.FillObject()
        Return Me.Key
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty input, for a failed merge, or when no output file appears,
    ''' because every exception is swallowed.
    ''' </summary>
    Public Shared Function Merge(DataBlock As clDataBlock, arrRI As IEnumerable(Of clRowIdentifier)) As clSpool
        Dim spoolerItems As New List(Of clSpool)(From ri In arrRI Select New clSpool(DataBlock, ri))
        If spoolerItems.Count = 0 Then Return Nothing
        Dim pdfOutputPath As String = GetTemporaryFileName("pdf").BuildUp
        Dim newSpoolerItem As New clSpool(DataBlock)
        newSpoolerItem.Key = xtbl.SP.Table.GetCounterValue(DataBlock)
        newSpoolerItem.Owner = xtbl.SP.Table.DefaultOwner
        newSpoolerItem.DocumentPath = pdfOutputPath
        ' Initial status for a locally active job
        newSpoolerItem.JobStatus = "100 - Lokale Warteschlange"
        ' The start date never lies in the past: if the first item started yesterday, the merged
        ' entry starts now.
        newSpoolerItem.Startdatum = Max(spoolerItems(0).Startdatum, Now)
        newSpoolerItem.BatchID = spoolerItems(0).BatchID
        newSpoolerItem.Providertyp = spoolerItems(0).Providertyp
        ' Only the first item's header fields carry over; the differing values of the other items
        ' are dropped.
        newSpoolerItem.AdditionalInfos = spoolerItems(0).AdditionalInfos
        newSpoolerItem.DocumentDataType = spoolerItems(0).DocumentDataType
        newSpoolerItem.AddressID = spoolerItems(0).AddressID

        ' Ensure that existing documents are actually present in the archive
        Try
            For Each spoolerItem As clSpool In spoolerItems
                ' Each source file must be present in the archive before CombinePDFs opens it from
                ' there.
                clEBriefBase.EnsureSpooledFileExists(spoolerItem)
            Next
            Dim arrInputFiles As String() = spoolerItems.Select(Function(x) x.DocumentPath).ToArray
            ' NOTE: It would be better if the function would take enumerables, so we don't have to create arrays for intermediate files.
            ' Merge files
			garveLin.Net.Tools.Pdf.CombinePDFs(DirectCast(arrInputFiles, String()),
						 Function(strInputFileName As String) clArchiveStorage.OpenArchiveFileStreamForReading(strInputFileName, True),
						 pdfOutputPath)

			' Database writes happen only once the combined file exists, so a merge that produces
			' no file leaves every source entry unchanged.
			If clArchiveStorage.Exists(pdfOutputPath) Then
                ' Save new item and mark all spoolerItems as 601
                newSpoolerItem.Save(DataBlock)
                For Each spoolerItem As clSpool In spoolerItems
                    spoolerItem.JobStatus = "601 - Lokal gelöscht"
                    ' Each source entry is retired with status 601 and points to the merged row
                    ' through BatchID.
                    spoolerItem.BatchID = newSpoolerItem.Row.FullID
                    spoolerItem.Save(DataBlock)
                Next
                Return newSpoolerItem
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Return Nothing
    End Function
    Friend Property Recipient As clPossibleObjectsList.clRecipient
        Get
            If mRecipient Is Nothing Then
                ' Builds the recipient from field B0890 of the address named by AddressID.
                mRecipient = New clPossibleObjectsList.clRecipient(Key, Owner, Table, New clAddress(DataBlock, AddressID).GetFieldData("B0890").ValueString, Nothing, Nothing)
            End If
            Return mRecipient
        End Get
        Set(value As clPossibleObjectsList.clRecipient)
            mRecipient = value
        End Set
    End Property

    Public Function CanVerify() As Boolean
        Return Not Me.Verified.HasValue
    End Function
    ''' <summary>
    ''' Verification happens at most once: the first call stamps the time and the user and saves,
    ''' and any later call returns False without saving.
    ''' </summary>
    Public Function Verify() As Boolean
        If Not Me.CanVerify Then Return False
        Me.Verified = Now()
        Me.VerifiedBy = User.UserID
        Me.Save()
        Return True
    End Function
End Class
