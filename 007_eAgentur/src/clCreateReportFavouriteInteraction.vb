' Lets the current user add a report to their favourites by saving a link between the user and the
' report. If ReportID was not set beforehand, WorkAsync first shows a three-level cascading
' choice: main group, then report group, then report. Each list there is filtered by the choice
' above it. A second dialog asks at which record level the favourite should appear, and that code
' is stored on the link. Progress advances once at the start, once when a report is known and once
' after saving, which gives the total of three from ProgressMax.
Imports eAgentur.xtbl

<TableID("98")>
Public Class clCreateReportFavouriteInteraction
	Inherits clInteractionTask

	''' <summary>
	''' When a caller fills this before the task runs, the report selection dialog is skipped and
	''' only the display-level dialog is shown.
	''' </summary>
	Public Property ReportID As String
	Public oUser As clUser

	Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
		MyBase.New(oProgress, ri)

		' The user is loaded from the key of the passed row identifier. Its LogonUserID later
		' becomes the target of the favourite link.
		oUser = New clUser(DataBlock, ri.Key, clUser.enUserType.enUnknown, True)
	End Sub

	Protected Overrides Function ProgressMax() As Integer
		'Aufgabenliste aufbauen: Start, Vorbereitung, Zuordnung erstellen
		Return 3
	End Function

	Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
		If oUser Is Nothing Then
			Progress.AddError(_TF("Es muss eine Benutzer übergeben worden sein."))
			Return False
		End If

		Progress.Increment(1, Nothing)

		If IsEmpty(ReportID) Then
			Dim oUserParts As New List(Of clUserInteraction.clPart)
			Dim sTitle As String = "Berichtsfavorit anlegen?"

			' The first level lists main groups from a lookup. Its selection feeds the next part
			' through FilterPart.
			Dim oMainGroup As New clUserInteraction.clPart("mainGroup") With {
				.Title = sTitle,
				.Message = _T("Hauptgruppe auswählen", Nothing),
				.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption,
				.List = "lookup,BerichtHauptgruppe"
			}
			oUserParts.Add(oMainGroup)
			' The report group list is pre-filtered by comparing field 97801 with the main group
			' chosen above.
			Dim oReportGroup As New clUserInteraction.clPart("reportGroup") With {
				.Title = sTitle,
				.Message = _T("Berichtsgruppe auswählen", Nothing),
				.PartType = clUserInteraction.clPart.enInteractionPartType.PreFilterListOption,
				.List = "list,97000,97000,97800,97801|filter,97800,0",
				.FilterPart = oMainGroup,
				.FilterFieldID = "97801"
			}
			oUserParts.Add(oReportGroup)
			' The report list is filtered the same way on field 90697 by the selected report
			' group, and its Result becomes ReportID.
			Dim oBericht As New clUserInteraction.clPart("report") With {
					.Title = sTitle,
					.Message = _T("Bericht auswählen", Nothing),
					.PartType = clUserInteraction.clPart.enInteractionPartType.PreFilterListOption,
					.List = "list,90000,90001,90697",
					.FilterPart = oReportGroup,
					.FilterFieldID = "90697"
			}
			oUserParts.Add(oBericht)
			Dim oUserInteraction As New clUserInteraction With {
				.Parts = oUserParts,
				.Style = New clUserInteraction.clStyle With {
					.Icon = "info"
				}
			}

			Dim oResult = Await Progress.ShowUserActionAsync(oUserInteraction)

			' A result of 2 ends the task without saving. Any other result takes the report part's
			' Result, which can still be empty, and then the Else branch further down returns
			' False.
			If oResult = 2 Then
				Return False

			Else
				ReportID = oBericht.Result
			End If
		End If


		If IsNotEmpty(ReportID) Then
			Progress.Increment(1, Nothing)

			' The "-" entry means no level restriction. Every other key is a level code that is
			' later written to TargetZusatzID.
			Dim oOptions As New List(Of KeyValuePair(Of String, String))({New KeyValuePair(Of String, String)("-", _T("Immer in Favoriten anzeigen", Nothing)),
																		  New KeyValuePair(Of String, String)("10", _T("Nur auf Kundenebene", Nothing)),
																		  New KeyValuePair(Of String, String)("20", _T("Nur auf Vertragsebene", Nothing)),
																		  New KeyValuePair(Of String, String)("80", _T("Nur auf Beteiligungsebene", Nothing)),
																		  New KeyValuePair(Of String, String)("50", _T("Nur auf Vermittlerebene", Nothing)),
																		  New KeyValuePair(Of String, String)("21", _T("Nur auf Produktebene", Nothing)),
																		  New KeyValuePair(Of String, String)("7C", _T("Nur auf Veranstaltungsebene", Nothing))})

			' A count query over field 13000 of ID.Table decides whether to offer the
			' interested-party level. The option appears only when that count is above zero.
			Dim oIDCount = New clSQLQueryNew(ID.Table, enSqlFlags.None)
			oIDCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("13000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
			If DataBlock.GetDataEngine().GetIntFromQuery(oIDCount, False, Nothing) > 0 Then
				oOptions.Add(New KeyValuePair(Of String, String)("13", _T("Nur auf Interessentenebene", Nothing)))
			End If

			Dim oChoice As New clUserInteraction.clPart("favouritetarget") With {
						.Title = _T("Anzeigeebene", Nothing),
						.Message = _T("Soll der Bericht immer als Favorit oder nur bei bestimmten Datensätzen als Favorit angezeigt werden?", Nothing),
						.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
						.Options = oOptions
			}

			Dim oResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {
				.Parts = {oChoice},
				.Style = New clUserInteraction.clStyle With {
					.Icon = "info"
				}
			})

			If oResult = 2 Then
				Return False
			End If

			'Zuordnung anlegen
			Dim oLink As New clLink(DataBlock)

			oLink.TargetIdentifier = New clRowIdentifier(oUser.LogonUserID, xtbl.US.Table)
			oLink.ConcernIdentifier = New clRowIdentifier(ReportID, xtbl.RE.Table)
			' An empty or "-" choice leaves TargetZusatzID unset, which matches the label "Immer
			' in Favoriten anzeigen". For example, choosing "20" stores "20".
			If IsNotEmpty(oChoice.Result) AndAlso oChoice.Result <> "-" Then
				oLink.TargetZusatzID = oChoice.Result
			End If
			oLink.Typ = 4

			oLink.Save()

		Else
			Return False
		End If

		Progress.Increment(1, Nothing)

		Return True
	End Function
End Class
