''' <summary>
''' Editor für SQL- und Skript-Code: EditFile bearbeitet einen Text, EditSimple zeigt einen Code mit
''' markierter Fehlerzeile und Meldung. GetCode liefert den bearbeiteten Text.
''' </summary>
Public Class frmEditor

    Private ReadOnly DataBlock As clDataBlock

    Public Sub New(oDataBlock As clDataBlock)

        InitializeComponent()
        DataBlock = oDataBlock
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Function EditFile(strText As String, strLanguage As String, strTitle As String) As DialogResult
        ctrCodeMax.Language = strLanguage
        ctrCodeMax.Text = strText
        Me.Text = strTitle
        Return ShowDialog()
    End Function

    ''' <summary>
    ''' nLine counts from 1, as script errors report it.
    ''' </summary>
    Public Function EditSimple(strText As String, strLanguage As String, strTitle As String, nLine As Integer, strMessage As String) As DialogResult
        lblMessage.Text = strMessage
        ctrCodeMax.Language = strLanguage
        ctrCodeMax.Text = strText
        If nLine > 0 Then ctrCodeMax.SelectLine(nLine - 1, 0, MakeText(ctrCodeMax.GetLine(nLine - 1)).Length)
        Me.Text = strTitle
        Return ShowDialog()
    End Function

    Public Function GetCode() As String
        Return ctrCodeMax.Text
    End Function

    Private Sub btnCheck_Click(sender As Object, e As EventArgs) Handles btnCheck.Click
        Dim oError = ctrCodeMax.Check(DataBlock)
        lblMessage.Text = If(oError Is Nothing, _T("Keine Fehler gefunden.", Nothing), oError.Message)
    End Sub
End Class
