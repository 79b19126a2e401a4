Imports System.Windows.Forms

''' <summary>
''' Hilfsfunktionen für Steuerelemente und Eingabedialoge (Teil von mdTools).
''' </summary>
Partial Public Module mdTools

    ''' <summary> Erweiterter Fensterstil "vertiefter Rahmen" (CreateParams.ExStyle).
    ''' </summary>
    Public Const WS_EX_CLIENTEDGE As Integer = &H200

    ''' <summary>
    ''' Sucht unter den Eltern von oControl (höchstens nMaxLevels Ebenen) das erste vom Typ T.
    ''' </summary>
    Public Function FindAncestor(Of T As Class)(ByVal oControl As Control, Optional ByVal nMaxLevels As Integer = 100) As T
        Return TryCast(FindAncestor(oControl, GetType(T), nMaxLevels), T)
    End Function

    ''' <summary>
    ''' Das oberste Elternelement vom Typ T über oControl (höchstens nMaxLevels Ebenen), z.B. die
    ''' äußere von ineinander geschachtelten Masken.
    ''' </summary>
    Public Function FindTopLevelAncestor(Of T As Class)(ByVal oControl As Control, Optional ByVal nMaxLevels As Integer = 100) As T
        Dim oFound As T = Nothing
        Dim oParent = FindAncestor(Of T)(oControl, nMaxLevels)
        While oParent IsNot Nothing
            oFound = oParent
            oParent = FindAncestor(Of T)(CType(CObj(oParent), Control), nMaxLevels)
        End While
        Return oFound
    End Function

    ''' <summary>
    ''' Skalierungsfaktor gegenüber der Entwurfsauflösung (96 dpi), mit dem Maße aus
    ''' Einstellungen und Vorlagen an die Bildschirmschrift angepasst werden.
    ''' </summary>
    Public ReadOnly Property FontAutoScaleFactor As SizeF
        Get
            InitDpi()
            Return New SizeF(mnDpiX / 96.0F, mnDpiY / 96.0F)
        End Get
    End Property

    ''' <summary> Schwarz oder Weiß, je nachdem, was auf clrBack besser lesbar ist (nach der wahrgenommenen Helligkeit).
    ''' </summary>
    Public Function ForeColorForBackColor(ByVal clrBack As Color) As Color
        Return If(clrBack.R * 0.299 + clrBack.G * 0.587 + clrBack.B * 0.114 > 150, Color.Black, Color.White)
    End Function

    ''' <summary> Sortiert Steuerelemente nach ihrer Lage: zeilenweise von oben, dann von links.
    ''' </summary>
    Public Sub ControlPositionSort(ByVal arrControls As Control())
        Array.Sort(arrControls, Function(a, b) If(a.Top = b.Top, a.Left.CompareTo(b.Left), a.Top.CompareTo(b.Top)))
    End Sub

    ''' <summary>
    ''' Fragt ein Datum ab; dtmValue ist Vorgabe und Ergebnis.
    ''' </summary>
    Public Function DateInputBox(ByVal strTitle As String, ByVal strPrompt As String, ByRef dtmValue As Date?,
                                 Optional ByVal strOkText As String = Nothing, Optional ByVal strCancelText As String = Nothing) As DialogResult
        Return DateInputBox(Nothing, strTitle, strPrompt, dtmValue, strOkText, strCancelText)
    End Function

    Public Function DateInputBox(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strPrompt As String, ByRef dtmValue As Date?,
                                 Optional ByVal strOkText As String = Nothing, Optional ByVal strCancelText As String = Nothing) As DialogResult
        Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = If(dtmValue, Date.Today)}
        DateInputBox = ShowInputDialog(oParent, strTitle, strPrompt, dtp, strOkText, strCancelText)
        If DateInputBox = DialogResult.OK Then dtmValue = dtp.Value.Date
    End Function

    ''' <summary>
    ''' Fragt ein Passwort verdeckt ab; strPassword ist Vorgabe und Ergebnis.
    ''' </summary>
    Public Function PasswordInputBox(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strPrompt As String, ByRef strPassword As String,
                                     Optional ByVal strOkText As String = Nothing, Optional ByVal strCancelText As String = Nothing) As DialogResult
        Dim txt As New TextBox With {.Text = strPassword, .UseSystemPasswordChar = True}
        PasswordInputBox = ShowInputDialog(oParent, strTitle, strPrompt, txt, strOkText, strCancelText)
        If PasswordInputBox = DialogResult.OK Then strPassword = txt.Text
    End Function

    ''' <summary> Dialog mit Hinweistext, einem Eingabefeld und OK/Abbrechen.
    ''' </summary>
    Private Function ShowInputDialog(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strPrompt As String, ByVal oInput As Control,
                                     ByVal strOkText As String, ByVal strCancelText As String) As DialogResult
        Using frm As New Form With {.Text = strTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                    .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            oInput.Width = GetAutoScaledX(350)
            Dim pnl As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(GetAutoScaledX(10))}
            Dim pnlButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Width = oInput.Width}
            Dim btnCancel As New Button With {.Text = Coalesce(strCancelText, _T("Abbrechen")), .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btnOK As New Button With {.Text = Coalesce(strOkText, "OK"), .DialogResult = DialogResult.OK, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOK})
            pnl.Controls.AddRange({New Label With {.Text = strPrompt, .AutoSize = True, .MaximumSize = New Size(oInput.Width, 0)}, oInput, pnlButtons})
            frm.Controls.Add(pnl)
            frm.AcceptButton = btnOK
            frm.CancelButton = btnCancel
            Return frm.ShowDialog(oParent)
        End Using
    End Function

    ''' <summary>
    ''' Zeigt zwei Texte nebeneinander mit ihren Unterschieden; bModal wartet, bis der Dialog
    ''' geschlossen ist. strExtension nennt die Art des Inhalts (z.B. "xml").
    ''' </summary>
    Public Sub ShowDiffer(ByVal strLeft As String, ByVal strRight As String, ByVal strExtension As String,
                          ByVal strLeftTitle As String, ByVal strRightTitle As String, ByVal bModal As Boolean)
        Dim frm As New frmSideBySideDiffer(strLeftTitle, strRightTitle)
        If bModal Then
            Using frm
                frm.ShowDifferences(MakeText(strLeft), MakeText(strRight))
            End Using
        Else
            frm.Differ.Diff(MakeText(strLeft), MakeText(strRight))
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Zeigt die Unterschiede von strLeft und strRight und darunter das Zusammenführungsergebnis zum
    ''' Bearbeiten (anfangs strPreviousResult, ohne dieses strLeft). Liefert das Ergebnis bei OK,
    ''' bei Abbruch "".
    ''' </summary>
    Public Function ShowDifferOrMerger(ByVal strLeft As String, ByVal strRight As String, ByVal strLeftTitle As String,
                                       ByVal strRightTitle As String, ByVal strPreviousResult As String) As String
        Using frm As New frmSideBySideDiffer(strLeftTitle, strRightTitle)
            Dim txtResult As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Bottom,
                                               .Height = GetAutoScaledY(200), .Text = Coalesce(strPreviousResult, MakeText(strLeft))}
            Dim pnlButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Bottom, .AutoSize = True}
            Dim btnCancel As New Button With {.Text = _T("Abbrechen"), .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btnOK As New Button With {.Text = _T("Übernehmen"), .DialogResult = DialogResult.OK, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOK})
            frm.Differ.Dock = DockStyle.Fill
            frm.Controls.AddRange({txtResult, pnlButtons})
            frm.CancelButton = btnCancel
            frm.Differ.Diff(MakeText(strLeft), MakeText(strRight))
            If frm.ShowDialog() <> DialogResult.OK Then Return ""
            Return txtResult.Text
        End Using
    End Function

End Module
