''' <summary>
''' clPopupMenu ist ein Kontextmenue
''' </summary>
''' <remarks>Vorsicht: clPopupMenu darf nicht mit MenuStrip verwechselt werden.
''' MenuStrip stellt die Klassische Menueleiste dar!
''' clPopupMenu ist ein Popupmenue, das durch zum Beispiel durch eine Rechtsklick aufgerufen wird.
''' Der Parameter Option ist in der Regel nicht aktiv.</remarks>
Public Class clPopupMenu
    Inherits ContextMenuStrip
    ''' <summary>
    ''' Der Parameter Option ist in der Regel nicht aktiv.
    ''' </summary>
    Private mbAllowOptions As Boolean = False
    Public WriteOnly Property AllowOptions() As Boolean
        Set(ByVal Value As Boolean)
            mbAllowOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Erstellt eine Popupmenue
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Fügt einen Eintrag im Popupmenue hinzu
    ''' </summary>
    ''' <param name="strText">Der angezeigte Text</param>
    ''' <param name="strKey">Ein "Key", der ausgewertet werden kann</param>
    ''' <param name="bEnabled">Ist der Eintrag freigegeben? Der Default ist "Ja"</param>
    ''' <param name="bChecked">Ist der Eintrag abgehakt? Der Default ist "Nein"</param>
    ''' <remarks>
    ''' Ein sog. "Minueszeichen" führt zu einem "Trennstrich"!
    ''' </remarks>
    Sub AddEntry(ByVal strText As String, ByVal strKey As String, Optional ByVal bEnabled As Boolean = True, Optional ByRef bChecked As Boolean = False)
        If strText.StartsWith("-"c) Then
            Dim itm = New ToolStripSeparator
            Me.Items.Add(itm)
        Else
            Dim itm = New ToolStripButton()
            itm.Text = strText
            itm.Tag = strKey
            itm.Enabled = bEnabled
            itm.Checked = bChecked
            itm.CheckOnClick = mbAllowOptions
            Me.Items.Add(itm)
        End If
    End Sub

End Class
