Imports eAgentur.mdReport
Imports mimevel.common.Exceptions

''' <summary>
''' Runs one process action or one admin action over many follow-up items, each locked and run
''' in its own transaction.
''' </summary>
Public Class clProcessMassAction
	Public Enum enAdminAction
		enDelete
		enReAssign
		enSetAlarmDate
		enSetState
		enReCheck
	End Enum

#Region "Massenaktionen durchführen"
	''' <summary>
	''' Führt eine Prozessaktion für mehrere Zieldatensätze aus und
	''' zeigt dabei den Fortschritt an
	''' </summary>
	''' <param name="DataBlock">BlockID, für die die Aktion ausgeführt wird</param>
	''' <param name="oProgress">Die Fortschrittsfunktion, die aufgerufen werden soll</param>
	''' <param name="riAction">Eine Tableidentifier</param>
	''' <param name="arrWVRIs">Die Tableidentifier der Wiedervorlageeinträge</param>
	''' <param name="strPrinter">Name des zu verwendenden Druckers oder NULL, wenn der Standarddrucker verwendet werden soll</param>
	''' <param name="bArchive">FALSE, um Archivierung abzuschalten</param>
	''' <param name="bOpenFiles">FALSE, um Öffnen der exportierten Reportdateien zu unterdrücken</param>
	''' <param name="strExportDir">Ausgabe in Dateien im angegebenen Verzeichnis</param>
	''' <param name="nAdminAction">Wenn angegeben, wird diese administrative Prozess-Aktion ausgeführt</param>
	''' <param name="strNewRecipient">Neuer Bearbeiter der administrativen Prozessaktion Wiedervorlage</param>
	''' <param name="dNewAlarmdate">Neues Alarmdatum für administrative Prozessaktion Alarmdatum aktivieren</param>
	Public Shared Sub StartProcessTransition(DataBlock As clDataBlock, oProgress As clProgressCallback,
											 riAction As clRowIdentifier, arrWVRIs As clRowIdentifier(),
											 Optional strPrinter As String = Nothing,
											 Optional bArchive As Boolean = False,
											 Optional bOpenFiles As Boolean = False,
											 Optional strExportDir As String = Nothing,
											 Optional nAdminAction As enAdminAction? = Nothing, Optional strNewRecipient As String = Nothing,
											 Optional dNewAlarmdate As Date = Nothing,
											 Optional newStateKey As String = Nothing, Optional strNewStateAssignedUser As String = Nothing)
		'// Für Reports, die durch Prozesse gedruckt werden, gibt es immer nur einen Druckauftrag, wo alle Reporte drin sind
		'// Deshalb merken wir uns hier die WV-IDs von den Reports, die gedruckt werden sollen
		Dim listWVs As List(Of String) = Nothing
		' One parameter cache serves every report printed in this run, including the final
		' combined print job.
		Dim prcr As ReportParameterCache = New ReportParameterCache

		' The maximum is the item count; every item increments once, whether it was processed,
		' locked or out of date.
		oProgress.ProgressMax = arrWVRIs.Length

		'// Cache löschen
		mdGlobals.ScriptManager.ClearCache("62")

		For Each wvRI In arrWVRIs
			' Cancelling stops before the next item; items already finished stay done.
			If oProgress.UserTerminated Then Exit For

			Dim LockAction As clSessionInfo.clLockAction = mdGlobals.SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enWiedervorlage, xtbl.WV.Table.DefaultOwner(), wvRI.Key)
			' If the lock fails, the item is reported as locked and no transaction is started.
			If LockAction.LockAction(8) Then
				Try
					DataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
					Dim [step] = clProcessState.GetStep(DataBlock, wvRI.Key)
					'// UniqueID auf das Ziel setzen
					DataBlock.SetUniqueID([step].State.Target)
					'// Ist das Ziel der Prozessschritte ein Vertrag, dann Daten von Kunden berücksichtigen
					If [step].State.Target.TableID = "20" Then
						' For a contract target, the customer's identifier replaces the
						' contract's, so the step runs with the customer's data.
						DataBlock.SetUniqueID(New clContract(DataBlock, DataBlock.GetRow([step].State.Target, False, False)).GetCustomer().Identifier)
					End If
					' A non-Nothing result means the step is no longer current, so it is only
					' reported and not run.
					If [step].CheckAction(True, Nothing) Is Nothing Then
						If nAdminAction.HasValue Then
							DoAdminAction(DataBlock, [step], nAdminAction.Value, strNewRecipient, dNewAlarmdate, newStateKey, strNewStateAssignedUser)
							oProgress.FireItemFinished(wvRI, _T("Prozessaktion wurde durchgeführt", Nothing), Nothing, Nothing)
						Else
							' Wenn bei der Massenaktion noch Dialoge aufpoppen, kann es sein, dass der Nutzer in der Zwischenzeit die Transition manuell ausgeführt hat.
							' Hier wird die Transition so in etwa ausgeführt, wie wenn der Nutzer per Doppelklick den Prozessschritt ausführt
							Dim transit = [step].InitTransition(riAction.Key)
							If transit.Action.CheckExternalConditions([step].State) Then
								Dim boolRes As Boolean = True
								Select Case transit.Action.ActionType
									Case clProcessAction.enActionType.report
										'// Bericht-Action
										boolRes = transit.Action.ExecuteActionPrint([step].State, strPrinter, bArchive, bOpenFiles, strExportDir,
																					False, prcr)
										' The list is created only when a report action runs,
										' so the combined print job below happens only if at
										' least one report ran.
										listWVs = If(listWVs, New List(Of String))
										listWVs.Add([step].State.ID)
								End Select
								If boolRes Then
									transit.ExecuteAction()
									transit.FinalizeTransition()
									Dim strResult As String = If(mdTools.IsNotEmpty([step].State.Message), [step].State.Message,
																 If(transit.Action.ActionType = clProcessAction.enActionType.report, _T("Bericht wurde durch Prozess gedruckt", Nothing), _T("Prozessaktion wurde durchgeführt", Nothing)))
									oProgress.FireItemFinished(wvRI, strResult, Nothing, Nothing)
								End If
							Else
								Dim strResult As String = If(mdTools.IsNotEmpty([step].State.Message), [step].State.Message,
																 If(transit.Action.ActionType = clProcessAction.enActionType.report, _T("Bericht wurde durch Prozess nicht gedruckt", Nothing), _T("Prozessaktion wurde nicht durchgeführt", Nothing)))
								oProgress.FireItemFinished(wvRI, Nothing, New MimevelException(strResult), Nothing)
								' Marks the whole run as failed but carries on with the next
								' item.
								oProgress.Success = False
							End If
						End If
					Else
						oProgress.FireItemFinished(wvRI, _T("Prozess ist nicht mehr aktuell", Nothing), Nothing, Nothing)
					End If
				Catch ex As Exception
					oProgress.FireItemFinished(wvRI, Nothing, ex, Nothing)
					DataBlock.ExecLayer.RollbackTrans()
					LockAction.ReleaseAction()
					' Rethrowing ends the whole run, so the remaining items are not processed.
					Throw
				Finally
					DataBlock.ExecLayer.CommitTrans()
				End Try
			Else
				oProgress.FireItemFinished(wvRI, _T("Prozess ist gesperrt", Nothing), Nothing, Nothing)
			End If
			LockAction.ReleaseAction()
			oProgress.Increment(1, Nothing)
		Next

		'// Fertig mit dem Drucken, jetzt Ergebnisreport drucken
		If listWVs IsNot Nothing Then
			' All collected items are printed as one job through CurrentToDos, without
			' archiving and with the exported files opened.
			Dim PA = New clProcessAction(DataBlock, riAction)
			mdGlobals.CurrentToDos = listWVs.ToArray
			PA.ExecuteActionPrint(Nothing, strPrinter, False, True, strExportDir, False, prcr)
		End If
	End Sub

	''' <summary>
	''' Massenhafte Ausführung einer administrativen Prozessaktion
	''' </summary>
	''' <param name="DataBlock">Kompletter DataBlock</param>
	''' <param name="oStep">Prozessschritt-Objekt</param>
	''' <param name="nAction">Auszuführende Aktion</param>
	''' <param name="strNewRecipient">Nur bei Aktion=WV-Neu anfügen, sonst unbenutzt</param>
	Private Shared Sub DoAdminAction(DataBlock As clDataBlock, oStep As clProcessStep, nAction As enAdminAction, strNewRecipient As String, dNewAlarmdate As Date,
											 newStateKey As String, strNewStateAssignedUser As String)
		' Only the state of the given step is changed; a process transition is not run.
		Select Case nAction
			Case enAdminAction.enDelete
				'// Prozess löschen
				'// Den Vorgangsprozess nicht beenden
				If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) AndAlso
					oStep.ProcessID = Settings.DBProps.CaseManagementProcessID.Value Then
					' With the case management licence, the case management process cannot be
					' closed by a mass action.
					Throw New MimevelException(_T("Der Vorgangsprozess darf nicht beendet werden.", Nothing))
				Else
					Dim odState = oStep.State
					odState.Done("")
					odState.Save()
				End If
			Case enAdminAction.enReAssign
				'// Prozess neu zuordnen
				Dim wvState = oStep.State
				wvState.Recipient = strNewRecipient
				wvState.Save()
			Case enAdminAction.enSetAlarmDate
				'// Alarmdatum setzen
				Dim wvState = oStep.State
				wvState.AlarmDate = dNewAlarmdate
				wvState.Save()
			Case enAdminAction.enSetState
				'// Prozess auf angg. Zustand setzen
				If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) AndAlso
					oStep.ProcessID = Settings.DBProps.CaseManagementProcessID.Value Then
					' Same rule as for closing: with the licence, the case management process
					' keeps its state.
					Throw New MimevelException(_T("Der Zustand vom Vorgangsprozess darf nicht geändert werden.", Nothing))
				Else
					Dim wvState = oStep.State
					Dim dstStep As clProcessStep = New clProcessStep(DataBlock, newStateKey)
					If dstStep.Row.Status <> clRowData.enRowStatus.enReady Then
						Throw New MimevelException("Der angegebene Zustand (" + newStateKey + ") konnte nicht geladen werden")
					Else
						' The new state is a copy of the old one, moved to the target step
						' with that step's default priority.
						dstStep.State = oStep.State.Clone
						dstStep.State.StepID = dstStep.ID
						dstStep.State.Priority = dstStep.DefaultPriority
						If IsNotEmpty(strNewStateAssignedUser) Then
							dstStep.State.Recipient = strNewStateAssignedUser
						Else
							' With no user given, the recipient becomes the old step's user
							' name.
							dstStep.State.Recipient = oStep.UserName
						End If
						' The old state is closed before the new state is saved and checked,
						' all within the caller's transaction.
						oStep.State.Done(Nothing)
						oStep.State.Save()
						If dstStep IsNot Nothing Then
							dstStep.State.Save()
							dstStep.CheckAction(True, Nothing)
						End If
					End If
				End If
			Case enAdminAction.enReCheck
				' Checks the step again without changing its state here.
				oStep.CheckAction(True, Nothing)
		End Select
	End Sub
#End Region
End Class
