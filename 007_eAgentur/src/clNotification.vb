''' <summary>
''' Wraps a row of table 7J as a notification from a user about a target record. It exposes the
''' row's fields as properties and combines the id, table and owner fields into row identifiers.
''' Read state is held in FirstRead and LastRead: SetRead keeps the first date, overwrites the last
''' one and saves, while SetUnRead only clears LastRead. ShowTarget marks the notification as read
''' and then opens the target record, choosing an edit dialog, a data explorer navigation or a hint
''' according to the target's table id.
''' </summary>
<TableID("7J")>
Public Class clNotification
    Inherits clRowObjectsBase
    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
        MyBase.New(oDataBlock, oID)
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Overrides Sub SetDefaults()
        MyBase.SetDefaults()
        Me.Type = 1
        SetField("7J999", xtbl.EM.Table.DefaultOwner)
        Me.NotificationType = CShort(clDataChangeEvent_Notification.enNotificationType.enNone)
    End Sub


#Region "Database Field Properties"
    <FieldID("7J800")>
    Public Property TargetID As String
    <FieldID("7J802")>
    Public Property TargetTable As String
    <FieldID("7J801")>
    Public Property TargetOwner As String
    <FieldID("7J803")>
    Public Property UserID As String
    ''' <summary>
    ''' Resolved from UserID on each read and not stored in the row. CreatedByUserName works the
    ''' same way for CreatedBy.
    ''' </summary>
    Public ReadOnly Property UserName As String
        Get
            Return UserInformation.GetFullUserName(UserID)
        End Get
    End Property
    <FieldID("7J805")>
    Public Property UserTable As String
    <FieldID("7J809")>
    Public Property Subject As String
    <FieldID("7J806")>
    Public Property FirstRead As Date?
    <FieldID("7J807")>
    Public Property LastRead As Date?
    <FieldID("7J810")>
    Public Property Type As Integer
    <FieldID("7J811")>
    Public Property NotificationType As Integer
    <FieldIDGetOnly("7J903")>
    Public Property Created As Date?
    <FieldIDGetOnly("7J904")>
    Public Property CreatedBy As String
    Public ReadOnly Property CreatedByUserName As String
        Get
            Return UserInformation.GetFullUserName(CreatedBy)
        End Get
    End Property
    <FieldID("7J812")>
    Public Property Published As Date?

#End Region

#Region "Accessing Target and User via Properties"
    ''' <summary>
    ''' Assigning Nothing clears all three target fields. The getter always builds a new identifier,
    ''' even when the fields are empty.
    ''' </summary>
    Public Property Target As clRowIdentifier
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                TargetID = Nothing
                TargetTable = Nothing
                TargetOwner = Nothing
            Else
                TargetID = value.Key
                TargetTable = value.TableID
                TargetOwner = value.Owner
            End If
        End Set
        Get
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
    End Property

    Public Property UserIdentifier As clRowIdentifier
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                UserID = Nothing
                UserTable = Nothing
            Else
                UserID = value.Key
                UserTable = value.TableID
            End If
        End Set
        Get
            ' No owner is stored for the user, so the identifier uses this notification's own
            ' Owner.
            Return New clRowIdentifier(UserID, Owner, UserTable)
        End Get
    End Property
#End Region

#Region "Handle Read Flag"

    Public ReadOnly Property IsRead As Boolean
        Get
            ' Only LastRead decides the read state. After SetUnRead the notification is unread,
            ' while FirstRead still holds the date it was first read.
            Return LastRead.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Each call saves the row immediately. FirstRead is only set on the first call: reading on two
    ''' different days keeps the first day in FirstRead and the second in LastRead.
    ''' </summary>
    Public Sub SetRead(dRead As Date)
        If Not Me.FirstRead.HasValue Then
            Me.FirstRead = dRead
        End If

        Me.LastRead = dRead
        Save()
    End Sub

    Public Sub SetUnRead()
        Me.LastRead = Nothing
        Save()
    End Sub

#End Region

#Region "Navigate to Target"
    Public Sub ShowTarget()
        ' The notification is marked as read and saved before any lookup, so it counts as read
        ' even when the target cannot be shown.
        SetRead(Now)
        ' Without a target table nothing is opened.
        If IsNotEmpty(Me.TargetTable) Then
            Dim oTargetRow = Me.DataBlock.QueryRow(Target, False)
            ' Only a row in the ready status is opened; any other status shows a hint that the
            ' record is not available.
            If oTargetRow.Status = clRowData.enRowStatus.enReady Then
                Select Case oTargetRow.TableID
                    ' Cases and tickets open in their own edit dialogs over the running main form,
                    ' without checking the data explorer.
                    Case "7R"

                        With New clCase(Me.DataBlock, oTargetRow.Key)
                            .ShowEditDialog(GetRunningMainForm, False, Nothing, Nothing)
                        End With

                    Case "9T"

                        With New clTicket(Me.DataBlock, oTargetRow)
                            .ShowEditDialog(GetRunningMainForm, False)
                        End With
                    Case "7Q"
                        ' For notifications about a downloaded transparency register document,
                        ' navigation goes to the address data found for that file instead of to
                        ' the record itself.
                        If NotificationType = clDataChangeEvent_Notification.enNotificationType.enRequestedTransparencyRegisterDocumentDownloaded Then
                            clMRUList.Navigate(DataBlock, clTransparenzregisterService.GetAddressDataForFile(DataBlock, oTargetRow), Nothing)
                        Else
                            ' Navigation through the MRU list only happens when the data explorer
                            ' has a tab for the target's table. Otherwise a hint with the record
                            ' key is shown.
                            If frmDataExplorerForm.GetForm(Me.DataBlock, oTargetRow.TableID).DataExplorer.GetTab(oTargetRow.TableID, -1, Nothing) IsNot Nothing Then
                                clMRUList.Navigate(Me.DataBlock, oTargetRow, Nothing)
                            Else
                                ShowHint(_TF("Zum Datensatz mit der Nummer {0} kann nicht navigiert werden.", oTargetRow.Key))
                            End If
                        End If
                    Case Else
                        ' Every other table uses the same tab check as the default path of the 7Q
                        ' case.
                        If frmDataExplorerForm.GetForm(Me.DataBlock, oTargetRow.TableID).DataExplorer.GetTab(oTargetRow.TableID, -1, Nothing) IsNot Nothing Then
                            clMRUList.Navigate(Me.DataBlock, oTargetRow, Nothing)
                        Else
                            ShowHint(_TF("Zum Datensatz mit der Nummer {0} kann nicht navigiert werden.", oTargetRow.Key))
                        End If
                End Select
            Else
                ShowHint(_TF("Der Datensatz mit der Nummer {0} ist nicht in der Datenbank verfügbar.", oTargetRow.Key))
            End If
        End If
    End Sub
#End Region

End Class
