' Holds an exception type that carries the row identifier given to its constructor, and a factory
' that returns an IMAP or a POP3 implementation of ISimpleMailClient.
Imports Veldevik.Syntax.v9

Friend Class clFondsTransactionAccountsAreNoOposTypesException
    Inherits Exception

    ''' <summary>
    ''' The row identifier passed to the constructor, exposed read-only as FondsTransaction.
    ''' </summary>
    Private mriBD As clRowIdentifier

    Public Sub New(riBD As clRowIdentifier)
        mriBD = riBD
    End Sub

    Public ReadOnly Property FondsTransaction As clRowIdentifier
        Get
            Return mriBD
        End Get
    End Property
End Class

Public Class clMailClientFactory


    ''' <summary>
    ''' Returns an unconnected client; the caller must call Connect before using it.
    ''' </summary>
    Public Shared Function CreateIMap4Client() As ISimpleMailClient
        Return New clIMap4Client()
    End Function

    ''' <summary>
    ''' Erzeugt einen POP3 Client.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreatePop3Client() As ISimpleMailClient
        Return New clPOP3
    End Function
End Class
