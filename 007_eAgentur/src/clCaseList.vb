''' <summary>
''' Keeps a named, bindable list of clCase objects and finds an open case that a pending save can be
''' linked to. The New overload with parameters loads cases from a query filtered by type and
''' status. GetOpenCase tries, in order, the save session's target case, then cases already in the
''' list, then, only when forced, a dialog loop. That loop offers case dialogs that are open on
''' screen, a search, or a new case. Cases picked from open dialogs or the button list are added to
''' this list, so later calls find them through the Items scan without asking again.
''' </summary>
Public Class clCaseList
    Inherits clBindingListView(Of clCase)

    Public Name As String

    ''' <summary>
    ''' Caption for the list, e.g. Name "Offen" with 3 items gives "Offen (3)"; the 0 format prints
    ''' Count as a whole number.
    ''' </summary>
    Public ReadOnly Property ListName() As String
        Get
            Return String.Format("{0} ({1:0})", Name, Count)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when nothing matches and bForce is False, or when the user cancels with the
    ''' 1000 button.
    ''' </summary>
    Friend Function GetOpenCase(ByVal oDataBlock As clDataBlock, ByVal oParent As Form, ByVal oSaveSession As clDataBlock.clSaveSession, bForce As Boolean) As clCase
        Dim riOwner As clRowIdentifier = oSaveSession.RootObject

        ' An explicit target case wins whenever its reloaded row is not yet at enCompleted, even
        ' if its target differs from the root object.
        If Not oSaveSession.TargetCase Is Nothing Then
            Dim oTestCase As New clCase(oDataBlock, oDataBlock.QueryRow(oSaveSession.TargetCase.Identifier, False))

            If oTestCase.Status < clCase.enCaseStatus.enCompleted Then Return oTestCase
        End If

        ' For cases already held here, the test is stricter: status must be below
        ' enVerificationNeeded and the target must equal the session's root object.
        For Each oCase As clCase In Items
            If oCase.Status < clCase.enCaseStatus.enVerificationNeeded Then
                If oCase.Target = riOwner Then Return oCase
            End If
        Next

        ' we create or use a new case
        If bForce Then
            ' The list is emptied before the dialog loop, so only a case chosen below ends up in
            ' it.
            Clear()
            Dim sAnswer As String = ""
            ' sAnswer is never assigned, so the loop shows the dialog again after each failed or
            ' declined choice and ends only on a Return or on the 1000 button.
            While String.IsNullOrEmpty(sAnswer)
                Dim oButtonDefinitions As New List(Of _TextWithValue)

                oButtonDefinitions.Add(_Option("bestehende Vorgänge durchsuchen", 2000))
                If RightsManager.CheckRight("fnCreateCase", "") Then
                    oButtonDefinitions.Add(_Option("neuen Vorgang anlegen", 3000))
                End If
                oButtonDefinitions.Add(_Option("Abbruch", 1000))

                ' Maps each generated button caption to the row of its open dialog, so the Case
                ' Else branch can reload that case.
                Dim cases As New Dictionary(Of String, clRowIdentifier)
                Dim row = 5000

                ' Each open form dialog of kind "Case_Allgemein" is a candidate case; an exception
                ' from one form is swallowed so the scan moves on to the next form.
                For Each f As frmCustomFormDialog In FindForms(Of frmCustomFormDialog)(True, True)
                    Try
                        If f.CustomForm = "Case_Allgemein" Then
                            Dim strSubject = "#" & f.FillBase().Key & " " & MakeText(f.GetFieldData("txtSubject")) & " " & MakeText(f.GetFieldData("btnShowObject"))
                            cases(strSubject) = f.FillBase()

                            Dim oCase As New clCase(oDataBlock, oDataBlock.QueryRow(f.FillBase(), False))
                            If oCase.Status < clCase.enCaseStatus.enVerificationNeeded Then
                                ' A matching open dialog is taken at once. If its form has unsaved
                                ' edits, the user must first confirm with 1000; a declined case
                                ' falls through to become a button.
                                If (Not oCase.Target Is Nothing) AndAlso IsValidIdentifier(oCase.Target) AndAlso oCase.Target.Equals(riOwner) Then
                                    Dim bReturnResult = True

                                    If f.moCF.IsDirty Then
                                        If ShowInfo(oParent, _T("", Nothing), _TF("Soll die Änderung zum aktuell offenen Vorgang {0} verknüpft werden ?", strSubject), Nothing, Nothing, {_T("", Nothing) + "|1000", _T("", Nothing) + "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 1000 Then bReturnResult = False
                                    End If
                                    If bReturnResult Then
                                        Add(oCase)
                                        Return oCase
                                    End If
                                ElseIf ShowInfo(oParent, _T("", Nothing), _TF("Soll die Änderung zum aktuell offenen Vorgang {0} verknüpft werden ?", strSubject), _T("", Nothing), Nothing, {_T("", Nothing) + "|1000", _T("", Nothing) + "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
                                    Add(oCase)
                                    Return oCase
                                End If

                                ' Button values start at 5000 and rise by 1000 per dialog case,
                                ' giving values that Case Else maps back to a list index.
                                oButtonDefinitions.Insert(IncAfter(0, 1), _Option(strSubject, row))
                                row += 1000
                            End If
                        End If
                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                    End Try
                Next

                ' Every button is sent as its task dialog option string; the chosen value drives
                ' the Select Case below.
                Dim iAnswer As Integer = ShowInfo(oParent, _T("", Nothing), _TF("Die Änderung am Datensatz {0} {1} benötigt eine Dokumentation oder eine Freigabe in einem aktiven Vorgang.", riOwner.Table.FriendlyName, riOwner.Key), _T("", Nothing), Nothing, (From oValue In oButtonDefinitions Select oValue.ToTaskDialogOptionString).ToArray, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                Select Case iAnswer
                    Case 1000
                        Exit While
                    Case 2000
                        Dim asTableID As New List(Of String)
                        asTableID.Add(riOwner.TableID)
                        asTableID.Add("7R")
                        asTableID.AddRange(TableMap.CaseTables)
                        asTableID.Add("7R")

                        ' One where clause per entry in asTableID. The first filters the owner
                        ' table by key and owner, and the second filters cases by owner key, owner
                        ' and table while excluding both closed statuses. The case tables get no
                        ' filter, and the last "7R" is filtered only by status.
                        Dim meWhere As New List(Of String)(asTableID.Count)
                        meWhere.Insert(0, clDataEngine.ParseWhereClause(oDataBlock, (riOwner.Table.KeyField.FieldID + "," + riOwner.Key + "+" + riOwner.Table.OwnerField.FieldID + "," + riOwner.Owner), Nothing, Nothing))
                        meWhere.Insert(1, clDataEngine.ParseWhereClause(oDataBlock, ("7R808," + riOwner.Key + "+7R809," + riOwner.Owner + "+7R807," + riOwner.TableID + "+7R801,!" & clCase.enCaseStatus.enVerificationNeeded & "+7R801,!" & clCase.enCaseStatus.enCompleted), Nothing, Nothing))
                        For i As Integer = 2 To asTableID.Count - 1
                            meWhere.Insert(i, "")
                        Next
                        meWhere.Insert(asTableID.Count - 1, clDataEngine.ParseWhereClause(oDataBlock, ("7R801,!" & clCase.enCaseStatus.enVerificationNeeded & "+7R801,!" & clCase.enCaseStatus.enCompleted), Nothing, Nothing))

                        Dim masTexts As New List(Of String)
                        masTexts.Add(_TF("{0} (aktueller Datensatz)", _T(riOwner.Table.FriendlyName, Nothing)))
                        masTexts.Add(_TF("{0} (zum aktuellen Datensatz)", _T(xtbl.CA.Table.FriendlyName, Nothing)))
                        ' The search also allows adding a new entry; a Nothing result just
                        ' redisplays the loop's dialog.
                        Dim riTarget As clRowIdentifier = frmSearch.SearchItemWithAddNew(oParent, oDataBlock, asTableID.ToArray, _T("", Nothing), True, meWhere.ToArray, masTexts.ToArray, False, False)

                        If Not riTarget Is Nothing Then
                            ' A "7R" hit becomes a clCase from its key; any other hit counts as a
                            ' record, and an open case for it is looked for next.
                            If riTarget.TableID = "7R" Then
                                Return New clCase(oDataBlock, riTarget.Key)
                            Else
                                ' Counts cases whose key, table and owner fields equal the hit and
                                ' whose status is below enVerificationNeeded.
                                Dim iCount As Integer = MakeInt(oDataBlock.GetDom("7R000", enDOMFunction.DOMCount, New String()() {New String() {"7R808", riTarget.Key}, New String() {"7R807", riTarget.TableID}, New String() {"7R809", riTarget.Owner}, New String() {"7R801", MakeText(MakeInt(clCase.enCaseStatus.enVerificationNeeded)), MakeText(MakeInt(enClause_Operator.Clause_LessThan))}}))

                                If iCount > 0 Then
                                    ' The case is looked up for riOwner, not for the searched hit
                                    ' riTarget.
                                    Dim oFoundCase As clCase = GetOpenCaseForIdentifier(oDataBlock, riOwner)

                                    If Not oFoundCase Is Nothing Then
                                        Return oFoundCase
                                    End If
                                Else
                                    ShowInfo(oParent, _T("", Nothing), _T("", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                                End If
                            End If
                        End If
                    Case 3000
                        Dim oNewCase As New clCase(oDataBlock)

                        oNewCase.Target = riOwner
                        ' The new case is returned only if its edit dialog ends with OK; otherwise
                        ' the loop asks again.
                        If oNewCase.ShowEditDialog(oParent, True, Nothing, Nothing) = DialogResult.OK Then
                            Return oNewCase
                        End If
                    Case Else
                        ' Turns the button value back into an index: 5000 \ 1000 - 5 = 0 and 6000
                        ' \ 1000 - 5 = 1; the entry found there is used as the key into cases.
                        Dim strAnswer As _TextWithValue = oButtonDefinitions(iAnswer \ 1000 - 5)
                        Dim nCase As New clCase(oDataBlock, oDataBlock.QueryRow(cases(strAnswer).Clone, False))

                        ' A case that has reached verification or completion since its button was
                        ' built is refused with a message, and the loop repeats.
                        If nCase.Status = clCase.enCaseStatus.enVerificationNeeded Then
                            ShowInfo(oParent, _T("", Nothing), _T("", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                        ElseIf nCase.Status = clCase.enCaseStatus.enCompleted Then
                            ShowInfo(oParent, _T("", Nothing), _T("", Nothing), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                        Else
                            Add(nCase)
                            Return nCase
                        End If
                End Select
            End While
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lets the user choose among open cases of riTarget in a combo box; returns Nothing on cancel,
    ''' on no selection, or on a selection outside table "7R".
    ''' </summary>
    Private Function GetOpenCaseForIdentifier(ByVal oDataBlock As clDataBlock, ByVal riTarget As clRowIdentifier) As clCase
        Dim oCBB As New frmComboBoxBoxWithDetail(oDataBlock, "Case_Ask")
        ' The filter mirrors the DOMCount query in GetOpenCase, so the combo lists the same open
        ' cases that were counted there.
        Dim strList As String = "list,7R000,7R800|filter,7R808," + riTarget.Key + "&7R809," + riTarget.Owner + "&7R807," + riTarget.TableID + "&7R801,<" + MakeInt(clCase.enCaseStatus.enVerificationNeeded).ToString

        If oCBB.Ask(_T("", Nothing), _T("", Nothing), strList, Nothing, Nothing, frmComboBoxBox.enComboBoxData.enIsTag, Nothing, frmComboBoxBox.enStyle.enCombo, False, "", Nothing) Then
            If Not oCBB.SelectedIdentifier Is Nothing Then
                If oCBB.SelectedIdentifier.TableID = "7R" Then
                    Return New clCase(oDataBlock, oDataBlock.QueryRow(oCBB.SelectedIdentifier, False))
                End If
            End If
        End If

        Return Nothing
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' With nStatus set, only that exact status is loaded and bShowOldCases is ignored. Without it,
    ''' bShowOldCases = False limits the list to statuses up to enAssigned.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strType As String, ByVal bShowOldCases As Boolean, ByVal nStatus As clCase.enCaseStatus?)
        Dim oQuery As New clSQLQueryNew(xtbl.CA.Table, enSqlFlags.None)

        ' An empty strType adds no type filter, so cases of every type load.
        If IsNotEmpty(strType) Then oQuery.Where.AddSimplePart("7R67S", strType)
        If nStatus.HasValue Then
            oQuery.Where.AddSimplePart("7R801", nStatus.Value)
        Else
            If Not bShowOldCases Then oQuery.Where.AddSimplePart("7R801", clCase.enCaseStatus.enAssigned, enClause_Operator.Clause_EqualorLess)
        End If

        ' Each result row is wrapped in a clCase with the same data block before the list is
        ' filled.
        LoadWithArray(oQuery.GetRows(Of clCase)(oDataBlock, Function(db, rd) New clCase(db, rd)))
    End Sub
End Class
