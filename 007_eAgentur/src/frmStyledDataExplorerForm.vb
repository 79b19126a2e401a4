' Provides a base window class that passes both constructors straight to frmDataExplorerForm. Its
' nested Win32 class holds user32 imports to get a window's system menu, show a menu as a popup
' and redraw a window.
Imports System.Runtime.InteropServices

''' <summary>
''' Base of the program's main and module windows (frmMain, frmTaxDeclaration, frmFrameMeldungen,
''' frmMandatorManagementDataExplorerForm); Win32 holds the window calls of its caption bar.
''' </summary>
Public Class frmStyledDataExplorerForm
    Inherits frmDataExplorerForm

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The optional arguments are passed on unchanged.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, Optional strConfigurationName As String = "", Optional bWithWiedervorlage As Boolean = False, Optional bInitialFill As Boolean = True)
        MyBase.New(DataBlock, strConfigurationName, bWithWiedervorlage, bInitialFill)
    End Sub

    Public NotInheritable Class Win32
        Public Const TPM_TOPALIGN As Integer = &H0
        ''' <summary>
        ''' With TPM_RETURNCMD, TrackPopupMenuEx returns the ID of the chosen command instead of
        ''' sending it to the window.
        ''' </summary>
        Public Const TPM_RETURNCMD As Integer = &H100

        <DllImport("user32.dll")>
        Public Shared Function GetSystemMenu(hWnd As IntPtr, bRevert As Boolean) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Public Shared Function TrackPopupMenuEx(hMenu As IntPtr, uFlags As Integer, x As Integer, y As Integer, hWnd As IntPtr, lptpm As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' EntryPoint binds the managed name RedrawWindowFull to user32's RedrawWindow.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="RedrawWindow")>
        Public Shared Function RedrawWindowFull(hWnd As IntPtr, lprcUpdate As IntPtr, hrgnUpdate As IntPtr, flags As UInteger) As Boolean
        End Function
    End Class
End Class
