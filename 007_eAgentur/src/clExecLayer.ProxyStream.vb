' Stream wrapper that passes every member straight to BaseStream, so a derived class overrides
' only the calls it needs to change and inherits the rest. Properties such as CanSeek and Length
' report the wrapped stream's values. The proxy owns the wrapped stream: disposing it also
' disposes BaseStream.
Imports System.IO

Partial Public Class clExecLayer

    ''' <summary>
    ''' Reicht alle Aufrufe an BaseStream weiter; Ableitungen ersetzen einzelne davon.
    ''' </summary>
    Public Class ProxyStream
        Inherits Stream

        ''' <summary>
        ''' Protected so derived classes can read or write the wrapped stream directly while
        ''' overriding a member.
        ''' </summary>
        Protected ReadOnly BaseStream As Stream

        Public Sub New(ByVal oBaseStream As Stream)
            BaseStream = oBaseStream
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return BaseStream.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return BaseStream.CanSeek
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return BaseStream.CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return BaseStream.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return BaseStream.Position
            End Get
            Set(value As Long)
                BaseStream.Position = value
            End Set
        End Property

        Public Overrides Sub Flush()
            BaseStream.Flush()
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' Returns the wrapped stream's byte count, so 0 still means the end of the data.
            Return BaseStream.Read(buffer, offset, count)
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Return BaseStream.Seek(offset, origin)
        End Function

        Public Overrides Sub SetLength(value As Long)
            BaseStream.SetLength(value)
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            BaseStream.Write(buffer, offset, count)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The wrapped stream is disposed only on explicit disposal, so it cannot be used after
            ' the proxy is disposed.
            If disposing Then BaseStream.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Class
