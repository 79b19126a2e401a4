' Holds one error report: where it arose, its text, a numeric code, a log severity, extra caller
' data and a target row identifier. A Number of 0 means no error; IsOk and IsError test for it,
' and the constructor sets it.
Imports eAgentur
Imports Microsoft.Extensions.Logging

Namespace Global.garveLin
Public Class clError
  Private _Line As Integer
  Private _Description As String
  Private _Source As String
  Private _Number As Integer 'Errorcode
  Private _Severity As LogLevel  'Schwere des Fehlers
  Private _AdditionalInfo As String 'Für Errorcodes, welche in Daten und Bedeutung vom Aufrufer zur Verfügung gestellt/angefragt werden.
  Private _TargetIdentifier As clRowIdentifier

  ''' <summary>
  ''' Starts at 0 so that a new instance reports IsOk until a code is assigned.
  ''' </summary>
  Public Sub New()
    Number = 0
  End Sub


  Public Property Line As Integer
    Get
      Return _Line
    End Get
    Set(ByVal value As Integer)
      _Line = value
    End Set
  End Property


  Public Property Description As String
    Get
      Return _Description
    End Get
    Set(ByVal value As String)
      _Description = value
    End Set
  End Property

  Public Property Source As String
    Get
      Return _Source
    End Get
    Set(ByVal value As String)
      _Source = value
    End Set
  End Property

  Public Property Number As Integer
    Get
      Return _Number
    End Get
    Set(ByVal value As Integer)
      _Number = value
    End Set
  End Property

  Public Property Severity As LogLevel
    Get
      Return _Severity
    End Get
    Set(ByVal value As LogLevel)
      _Severity = value
    End Set
  End Property

  Public Property AdditionalInfo As String
    Get
      Return _AdditionalInfo
    End Get
    Set(ByVal value As String)
      _AdditionalInfo = value
    End Set
  End Property

  Public Property TargetIdentifier As clRowIdentifier
    Get
      Return _TargetIdentifier
    End Get
    Set(ByVal value As clRowIdentifier)
      _TargetIdentifier = value
    End Set
  End Property

  Public ReadOnly Property SeverityAndDescription As String
    Get
      ' The numeric value of the LogLevel indexes the mdLogger label array, giving "label:
      ' description".
      Return mdLogger.garrSyslogSeverityFriendlyStrings(Severity) & ": " & Description
    End Get
  End Property


  Public ReadOnly Property IsError As Boolean
    Get
      ' Only Number decides the state; Severity and Description play no part in it.
      Return Number <> 0
    End Get
  End Property

  Public ReadOnly Property IsOk As Boolean
    Get
      Return Number = 0
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' MyBase.ToString yields the type name, and Line and Number are converted with CStr before the
    ' text is joined.
    Return MyBase.ToString + " Line: " + CStr(Line) + " Number: " + CStr(Number) + " Description: " + Description + " Source: " + Source
  End Function
End Class

End Namespace
