' Edits the text of one Word document field in a dialog. The constructor copies the field's
' formula into the text box. On load, the field name's prefix picks a mode and fills the combo box
' to match. Apply rewrites the text for the current mode, and OK writes the text back into the
' field. The Changed flag records whether OK actually altered the field.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

Public Class frmWordFormOutputProFieldOptions

#Region "   CONSTRUCTORS"

  Private moFormField As clWordDocumentField
  ''' <summary>
  ''' Set only in FillControls on load, then read by the Apply handler and UpdateText.
  ''' </summary>
  Private moFormFieldType As FormFieldType

  Private Enum FormFieldType
    Code = 0
    Format = 1
    Table = 2
  End Enum

  ''' <summary>
  ''' Becomes True only in SetValues, when name, default or formula differs from the edited text.
  ''' </summary>
  Public Changed As Boolean = False

  Public Sub New(ByVal formTextBox As clWordDocumentField)
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    moFormField = formTextBox

    GetValues()
  End Sub

#End Region

#Region "   WINDOWS FORM DESIGNER STUFF"


#End Region


#Region "   CONTROL EVENTS"

  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    MyBase.OnLoad(e)

    mdLocalizer.TranslateControl(Me)
    FillControls()
  End Sub

  Private Sub btnApply_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) Handles btnApply.Click

    Select Case moFormFieldType
      Case FormFieldType.Table
        ' The lookarounds exclude the quotes, so for Table "Old" Begin only Old is replaced.
        UpdateText("(?<=Table\s"")" & ".*?(?=""\sBegin)")
      Case FormFieldType.Format
        ' Matches a colon, optional digits and the closing bracket, e.g. ":12>".
        UpdateText(":[0-9]*?>")
      Case FormFieldType.Code
        AddScript()
    End Select
  End Sub

  Private Sub btnOK_Click(ByVal sender As System.Object,
                          ByVal e As System.EventArgs) Handles btnOK.Click
    SetValues()
    Close()
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object,
                              ByVal e As System.EventArgs) Handles btnCancel.Click
    Close()
  End Sub

#End Region

#Region "   METHODS"

  Private Overloads Sub FillControls()

    ' Names not starting with "<@" are Format, "<@ Table" is Table, and any other "<@" name is
    ' Code.
    If moFormField.Name.StartsWith("<@").Equals(False) Then
      moFormFieldType = FormFieldType.Format
      lblValue.Text = "Format"
      cboValue.LoadWithArray(clOutputProService.FormatDefinitionsForComboBox(), False, Nothing)
    ElseIf moFormField.Name.StartsWith("<@ Table").Equals(True) Then
      moFormFieldType = FormFieldType.Table
      lblValue.Text = "Tabelle"
      cboValue.LoadWithArray(clOutputProService.SubTableList, False, Nothing)
    Else
      moFormFieldType = FormFieldType.Code
      lblValue.Text = "Skript"
      Dim oTagHandler As clTagHandler = New clTagHandler("list,62")
      SessionInfo.DataBlock.FillControlList(cboValue, oTagHandler, CType(SessionInfo.DataBlock.GetRow(eAgentur.xtbl.RE.Table, False), clRowIdentifier))
    End If

  End Sub

  Private Sub UpdateText(ByVal strPattern As String)
    Dim strExpression As String = System.Text.RegularExpressions.Regex.Match(txtValue.Text, strPattern).Value
    Dim strValue As String = String.Empty

    Select Case moFormFieldType
      Case FormFieldType.Format
        ' With no ":digits>" match, it falls back to ":>" or ">", so "Sum>" with key 3 becomes
        ' "Sum:3>".
        If strExpression.IsEmpty Then
          If txtValue.Text.Contains(":") Then
            strExpression = ":>"
          Else
            strExpression = ">"
          End If
        End If

        If cboValue.SelectedKey.IsNotEmpty Then
          strValue = ":" & cboValue.SelectedKey & ">"
        Else
          strValue = ">"
        End If
      Case FormFieldType.Table

        If strExpression.IsNotEmpty Then
          strValue = cboValue.SelectedKey
        Else
          ' Leaves the text untouched, since String.Replace throws on an empty search string.
          Exit Sub
        End If
    End Select

    ' String.Replace changes every occurrence of the matched string, not only the first match.
    txtValue.Text = txtValue.Text.Replace(strExpression, strValue)
  End Sub

  Private Sub AddScript()
    ' Inserts the include line after every "<@ " in the text.
    txtValue.Text = txtValue.Text.Replace("<@ ", $"<@ #Include {cboValue.SelectedKey}" & vbNewLine)
  End Sub

  Private Overloads Sub GetValues()
    txtValue.Text = moFormField.Formula
  End Sub


  Private Overloads Sub SetValues()
    ' When any of the three differs, all three are overwritten with the same text.
    If moFormField.Name.Equals(txtValue.Text).Equals(False) OrElse moFormField.Default.Equals(txtValue.Text).Equals(False) OrElse
       moFormField.Formula.Equals(txtValue.Text).Equals(False) Then
      Changed = True
      moFormField.Name = txtValue.Text
      moFormField.Default = txtValue.Text
      moFormField.Formula = txtValue.Text
    End If
  End Sub

#End Region

End Class
