Imports mimevel.apiclient.mimevelLive.backoffice.api.v1.system.cache

''' <summary>
''' Leert den Scriptmanagercache und updatet den Mimevel API Server Cache
''' </summary>
''' <remarks></remarks>
Public Class clDataChangeEvent_ScriptManagerCache
    Inherits clDataChangeEventMgr.clMessage

    Private vb As clVBA

    Public Sub New()
    End Sub

    Public Sub New(vb As clVBA)
        Me.vb = vb
    End Sub

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        'Scriptmanagercache Leeren
        ScriptManager.ClearCache()


        ' The remote refresh runs in the background so the change is not held up by it, and only
        ' when a client exists and the server version is above 5.31.0323.
        StartInThread(Sub()
                          'Caches invalidieren. Achtung, das kostet dann später auch bei nächsten Abfragen wieder Zeit! (daher nicht auf allen Maschinen gleichzeitig ausführen)
                          If MimevelLiveClient IsNot Nothing AndAlso GetMimevelLiveVersion() > New System.Version("5.31.0323") Then MimevelLiveClient.RefreshCache(RefreshCacheType.Script)
                      End Sub)
        Return Nothing
    End Function


End Class
