' Wraps a printer device context. CreatePrinterDc reads the default printer's DEVNAMES block,
' takes the driver, device and port strings from it, and passes them with the DEVMODE to CreateDC.
' Dispose deletes the context and zeroes HDC, so a second Dispose does nothing.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class clHDCWrapper

    <DllImport("gdi32.dll")>
    Friend Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' A device context of the default printer, made from its DEVNAMES and DEVMODE.
    ''' </summary>
    Friend Shared Function CreatePrinterDc() As IntPtr
        Dim oSettings As New PrinterSettings
        Dim hDevNames As IntPtr = oSettings.GetHdevnames()
        Dim hDevMode As IntPtr = oSettings.GetHdevmode()
        Try
            Dim pDevNames As IntPtr = GlobalLock(hDevNames)
            Dim oNames As New DEVNAMES
            Marshal.PtrToStructure(pDevNames, oNames)
            ' DEVNAMES offsets count characters, and Unicode characters take two bytes; offset 4
            ' means byte 8.
            Dim strDriver As String = Marshal.PtrToStringUni(pDevNames + oNames.wDriverOffset * 2)
            Dim strDevice As String = Marshal.PtrToStringUni(pDevNames + oNames.wDeviceOffset * 2)
            Dim strPort As String = Marshal.PtrToStringUni(pDevNames + oNames.wOutputOffset * 2)
            GlobalUnlock(hDevNames)
            Dim pDevMode As IntPtr = GlobalLock(hDevMode)
            Dim hdc As IntPtr = CreateDC(strDriver, strDevice, strPort, pDevMode)
            GlobalUnlock(hDevMode)
            Return hdc
        Finally
            ' The handles from PrinterSettings belong to the caller. They are freed even if
            ' CreateDC throws.
            GlobalFree(hDevNames)
            GlobalFree(hDevMode)
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If HDC <> IntPtr.Zero Then
            DeleteDC(HDC)
            HDC = IntPtr.Zero
        End If
    End Sub

End Class
