Imports Newtonsoft.Json
Imports eAgentur

''' <summary>
''' Runs a script of the program, named by the parameter script=Module.Proc, for the entry of the
''' URL (Table:XX/Key:../Owner:..): GET answers its result as JSON, POST hands it the JSON it sent.
''' </summary>
Public Class clInvokeSession
    Friend DataBlock As clDataBlock
    Private Url As clUrl

    Sub New(DataBlock As clDataBlock, url As clUrl)
        Me.DataBlock = DataBlock
        Me.Url = url
        If Not url.Parameters.ContainsKey("script") Then Throw New Exception("Invoke-Schnittstelle benötigt unbedingt die Angabe script=Modul.Funktion in der URL.")
    End Sub

    Private Function Invoke(ParamArray Args As Object()) As Object
        Dim arrScript = Url.Parameters("script").Split("."c)
        SyncLock DataBlock
            Return New clVBA(DataBlock, "dalmeRia").ExecuteScript(arrScript(0), arrScript.Last(), Args)
        End SyncLock
    End Function

    Sub SetData(DataBlock As clDataBlock, ID As String, Owner As String, value As String)
        Invoke(New clRowIdentifier(ID, Owner, Url.TableID), value)
    End Sub

    Function GetData() As String
        Return JsonConvert.SerializeObject(Invoke(New clRowIdentifier(Url.Key, Url.Owner, Url.TableID)), Formatting.Indented)
    End Function

End Class
