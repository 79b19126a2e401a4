' Shows two texts side by side in two read-only rich text boxes under bold headers. Setting
' LeftText or RightText, or calling Diff, stores both texts and computes a line diff with
' DiffPlex's SideBySideDiffBuilder. ShowLines then writes each line of the old model into the left
' box and each line of the new model into the right box, colouring its background by change type.
' The builder pads missing counterpart lines with imaginary lines, so both boxes show the same
' number of rows and matching lines stay level.
Imports DiffPlex
Imports DiffPlex.DiffBuilder
Imports DiffPlex.DiffBuilder.Model

''' <summary>
''' Zeigt zwei Texte nebeneinander und markiert die Zeilenunterschiede (DiffPlex): eingefügte
''' Zeilen grün, gelöschte rot, geänderte gelb; fehlende Gegenzeilen bleiben grau leer.
''' </summary>
Public Class ucSideBySideDiffViewer
    Inherits UserControl

    Public ReadOnly LeftHeader As New Label With {.Dock = DockStyle.Fill, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Public ReadOnly RightHeader As New Label With {.Dock = DockStyle.Fill, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Private ReadOnly rtbLeft As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private ReadOnly rtbRight As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private mstrLeftText As String
    Private mstrRightText As String

    Public Sub New()
        Dim oLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2}
        oLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        oLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' The header row is fixed at 22 pixels, and the row with the two text boxes takes the
        ' remaining height.
        oLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        oLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        oLayout.Controls.Add(LeftHeader, 0, 0)
        oLayout.Controls.Add(RightHeader, 1, 0)
        oLayout.Controls.Add(rtbLeft, 0, 1)
        oLayout.Controls.Add(rtbRight, 1, 1)
        Controls.Add(oLayout)
    End Sub

    Public Property LeftText As String
        Get
            Return mstrLeftText
        End Get
        Set(value As String)
            mstrLeftText = value
            ' Each setter diffs against the other text as it is currently stored. Setting both
            ' texts therefore runs two diffs, and the first one compares against the old, or still
            ' Nothing, other side.
            Diff(mstrLeftText, mstrRightText)
        End Set
    End Property

    Public Property RightText As String
        Get
            Return mstrRightText
        End Get
        Set(value As String)
            mstrRightText = value
            Diff(mstrLeftText, mstrRightText)
        End Set
    End Property

    ''' <summary>Vergleicht die beiden Texte zeilenweise und zeigt das Ergebnis an.</summary>
    Public Sub Diff(strLeft As String, strRight As String)
        mstrLeftText = strLeft
        mstrRightText = strRight
        ' Nothing becomes an empty string. A missing side is then shown entirely as inserted or
        ' deleted lines, and no exception is raised.
        Dim oModel = New SideBySideDiffBuilder(New Differ()).BuildDiffModel(If(strLeft, ""), If(strRight, ""))
        ShowLines(rtbLeft, oModel.OldText.Lines)
        ShowLines(rtbRight, oModel.NewText.Lines)
    End Sub

    Private Shared Sub ShowLines(rtb As RichTextBox, colLines As List(Of DiffPiece))
        rtb.Clear()
        For Each oLine In colLines
            Dim nStart = rtb.TextLength
            ' Imaginary padding lines can carry no text; they are written as empty lines so the
            ' row count still matches the other box.
            rtb.AppendText(If(oLine.Text, "") & vbLf)
            ' Selects the line just appended, including its line feed, so the background colour
            ' covers the whole row.
            rtb.Select(nStart, rtb.TextLength - nStart)
            Select Case oLine.Type
                Case ChangeType.Inserted : rtb.SelectionBackColor = Color.PaleGreen
                Case ChangeType.Deleted : rtb.SelectionBackColor = Color.LightPink
                Case ChangeType.Modified : rtb.SelectionBackColor = Color.LightYellow
                ' Unchanged lines match no case and keep the default background.
                Case ChangeType.Imaginary : rtb.SelectionBackColor = Color.Gainsboro
            End Select
        Next
        ' Clears the selection and puts the caret at the start, so the last coloured line does not
        ' stay highlighted.
        rtb.Select(0, 0)
    End Sub
End Class
