''' <summary>Class for results of <see cref="clFetchEMailHelper.ParseServerHostWithParams"/></summary>
Public Class clServerHostWithParamsInfo

    ''' <summary>The host name part of the given string</summary>
    Public Host As String

    ''' <summary>0 if port not explicitly specified, otherwise a real port number except -1.</summary>
    Public Port As Integer = 0

    ''' <summary>Name/value pairs that were after the host and port part in the spec.</summary>
    Public AdditionalAttributes As New Dictionary(Of String, Object)

    ''' <summary>Alias for HasFlag("starttls")</summary>
    Public ReadOnly Property StartTLS As Boolean
        Get
            Return Me("starttls")
        End Get
    End Property

    ''' <summary>Alias for HasFlag("ssl") OrElse HasFlag("tls")</summary>
    Public ReadOnly Property SSL As Boolean
        Get
            Return Me("ssl") OrElse Me("tls")
        End Get
    End Property

    ''' <summary>Alias for HasFlag("notls")</summary>
    Public ReadOnly Property NoTLS As Boolean
        Get
            Return Me("notls")
        End Get
    End Property

    ''' <summary>Alias for HasFlag("nocertcheck")</summary>
    Public ReadOnly Property NoCertCheck As Boolean
        Get
            Return Me("nocertcheck")
        End Get
    End Property

    ''' <summary>Alias for HasFlag("nocertrevocationcheck")</summary>
    Public ReadOnly Property NoCertRevocationCheck As Boolean
        Get
            Return Me("nocertrevocationcheck")
        End Get
    End Property

    ''' <summary>Returns True if specified option did appear in spec.</summary>
    ''' <param name="flag">Must be the lower case option name. Can be an option with value, but then only if HasFlag(string) returns True.</param>
    Default Public ReadOnly Property HasFlag(flag As String) As Boolean
        Get
            Return Me.AdditionalAttributes.ContainsKey(flag)
        End Get
    End Property


    ''' <summary>True if the option "oauth2" did appear in spec.</summary>
    Public ReadOnly Property OAuth2 As Boolean
        Get
            Return Me.AdditionalAttributes.ContainsKey("oauth2")
        End Get
    End Property

End Class


Public Class clFetchEMailHelper

    ''' <summary>Parses a server definition</summary>
    ''' <param name="strServer">
    ''' <paramref name="strServer"/> can have the host name part with adding params, e.g. "host:ssl,starttls".
    ''' If no port number in host name part, the defaults are selected depending on SSL, StartTLS. Otherwise the port number of the spec is used.
    ''' The host name part can be Punycode, too. Params are separated by ",". Only host name part is mandatory in the passed spec.
    ''' </param>
    ''' <returns>Nothing (VB) or null (C#) if strServer is Nothing or Emtpy</returns>
    ''' <remarks>
    ''' <para>Parammeters can be "notls", "starttls", "ssl", "tls", "X:Y" or "X=Y".</para>
    ''' </remarks>
    Public Shared Function ParseServerHostWithParams(strServer As String) As clServerHostWithParamsInfo
        If String.IsNullOrEmpty(strServer) Then Return Nothing
        Dim SHPI As New clServerHostWithParamsInfo

        Dim Splitted = strServer.Split(","c, ";"c)
        For iOption = 0 To Splitted.Length - 1
            If iOption = 0 Then
                Dim Temp = Splitted(0).Split(":"c)
                SHPI.Host = Temp(0)
                If Temp.Length = 2 Then
                    Integer.TryParse(Temp(1), SHPI.Port) '0 possible
                End If
            Else
                Dim Temp = Splitted(iOption).Split(":"c, "="c)
                SHPI.AdditionalAttributes.Add(Temp(0), If(Temp.Length > 1, Temp(1), Nothing))
            End If
        Next

        Return SHPI
    End Function
End Class
