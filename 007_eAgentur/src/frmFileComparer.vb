' Opens a modal side-by-side comparison of two files on top of the image comparer base form. The
' path overload reads both files fully into memory and passes the bytes to the byte overload. That
' overload loads the left and right panes with anti-aliased smoothing and then blocks in
' ShowDialog until the window is closed.
Imports System.Drawing.Drawing2D

Public Class frmFileComparer
    Inherits frmImageComparer

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The base load runs first, so its setup is complete before the icon and the translated
        ' control texts are applied.
        MyBase.OnLoad(e)
        Icon = mdGlobals.SoftwareIcon
        mdLocalizer.TranslateControl(Me)

        SetTitle(_T(""))
    End Sub

    ' Show the forms with two logfiles
    Public Sub ShowDifferences(strFileNameLeft As String, strFilePathLeft As String, strFileNameRight As String, strFilePathRight As String)
        ' Both files are read before either pane is loaded, so an unreadable path throws before
        ' anything is shown.
        ShowDifferences(strFileNameLeft, IO.File.ReadAllBytes(strFilePathLeft), strFileNameRight, IO.File.ReadAllBytes(strFilePathRight))
    End Sub

    Public Sub ShowDifferences(strFileNameLeft As String, arrBytesLeft As Byte(), strFileNameRight As String, arrBytesRight As Byte())
        LeftFile.LoadFile(strFileNameLeft, arrBytesLeft, SmoothingMode.AntiAlias)
        RigthFile.LoadFile(strFileNameRight, arrBytesRight, SmoothingMode.AntiAlias)

        ' Both panes must be loaded before this call, because ShowDialog blocks until the user
        ' closes the window.
        ShowDialog()
    End Sub

End Class
