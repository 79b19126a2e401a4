' Dialog for editing a formula. The constructor wraps the given formula string in a
' ucCalculateSelectEditor, which fills the form's control panel. The caller reads the edited
' formula back through GetFormel and refreshes the editor's argument list through UpdateFields.
' The editor's RequestAllSelectedTables event is re-raised unchanged by this form, so whoever owns
' the dialog must answer it.
Imports System.Windows.Forms
Imports mimevel

Public Class frmCalculateSelectEditor
    Inherits frmManagedForm

    Public Event RequestAllSelectedTables(sender As ucCalculateSelectEditor)

    Private moCalculateSelectEditor As ucCalculateSelectEditor

    Public Sub New(strFormel As String)
        MyBase.New()
        Me.InitializeComponent()

        Me.Initialized = True
        moCalculateSelectEditor = New ucCalculateSelectEditor(strFormel)
        AddHandler moCalculateSelectEditor.RequestAllSelectedTables, AddressOf SubmitRequestForAllSelectedTables

        Me.Icon = res.Instances.Icon("eAgentur")
        Me.SetTitle(_T("Formel bearbeiten", Nothing))

        Me.ControlPanel.Controls.Add(moCalculateSelectEditor)
        moCalculateSelectEditor.Dock = DockStyle.Fill
    End Sub

    Friend Sub UpdateFields()
        moCalculateSelectEditor.FillArguments()
    End Sub

    Friend Function GetFormel() As String
        Return moCalculateSelectEditor.GetFormula
    End Function

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub SubmitRequestForAllSelectedTables(sender As ucCalculateSelectEditor)
        RaiseEvent RequestAllSelectedTables(sender)
    End Sub

End Class
