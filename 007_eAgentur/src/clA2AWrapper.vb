''' <summary>
''' Wraps an IA2AController so that the rest of the program can drive it: it opens records, runs
''' mass merges, picks templates and edits them. The constructor creates and initialises the
''' controller, and every later call goes through the a2a field. Calls to the controller are
''' messages of key/value pairs. Each pair is a two-element Object array, built by
''' GetA2AKeyValuePair and read back by GetValueFromA2AKeyValuePairs. Template editing spans
''' EditReport, the menu callback a2a_tmpl_MenuID and CloseWordEditorPanel, which share the panel,
''' the flag and the template fields. Dispose raises Disposing and then releases the controller, and
''' RunMassMerge ends with Dispose.
''' </summary>
Public Class clA2AWrapper
    Implements IDisposable

    Private a2a As IA2AController
    Public Event Disposing(sender As Object, e As EventArgs)
    Public Event TemplateModified(sender As Object, e As clA2AReport.clA2ATemplateDeclaration)
    Public Sub New(UID As String, dataEngine As clDataEngine, Optional parentForm As clFormWrapper = Nothing)
        MyBase.New()
        Try
            a2a = New cyrilin_Contr_Adapter
            Dim iFormHWND = 0
            ' The main form is looked up only when no parent is given and the program is not
            ' console-only.
            If Not ConsoleOnly AndAlso parentForm Is Nothing Then
                parentForm = GetMainForm()
            End If
            ' The window handle is read only when no invoke is required, so from another thread
            ' the controller gets 0 and no owner window.
            If Not parentForm Is Nothing AndAlso Not parentForm.InvokeRequired Then
                iFormHWND = parentForm.Handle.ToInt32
            End If
            a2a.Init("XP", UID, dataEngine.DBInfo.Server, dataEngine.DBInfo.Database, iFormHWND)
        Catch ex As Exception
            ' Errors are shown rather than rethrown, so the object still gets built and a2a may
            ' hold a controller that was never initialised.
            ShowError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' This is the panel that hosts the editor. It is set on the first EditReport that gets a panel
    ''' and stays until CloseWordEditorPanel clears it.
    ''' </summary>
    Private moWordEditPanel As Panel = Nothing
    ''' <summary>
    ''' This flag keeps the menu callback from being attached twice. A second handler would run
    ''' Sync_Edit_Tmpl_Do twice for one pick.
    ''' </summary>
    Private mbMenuIdHandlerAdded As Boolean = False
    Private moA2AWrapper As clA2AWrapper = Nothing
    ''' <summary>
    ''' The key goes at index 0 and the value at index 1. GetValueFromA2AKeyValuePairs and
    ''' GetKeyValuePairFromA2A read this layout.
    ''' </summary>
    Public Shared Function GetA2AKeyValuePair(key As String, value As Object) As Object()
        Return New Object() {key, value}
    End Function

    Public Sub OpenWithContext(oRI As clRowIdentifier, caller As String)
        Dim l_ids As New List(Of Object)
        ' One row is still wrapped in a list, so the controller gets the same Object array of
        ' String arrays as from the array overload.
        l_ids.Add(New String() {oRI.Key, oRI.Owner, oRI.TableID})

        Dim ids = l_ids.ToArray
        ' The key text gives the tuple order id, owner, tblid, which matches Key, Owner, TableID
        ' above.
        a2a.Process(New Object() {GetA2AKeyValuePair("caller", caller), GetA2AKeyValuePair("cmd", "OpenWithContext"), GetA2AKeyValuePair("v_ids { id, owner, tblid}", ids)})
    End Sub
    Public Sub OpenWithContext(arrRI() As clRowIdentifier, caller As String)

        ' CObj makes each String array an Object element, so the result is Object() in the same
        ' shape as the single-row overload.
        Dim ids = arrRI.Select(Function(ri) CObj(New String() {ri.Key, ri.Owner, ri.TableID})).ToList.ToArray

        a2a.Process(New Object() {GetA2AKeyValuePair("caller", caller), GetA2AKeyValuePair("cmd", "OpenWithContext"), GetA2AKeyValuePair("v_ids { id, owner, tblid}", ids)})
    End Sub

    ''' <param name="parameters">zusätzliche Parameter wie Ausgabesprache</param>
    ''' <param name="lstRIds">Liste der RI auf die angewendet werden soll</param>
    Public Function RunMassMerge(oA2ATemplate As clA2AReport.clA2ATemplateDeclaration, parameters As List(Of Object), oProgress As clProgressCallback, lstRIds As List(Of clRowIdentifier)) As Object()

        Dim result As Object() = Nothing
        Dim lastProgress = 0
        ' The handler is called for each controller notification. It updates oProgress and can ask
        ' the controller to cancel.
        Dim handler = Sub(key As String, notify_params As Object)
                          Dim processed = Nothing
                          If TypeOf notify_params Is String Then
                              processed = DirectCast(notify_params, String)
                          Else
                              If notify_params IsNot Nothing AndAlso notify_params.GetType.IsArray Then
                                  processed = GetValueFromA2AKeyValuePairs(notify_params, "progress")
                              End If
                          End If


                          If processed IsNot Nothing Then
                              If MakeText(processed) = "running" Then

                              End If
                          ElseIf processed Is Nothing AndAlso notify_params IsNot Nothing AndAlso TypeOf notify_params Is Object() Then
                              Dim o() As Object = notify_params
                              If MakeText(o(0)) = "running" AndAlso oProgress IsNot Nothing Then
                                  Dim new_progress As Integer = o(2)
                                  oProgress.ProgressMax = o(1)
                                  ' Only the difference is added. For example, with lastProgress 3
                                  ' and notification {"running", 10, 5}, the maximum becomes 10,
                                  ' the progress goes up by 2, and the items at index 3 and 4 fire
                                  ' if they are recipients.
                                  oProgress.IncrementQuick(new_progress - lastProgress)
                                  If oProgress IsNot Nothing AndAlso lstRIds IsNot Nothing Then
                                      While lastProgress < new_progress AndAlso lastProgress < lstRIds.Count
                                          Dim oCB As clPossibleObjectsList.clRecipient = TryCast(lstRIds.Item(lastProgress), clPossibleObjectsList.clRecipient)
                                          If oCB IsNot Nothing Then
                                              oProgress.FireItemStarted(oCB, _T("Erzeugung in A2A abgeschlossen"))
                                          End If
                                          lastProgress += 1
                                      End While
                                  End If
                                  lastProgress = new_progress
                              End If
                          End If
                          ' Cancellation is checked only when a notification arrives, so a user
                          ' abort takes effect at the controller's next notification.
                          If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                              Me.a2a.Sync_Cancel()
                          End If
                      End Sub
        Try
            AddHandler a2a.Nfy, handler
            ' The indeterminate progress form is hidden because oProgress now reports determinate
            ' progress.
            frmIndeterminatedProgress.Hide(Nothing)
            ' If the controller reports failure, the result is Nothing rather than an empty array.
            If a2a.Sync_Merge_Call(oA2ATemplate.Name, oA2ATemplate.CtrlParams, parameters.ToArray) Then
                result = CType(a2a.Sync_Merge_Result, Object())
            Else
                result = Nothing
            End If
        Catch ex As System.Exception
            RemoveHandler a2a.Nfy, handler
        Finally
            a2a.Sync_Release()
            ' Dispose runs after every run and sets a2a to Nothing, so each mass merge needs a new
            ' wrapper.
            Me.Dispose()
        End Try
        Return result
    End Function
    Public Shared Function ConvertA2AObjectToArray(obj() As Object) As IEnumerable(Of Object)
        Return obj
    End Function
    ''' <summary>
    ''' This casts the value to Object(). Nothing passes through, and any other non-array value
    ''' throws InvalidCastException.
    ''' </summary>
    Public Shared Function ConvertA2AObjectToArray(obj As Object) As IEnumerable(Of Object)
        Return CType(obj, Object())
    End Function
    ''' <summary>
    ''' Scans the items in order and skips any that are not arrays; the first pair whose key matches
    ''' wins. A missing key gives Nothing, and a pair whose first element is not a String throws.
    ''' </summary>
    Public Shared Function GetValueFromA2AKeyValuePairs(parameters As Object, key As String) As Object
        Dim result As Object = Nothing
        For Each item In CType(parameters, Object())
            If TypeOf item Is Object() Then
                Dim ar = CType(item, Object())

                If DirectCast(ar(0), String) = key Then
                    result = ar(1)
                    Exit For
                End If
            End If
        Next
        Return result
    End Function

    Public Function SelectTemplate(Optional Art As String = "") As clA2AReport.clA2ATemplateDeclaration
        Dim sName, sCtrlParams As String
        sName = ""
        sCtrlParams = Nothing
        ' sName and sCtrlParams are passed to the query, and a declaration is built from them only
        ' when the query returns True.
        If a2a.Sync_Query_Tmpl(Art, sName, sCtrlParams) Then
            Return New clA2AReport.clA2ATemplateDeclaration() With {.Name = sName, .CtrlParams = sCtrlParams}
        Else
            Return Nothing
        End If
    End Function
    ''' <remarks>Aufruf des Word-Editors : EdPan_Init, EdPan_SizeChanged und EdPan_Close()</remarks>
    Public Sub EditReport(button As Control, wordEditPanel As Panel, template As clA2AReport.clA2ATemplateDeclaration, tmpTableName As String)
        Dim parameters As New List(Of Object)
        If Not String.IsNullOrEmpty(tmpTableName) Then
            ' For example, tmpTableName "X1" becomes the pair ("src_data", "sqltbl:##X1"). When no
            ' name is given, no source pair is sent.
            parameters.Add(GetA2AKeyValuePair("src_data", "sqltbl:##" & tmpTableName))
        End If
        ' The template is stored because the menu callback, which runs later, needs its
        ' CtrlParams.
        Me.moEditReportTemplate = template
        a2a.Sync_Edit_Tmpl_Init(template.Name, parameters.ToArray)
        ' The panel is attached only once. Later calls reuse the panel already hosted until
        ' CloseWordEditorPanel releases it.
        If Not wordEditPanel Is Nothing AndAlso moWordEditPanel Is Nothing Then
            moWordEditPanel = wordEditPanel
            a2a.EdPan_Init(wordEditPanel.Handle.ToInt32)
            AddHandler wordEditPanel.SizeChanged, AddressOf wordEditPanel_SizeChanged
        End If
        Try
            If Not mbMenuIdHandlerAdded Then AddHandler a2a.Nfy_Edit_Tmpl_MnuID, AddressOf a2a_tmpl_MenuID : mbMenuIdHandlerAdded = True
            Dim screen_pos = Cursor.Position
            ' The menu opens at the cursor's screen position. The item picked comes back through
            ' Nfy_Edit_Tmpl_MnuID to a2a_tmpl_MenuID.
            a2a.Sync_Edit_Tmpl_Menu(0, Cursor.Position.X, Cursor.Position.Y)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private moEditReportTemplate As clA2AReport.clA2ATemplateDeclaration

    Public Sub wordEditPanel_SizeChanged(sender As Object, e As EventArgs)
        a2a.EdPan_SizeChanged()
    End Sub
    Public Sub a2a_tmpl_MenuID(mnuID As Integer)
        Try
            ' TemplateModified is raised only when the controller reports that the menu action
            ' succeeded.
            If a2a.Sync_Edit_Tmpl_Do(mnuID, moEditReportTemplate.CtrlParams) Then
                RaiseEvent TemplateModified(Me, moEditReportTemplate)
            End If
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes EditReport: it detaches the resize handler, closes the editor panel and detaches the
    ''' menu callback. It also resets the flag so the next EditReport attaches the callback again.
    ''' </summary>
    Friend Sub CloseWordEditorPanel()
        If moWordEditPanel IsNot Nothing Then
            RemoveHandler moWordEditPanel.SizeChanged, AddressOf wordEditPanel_SizeChanged
            moWordEditPanel = Nothing
            If Not a2a Is Nothing Then
                a2a.EdPan_Close()
            End If
        End If
        If Not a2a Is Nothing Then
            RemoveHandler a2a.Nfy_Edit_Tmpl_MnuID, AddressOf a2a_tmpl_MenuID
        End If
        mbMenuIdHandlerAdded = False
    End Sub

    Public Shared Function CreateInstance(DataBlock As clDataBlock, Optional parentform As Form = Nothing) As clA2AWrapper
        ' CType throws if a non-Nothing parentform is not a clFormWrapper. Nothing passes through,
        ' and the constructor then falls back to the main form.
        Return New clA2AWrapper(Settings.DBProps.UID.StringValue, DataBlock.GetDataEngine, CType(parentform, clFormWrapper))
    End Function

    Public Sub OpenWithoutContext()
        a2a.Process(New Object() {GetA2AKeyValuePair("cmd", "OpenWithoutContext")})
    End Sub

    Public Shared Function TableIdToCallerName(strTable As String) As String
        Dim result = "Andere"
        With frmMain.GetInstance().DataExplorer.ActiveTab
            Dim sSelTable = strTable
            ' With no table given, the active tab's selected item supplies the table. With no
            ' selection, the first table of its first level is used.
            If IsEmpty(strTable) Then
                sSelTable = .TabDef.RealLevels(0)(0).Table
                If Not .SelectedItem Is Nothing Then
                    sSelTable = .SelectedItem.TableID
                End If
            End If
            Select Case sSelTable
                Case "10" : result = "Kundenstamm"
                Case "20" : result = "Vertragsstamm"
                Case "80" : result = "Beteiligung"
                Case "50" : result = "Beraterstamm"
                Case "13" : result = "Interessentenstamm"
                Case "A0" : result = "Prozess"
                Case "78" : result = "Wiedervorlage"
                Case "9E" : result = "Kampagne"
                ' Codes not listed get a generic name. For example, "5F" gives "Tabelle_5F".
                Case Else : result = "Tabelle_" & sSelTable
            End Select
        End With
        Return result
    End Function

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster korrekt zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing is raised before the controller is released, so handlers still see a live
        ' wrapper. A second call raises it again but skips disposal, because a2a is then Nothing.
        Me.OnDisposing()

        If TypeOf a2a Is IDisposable Then
            DirectCast(a2a, IDisposable).Dispose()
        End If
        a2a = Nothing
    End Sub

    Public Overridable Sub OnDisposing()
        RaiseEvent Disposing(Me, EventArgs.Empty)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Function CheckServer() As Boolean
        Try
            ' TestMode is read only to check that the server answers. Any COMException gives
            ' False, and other exceptions propagate.
            Dim currentMode = Me.a2a.TestMode
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            If ex.ErrorCode = -2147023174 Then
                SilentlyIgnoreException(ex)
            End If
            Return False
        End Try
    End Function

    Public Function ToA2AParameters(additionalParameters As Dictionary(Of String, String)) As List(Of Object)
        Dim lstParams As New List(Of Object)
        ' Each entry becomes one key/value pair, in the dictionary's enumeration order.
        For Each param In additionalParameters
            lstParams.Add(GetA2AKeyValuePair(param.Key, param.Value))
        Next
        Return lstParams
    End Function

    ''' <summary>
    ''' Expects the two-element layout of GetA2AKeyValuePair. The key is converted with ToString,
    ''' and DirectCast throws unless the value already is a TValue.
    ''' </summary>
    Public Shared Function GetKeyValuePairFromA2A(Of TValue)(oVal As Object) As KeyValuePair(Of String, TValue)
        Dim arVal() As Object = CType(oVal, Object())
        Return New KeyValuePair(Of String, TValue)(arVal(0).ToString, DirectCast(arVal(1), TValue))
    End Function

    Public Shared Function GetColTypeFromA2AType(p1 As String) As Type
        ' Returns Object whatever the input.
        Return GetType(Object)
    End Function

    ''' <summary>
    ''' Returns True without contacting the controller. a2a_tmpl_MenuID calls the controller's
    ''' method of the same name, not this one.
    ''' </summary>
    Public Function Sync_Edit_Tmpl_Do(mnuID As Integer, CtrlParams As String) As Boolean
        Return True
    End Function

End Class
