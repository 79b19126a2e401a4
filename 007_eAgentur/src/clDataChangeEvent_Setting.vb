''' <summary>
''' After an update of the row keyed "WebServerSettings" that changed 93001, clears the REST clients
''' held by mdRestClients. For every event it also starts a background call that asks the live
''' backend client to refresh its setting cache, provided the backend version is above a fixed
''' threshold.
''' </summary>
Public Class clDataChangeEvent_Setting
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        Try
            ' Only the exact combined After and Update flags match this case.
            Select Case CoreFlags(lType)
                Case clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Update
                    If oRowNew.Key.Equals("WebServerSettings") AndAlso oDiffRow.ContainsField("93001") Then
                        ' Webserver Cache leeren
                        mdRestClients.ClearClients()

                    End If
            End Select
            ' This runs for every event type. Run does not wait for it, and errors inside the
            ' thread are outside this Try.
            StartInThread(Sub()
                              If mdEService.GetMimevelLiveVersion > New Version("5.31.0323") Then
                                  mimevelLiveClient.RefreshCache(mimevel.apiclient.mimevelLive.backoffice.api.v1.system.cache.RefreshCacheType.Setting)
                              End If

                          End Sub)

        Catch ex As Exception
            LogException("clDataChangeEvent_WebServerSettings:Run", ex)
        End Try
        Return Nothing
    End Function


End Class
