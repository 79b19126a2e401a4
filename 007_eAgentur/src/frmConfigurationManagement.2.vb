Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Security.Claims
Imports eAgentur.Core
Imports eAgentur.Gitlab
Imports OutputPro.Core
Partial Class frmConfigurationManagement
    Inherits frmManagedForm

    ''' <summary>
    ''' InitializeComponent runs before Initialized is set, so that flag only becomes true once
    ''' every designer control exists. The base form receives the data block and a fixed True for
    ''' every instance of this screen.
    ''' </summary>
    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, True)

        ' Diese Methode ist für den Designer erforderlich.
        InitializeComponent()

        'Diese Zeile nicht löschen
        Initialized = True

    End Sub

#Region "Members"


#End Region

#Region "Properties"

#End Region

#Region "Methods"


#End Region



End Class
