' Wraps a Word field description so that callers can read and write its name, default text,
' display text and formula through one object. Init fills a missing name or default with
' placeholder values and seeds empty text from the default. The Formula property escapes control
' characters, quotes and ampersands when storing them and restores them when reading.
Imports eAgentur.Net.Tools.WinWordHosting

Public Class clWinWord2007DocumentField
    Private Const clNoEntry As Integer = -1
    Public Field As WinWord2007DocumentFieldDescription
    Public Sub New(oField As WinWord2007DocumentFieldDescription)
        Init(oField)
    End Sub

    ''' <summary>
    ''' An empty name becomes "EmptyFieldName". A present default is copied into Text only when Text
    ''' is empty, so existing text is kept.
    ''' </summary>
    Public Sub Init(oField As WinWord2007DocumentFieldDescription)
        Field = oField
        If String.IsNullOrEmpty(Name) Then
            Name = "EmptyFieldName"
        Else
            Field.Name = Name
        End If

        If String.IsNullOrEmpty([Default]) Then
            [Default] = "<LeeresFeld>"
        Else
            If String.IsNullOrEmpty(Field.Text) Then
                Field.Text = [Default]
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets Field.Formula directly rather than through the Formula property, so this formula is
    ''' stored without escaping.
    ''' </summary>
    Public Sub New(strCaption As String, strField As String)
        Field = New WinWord2007DocumentFieldDescription
        Field.Name = strField
        Field.Formula = strField
        Field.Text = strCaption
        Field.Formula = strField
    End Sub

    Public Property Name() As String
        Get
            Return Field.Name
        End Get
        Set(value As String)
            Field.Name = value
        End Set
    End Property

    Public Property [Default]() As String
        Get
            Return Field.DefaultText
        End Get
        Set(value As String)
            Field.DefaultText = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return Field.Text
        End Get
        Set(value As String)
            Field.Text = value
        End Set
    End Property

    Public Property Formula As String
        Get
            ' With no stored formula, the field name minus its trailing underscore suffix serves
            ' as the formula.
            Dim retval = Field.Formula
            If String.IsNullOrEmpty(retval) Then
                Return StripFieldName(Name)
            Else
                retval = retval.Replace("#xD", vbCr)
                retval = retval.Replace("#xA", vbLf)
                retval = retval.Replace("#x09", vbTab)
                retval = retval.Replace("#x22", ControlChars.Quote)
                retval = retval.Replace("#x26", "&")
                Return retval
            End If
        End Get
        Set(value As String)
            ' Encodes before storing; for example, a CR LF line break becomes "#xD#xA", and Get
            ' turns it back.
            value = value.Replace(vbCr.ToString, "#xD")
            value = value.Replace(vbLf.ToString, "#xA")
            value = value.Replace(vbTab.ToString, "#x09")
            value = value.Replace(ControlChars.Quote.ToString, "#x22")
            value = value.Replace("&", "#x26")
            Field.Formula = value
        End Set
    End Property

    Private Function StripFieldName(strField As String) As String

        ' Example: "Kunde_Name_2" has its last underscore at index 10, giving "Kunde_Name". "AB_1"
        ' has it at index 2, which is not above 3, so the name stays whole.
        If strField.LastIndexOf("_"c) > 3 Then
            Return strField.Left(strField.LastIndexOf("_"c))
        Else
            Return strField

        End If

    End Function

    Public Function ShowEditDialog() As Boolean
        Return False
    End Function
End Class
