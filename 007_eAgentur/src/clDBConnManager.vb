Imports System.Threading

''' <summary>
''' Hält die Verbindung eines clExecLayer für den Aufrufer, bis Dispose sie wieder freigibt
''' (clExecLayer.BeginUseConnection). Befehle anderer Threads warten so lange.
''' </summary>
Public Class clDBConnManager
    Implements IDisposable

    Public ReadOnly ExecLayer As clExecLayer
    Private moLock As Object

    Friend Sub New(ByVal oExecLayer As clExecLayer, ByVal oLock As Object)
        ExecLayer = oExecLayer
        moLock = oLock
        Monitor.Enter(moLock)
    End Sub

    ''' <summary>
    ''' Gibt die Verbindung an oThread weiter: sie wird hier freigegeben, der Thread nimmt sie mit
    ''' BeginUseConnection; ein späteres Dispose ändert nichts mehr.
    ''' </summary>
    Public Sub TransferToThread(ByVal oThread As Thread)
        Dim oLock As Object = moLock
        moLock = Nothing
        If oLock IsNot Nothing Then Monitor.Exit(oLock)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moLock IsNot Nothing Then Monitor.Exit(moLock)
        moLock = Nothing
    End Sub
End Class
