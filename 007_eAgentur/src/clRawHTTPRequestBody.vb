Imports System.IO
Imports mimevel.crypto
Imports mimevel.apiclient
Imports mimevel.common.Exceptions
Imports Microsoft.Win32
Public Class clRawHttpRequestBody
    Implements IHttpRequestBody

    Private moData As Byte()
    Private mstrContentType As String

    Sub New(ByVal data As Byte(), ByVal contentType As String)
        moData = data
        mstrContentType = contentType
    End Sub

    Public Function GetContentType() As String Implements IHttpRequestBody.GetContentType
        Return mstrContentType
    End Function

    Private Function GetMimeData() As Byte() Implements IHttpRequestBody.GetMimeData
        Return moData
    End Function
End Class

Public Class clMimeData
    Implements IHttpRequestBody

    ''' <summary>
    ''' eine Datenstruktur um einen Mime Abschnitt zu beschreiben
    ''' </summary>
    <DebuggerDisplay("MimePart {Header}={DebuggerDisplayText}")> _
    Structure MimePart
        ''' <summary>
        ''' der Kopf des Abschnitts in der Syntax Key=value
        ''' </summary>
        Dim Header As String

        ''' <summary>
        ''' die binären Daten des Abschnitts
        ''' </summary>
        Dim Data As Byte()

        ''' <summary>
        ''' die Daten so wiedergeben, dass man sie auf einen SChnellblick verstehen kann
        ''' </summary>
        Public ReadOnly Property DebuggerDisplayText As String
            Get
                If Data IsNot Nothing AndAlso TypeOf Data Is Byte() Then
                    Return clHexDump.ToHex(Data, 200)
                ElseIf Data IsNot Nothing Then
                    Return MakeText(Data)
                Else
                    Return ""
                End If
            End Get
        End Property
    End Structure

    Public Class clAdvancedByteArray
        Private _buffer() As Byte = Nothing
        Public BytesAvailable As Int32 = 0
        Private ReadOffset As Int32 = 0

        ''' <summary>
        ''' Die Buffer Daten ausgeben - mit fixer Länge (Achtung hier wird kopiert) Verfügbar
        ''' </summary>
        Public ReadOnly Property Data() As Byte()
            Get

                If _buffer Is Nothing Then
                    Return _buffer
                End If

                'wenn der tatsächliche Anfang des Buffers ungleich seinem sinnvollen Inhalt ist, 
                If ReadOffset > 0 Then
                    'verschieben wir ihn an den wahren Anfang
                    Array.Copy(_buffer, ReadOffset, _buffer, 0, BytesAvailable)
                End If

                'unnötige Daten wegschneiden
                Array.Resize(_buffer, BytesAvailable)

                'und zurück geben
                Return _buffer
            End Get
        End Property

        Public Sub Append(ByVal vData() As Byte)
            'noch überhaupt keine Dateien vorhanden -> einfach übertragen
            If _buffer Is Nothing Then
                _buffer = DirectCast(vData.Clone(), Byte())
                BytesAvailable = _buffer.Length
                Exit Sub
            End If

            'tatsächlicher Ende des Buffers
            Dim oldEnd As Int32 = BytesAvailable + ReadOffset
            Dim newEnd As Int32 = BytesAvailable + ReadOffset + vData.Length

            'Buffer auf jeden Fall auf Platz für vorbereiten
            If newEnd > _buffer.Length Then
                Array.Resize(_buffer, newEnd * 11 \ 10 + 100)
            End If

            'vData an die stelle kopieren
            vData.CopyTo(_buffer, oldEnd)

            'Die sinnvollen Daten gehen vom Anfang des Lesebereiches bis ans Ende des Schreibbereiches ('BytesAvailable + ReadOffset')
            'aber die Readoffset-Bytes sollen ja gar nicht enthalten sein. Deswegen ziehen wir selbige wieder ab
            BytesAvailable = newEnd - ReadOffset

        End Sub

        Public Sub Append(ByVal strData As String)
            Append(System.Text.Encoding.UTF8.GetBytes(strData))
        End Sub

        ''' <summary>
        ''' Diese Funktion als "Datenpumpe" benutzen, um Teile des Buffers herauszugeben ohne sie zu kopieren
        ''' </summary>
        ''' <param name="nLength">wieviel Bytes maximal entnommen werden können</param>
        ''' <returns>die tatsächlich entnommenen Bytes</returns>
        Public Function Read(ByVal nLength As Int32) As Byte()
            'Ist denn noch soviel übrig?
            If nLength > BytesAvailable Then
                nLength = BytesAvailable
            End If

            'damit können wir einen Sonderfall abhandeln
            If nLength = 0 Then
                Return Array.Empty(Of Byte)()
            Else
                'erzeuge einen Rückgabepuffer
                Dim retval(nLength - 1) As Byte
                'kopiere die Bytes dadrein
                Array.Copy(_buffer, ReadOffset, retval, 0, nLength)

                'aktualisiere die internen Zeiger auf die Buffer-Daten
                ReadOffset += nLength
                BytesAvailable -= nLength

                'slide den Bufferoffset ran, wenn wir über die hälfte hinaus in der Bufferfüllung sind
                If ReadOffset > _buffer.Length \ 2 Then
                    Array.Copy(_buffer, ReadOffset, _buffer, 0, BytesAvailable)
                    ReadOffset = 0
                End If

                'geb die Daten zurück
                Return retval
            End If

        End Function
    End Class

    ''' <summary>
    ''' die Abschnitte des MimeData
    ''' </summary>
    Public Property Parts() As New List(Of MimePart)

    Sub New()
        Boundary = GetRandomTag()
    End Sub

    ''' <summary>
    ''' das verwendete Trennzeichen fuer die Mimestruktur.
    ''' </summary>
    Public Property Boundary As String

    ''' <summary>
    ''' einen Textabschnitt zu den Daten hinzufügen
    ''' </summary>
    ''' <param name="strName">Name des Feldes</param>
    ''' <param name="strData">Daten des Feldes</param>
    Public Sub AddPart(ByVal strName As String, ByVal strData As String)
        Dim part As MimePart = New MimePart()
        part.Header = "Content-Disposition: form-data; name=""" & strName & """"
        part.Data = System.Text.Encoding.UTF8.GetBytes(strData)
        Parts.Add(part)
    End Sub

    ''' <summary>
    ''' fügt dem Requestbody ein Zip-codiertes XML-Element hinzu.
    ''' </summary>
    ''' <param name="strName">Name des Feldes</param>
    ''' <param name="arrBytes">Binärdaten des XML</param>
    ''' <param name="oFiles">die anzuhängenden Files</param>
    Public Sub AddXMLAsZippedFile(ByVal strName As String, ByVal arrBytes As Byte(), ByVal oFiles As IEnumerable(Of clZipFileEntry))
        Dim part As MimePart = New MimePart()
        part.Header = "Content-Disposition: form-data; name=""" & strName & """; filename=""zippedData.zip""" & vbCrLf & "Content-Type: application/zip"
        Dim strm As MemoryStream

        'die mitgegebene XML-Datei, sowie alle weiteren Dateien in ein memorystream zippen und zurückgeben
        strm = StreamZip(New MemoryStream(arrBytes), oFiles)
        If strm Is Nothing Then
            Throw New MimevelException("clMimeData.AddXMLAsZippedFile: zipped stream could not be created. See Systemlog table for more information")
        Else
            Dim arrData() As Byte = strm.ToArray

            'DEBUG-Funktion um zu sehen, ob in einem Testsystem die gewünschten Daten versendet werden
            If oFiles IsNot Nothing AndAlso IsNotEmpty(GetDebugFlag("XMLTRANSFER_DEBUG")) Then
                File.WriteAllBytes(Path.GetTempPath & Path.DirectorySeparatorChar & SoftwareName & "_clMimeData_AddXmlAsZippedFile_" & DateTime.Now.ToString("yyyy-MM-dd_HHmmss-") & DateTime.Now.Ticks.ToString & ".zip", arrData)
            End If

            part.Data = arrData
        End If

        Parts.Add(part)
    End Sub

    ''' <summary>
    ''' einen Textabschnitt zu den Daten hinzufügen
    ''' </summary>
    ''' <param name="strName">Name des Feldes</param>
    ''' <param name="oFiles">die anzuhängenden Files</param>
    ''' <param name="strXML">Daten des Feldes</param>
    Public Sub AddXMLAsZippedFile(ByVal strName As String, ByVal strXML As String, ByVal oFiles As IEnumerable(Of clZipFileEntry))
        AddXMLAsZippedFile(strName, System.Text.Encoding.UTF8.GetBytes(strXML), oFiles)
    End Sub


    ''' <summary>
    ''' einen Dateiabschnitt zu den Daten hinzufügen
    ''' </summary>
    ''' <param name="strName">Name des Feldes</param>
    ''' <param name="contentType">Content-Type Header der Datei</param>
    ''' <param name="arrBytes">Binärdaten des Abschnitts</param>
    Public Sub AddFile(ByVal strName As String, ByVal contentType As String, ByVal arrBytes As Byte())
        Dim part As MimePart = New MimePart()
        part.Header = "Content-Disposition: form-data; name=""" & strName & """; filename=""" & strName & """" & vbCrLf & "Content-Type: application/octet-stream"
        part.Data = arrBytes
        Parts.Add(part)
    End Sub

    ''' <summary>
    ''' liefert die Mimedaten als einzelne Bytes aus
    ''' </summary>
    ''' <returns>Der komplette MimeBody als Bytearray</returns>
    Public Function GetMimeData() As Byte() Implements IHttpRequestBody.GetMimeData
        Dim dt As New clAdvancedByteArray

        For Each part As MimePart In Parts
            dt.Append("--" & Boundary & vbCrLf)
            dt.Append(part.Header & vbCrLf & vbCrLf)
            dt.Append(part.Data)
            dt.Append(vbCrLf)
        Next
        dt.Append("--" & Boundary & "--")

        Return dt.Data()
    End Function

    Function GetMimeHeader() As String
        Return "Content-Type: " & GetContentType() & vbCrLf
    End Function

    Public Function GetContentType() As String Implements IHttpRequestBody.GetContentType
        Return "multipart/form-data; boundary=" & Boundary
    End Function

    ''' <summary>
    ''' liefert den mimetyp einer Datei im Dateisystem zurück
    ''' Dazu wird primär die FileExtensin der Datei in die Registry geschaut,
    ''' wenn dort nichts gefunden wird, wird der Typ aun der Datensignatur im Dateivorder erkannt.
    ''' Wenn gar nichts gefunden wird, kommt „Application/unknown“ zurück.
    ''' </summary>
    ''' <param name="strFN"></param>
    ''' <returns>den entsprechenden Mimetyp der Datei</returns>
    Public Shared Function GetMimeType(ByVal strFN As String) As String

        Dim strFileExtension As String = ""
        Dim strType As String = APIClient.GetMimeType(strFN, strFileExtension)

        If strType.EndsWith("unknown") Then
            Using Key As RegistryKey = Registry.ClassesRoot.OpenSubKey("." & strFileExtension, False)
                If Key IsNot Nothing Then
                    strType = MakeText(Key.GetValue("Content Type"))
                End If
            End Using
        End If

        If Not IsNotEmpty(strType) Then
            Return "Application/unknown"
        Else
            Return strType
        End If
    End Function

    ''' <summary>
    ''' hier kann eine zufällige Trennmarkierung erzeugt werden, die in der Eincodierung des Body verwendet werden kann.
    ''' </summary>
    Function GetRandomTag() As String
        Dim result As String

        Dim strTemp As String = eAgentur.Format(Now, "dd.MMMM.yyyy HH:mm:ss", Nothing) & Environment.MachineName & "\" & Environment.UserName
        result = clCryptoAPI.CreateHash(strTemp)

        Return Left("-----------------------------------------", Len("-----------------------------------------") - Len(result)) & result
    End Function

End Class
