' Keeps a named, persisted list of recently opened records and lets the user step back through it.
' AddItem records a row and its caption at the current cursor position, but skips this while a
' back-navigation is running, so jumping to an entry does not add it again. NavigateBack moves the
' cursor one step and passes that entry to the shared Navigate. Navigate opens the matching data
' explorer form and selects the row, first showing an edit dialog for certain tables. Entries are
' stored as tab-separated text and compared through the base row identifier.
Imports System.Threading

Public Class clMRUList
    Private Class clMRUEntry
        Inherits clRowIdentifier
        Implements IComparable
        Public Name As String
        Public Sub New(ri As clRowIdentifier, strName As String)
            MyBase.New(ri)
            Me.Name = strName
        End Sub


        ''' <summary>
        ''' The fourth field is optional; when it is absent the name stays empty, so lines saved
        ''' without a name still load. Fewer than three fields raises an index error.
        ''' </summary>
        Public Shared Function DeSerialize(strToStringString As String) As clMRUEntry
            Dim s() As String = strToStringString.Split(vbTab)
            Dim entryName As String = ""

            If s.Length > 3 Then entryName = s(3)
            Return New clMRUEntry(New clRowIdentifier(s(2), s(1), TableMap(s(0))), entryName)
        End Function

        ''' <summary>
        ''' Because this shadows rather than overrides, a call through a clRowIdentifier reference
        ''' gets the base text without the name.
        ''' </summary>
        Public Shadows Function Serialize() As String
            Return MyBase.Serialize & vbTab & CStr(Me.Name)
        End Function

        ''' <summary>
        ''' The name plays no part in ordering; only the base identifier is compared.
        ''' </summary>
        Public Shadows Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return MyBase.CompareTo(CType(obj, clMRUEntry))
        End Function
    End Class

    ''' <summary>
    ''' Index of the current entry; it is passed to Add and replaced by Add's return value. Starting
    ''' at -2, the first NavigateBack computes MinMax(-1, 0, count-1) = 0.
    ''' </summary>
    Private mlCursor As Integer = -2
    Public ListName As String
    ''' <summary>
    ''' Greater than zero while NavigateBack runs; AddItem checks it to avoid recording its own
    ''' navigation.
    ''' </summary>
    Dim mnInsideNavigate As Integer = 0
    Private cru As clPersistentList(Of clMRUEntry)

    Public Sub New(strName As String)
        Me.ListName = strName
    End Sub


    ''' <summary>
    ''' Created on first use so the list is loaded only when needed, capped at the configured
    ''' maximum of recent items.
    ''' </summary>
    Private ReadOnly Property GetListInternal As clPersistentList(Of clMRUEntry)
        Get
            If cru Is Nothing Then
                cru = New clPersistentList(Of clMRUEntry)(Me.ListName,
                                                          Function(rd) rd.Serialize(),
                                                          Function(s) clMRUEntry.DeSerialize(s),
                                                          Function(i, j) i = j,
                                                          Settings.DBProps.MenuRecentItemsMax.Value)
            End If

            Return cru
        End Get
    End Property

    Friend Sub AddItem(Datablock As clDataBlock, oRI As clRowIdentifier)
        If mnInsideNavigate <= 0 AndAlso oRI IsNot Nothing AndAlso Not String.IsNullOrEmpty(oRI.Key) Then
            ' Multi-line captions are joined with ", " so each entry keeps to one line in the
            ' tab-separated form.
            mlCursor = GetListInternal.Add(New clMRUEntry(oRI, Datablock.GetRecordCaption(oRI).Replace(vbNewLine, ", ")), mlCursor)
        End If
    End Sub


    Friend Function GetList(DataBlock As clDataBlock) As List(Of clRowData)
        Dim rd As clRowData
        Dim lst As New List(Of clRowData)

        For Each Entry As clMRUEntry In GetListInternal
            rd = New clRowData(Entry.Table) With {
                .Key = Entry.Key
            }

            ' The caption is put into the key field of the row so callers can display it.
            rd.SetFieldData(DummyTable.KeyField, Entry.Name)
            rd.Owner = Entry.Owner
            lst.Add(rd)
        Next

        Return lst
    End Function


    Friend Sub NavigateBack(DataBlock As clDataBlock)
        Try
            Interlocked.Increment(mnInsideNavigate)

            ' With fewer than two entries there is nothing to go back to; the Finally block still
            ' decrements the counter.
            If GetListInternal.List.Count <= 1 Then Exit Sub

            ' For example, with 5 entries and the cursor at 4, MinMax(5, 0, 4) keeps it at 4.
            mlCursor = MinMax(mlCursor + 1, 0, GetListInternal.List.Count - 1)
            Navigate(DataBlock, GetListInternal.List(mlCursor))
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        Finally
            Interlocked.Decrement(mnInsideNavigate)
        End Try
    End Sub


    Shared Sub Navigate(Datablock As clDataBlock, ri As clRowIdentifier, Optional riSub As clRowIdentifier = Nothing)
        If ri Is Nothing Then Exit Sub

        If ri.TableID = "7R" Then
            'Navigate to Claims (SubRowIdentifier)
            Dim dlg As New clCase(Datablock, ri.Key)

            dlg.ShowEditDialog(GetRunningMainForm, False, Nothing, Nothing)

            ' Stops unless the dialog produced a valid target outside tables 6S and 7T; otherwise
            ' that target replaces ri.
            If IsValidIdentifier(dlg.Target) AndAlso Not dlg.TargetTable.IsAnyOf("6S", "7T") Then
                'Geöfnet / weitergeleite an Claims
                ri = dlg.Target
            Else
                Exit Sub
            End If
        ElseIf ri.TableID = "9T" Then
            Dim ticket As New clTicket(Datablock, Datablock.QueryRow(ri, False))

            ticket.ShowEditDialog(GetRunningMainForm, False)
        End If

        Dim frmDataExplorer As frmDataExplorerForm

        frmDataExplorer = frmDataExplorerForm.GetForm(Datablock, ri.TableID)

        ' When no form is returned for the table, nothing is shown.
        If frmDataExplorer IsNot Nothing Then
            If frmDataExplorer.Visible Then
                frmDataExplorer.BringToFront()
                frmDataExplorer.DataExplorer.ShowTab(ri.TableID, -1, Nothing)
            Else
                frmDataExplorer.ShowWithPos(ri.TableID, -1, Nothing)
            End If

            Try
                frmDataExplorer.DataExplorer.ClearTree(False)
                frmDataExplorer.DataExplorer.SelectItem(ri, False)

                If riSub IsNot Nothing Then
                    frmDataExplorer.SelectSubItem(riSub)
                End If
            Catch ex As Exception
                ' Selection errors are reported with the record key instead of being passed to the
                ' caller.
                ShowError(ex, _TF("Der Datensatz {0} konnte nicht ausgewählt werden.", ri.Key), True)
            End Try
        End If
    End Sub

    Friend Function Contains(oRI As clRowIdentifier) As Boolean
        ' The name is a placeholder; this entry is only used as the value to look up.
        Return GetListInternal.Contains(New clMRUEntry(oRI, "dummy"))
    End Function

    Friend Sub Remove(oRI As clRowIdentifier)
        GetListInternal.Remove(New clMRUEntry(oRI, "dummy"))
    End Sub
End Class
