' Declares the controls of a Windows Forms form built on frmManagedForm: group boxes, grids,
' buttons, date fields and search text boxes. It also declares two plain fields, one for a
' clGitlabApi instance and one for a clSessionInfo.clLockAction. Dispose frees the designer's
' component container and then hands off to the base class.
Imports eAgentur.clGitlabApi

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm

    'Designer von Windows Form benötigt
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, so assigning a new control to a
    ''' field moves its handlers to that control.
    ''' </summary>
    Friend WithEvents GroupBoxCommitMessage As ucCustomFormGroupBox
    Friend WithEvents txtCommitComment As ucCustomFormTextBox
    Friend WithEvents lvCommitFiles As ucCustomDataGridView
    Friend WithEvents btCheckFilesCommit As ucCustomFormButton
    Friend WithEvents GroupBoxLeft As ucCustomFormGroupBox
    Friend WithEvents GroubBoxRigth As ucCustomFormGroupBox
    Friend WithEvents lvCommits As ucDataGridView
    Friend WithEvents btLog As ucCustomFormButton
    Friend WithEvents groupLocalChanges As ucGroupBox
    Friend WithEvents btDeleteLokal As ucCustomFormButton
    ''' <summary>
    ''' These search fields and SearchAccountingItems all share the ucTextBoxWithClearAndTimout
    ''' type.
    ''' </summary>
    Friend WithEvents SearchSystemItems As ucTextBoxWithClearAndTimout
    Friend WithEvents SearchProductItems As ucTextBoxWithClearAndTimout
    Friend WithEvents SearchDalmeRiaItems As ucTextBoxWithClearAndTimout
    Friend WithEvents SearchCMSItems As ucTextBoxWithClearAndTimout
    Friend WithEvents SearchDataBaseItems As ucTextBoxWithClearAndTimout
    Friend WithEvents SearchSettingItems As ucTextBoxWithClearAndTimout
    Friend WithEvents Searchi18nItems As ucTextBoxWithClearAndTimout
    Friend WithEvents btDiff As ucCustomFormButton
    Friend WithEvents chkDeleteServer As ucCustomFormCheckBox
    Friend WithEvents txtCommitMessage As ucCustomFormTextBox
    Friend WithEvents lblCommitMessage As Label
    Friend WithEvents groupCommit As ucGroupBox
    Friend WithEvents groupPull As ucGroupBox
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents btCheckAll As ucCustomFormButton
    Friend WithEvents btUncheckAll As ucCustomFormButton
    Friend WithEvents Label1 As Label
    Friend WithEvents lblLastCommit As Label
    Friend WithEvents txtLastCommit As ucCustomFormTextBox
    Friend WithEvents lvSystemChanges As ucCustomDataGridView
    Friend WithEvents btGetChanges As ucCustomFormButton
    Friend WithEvents btApplyChanges As ucCustomFormButton
    Friend WithEvents btSubmitChanges As ucCustomFormButton
    Friend WithEvents tabAccountingConfig As TabPage
    Friend WithEvents lvAccountingChanges As ucCustomDataGridView
    Friend WithEvents SearchAccountingItems As ucTextBoxWithClearAndTimout
    Friend WithEvents btUncheckAllCommits As ucCustomFormButton
    Friend WithEvents btCheckAllCommits As ucCustomFormButton
    Friend WithEvents btClearFilter As ucCustomFormButton
    Friend WithEvents lblCommtiTo As ucCustomFormLabel
    Friend WithEvents lblCommitFrom As ucCustomFormLabel
    Friend WithEvents txtCommitTo As ucCustomFormDateField
    Friend WithEvents txtCommitFrom As ucCustomFormDateField

    ''' <summary>
    ''' This field has no WithEvents, so no Handles clause can bind to its events, and it stays
    ''' Nothing until assigned.
    ''' </summary>
    Private oGit As clGitlabApi
    ''' <summary>
    ''' Dispose below does not touch this field.
    ''' </summary>
    Private mLockAction As clSessionInfo.clLockAction

    ''' <summary>
    ''' The debugger steps over this method.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the container throws.
        Try
            ' When disposing is False, the call comes from finalization, where managed objects
            ' must be left alone; components stays Nothing if the designer created nothing to
            ' dispose.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The same flag is passed on so the base form frees its own resources consistently.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
