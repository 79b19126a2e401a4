' Collects the outcome of an OpenData run: error messages, missing field names per row, related
' persons per exported row, the key recorded for each exported row, and per-file information in
' FileInfos. Errors, MissingFields, ExportedPersons and FileInfos hand out the stored collections,
' so callers fill them directly. Exported data can only be added through AddExportedData, because
' its property returns a copy.
Imports System.ComponentModel

Public Class clOpenDataMetaInfo
  Private mColErrors As New Generic.List(Of String)
  Private mDictMissingFields As New Generic.Dictionary(Of clRowIdentifier, Generic.List(Of String))
  Private mDictExportedPersons As New Generic.Dictionary(Of clRowIdentifier, Generic.List(Of clRowIdentifier))
  Private mDictExportedData As New Generic.Dictionary(Of clRowIdentifier, String)


  Public Sub New()
  End Sub

  Public Sub New(strOpendataOwner As String)
    Me.OpendataOwner = strOpendataOwner
  End Sub

  Public Property OpendataOwner As String
  Public Property FileInfos As Generic.List(Of clOpenDataFileInfo) = New Generic.List(Of clOpenDataFileInfo)

  Public ReadOnly Property Errors As Generic.List(Of String)
    Get
      Return mColErrors
    End Get
  End Property

  Public ReadOnly Property MissingFields As Generic.Dictionary(Of clRowIdentifier, Generic.List(Of String))
    Get
      Return Me.mDictMissingFields
    End Get
  End Property

  Public ReadOnly Property ExportedPersons As Generic.Dictionary(Of clRowIdentifier, Generic.List(Of clRowIdentifier))
    Get
      Return mDictExportedPersons
    End Get
  End Property

  ''' <summary>
  ''' Builds a new dictionary from the stored entries on each call, so adding to or removing from
  ''' the result never changes this instance.
  ''' </summary>
  Public ReadOnly Property ExporedData As Generic.Dictionary(Of clRowIdentifier, String)
    Get
      Return New Generic.Dictionary(Of clRowIdentifier, String)(mDictExportedData)
    End Get
  End Property

  ''' <summary>
  ''' Keeps the first key recorded for an id; later calls with the same id are ignored instead of
  ''' throwing or overwriting.
  ''' </summary>
  Public Sub AddExportedData(oId As clRowIdentifier, strOpenDataKey As String)
    If Not mDictExportedData.ContainsKey(oId) Then
      mDictExportedData.Add(oId, strOpenDataKey)
    End If
  End Sub

  Public Class clOpenDataFileInfo
    Public Property Key As String
    Public Property Identifiers As Generic.List(Of clRowIdentifier) = New Generic.List(Of clRowIdentifier)
    Public Property FilePath As String
    Public Property ZipFilePath As String
    Public Property Data As Byte()
  End Class
End Class
