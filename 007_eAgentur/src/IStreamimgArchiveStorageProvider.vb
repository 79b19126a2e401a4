Imports System.IO

''' <summary>
''' Optionales Interface eines Archivspeichers, der Dateien direkt als Stream liest und schreibt,
''' ohne sie erst vollständig in den Speicher zu laden.
''' </summary>
Public Interface IStreamimgArchiveStorageProvider
    Function OpenReadStream(strFilePath As String, ridEvent As clRowIdentifier) As Stream
    Function OpenWriteStream(strFilePath As String, ridEvent As clRowIdentifier, compressData As Boolean) As Stream
    ''' <summary>Schließt einen mit OpenWriteStream geöffneten Stream ab und gibt den Speicherpfad zurück.</summary>
    Function CommitWriteStream(oStm As Stream, strFilePath As String) As String
End Interface
