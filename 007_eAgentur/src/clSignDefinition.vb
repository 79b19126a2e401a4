''' <summary>
''' The files of one signing task (clSignFilesInteraction), collected before the task is shown
''' in the custom form "Zusatzfunktionen_ViewSignatureTask" and handed to the signature service.
''' </summary>
Public Class clSignDefinition
    Private ReadOnly moDataBlock As clDataBlock
    Private ReadOnly mlstFiles As New List(Of clSignatureService.clSignatureDefinition)

    Public Sub New(ByVal oDataBlock As clDataBlock)
        moDataBlock = oDataBlock
    End Sub

    Public ReadOnly Property DataBlock As clDataBlock
        Get
            Return moDataBlock
        End Get
    End Property

    Public Sub AddFileToSign(ByVal oFileToSign As clSignatureService.clSignatureDefinition)
        mlstFiles.Add(oFileToSign)
    End Sub

    Public ReadOnly Property SignatureDefinitions As clSignatureService.clSignatureDefinition()
        Get
            Return mlstFiles.ToArray
        End Get
    End Property
End Class
