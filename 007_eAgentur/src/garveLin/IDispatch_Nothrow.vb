Imports System.Runtime.InteropServices

Namespace Global.garveLin.Net.Tools.COMInterfaces

    ''' <summary>
    ''' IDispatch mit HRESULT-Rückgaben statt Ausnahmen. Die Reihenfolge der Methoden folgt der COM-Vtable; nach
    ''' GetIDsOfNames wird nichts aufgerufen.
    ''' </summary>
    <ComImport, Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDispatch_Nothrow
        <PreserveSig> Function GetTypeInfoCount(ByRef pctinfo As Integer) As Integer
        <PreserveSig> Function GetTypeInfo(iTInfo As Integer, lcid As Integer, ByRef ppTInfo As IntPtr) As Integer
        <PreserveSig> Function GetIDsOfNames(ByRef riid As Guid, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPWStr)> rgszNames As String(), cNames As Integer, lcid As Integer, <Out, MarshalAs(UnmanagedType.LPArray)> rgDispId As Integer()) As Integer
    End Interface

End Namespace
