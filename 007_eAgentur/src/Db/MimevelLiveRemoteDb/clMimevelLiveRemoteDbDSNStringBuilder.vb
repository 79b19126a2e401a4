' Holds a remote API endpoint as a base address plus an API key, and converts these two values to
' and from one connection string of the form base?apikey=key. Setting ConnectionString parses the
' value as a Uri, keeps only the root of the address and takes the apikey query item. Reading it
' rebuilds the string through ToString, so any path and other query items are dropped.
Imports System.Data.Common

Namespace Db.MimevelLiveRemoteDb
    Friend Class clMimevelLiveRemoteDbDSNStringBuilder
        Inherits DbConnectionStringBuilder

        Friend Sub New(strUrl As String, strApiKey As String)
            MyBase.New()
            Me.ServerSchemeAndHost = strUrl
            Me.ApiKey = strApiKey
        End Sub

        Public Sub New(strDSN As String)
            MyBase.New()
            Me.ConnectionString = strDSN
        End Sub

        Public Overrides Function ToString() As String
            Return Me.ServerSchemeAndHost & String.Format("?apikey={0}", Me.ApiKey)
        End Function

        ''' <summary>
        ''' This throws unless ServerSchemeAndHost is an absolute URI.
        ''' </summary>
        Public ReadOnly Property Host As String
            Get
                Return New Uri(Me.ServerSchemeAndHost).Host
            End Get
        End Property

        Private _ServerSchemeAndHost As String = "https://remote-db.service.example"
        Public Property ServerSchemeAndHost As String
            Get
                Return Me._ServerSchemeAndHost
            End Get
            Set(value As String)
                Me._ServerSchemeAndHost = value
            End Set
        End Property

        Private _ApiKey As String
        Public Property ApiKey As String
            Get
                Return Me._ApiKey
            End Get
            Set(value As String)
                Me._ApiKey = value
            End Set
        End Property

        Public Property ConnectionString As String
            Get
                Return Me.ToString
            End Get
            Set(value As String)
                Dim u As New Uri(mdTools.Coalesce(value, "https://remote-db.service.example/apikey=xxxxxxxxxx"))
                Me.ServerSchemeAndHost = New Uri(u, "/").ToString
                For Each strItm As String In u.Query.TrimStart("?"c).Split("&"c)
                    Dim part() As String = strItm.Split("="c)
                    If part(0).EqualsCI("apikey") Then
                        Me.ApiKey = part(1)
                    End If
                Next
            End Set
        End Property

    End Class
End Namespace
