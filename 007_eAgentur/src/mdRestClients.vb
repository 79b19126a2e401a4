' Caches REST client instances by interface category and partner name, so each configured
' partner's client is built once and reused. The name-based GetRestClient finds the partner's web
' setting and lets the setting-based overload build the client by reflection and store it. Both
' overloads read the shared nested dictionary under a lock. ClearClient drops every client of a
' setting's category, and ClearClients drops all of them.
Imports mimevel.apiclient
Imports mimevel.ericclient
Public Module mdRestClients
    Private apiClients As New Dictionary(Of String, Dictionary(Of String, Object))

    Public Function GetRestClient(Of T)(interfaceName As String, partnerName As String) As T
        Dim res As T
        Try
            SyncLock apiClients
                If Not apiClients.ContainsKey(interfaceName) Then
                    apiClients(interfaceName) = New Dictionary(Of String, Object)()
                End If
            End SyncLock
            If Not apiClients(interfaceName).ContainsKey(partnerName) Then

                Dim setting As clSettings.clWebSetting = Nothing
                For Each s As clSettings.clWebSetting In clSettings.clWebSettings.GetWebSettingsOfCategory(interfaceName)
                    If s.Name.Equals(partnerName) Then
                        setting = s
                        Exit For
                    End If
                Next

                ' Names are compared case-sensitively, and a missing setting fails with
                ' APIClientException.
                If setting Is Nothing Then Throw New APIClientException(String.Format("No settings found for interface {0} and partnerName {1}", interfaceName, partnerName))

                GetRestClient(Of T)(setting)
            End If

            SyncLock apiClients
                res = DirectCast(apiClients(interfaceName)(partnerName), T)
            End SyncLock

        Catch ex1 As APIClientException
            Throw
        Catch ex As Exception
            LogException("mdRestClients:GetRestClient", ex)
            Throw New APIClientException(ex.Message, ex)
        End Try
        Return res
    End Function


    Public Function GetRestClient(Of T)(oSetting As clSettings.clWebSetting) As T
        SyncLock apiClients
            If Not apiClients.ContainsKey(oSetting.Category) Then apiClients(oSetting.Category) = New Dictionary(Of String, Object)()
            If Not apiClients(oSetting.Category).ContainsKey(oSetting.Name) Then
                Try
                    ' T needs a public constructor taking the setting's hash map and the name.
                    ' Without one, GetConstructor returns Nothing and the call fails, which is
                    ' reported as APIClientException.
                    apiClients(oSetting.Category)(oSetting.Name) = DirectCast(GetType(T).GetConstructor({GetType(Dictionary(Of String, Object)), GetType(String)}).Invoke({oSetting.GetSettingHashMap(), oSetting.Name}), T)
                Catch ex As Exception
                    LogException("mdRestClients:GetRestClient", ex)
                    Throw New APIClientException(ex.Message, ex)
                End Try
            End If
            ' The cached object is cast to the requested T, so requesting a different type under
            ' the same keys throws InvalidCastException.
            Return DirectCast(apiClients(oSetting.Category)(oSetting.Name), T)
        End SyncLock
    End Function

    Friend Sub ClearClient(oSetting As clSettings.clWebSetting)
        SyncLock apiClients
            apiClients.Remove(oSetting.Category)
        End SyncLock
    End Sub

    Friend Sub ClearClients()
        SyncLock apiClients
            apiClients.Clear()
        End SyncLock
    End Sub

End Module
