Imports System.Text.RegularExpressions

''' <summary>
''' Text field of a custom form whose field holds HTML: Data gives the text as HTML paragraphs (one
''' per line, encoded) and takes HTML back as text, a paragraph or line break becoming a new line;
''' PlainText gives the bare text, which the data block stores in the field of the tag "plain".
''' </summary>
Public Class ucRichTextBox
    Inherits RichTextBox
    Implements ICustomFormControl

    Private ReadOnly moExtension As clCustomFormControlExtension

    Public Sub New()
        moExtension = New clCustomFormControlExtension(Me)
    End Sub

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return String.Concat(Lines.Select(Function(s) "<p>" & System.Net.WebUtility.HtmlEncode(s) & "</p>"))
        End Get
        Set(value As Object)
            Dim strText As String = Regex.Replace(MakeText(value), "</p>\s*|<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
            Text = System.Net.WebUtility.HtmlDecode(Regex.Replace(strText, "<[^>]*>", "")).TrimEnd(ChrW(10))
        End Set
    End Property

    Public ReadOnly Property PlainText As String
        Get
            Return Text
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "RichTextBox"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        [Select]()
    End Sub

End Class
