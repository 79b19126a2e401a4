' Performs an unlock as soon as the session is created and reports the outcome as a small JSON
' object, either OK or ERROR with the collected warning text. The lock action is kept as Data so
' GetData can read its result afterwards.
Imports Newtonsoft.Json
Imports eAgentur

Public Class clLockSession
    Inherits clSession(Of clSessionInfo.clLockAction)

    Public Overrides Property Data As clSessionInfo.clLockAction

    Sub New(DataBlock As clDataBlock, url As clUrl)
        MyBase.New(DataBlock)
        ' The lock target is the owner plus table ID and key joined by a space, e.g. table 21 and
        ' key 7 give "21 7"; the flags combine the finished and soft unlock modes.
        Data = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enUnlock_finished Or clSessionInfo.enLockAction.enUnlock_soft, url.Owner, url.TableID & " " & url.Key)
        Data.LockAction()
    End Sub

    Public Overrides ReadOnly Property Page As clJSONPage
        Get
            Return New clJSONPage() With {.Url = "/Edit/Lock/Key:MRU", .Name = "Locking"}
        End Get
    End Property

    Public Overrides ReadOnly Property SubNavigation As List(Of clJSONPage)
        Get
            Return New List(Of clJSONPage)
        End Get
    End Property

    Overrides Function GetData() As String
        If Data.Success Then
            Return "{""Result"":""OK""}"
        Else
            ' Backslashes in the warning become underscores so they cannot start escapes in this
            ' hand-built JSON string.
            Return "{""Result"":""ERROR"", ""Error"":""" & Data.GetWarnMessage(True, True).Replace("\", "_") & """}"
        End If
    End Function

End Class
