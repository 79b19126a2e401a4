''' <summary>
''' Data explorer window built from the "Main_Beschwerdebuch" configuration and obtained through
''' GetInstance. The constructor registers and runs the mnuExtrasWiedervorlage action before it sets
''' Initialized. The toolbar comes from the RibbonBar configuration when one exists; otherwise save
''' and delete buttons are built by hand and Ctrl+S is mapped to save.
''' </summary>
Public Class frmFrameBeschwerdebuch
    Inherits frmDataExplorerForm

    Public Sub New(dataBlock As clDataBlock)
        MyBase.New(dataBlock, "Main_Beschwerdebuch", True)

        SetTitle(_T(""))

        Init()

        ' The action is stored under the same key as its handler, and the handler is then called
        ' once directly with this form.
        Actions.Add("mnuExtrasWiedervorlage", New clAction("mnuExtrasWiedervorlage", "", True))
        mnuExtrasWiedervorlage(Me)

        ' Initialized is set only after Init and the action setup have run.
        Initialized = True

        Icon = Icon.FromHandle(mimevel.res.Icons.archive_16.GetHicon)


    End Sub

    ''' <summary>
    ''' Passes the form type and the data block as constructor arguments to
    ''' mdForm.GetSingletonFormInstance and casts the result back to this form.
    ''' </summary>
    Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameBeschwerdebuch
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameBeschwerdebuch), New Object() {DataBlock}, False), frmFrameBeschwerdebuch)
    End Function

    Protected Overrides Sub InitToolbar()
        ' Without a toolbar control there is nothing to build.
        If mctrToolbar Is Nothing Then Return

        If ConfigurationAvailable Then
            Dim configRoot As Xml.Linq.XElement = Configuration.GetConfig("RibbonBar")
            ' If configuration exists but has no RibbonBar element, no toolbar items are created
            ' and the hand-built fallback below is not used either.
            If configRoot IsNot Nothing Then
                CreateBar(configRoot, mctrToolbar, Nothing)
                WireMenuActions()
                InitToolbarDefaultActions()
            End If
        Else
            Dim act As clAction
            act = New clAction("mnuFileSave", required:=True)
            ' Save stays clickable after a click instead of being disabled.
            act.AutoDisableOnClick = False
            act.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileSave", "save", Nothing, mctrToolbar, Nothing, "Keys.Control, Keys.S")
            AddSaveButton(act)
            act = New clAction("mnuFileDeleteRecord", required:=True)
            act.AddElement(clAction.enElementType.enToolbarElement, _T(""), "Button", "mnuFileDeleteRecord", "delete", Nothing, mctrToolbar, Nothing, Nothing)
            AddDeleteButton(act)
            ' The shortcut is also mapped in the form's own table so that Ctrl+S reaches
            ' mnuFileSave.
            Shortcuts(Keys.Control Or Keys.S) = "mnuFileSave"
        End If
    End Sub

End Class
