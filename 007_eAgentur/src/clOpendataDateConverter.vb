' JSON date converter whose format defaults to date-only, or uses any format string passed to the
' second constructor.
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Converters

''' <summary>
''' Converter für Datumswerte; YYYY-MM-DD
''' </summary>
Public Class clOpenDataDateConverter
    Inherits IsoDateTimeConverter

    Sub New()
        Me.DateTimeFormat = "yyyy-MM-dd"

    End Sub

    Sub New(strFormat As String)
        Me.DateTimeFormat = strFormat
    End Sub
End Class
