' Hosts an ActiveReports designer (arDesigner) for editing a clActiveReport and re-raises its
' selection, script and dirty-status changes as its own events. The Report setter writes the given
' report's layout to XML in memory and loads that into the designer. The getter copies the
' designer's live report object back into the held clActiveReport, so the setter must have run
' before the getter is read. Layout resizing is delayed by a timer, and the toolbox panel keeps
' its width when its container resizes. Ctrl+S saves through the enclosing ucDataExplorer, and
' double-clicks on data-bound controls are reported to listeners instead of opening in-place
' editing.
Partial Public Class ucReportDesigner

	Public Event SelectionChanged()
	Public Event ScriptChanged()
	Public Event LayoutChanged(sender As Object, e As GrapeCity.ActiveReports.Design.LayoutChangedArgs)
	Public Event Changed(sender As Object, e As EventArgs)
	Public Event DataFieldDoubleClicked(sender As Object, e As EventArgs)

	Public Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

	End Sub

	''' <summary>
	''' Created on the first resize and then reused. Each resize restarts it, so
	''' ResizeSplitContainer1 runs only once resizing has paused for 40 ms.
	''' </summary>
	Private delaySetDistanceTimer As Timer = Nothing

	''' <summary>
	''' Width of SplitContainer2's second panel, restored whenever the container resizes. It starts
	''' at 190 passed through mdTools.GetAutoScaledX.
	''' </summary>
	Private oldToolBoxWidth As Integer = mdTools.GetAutoScaledX(190)

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		ResizeSplitContainer1()
	End Sub

	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
		' Clears the designer selection before saving through the nearest ucDataExplorer ancestor,
		' with 100 passed to FindAncestor as its limit. Returning False reports the key as
		' unhandled.
		If keyData = (Keys.Control Or Keys.S) Then
			arDesigner.Selection.Select(Nothing)
			mdTools.FindAncestor(Of ucDataExplorer)(Me, 100).Save(True, Nothing)
			Return False
		End If

		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function


	Private Sub arDesigner_ScriptChanged(sender As Object, e As GrapeCity.ActiveReports.Design.ScripEditorEventArgs) Handles arDesigner.ScriptChanged
		RaiseEvent ScriptChanged()
	End Sub

	Private Sub arDesigner_SelectionChanged() Handles arDesigner.SelectionChanged
		RaiseEvent SelectionChanged()
	End Sub

	Public ReadOnly Property Designer As GrapeCity.ActiveReports.Design.Designer
		Get
			Return arDesigner
		End Get
	End Property

	''' <summary>
	''' The report being edited; Report copies the designer's layout back into it.
	''' </summary>
	Private ActiveReport As clActiveReport

	Public Property Report As clActiveReport
		Get
			' Throws if the setter has never run, because ActiveReport is still Nothing. For any
			' other report type, the held report is returned unchanged.
			Select Case ActiveReport.ReportType

				Case mdReport.enReportType.enRT_ActiveReports
					ActiveReport.SectionReport = DirectCast(arDesigner.Report, GrapeCity.ActiveReports.SectionReport)

				Case mdReport.enReportType.enRT_ActivePageReports
					ActiveReport.PageReport = DirectCast(arDesigner.Report, GrapeCity.ActiveReports.PageReport)

			End Select

			Return ActiveReport
		End Get

		Set(value As clActiveReport)
			' ActiveReport is assigned before loading, so it keeps the new value even when loading
			' fails. Any exception, including one from a Nothing value, goes to
			' SilentlyIgnoreException.
			Try
				ActiveReport = value
				Select Case value.ReportType

					Case mdReport.enReportType.enRT_ActiveReports
						' The writer is disposed before the stream is rewound to 0, so the reader
						' sees the complete XML.
						Dim memStream As New IO.MemoryStream
						Using xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(memStream)
							value.SectionReport.SaveLayout(xmlWriter)
						End Using
						memStream.Position = 0
						Using sr As System.Xml.XmlReader = System.Xml.XmlReader.Create(memStream)
							arDesigner.LoadReport(sr, GrapeCity.ActiveReports.Design.DesignerReportType.Section)
						End Using

						' A data source that is not a String is assigned directly to the report
						' the designer just loaded.
						If Not TypeOf (value.SectionReport?.DataSource) Is String Then
							DirectCast(arDesigner.Report, GrapeCity.ActiveReports.SectionReport).DataSource = value.SectionReport.DataSource
						End If

						' Loading marks the designer clean, so arDesigner_StatusChanged does not
						' raise Changed for the load itself.
						arDesigner.IsDirty = False

					Case mdReport.enReportType.enRT_ActivePageReports
						Dim memStream As New IO.MemoryStream
						Using xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(memStream)
							value.PageReport.Save(xmlWriter)
						End Using
						memStream.Position = 0
						Using sr As System.Xml.XmlReader = System.Xml.XmlReader.Create(memStream)
							arDesigner.LoadReport(sr, GrapeCity.ActiveReports.Design.DesignerReportType.Page)
						End Using
						arDesigner.IsDirty = False

				End Select

			Catch ex As Exception
				Call mdLogger.SilentlyIgnoreException(ex)
			End Try
		End Set

	End Property


	Private Sub Form_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		If Not IsDisposed AndAlso IsHandleCreated Then
			Try
				' Restarting a running timer postpones the resize again, so a burst of Resize
				' events produces a single call.
				If delaySetDistanceTimer Is Nothing Then
					delaySetDistanceTimer = New Timer

					AddHandler delaySetDistanceTimer.Tick, Sub(s2 As Object, e2 As EventArgs)
															   Try
																   delaySetDistanceTimer.Stop()
																   Call ResizeSplitContainer1()
															   Catch ex As Exception
																   Call mdLogger.SilentlyIgnoreException(ex)
															   End Try
														   End Sub
					delaySetDistanceTimer.Interval = 40
				Else
					delaySetDistanceTimer.Stop()
				End If
				delaySetDistanceTimer.Start()
			Catch ex As Exception
				Call mdLogger.LogException("ucReportDesigner.Form_Resize", ex)
			End Try
		End If
	End Sub

	Private Sub SplitContainer2_SplitterMoved(sender As Object, e As EventArgs) Handles SplitContainer2.SplitterMoved
		oldToolBoxWidth = SplitContainer2.Panel2.Width
	End Sub

	Private Sub SplitContainer2_Resize(sender As Object, e As EventArgs) Handles SplitContainer2.Resize
		' Keeps the toolbox width fixed: with a 1000-pixel container and a 190-pixel toolbox,
		' SplitterDistance becomes 810. A width of 0 or less leaves the splitter alone.
		If oldToolBoxWidth > 0 Then
			SplitContainer2.SplitterDistance = SplitContainer2.Width - oldToolBoxWidth
		End If
	End Sub


	Private Sub ResizeSplitContainer1()
		SplitContainer1.Size = ClientSize
	End Sub

	Private Sub arDesigner_StatusChanged(sender As Object, e As EventArgs) Handles arDesigner.StatusChanged
		' Changed fires only for status changes while the designer is dirty.
		If arDesigner.IsDirty Then
			RaiseEvent Changed(Me, e)
		End If
	End Sub

	Public Sub LoadReport(fileInfo As IO.FileInfo)
		arDesigner.LoadReport(fileInfo)
	End Sub

	Private Sub arDesigner_EditModeEntering(sender As Object, e As GrapeCity.ActiveReports.Design.EditModeEnteringEventArgs) Handles arDesigner.EditModeEntering
		Dim arControl = TryCast(e.Control, GrapeCity.ActiveReports.SectionReportModel.ARControl)
		' Cancels in-place editing of a section control that has a DataField and raises
		' DataFieldDoubleClicked with that control as sender.
		If arControl IsNot Nothing AndAlso Not String.IsNullOrEmpty(arControl.DataField) Then
			e.Cancel = True
			RaiseEvent DataFieldDoubleClicked(e.Control, EventArgs.Empty)
		End If
	End Sub

	Private Sub arDesigner_DoubleClick(sender As Object, e As EventArgs) Handles arDesigner.DoubleClick
		Try
			' Acts only on section reports with exactly one selected item that is not an
			' ARControl.
			If arDesigner.ReportType <> GrapeCity.ActiveReports.Design.DesignerReportType.Section Then Return
			If arDesigner.Selection.Count <> 1 Then Exit Sub
			If TypeOf (arDesigner.Selection(0)) Is GrapeCity.ActiveReports.SectionReportModel.ARControl Then Exit Sub

			' Scripting stays off while the designer handles this double-click. A background
			' thread re-enables it through Invoke on the designer's thread after about 5 ms.
			arDesigner.EnableScripting = False

			Dim thr As New Threading.Thread(Sub()
												Threading.Thread.Sleep(5)
												arDesigner.Invoke(Sub()
																	  arDesigner.EnableScripting = True
																  End Sub)
											End Sub)
			thr.Start()
		Catch ex As Exception
			Call mdLogger.SilentlyIgnoreException(ex)
		End Try
	End Sub

End Class
