' Wraps a TX Text Control ApplicationField in Word form-field format and keeps its name, default
' text and formula as tag="value" strings in the field's Parameters array. Each property caches
' the index of its parameter, starting at clNoEntry and located lazily by FindParameter;
' SetParameters writes into that index or appends a slot and returns the index to cache. Init
' fills placeholders for a missing name or default, and ShowEditDialog opens the dialog matching
' the report type.
Imports System.Runtime.CompilerServices
Imports TXTextControl

Public Class clWordDocumentField
    Public Field As ApplicationField
    ''' <summary>
    ''' Sentinel every pointer field starts with, meaning not located yet or absent.
    ''' </summary>
    Private Const clNoEntry As Integer = -1
    Private ReadOnly moReportType As mdReport.enReportType = mdReport.enReportType.enRT_ActiveReports

    Public section As Object

    Public Sub New(oField As ApplicationField)
        Init(oField, Nothing)
    End Sub

    Public Sub New(oField As ApplicationField, section As Object)
        Init(oField, section)
    End Sub
    Public Sub New(oField As ApplicationField, section As Object, oReportType As mdReport.enReportType)
        Init(oField, section)
        moReportType = oReportType
    End Sub

    Public Sub Init(oField As ApplicationField, section As Object)
        Field = oField

        ' A missing name becomes a placeholder through the setter, which adds a name parameter; an
        ' existing one is copied to Field.Name.
        If String.IsNullOrEmpty(Name) Then
            Name = "EmptyFieldName"
        Else
            Field.Name = Name
        End If

        If String.IsNullOrEmpty([Default]) Then
            [Default] = "<LeeresFeld>"
        Else
            ' An existing default fills the field text only when the text is empty, so typed text
            ' is kept.
            If String.IsNullOrEmpty(Field.Text) Then
                Field.Text = [Default]
            End If
        End If

        Me.section = section

    End Sub
    Public Sub New(strFieldType As String, strCaption As String, strField As String)
        ' Name, Default and Formula go through their setters, so each gets its own parameter entry
        ' and the caption also becomes the field text.
        Field = New ApplicationField(ApplicationFieldFormat.MSWordTXFormFields, strFieldType, Nothing, Nothing)
        Field.DoubledInputPosition = True
        Field.ShowActivated = True
        Field.Name = strField
        Field.Editable = True
        Name = strField
        [Default] = strCaption
        Formula = strField

    End Sub

    Private mlPointerName As Integer = clNoEntry
    Public Property Name As String
        Get
            If mlPointerName = clNoEntry Then
                mlPointerName = FindParameter(TagName)
            End If
            If mlPointerName = clNoEntry Then
                Return Nothing
            Else
                Dim strValue As String = Field.Parameters(mlPointerName)
                ' Skips the tag, the equals sign and the opening quote, and drops the closing
                ' quote. Example: w:name w:val="abc" has length 18 and the tag 12, so the
                ' substring starts at 14 with length 3, giving abc.
                strValue = strValue.Substring(TagName.Length + 2, strValue.Length - TagName.Length - 3)
                Return strValue
            End If
        End Get
        Set(value As String)
            Field.Name = value
            mlPointerName = SetParameters(mlPointerName, TagName & "=""" & value.ToString & """")
        End Set
    End Property

    Private mlPointerDefault As Integer = clNoEntry
    Public Property [Default] As String
        Get
            If mlPointerDefault = clNoEntry Then
                mlPointerDefault = FindParameter(TagDefault)
            End If
            If mlPointerDefault = clNoEntry Then
                Return Nothing
            Else
                Dim strValue As String = Field.Parameters(mlPointerDefault)
                strValue = strValue.Substring(TagDefault.Length + 2, strValue.Length - TagDefault.Length - 3)
                Return strValue
            End If
        End Get
        Set(value As String)
            Field.Text = value
            mlPointerDefault = SetParameters(mlPointerDefault, TagDefault & "=""" & value.ToString & """")
        End Set
    End Property

    Private mlPointerFormula As Integer = clNoEntry
    Public Property Formula As String
        Get
            If mlPointerFormula = clNoEntry Then
                ' The status-text tag is tried before the format tag; if neither exists or the
                ' value is empty, the name without its suffix is returned.
                mlPointerFormula = FindParameter(TagFormulaNeu)
            End If
            If mlPointerFormula = clNoEntry Then
                mlPointerFormula = FindParameter(TagFormula)
            End If
            If mlPointerFormula = clNoEntry Then
                Return StripFieldName(Name)
            Else
                Dim strValue As String = Field.Parameters(mlPointerFormula)
                If strValue.StartsWith(TagFormulaNeu) Then
                    strValue = strValue.Substring(TagFormulaNeu.Length + 2, strValue.Length - TagFormulaNeu.Length - 3)
                Else
                    strValue = strValue.Substring(TagFormula.Length + 2, strValue.Length - TagFormula.Length - 3)
                End If

                If String.IsNullOrEmpty(strValue) Then
                    Return StripFieldName(Name)
                Else
                    ' Reverses the setter's encoding of line breaks, tabs, quotes and ampersands.
                    strValue = strValue.Replace("#xD", vbCr)
                    strValue = strValue.Replace("#xA", vbLf)
                    strValue = strValue.Replace("#x09", vbTab)
                    strValue = strValue.Replace("#x22", """")
                    strValue = strValue.Replace("#x26", "&")

                    Return strValue
                End If
            End If
        End Get
        Set(value As String)
            ' Encodes characters that would break the single quoted parameter value; the ampersand
            ' is handled last.
            value = value.Replace(vbCr, "#xD")
            value = value.Replace(vbLf, "#xA")
            value = value.Replace(vbTab, "#x09")
            value = value.Replace("""", "#x22")
            value = value.Replace("&", "#x26")
            ' Always written under the format tag, into the cached slot, which may be the one
            ' found under the status-text tag.
            mlPointerFormula = SetParameters(mlPointerFormula, TagFormula & "=""" & value & """")
        End Set
    End Property

    Private Function StripFieldName(strField As String) As String
        ' Only an underscore after index 3 counts as suffix separator: "Field_2" becomes "Field",
        ' "ab_c" stays unchanged.
        If strField.LastIndexOf("_"c) > 3 Then
            Return strField.Left(strField.LastIndexOf("_"c))
        Else
            Return strField
        End If
    End Function

    Private Function SetParameters(lPointer As Integer, strValue As String) As Integer

        Dim vParameters As String() = Field.Parameters

        If lPointer = clNoEntry Then
            If vParameters Is Nothing Then
                lPointer = 1
                ' With no parameters at all, a type entry takes index 0 and the value goes to
                ' index 1.
                vParameters = {TagType, ""}
            Else
                lPointer = Field.Parameters.Length
                ' Grows the array by one; with three existing entries the value lands at index 3.
                ReDim Preserve vParameters(lPointer)
            End If
        End If

        vParameters(lPointer) = strValue
        Field.Parameters = vParameters
        Return lPointer

    End Function

    Const TagFormula As String = "w:format w:val"
    Const TagFormulaNeu As String = "w:statusText w:val"
    Const TagName As String = "w:name w:val"
    Const TagDefault As String = "w:default w:val"
    Const TagType As String = "w:type w:val=""regular"""

    ''' <summary>
    ''' Linear search returning the first entry that begins with the tag, or clNoEntry.
    ''' </summary>
    Private Function FindParameter(strTag As String) As Integer

        For i = 0 To Field.Parameters.Length - 1
            If Field.Parameters(i).StartsWith(strTag) Then
                Return i
            End If
        Next

        Return clNoEntry

    End Function


    Public Function ShowEditDialog() As Boolean

        If moReportType = mdReport.enReportType.enRT_OutputProTemplate Then
            Dim newForm As New frmWordFormOutputProFieldOptions(Me)
            ' True only when the user confirms with OK and the form reports a change.
            Return newForm.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso newForm.Changed
        Else
            Dim newForm As New frmWordFormFieldOptions(Me)
            Return newForm.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso newForm.Changed
        End If

    End Function

End Class
