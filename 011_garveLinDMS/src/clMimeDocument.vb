' Reads MHT/MIME documents into a list of System.Net.Mail AttachmentBase parts plus a header
' collection, and writes the parts back out as multipart/related text. LoadMHT creates an
' MHTParser for each load. The parser runs a byte-level line reader whose text encoding and
' transfer decoding change from part to part, and it moves through the ReaderState values for
' document headers, part headers, part content and closing nested boundaries. OnEndPart turns each
' finished part into an Attachment or AlternateView, and S/MIME parts are verified with MimeKit
' and parsed again recursively. GetMHT fills the shared _MhtBuilder in a fixed order (header, one
' section per part, final boundary), and FinalizeMht then releases the builder.
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Mime
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' Provides object model for reading and writing MIME (.MHT) files.
''' </summary>
Public Class clMimeDocument
	Implements IDisposable, IEnumerable(Of AttachmentBase)

#Region "Public MHT output methods"

	''' <summary>
	''' Output buffer shared by all the Append helpers and AddFile. AppendMhtHeader creates it and
	''' FinalizeMht sets it back to Nothing, so appending only works between those two calls.
	''' </summary>
	Private _MhtBuilder As StringBuilder
	''' <summary>
	''' Boundary written into every MHT this class produces; the parser reads it back from the
	''' folded Content-Type header.
	''' </summary>
	Const _MimeBoundaryTag As String = "----=_NextPart_000_00"
	''' <summary>
	''' Sentinel boundary the parser uses while no real boundary is known. Under it, a document
	''' without multipart sections is read as a single part, and reaching the end of the stream is
	''' turned into a synthetic boundary line that flushes that part.
	''' </summary>
	Const _FakeMimeBoundaryTag As String = "----=_NextPart_000_00_aa_bb_cc_dd_fake"
    ''' <summary>
    ''' Leaves the part list empty and Headers returning Nothing until ParseMHT or LoadMHT is
    ''' called.
    ''' </summary>
    Public Sub New()

    End Sub

	''' <summary>
	''' The text is converted to UTF-8 bytes and then parsed like a stream.
	''' </summary>
	Public Sub New(ByVal strMHTText As String)
		ParseMHT(strMHTText)
	End Sub

	Public Sub New(ByVal oMHTStream As Stream)
		LoadMHT(oMHTStream)
	End Sub


#End Region

#Region "Headers"

	''' <summary>
	''' Header store whose lookups return an empty string instead of throwing when a header is
	''' missing.
	''' </summary>
	Public Class MailHeaderCollection

		''' <summary>
		''' The comparer ignores case, so "subject" and "Subject" refer to the same entry.
		''' </summary>
		Private headers As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

		Public Function ContainsKey(ByVal strKey As String) As Boolean

			Return headers.ContainsKey(strKey)

		End Function

		''' <summary>
		''' Get yields "" for an absent name; Set adds the name if it is new and overwrites it
		''' otherwise.
		''' </summary>
		Default Public Property Item(ByVal strKey As String) As String
			Get

				If headers.ContainsKey(strKey) Then

					Return headers.Item(strKey)

				End If

				Return ""

			End Get
			Set(value As String)

				If headers.ContainsKey(strKey) Then
					headers(strKey) = value
				Else
					headers.Add(strKey, value)
				End If

			End Set
		End Property

		Friend Sub Clear()
			headers.Clear()
		End Sub

		''' <summary>
		''' Dictionary.Add throws on a duplicate key, which is why the parser checks ContainsKey
		''' before calling this.
		''' </summary>
		Friend Sub Add(ByVal strKey As String, ByVal value As String)
			headers.Add(strKey, value)
		End Sub

		''' <summary>
		''' Gets the value associated with the specified header.
		''' </summary>
		''' <param name="strKey"></param>
		''' <param name="value"></param>
		''' <returns>true, if key was found in the collection, false otherwise</returns>
		''' <remarks>
		''' See MSDN documentation for similar object: https://docs.microsoft.com/en-us/dotnet/api/system.collections.generic.dictionary-2.trygetvalue
		''' </remarks>
		Public Function TryGetValue(strKey As String, <Out> ByRef value As String) As Boolean
			' Follows Dictionary semantics: returns False and leaves value as Nothing when the key
			' is absent.
			Return headers.TryGetValue(strKey, value)

		End Function

	End Class

#End Region

#Region "Parser internals"

	''' <summary>
	''' Describes internale parser state when reading MHT file
	''' </summary>
	Public Enum ReaderState
		''' <summary>
		''' Document-level headers before the first boundary. The parser also returns here after the
		''' outermost nested multipart closes.
		''' </summary>
		Header
		''' <summary>
		''' Headers of one part, entered on a boundary line and left at the first blank line.
		''' </summary>
		ItemHeader
		''' <summary>
		''' Body lines of the current part, collected until the next boundary line.
		''' </summary>
		ItemContent
		''' <summary>
		''' An inner multipart has closed while outer ones are still open; the parser waits for the
		''' next boundary of the outer level.
		''' </summary>
		AfterItemContent
	End Enum

    ''' <summary>
    ''' Single-pass state machine. Its parts and headers fields accumulate across calls, so LoadMHT
    ''' creates a fresh instance for every document.
    ''' </summary>
    Public Class MHTParser

		' revision in which the UTF-8 bug was fixed
		Private Const rev_fix_for_utf8_was_saved_as_win1252 As Integer = 330640

		' current state of parsing process
		Dim state As ReaderState

		' Current part's MIME type as specified in "Content-type" header. MHT
		' document can be either "application/x-mimearchive" or "multipart/related;
		' type="text/html" only.
		Dim mhtContentType As String

		Dim mhtMimeType As String

		' Current document's part delimiter or the value "----=_NextPart_000_00_aa_bb_cc_dd_fake"
		' which is used for MHT documents that do not use MIME multipart boundaries.
		Dim boundaryTag As String

		' List of parsed MIME parts in input MHT document
		Dim parts As New List(Of AttachmentBase)

		' Parsed MIME document headers (even if document is MHT itself)
		Friend headers As New clMimeDocument.MailHeaderCollection

		' Information about part we are currently parsing
		Dim currentPartInfo As MHTPartInfo


		''' <summary>
		''' Called when a new MHT part's header starts
		''' </summary>
		Public Sub OnBeginPart()
			' Replaces any unfinished part info without emitting it; a part is added to the list
			' only in OnEndPart.
			state = ReaderState.ItemHeader
			currentPartInfo = New MHTPartInfo
		End Sub

		''' <summary>
		''' Reads the stream one line at a time and dispatches each line on the current state. The
		''' returned list holds the parts that OnEndPart emitted, in document order.
		''' </summary>
		Public Function ParseMHT(ByVal mhtStream As Stream) As List(Of AttachmentBase)
			' Line reader for the input stream; it switches its encoding per part
			Dim lineReader As New DynamicEncodingStreamTextReader(mhtStream)
			' Header lines are decoded as ASCII until a Content-Type charset parameter switches
			' the reader's encoding.
			lineReader.CurrentEncoding = System.Text.Encoding.ASCII
			state = ReaderState.Header
			mhtContentType = Nothing
			mhtMimeType = "text/html"
			' Starting with the sentinel means a document with no multipart boundary becomes one
			' part after its headers.
			boundaryTag = _FakeMimeBoundaryTag
			Dim strCharsetname As String = Nothing
			' Stays 0 unless an X-MimeOLE header from this producer supplies a revision.
			Dim validMHTMLrevision As Integer = 0

			' Holds the enclosing boundaries. A boundary is pushed when a part declares a nested
			' multipart and popped on the matching closing boundary.
			Dim OpenedBoundaries As New Stack(Of String)
			Dim transferEncoding As TransferEncoding = TransferEncoding.Unknown

			Do

				' The boundary is passed so the reader never joins a boundary line that ends in
				' "=" as if it were a quoted-printable soft break.
				Dim line As String = lineReader.ReadLine(boundaryTag)

				' End of stream. In part headers parsing simply stops. Under the sentinel a
				' synthetic boundary is injected so ItemContent flushes the last part, with its
				' charset forced to UTF-8. Otherwise parsing stops and a part that is still open
				' is not emitted.
				If line Is Nothing Then
					If (state = ReaderState.ItemHeader) Then
						' This is the end of the last MHT document's item.
						' Just drop out, ensuring the data is complete
						Exit Do
					ElseIf boundaryTag?.Equals(_FakeMimeBoundaryTag) Then
						line = "--" & _FakeMimeBoundaryTag
						If currentPartInfo IsNot Nothing Then
							currentPartInfo.contentCharset = "UTF-8"
						End If
					Else
						Exit Do
					End If
				End If

				Select Case state
					Case ReaderState.Header
						' Unfolds continuation lines: while the next byte is a tab or space, the
						' following line is appended without its first character. For example,
						' "Content-Type: multipart/related;" followed by a tab-indented "type=..."
						' line becomes one line.
						Dim c As Integer = lineReader.Peek()
						If c = AscW(vbCr) Then
							' Ignore the carriage return that is paired with line feed
							lineReader.ReadChar()
							c = lineReader.Peek()
						End If
						' c > 0 excludes the end-of-stream value -1.
						Do While (c > 0) AndAlso (Chr(c) = vbTab OrElse Chr(c) = " ")
							Dim nextLine As String = lineReader.ReadLine(boundaryTag)
							line &= nextLine.Substring(1)
							c = lineReader.Peek()
						Loop
						If line.StartsWith("Content-Type:", StringComparison.InvariantCultureIgnoreCase) Then

							Dim fileName As String = Nothing

							' When the header has a boundary parameter, boundaryTag is updated
							' through ByRef; its charset becomes the reader's encoding for the
							' lines that follow.
							mhtContentType = ParseContentTypeString(line, boundaryTag, strCharsetname, fileName)
							' A missing or unknown charset name leaves the reader on its ASCII
							' fallback.
							lineReader.CurrentEncodingName = strCharsetname

						ElseIf line.StartsWith("Content-Transfer-Encoding:") Then
							transferEncoding = ParseContentTransferEncoding(line)

						ElseIf line.StartsWith("X-MimeOLE:") AndAlso line.Contains("Produced by garveLin.clMHTDocument ") Then
							Dim strRevByte As String = line.Substring(line.IndexOf("clMHTDocument ") + 14)
							Dim strRevInt32 As Integer = Integer.Parse(strRevByte.Split("."c)(3))
							If strRevByte.StartsWith("3.3.0.") Then
								validMHTMLrevision = 330000 + strRevInt32
							End If

						ElseIf IsBoundaryTag(line, boundaryTag) Then
							OnBeginPart()

						ElseIf boundaryTag = _FakeMimeBoundaryTag AndAlso line = "" Then
							OnBeginPart()
							currentPartInfo.contentType = If(mhtContentType, "text/plain")
							If transferEncoding <> TransferEncoding.Unknown Then
								currentPartInfo.contentTransferEncoding = transferEncoding
							End If
							If (mhtContentType Is Nothing) OrElse (Not mhtContentType.ToLower().StartsWith("multipart")) Then
								state = ReaderState.ItemContent
								boundaryTag = _FakeMimeBoundaryTag
							End If
						End If
						' Every line with a colon after its first character is also stored as a
						' document header. Repeated names are joined with CRLF, so two "Received"
						' lines become one value containing both.
						If Not String.IsNullOrEmpty(line) Then
							Dim p As Integer = line.IndexOf(":"c)
							If (p > 0) Then
								Dim strKey As String = line.Substring(0, p)
								Dim strValue As String = line.Substring(p + 1).Trim
								If headers.ContainsKey(strKey) Then
									headers(strKey) &= vbCrLf & strValue
								Else
									headers.Add(strKey, strValue)
								End If
							End If
						End If

					Case ReaderState.ItemHeader

						' Records the reader's line count at the first header line of the part; -1
						' means not yet set.
						If (currentPartInfo.lineNo = -1) Then
							currentPartInfo.lineNo = lineReader.lineNumber
						End If

						' A boundary directly after a boundary simply keeps the parser in part
						' headers.
						If IsBoundaryTag(line, boundaryTag) Then
							state = ReaderState.ItemHeader
						ElseIf (line.Length = 0) Then
							' A blank line ends the part headers, and the reader switches to the
							' part's transfer decoding before any body byte is read.
							state = ReaderState.ItemContent
							lineReader.LineEncoding = currentPartInfo.contentTransferEncoding
						Else

							Dim c As Integer = lineReader.Peek()
							' Checks the raw next byte for tab (9) or space (32). Unlike Header
							' state, the folded text is appended with its leading whitespace kept.
							If (c = 9 OrElse c = 32) Then
								' continuation line
								If validMHTMLrevision = 0 OrElse validMHTMLrevision >= rev_fix_for_utf8_was_saved_as_win1252 Then
									line &= lineReader.ReadLine(boundaryTag)
								End If
							End If

							' These prefix checks are case-sensitive, unlike the Content-Type
							' check in Header state.
							If line.StartsWith("Content-Type:") Then
								Dim localBoundaryTag As String = Nothing
								' The raw media type, lowercased and without parameters. It is
								' needed because ParseContentTypeString returns the "type="
								' parameter when one is present.
								Dim x As String = line.Substring(13).Trim().Split(";"c)(0).ToLower
								currentPartInfo.contentType = ParseContentTypeString(line, localBoundaryTag, currentPartInfo.contentCharset, currentPartInfo.fileName)
								' The part's charset also governs how its body lines are decoded,
								' until OnEndPart resets the reader to ASCII.
								lineReader.CurrentEncodingName = currentPartInfo.contentCharset

								' Nested multipart: the current boundary is pushed and the inner
								' one becomes active. The container part info is dropped, since it
								' is never emitted, and Header state waits for the inner boundary
								' that opens the first child.
								If x = "multipart/alternative" OrElse x = "multipart/related" OrElse x = "multipart/mixed" Then
									OpenedBoundaries.Push(boundaryTag)
									boundaryTag = localBoundaryTag
									currentPartInfo = Nothing
									state = ReaderState.Header
								End If

								' The part's own boundary is adopted only when the current
								' boundary is empty or the sentinel and the part actually declared
								' one.
								If (Not String.IsNullOrEmpty(boundaryTag)) AndAlso (boundaryTag <> _FakeMimeBoundaryTag) Then
									' do not replace already assigned boundary tag
								ElseIf String.IsNullOrEmpty(localBoundaryTag) Then
									' missing "Content-Type" in subsequent parts
								Else
									boundaryTag = localBoundaryTag
								End If

							ElseIf line.StartsWith("Content-Transfer-Encoding:") Then
								currentPartInfo.contentTransferEncoding = ParseContentTransferEncoding(line)
								lineReader.LineEncoding = currentPartInfo.contentTransferEncoding

							ElseIf line.StartsWith("Content-Location:") Then
								currentPartInfo.contentLocation = mimeHeaderRegExp.Match(line).Groups(2).Value.Trim

							ElseIf line.StartsWith("Content-ID:") Then
								' Angle brackets and surrounding whitespace are stripped so the ID
								' can be compared with "cid:" references.
								currentPartInfo.contentID = clMimeDocument.FixContentID(mimeHeaderRegExp.Match(line).Groups(2).Value)
							ElseIf line.StartsWith("Content-Disposition:") Then
								' The disposition type is the text before the first ";" after the
								' 20-character prefix. The filename value is split at its first
								' "=" only, unquoted and decoded, so filename="a=b.txt" gives
								' a=b.txt.
								currentPartInfo.contentDisposition = line.Substring(20).TrimStart.Split(";"c)(0)
								For Each kvp As String In line.Substring(20).TrimStart.Split(";"c)
									If kvp.Trim.StartsWith("filename=") Then
										currentPartInfo.fileName = DecodeQuotedPrintable(kvp.Split({"="c}, 2)(1).Trim.Trim(""""c))
									End If
								Next

							End If
						End If

					Case ReaderState.AfterItemContent
						' Closing the inner multipart restores the outer boundary; once the stack
						' is empty the parser returns to Header state.
						If IsClosingBoundaryTag(line, boundaryTag) Then
							boundaryTag = OpenedBoundaries.Pop
							If OpenedBoundaries.Count = 0 Then
								state = ReaderState.Header
							Else
								state = ReaderState.AfterItemContent
							End If
						ElseIf IsBoundaryTag(line, boundaryTag) Then
							OnBeginPart()
						ElseIf boundaryTag.Equals(_FakeMimeBoundaryTag) Then
							OnEndPart(lineReader)
							Exit Do
						ElseIf String.IsNullOrWhiteSpace(line) Then
							' Ignore trailing whitespaces
						End If

					Case ReaderState.ItemContent
						' A boundary ends the current part. Then the sentinel ends parsing, a
						' closing boundary with outer levels open pops the stack, and any other
						' boundary starts a new part. A closing boundary at the outermost level
						' therefore opens an empty part, which end of stream drops while in
						' ItemHeader.
						If IsBoundaryTag(line, boundaryTag) Then
							OnEndPart(lineReader)
							If boundaryTag.Equals(_FakeMimeBoundaryTag) Then
								Exit Do
							ElseIf IsClosingBoundaryTag(line, boundaryTag) AndAlso OpenedBoundaries.Count > 0 Then
								boundaryTag = OpenedBoundaries.Pop
								If OpenedBoundaries.Count = 0 Then
									state = ReaderState.Header
								Else
									state = ReaderState.AfterItemContent
								End If
							Else
								OnBeginPart()
							End If
						Else
							' Body lines are decoded according to the part's transfer encoding; an
							' unknown encoding is read as raw 7-bit text.
							If currentPartInfo.contentTransferEncoding <> TransferEncoding.Unknown Then
								lineReader.LineEncoding = currentPartInfo.contentTransferEncoding
							Else
								lineReader.LineEncoding = TransferEncoding.SevenBit
							End If
							Select Case currentPartInfo.contentTransferEncoding
								' ReadLine has already turned =XX escapes into text using the
								' part's charset. The text is re-encoded as UTF-8 with a newline,
								' so the charset is set to UTF-8 to match the stored bytes.
								Case TransferEncoding.QuotedPrintable
									line &= Environment.NewLine
									Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(line)
									currentPartInfo.contentStm.Write(bytes, 0, bytes.Length)
									currentPartInfo.contentCharset = "UTF-8"

								Case TransferEncoding.Base64
									' Each line is decoded on its own, so every base64 line must
									' contain whole 4-character groups.
									Dim bytes() As Byte = Convert.FromBase64String(line)
									currentPartInfo.contentStm.Write(bytes, 0, bytes.Length)

								Case Else ' TransferEncoding.Unknown, TransferEncoding.SevenBit
									' The text is re-encoded with the same encoding that decoded
									' it, so the original bytes are stored along with a newline.
									Dim bytes() As Byte = lineReader.CurrentEncoding.GetBytes(line & Environment.NewLine)
									currentPartInfo.contentStm.Write(bytes, 0, bytes.Length)
							End Select
						End If
				End Select
			Loop
			Return parts
		End Function

		''' <summary>
		''' Converts the accumulated bytes into a part and adds it to the list. When no part is open
		''' it only resets the reader.
		''' </summary>
		Private Sub OnEndPart(ByVal lineReader As DynamicEncodingStreamTextReader)

			If (currentPartInfo IsNot Nothing) Then

				' finished reading item, process it
				currentPartInfo.contentStm.Position = 0

				' S/MIME: MimeKit loads the entity and verifies it with a Windows secure MIME
				' context, which outputs the enveloped entity. That entity is written to memory
				' and parsed by a new clMimeDocument whose reader Reset rewinds the stream, and
				' its parts are appended here, flattening the nesting.
				If (currentPartInfo.contentType = "application/pkcs7-mime") Then
					Dim mimepart As MimeKit.MimeEntity = MimeKit.MimeEntity.Load(
					MimeKit.ContentType.Parse(currentPartInfo.contentType), currentPartInfo.contentStm)

					Dim signature As MimeKit.Cryptography.ApplicationPkcs7Mime = mimepart

					Dim multipart As MimeKit.MimeEntity = Nothing
					signature.Verify(New MimeKit.Cryptography.WindowsSecureMimeContext, multipart)
					Using smimePartStm As New MemoryStream()
						multipart.WriteTo(smimePartStm)
						Dim smimepartdoc As New clMimeDocument(smimePartStm)
						For Each att As AttachmentBase In smimepartdoc.parts
							parts.Add(att)
						Next
					End Using
				Else
					Dim part As AttachmentBase

					Dim contentType As String = currentPartInfo.contentType
					' "unknown" is the default meaning no Content-Type header was seen. The media
					' type then comes from the file name's extension through the registry, falling
					' back to application/octet-stream.
					If contentType = "unknown" Then contentType = GetMimeTypeFromFileExtension(Path.GetExtension(currentPartInfo.fileName))

					' A part becomes an Attachment only when it has a file name and its
					' disposition is exactly "attachment"; every other part, inline images
					' included, becomes an AlternateView.
					If (Not String.IsNullOrEmpty(currentPartInfo.fileName)) AndAlso (currentPartInfo.contentDisposition = "attachment") Then

						part = New Attachment(currentPartInfo.contentStm, currentPartInfo.fileName, contentType)

					Else

						Dim view As AlternateView
						Try
							view = New AlternateView(currentPartInfo.contentStm, contentType)

						Catch ex As Exception
							' Some parts may not contain valid media type specification (their content
							' type specification is blank) when saved from Word to HTML.
							view = New AlternateView(currentPartInfo.contentStm, "")
                        End Try
						' Without a Content-Location header this is "about:blank";
						' RelativeOrAbsolute also accepts relative locations.
						view.BaseUri = New Uri(currentPartInfo.contentLocation, UriKind.RelativeOrAbsolute)

						part = view

					End If

					' Parts without a recognized transfer encoding are marked Base64 for later
					' re-encoding.
					If currentPartInfo.contentTransferEncoding = TransferEncoding.Unknown Then
						part.TransferEncoding = TransferEncoding.Base64
					Else
						part.TransferEncoding = currentPartInfo.contentTransferEncoding
					End If

					' A non-empty parsed charset is copied onto the part's content type.
					If currentPartInfo.contentCharset.Length > 0 Then

						part.ContentType.CharSet = currentPartInfo.contentCharset

                        ' Problem with repeated conversion
                        currentPartInfo.contentCharset = "UTF-8"
                    End If

					part.ContentId = clMimeDocument.FixContentID(currentPartInfo.contentID)

					parts.Add(part)

				End If


			End If

			' The next part's headers are decoded as ASCII, whatever charset the previous body
			' used.
			lineReader.CurrentEncoding = System.Text.Encoding.ASCII
			currentPartInfo = Nothing

		End Sub

		''' <summary>
		''' Return True if the line is start or end of MIME boundary
		''' </summary>
		''' <param name="line">text line</param>
		''' <returns>True if the line is boundary line</returns>
		Private Shared Function IsBoundaryTag(ByVal line As String, ByVal boundaryTag As String) As Boolean
			' Matches both the opening form "--tag" and the closing form "--tag--" exactly;
			' trailing whitespace prevents a match.
			If line.StartsWith("--") Then
				If line = "--" & boundaryTag Then
					Return True
				ElseIf line = "--" & boundaryTag & "--" Then
					Return True
				End If
			End If
			Return False
		End Function

		Private Shared Function IsClosingBoundaryTag(ByVal line As String, ByVal boundaryTag As String) As Boolean
			' Matches only the closing form "--tag--".
			If line.StartsWith("--") AndAlso line = "--" & boundaryTag & "--" Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Parses Content-Type and returns values separated by semicolon as per RFC1341
		''' </summary>
		''' <param name="line">text line from MIME document that specifies content type</param>
		''' <param name="boundaryTag">returns a boundary tag if mention in content type specifiers</param>
		''' <returns>Media type of content of this part</returns>
        Private Function ParseContentTypeString(ByVal line As String, ByRef boundaryTag As String, ByRef contentCharset As String, ByRef fileName As String) As String

            ' Strips the 13-character "Content-Type:" prefix; the first field is the media type,
            ' and the parameters may override it. For "multipart/related; type="text/html";
            ' boundary="b1"" the function returns "text/html" and sets boundaryTag to "b1".
            Dim strings() As String = line.Substring(13).Trim().Split(";"c)
            Dim contentType As String = strings(0)
            For Each s As String In strings

                ' boundary=...
                If s.Trim.StartsWith("boundary=") Then

                    ' A ByRef output is only written when its parameter is present, so callers
                    ' keep their previous value otherwise.
                    boundaryTag = s.Trim.Substring(9).TrimStart.Trim(""""c)

                    ' type=text/html
                ElseIf s.Trim.StartsWith("type=") Then

                    contentType = s.Trim.Substring(5).TrimStart.Trim(""""c)

                    ' charset=windows-1251
                ElseIf s.Trim.StartsWith("charset=") Then

                    contentCharset = s.Trim.Substring(8).TrimStart.Trim(""""c)

                ElseIf s.Trim.StartsWith("name=") Then ' name="Untitled 1.htm"

                    ' A "filename=" field does not match here, because the trimmed field must
                    ' start with "name=".
                    fileName = clMimeDocument.DecodeQuotedPrintable(s.Trim.Substring(5).TrimStart.Trim(""""c))


                End If

            Next

            Return contentType

        End Function

        Private Shared Function ParseContentTransferEncoding(ByVal line As String) As TransferEncoding
            ' The value after the first colon is compared in lowercase; "byte8" is treated as
            ' unknown.
            Select Case line.Split(":"c)(1).Trim.ToLowerInvariant
                Case "quoted-printable"
                    Return TransferEncoding.QuotedPrintable
                Case "base64"
                    Return TransferEncoding.Base64
                Case "byte8"
                    Return TransferEncoding.Unknown
            End Select
        End Function


        ''' <summary>
        ''' Per-part accumulator whose defaults matter: "unknown" triggers the extension lookup,
        ''' "about:blank" becomes the base URI, and contentStm collects the decoded bytes and is
        ''' handed to the finished part as its content.
        ''' </summary>
        Public Class MHTPartInfo
            Public contentType As String = "unknown"
            Public contentTransferEncoding As TransferEncoding = TransferEncoding.Unknown
            Public contentLocation As String = "about:blank"
            Public contentID As String = Nothing
            Public contentStm As New IO.MemoryStream
            Public contentCharset As String = ""
            Public fileName As String = Nothing
            Public contentDisposition As String = Nothing
            Public lineNo As Integer = -1

        End Class

		''' <summary>
		''' Reads bytes directly from the stream so the text encoding can change between lines,
		''' which a buffering StreamReader cannot do.
		''' </summary>
		Public Class DynamicEncodingStreamTextReader

			Private stm As Stream
			Public _CurrentEncoding As Encoding = Nothing
			Private buf() As Byte

			''' <summary>
			''' Gets or sets current line encoding
			''' </summary>
			''' <value>An Encoding object or null for system default ANSI encoding</value>
			Public Property CurrentEncoding() As Encoding
				Get
					' The getter never returns Nothing; an unset encoding reads as ASCII.
					If _CurrentEncoding IsNot Nothing Then
						Return _CurrentEncoding
					Else
						Return Encoding.ASCII
					End If
				End Get
				Set(ByVal value As Encoding)
					_CurrentEncoding = value
				End Set
			End Property

			''' <summary>
			''' Gets or sets current line encoding
			''' </summary>
			''' <value>An Encoding object or null for system default ANSI encoding</value>
			Public Property CurrentEncodingName() As String
				Get
					If CurrentEncoding IsNot Nothing Then
						Return CurrentEncoding.EncodingName
					End If
					Return Nothing
				End Get
				Set(ByVal Value As String)
					' Encoding.GetEncoding throws on unknown names; the exception is caught and
					' the encoding falls back to ASCII.
					If Not String.IsNullOrEmpty(Value) Then
						Try
							CurrentEncoding = Encoding.GetEncoding(Value)
						Catch ex As Exception
							CurrentEncoding = Nothing
						End Try
					Else
						CurrentEncoding = Nothing
					End If
				End Set
			End Property

			''' <summary>
			''' One-byte lookahead; -1 means no byte is pending.
			''' </summary>
			Private peekedChar As Integer = -1


			Public Sub New(ByVal stm As Stream)
				Me.stm = stm
				' Initial 201-byte buffer, grown by ensureBufferSize when a line is longer.
				buf = New Byte(200) {}
				' Rewinds the stream, so the stream passed in must be seekable.
				Reset()
			End Sub

			''' <summary>
			''' Controls whether ReadLine joins quoted-printable soft breaks and decodes =XX
			''' escapes.
			''' </summary>
			Private _LineEncoding As TransferEncoding = TransferEncoding.Unknown

			Public Property LineEncoding() As TransferEncoding
				Get
					Return _LineEncoding
				End Get
				Set(ByVal Value As TransferEncoding)
					_LineEncoding = Value
				End Set
			End Property

			''' <summary>
			''' Read and decode a string from the stream until it reaches CRLF, CR, or LF.
			''' </summary>
			''' <remarks></remarks>
			Public Function ReadLine(ByVal strBoundaryTag As String) As String
				Dim bi As Integer = 0 ' Current write position in the buffer
				Dim br As Integer = 0 ' Current byte read from the stream


				' Returns Nothing only when the stream is already at its end; the line terminator
				' is never part of the result.
				If (Peek() = -1) Then Return (Nothing)
				Do
					br = ReadChar()
					' CRLF is consumed as one terminator. A CR that is not followed by LF is kept
					' as a character of the line.
					If (br = 13 AndAlso Peek() = 10) Then ' CR followed by LF
						br = ReadChar() ' ... then read both bytes
					End If

					If (br = -1) Then
						Exit Do
					ElseIf (br = 10) Then ' LF
						lineNumber += 1
						' LF ends the line unless the encoding is quoted-printable and the last
						' byte is "=" (a soft break). A line equal to "--" plus the boundary
						' always ends. For example, "abc=" LF "def" LF reads as "abcdef".
						If LineEncoding <> TransferEncoding.QuotedPrintable OrElse bi = 0 OrElse buf(bi - 1) <> 61 OrElse
						   (bi = strBoundaryTag.Length + 2 AndAlso buf(0) = 45 AndAlso buf(1) = 45 AndAlso
						    Encoding.Default.GetString(buf, 0, bi) = "--" & strBoundaryTag) Then
							Exit Do
						End If
						' quoted-printable soft line break: strip the trailing "="
						bi -= 1
						' After the "=" is dropped, the next byte is read. If it is a line end,
						' the line is finished; otherwise that byte continues the same line.
						br = ReadChar()
						If br = 13 AndAlso Peek() = 10 Then
							br = ReadChar()
						End If
						If br = 13 OrElse br = 10 Then
							Exit Do
						End If

					End If

					If (br = -1) Then Exit Do

					ensureBufferSize(bi)
					buf(bi) = CByte(br)

					' In quoted-printable, "=" followed by two uppercase hex digits is replaced in
					' place by the decoded byte, so "=3D" stores byte 0x3D. An "=" directly before
					' a line end is kept for the soft-break check above.
					If LineEncoding = TransferEncoding.QuotedPrintable AndAlso buf(bi) = AscW("="c) Then


						Dim b As Integer = Peek()

						If Not vbCrLf.Contains(ChrW(b)) Then

							Try
								If hexChars.Contains(ChrW(b)) Then

									b = ReadChar()

                                    If hexChars.Contains(ChrW(Peek())) Then

										Dim decoded As Integer = Integer.Parse((Chr(b) & Chr(ReadChar())).ToUpperInvariant(), NumberStyles.HexNumber)
										buf(bi) = CByte(decoded)

                                    Else

                                        ensureBufferSize(bi + 2)

										bi += 1
										buf(bi) = CByte(b)

										bi += 1

									End If

								End If

							Catch

							End Try

						End If


					End If

					bi += 1
				Loop

				' The collected bytes are decoded with the current encoding only after the whole
				' line is read.
				If CurrentEncoding IsNot Nothing Then
					Return CurrentEncoding.GetString(buf, 0, bi)
				Else
					Return System.Text.Encoding.Default.GetString(buf, 0, bi)
				End If

			End Function

			''' <summary>
			''' Only uppercase hex digits are recognized.
			''' </summary>
			Private Const hexChars As String = "0123456789ABCDEF"

			''' <summary>
			''' Repeated calls return the same byte, because ReadChar hands back the pending byte
			''' before Peek stores it again; -1 means end of stream.
			''' </summary>
			Public Function Peek() As Integer
				peekedChar = ReadChar()
				Return peekedChar
			End Function

			Public Function ReadChar() As Integer
				If (peekedChar > -1) Then
					Dim p As Integer = peekedChar
					peekedChar = -1
					Return p
				Else
					Return stm.ReadByte()
				End If
			End Function

			Public Sub Reset()
				peekedChar = -1
				stm.Position = 0
				' Skip byte order marks
				If (Peek() = &HEF) Then
					ReadChar()
					ReadChar()
					ReadChar()
				End If
			End Sub

			Private Sub ensureBufferSize(ByVal idx As Integer)
				If (idx >= buf.Length) Then
					' Adds 501 slots, for example 201 to 702. Callers ask for at most two
					' positions past the current one, so one step is enough.
					ReDim Preserve buf(buf.Length + 500)
				End If
			End Sub

			''' <summary>
			''' Counts LF terminators read so far; ItemHeader copies it into the part's lineNo.
			''' </summary>
			Friend lineNumber As Integer

		End Class

	End Class

#End Region

#Region "Parser"

	Public Sub ParseMHT(ByVal mhtText As String)
		' The text is encoded as UTF-8, and the reader decodes header lines as ASCII until a
		' charset is declared.
		Dim stream As New MemoryStream(Encoding.UTF8.GetBytes(mhtText))
		stream.Position = 0
		LoadMHT(stream)
	End Sub

	Public Sub LoadMHT(ByVal mhtStream As Stream)
		Dim parser As New MHTParser
		' Replaces the previous parts and headers entirely with the new parser's results.
		parts = parser.ParseMHT(mhtStream)
		mHeaders = parser.headers
	End Sub

#Region "Computed Properties"


        ''' <summary>
        ''' Captures an encoded word as charset, Q or B, and text; the final "=" is optional.
        ''' </summary>
        Private Shared quotedPrintableSubjectPattenr As New Regex("=\?(.*?)\?(Q|B)\?(.*?)\?=?")

		''' <summary>
		''' Decodes each encoded word in the match. In Q form, "_" becomes a space and each
		''' uppercase =XX byte is decoded through the named charset, so "=?iso-8859-1?Q?Caf=E9_au?="
		''' yields "Café au". In B form the text is base64-decoded as a whole. An unknown charset
		''' name makes GetEncoding throw.
		''' </summary>
		Public Shared Function ProcessQuotedPrintablePartWithEncoding(ByVal quotedPart As Match) As String
			Return quotedPrintableSubjectPattenr.Replace(quotedPart.Value,
				Function(m As Match) As String
					Dim result As String
					Dim charsetName As String = m.Groups(1).Value
					Dim enc As Encoding = Encoding.GetEncoding(charsetName)
					Dim encodingType As String = m.Groups(2).Value
					Dim encodedText As String = m.Groups(3).Value
					If encodingType = "Q" Then
						result = Regex.Replace(encodedText, "(=([0-9A-F]{2})|_)",
							Function(hexMatch As Match) As String
								If hexMatch.Groups(2).Success Then
									Dim code As Integer = Integer.Parse(hexMatch.Groups(2).Value, NumberStyles.HexNumber)
									Return enc.GetString(New Byte() {CByte(code)})
								Else
									Return " "
								End If
							End Function)
					ElseIf encodingType = "B" Then
						result = enc.GetString(Convert.FromBase64String(encodedText))
					Else
						result = encodedText
					End If
					Return result
				End Function)
		End Function

		''' <summary>
		''' Gets the Mail "subject"
		''' </summary>
		''' <value>The Subject</value>
		''' <remarks>The value is extracted from the "subject" header, which can be quoted printable in which case it
		'''  will be decoded.</remarks>
		Public ReadOnly Property MailSubject() As String
			Get
				If (mHeaders Is Nothing) Then Return ""
				' A missing Subject header reads as "" through the collection; the value is
				' decoded only when it contains an encoded word.
				Dim subject As String = mHeaders("Subject") ' might not exist
				If quotedPrintableSubjectPattenr.IsMatch(subject) Then
					subject = DecodeQuotedPrintable(subject)
				End If
				Return subject

			End Get
		End Property

        ''' <summary>
        ''' Group 1 takes everything up to and including the first colon; group 2 takes the rest of
        ''' the line.
        ''' </summary>
        Private Shared mimeHeaderRegExp As New Regex("(.*?:)(.*)")


		''' <summary>
		''' Gets the Date the mail was sent as specified in the MHT file
		''' </summary>
		''' <value>The Date if it was specified already, or nothing if not specified or invalid</value>
		Public ReadOnly Property [Date]() As Date?
			Get
				If (mHeaders Is Nothing) Then Return Nothing
				Dim dateString As String = mHeaders("Date")
				Try
					' Only this exact layout is accepted, which matches what AppendMhtHeader
					' writes. Other layouts make ParseExact throw, and the property then returns
					' Nothing.
					Return DateTime.ParseExact(dateString, "ddd, d MMM yyyy HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture)
				Catch ex As Exception
				End Try
				Return Nothing
			End Get
		End Property

		Public Shared Function DecodeQuotedPrintable(ByVal quoted As String) As String
			If String.IsNullOrEmpty(quoted) Then Return quoted
			' Only encoded words of the form =?charset?X?text?= are replaced, and plain text
			' passes through unchanged. Singleline lets a word span the line breaks of a folded
			' header.
			Return Regex.Replace(quoted, "=\?.*?\?.\?.*?\?=", AddressOf ProcessQuotedPrintablePartWithEncoding, RegexOptions.Singleline)
		End Function

		Public ReadOnly Property MailFrom() As String
			Get
				If (mHeaders Is Nothing) Then Return ""
				' Returns "" before a document is loaded, otherwise the From header with encoded
				' words decoded.
				Return DecodeQuotedPrintable(mHeaders("From"))
			End Get
		End Property

		''' <summary>
		''' Gets the Recipients of the mail as specified in the mail header.
		''' </summary>
		''' <value>Recipients in the TO: field</value>
		''' <remarks>This does not include those in the BCC: field, because they are not present in the header at all.</remarks>
		Public ReadOnly Property MailTo() As String
			Get
				If (mHeaders Is Nothing) Then Return ""
				' Same decoding as MailFrom, applied to the To header.
				Return DecodeQuotedPrintable(mHeaders("To"))
			End Get
		End Property

		Public ReadOnly Property MailCC() As String
			Get
				If (mHeaders Is Nothing) Then Return ""
				' Same decoding as MailFrom, applied to the Cc header.
				Return DecodeQuotedPrintable(mHeaders("Cc"))
			End Get
		End Property


#End Region


#End Region

#Region "Public Methods for reading the MIME document"

		''' <summary>
		''' Gets an mht-version of the document's DOM.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetMHT() As String
			' A fresh builder is created on every call, so repeated calls produce independent
			' outputs in part order.
			AppendMhtHeader()

			For Each ef As AlternateView In parts
				AppendMhtFile(ef)
			Next

			AppendFinalMhtBoundary()
			Return FinalizeMht()
		End Function

        ''' <summary>
        ''' Nothing until a document is loaded; exposed through Headers.
        ''' </summary>
        Private mHeaders As MailHeaderCollection
        Dim parts As New List(Of AttachmentBase)

        Public Function AddPart(ByVal url As String, ByVal base64text As String, ByVal mimeType As String, Optional ByVal strContentid As String = Nothing) As AlternateView

            ' The whole base64 string is decoded into a memory stream before the part is added.
            Dim stream = New IO.MemoryStream(Convert.FromBase64String(base64text))
            Return AddPart(url, stream, mimeType, strContentid)

        End Function


        Public Function AddPart(ByVal url As String, ByVal contentStm As Stream, ByVal mimeType As String, Optional ByVal strContentid As String = Nothing) As AlternateView


            Dim ef As New AlternateView(contentStm, mimeType)
			' New Uri(String) requires an absolute URL; the content ID is normalized without angle
			' brackets.
			ef.BaseUri = New Uri(url)
			If (strContentid IsNot Nothing) Then ef.ContentId = FixContentID(strContentid)



			parts.Add(ef)
			Return ef

		End Function

		Public Sub AddTextPart(ByVal url As String, ByVal text As String, ByVal mimeType As String)
			' The text is stored as UTF-8 bytes, but no charset is set on the part here.
			Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(text))
			AddPart(url, ms, mimeType)
		End Sub

		Public Function GetPartStream(ByVal index As Integer) As Stream
			' Returns Nothing for an index at or past the end; negative indexes still reach the
			' list.
			If (index >= parts.Count) Then Return Nothing
			Return parts(index).ContentStream
		End Function
		Public Function GetPart(ByVal index As Integer) As AttachmentBase
			Return parts(index)
		End Function

		Public Function GetAlternateViewPart(ByVal index As Integer) As AlternateView
			' Returns Nothing when the part at that index is an Attachment.
			Return TryCast(parts(index), AlternateView)
		End Function
		Public Function GetPartStream(ByVal name As String) As Stream
			Dim ef As AlternateView = FindPart(name)
			If (ef Is Nothing) Then Return Nothing
			Return ef.ContentStream
		End Function

		Public Function GetPartText(ByVal name As String) As String
			Dim ef As AlternateView = FindPart(name)
			If (ef Is Nothing) Then Return Nothing
			Return ReadStream(ef.ContentStream)
		End Function

		Public Function GetPartText(ByVal index As Integer) As String
			Dim ef As AttachmentBase = GetPart(index)
			If (ef Is Nothing) Then Return Nothing
			Return ReadStream(ef.ContentStream)
		End Function

		Public Shared Function ReadStream(ByVal stream As Stream) As String
			' Rewinds first, so repeated reads return the full content; StreamReader defaults to
			' UTF-8 with byte order mark detection.
			stream.Position = 0
			Dim sr As New StreamReader(stream) ' preserve UTF-8
			Return sr.ReadToEnd
		End Function

		''' <summary>
		''' The first text/html part is returned directly. Otherwise the last text/plain part seen
		''' is wrapped in a pre block, so for parts [image/png, text/plain] the result is that text
		''' inside html, body and pre tags.
		''' </summary>
		Public Function GetHtmlPart() As String
			If (parts.Count = 0) Then
				Return ""
			Else
				Dim i As Integer = 0
				Dim alt As AttachmentBase = Nothing
				Do
					Dim p As AttachmentBase = parts(i)
					If (p Is Nothing) Then Continue Do

					If (p.ContentType.MediaType = "text/html") Then Return ReadStream(p.ContentStream)
					If (p.ContentType.MediaType = "text/plain") Then
						alt = p
					End If
					i += 1
				Loop While i < parts.Count
				If (alt IsNot Nothing) Then Return "<html><body><pre>" & ReadStream(alt.ContentStream) & "</pre></body></html>"
				If (i < parts.Count) Then
					Return ReadStream(parts(i).ContentStream)
				End If
				Return Nothing
			End If
		End Function

		Public Function GetPart(ByVal name As String) As AlternateView
			Return FindPart(name)
		End Function

		Public Function FindPart(ByVal name As String) As AlternateView
			' remove the leading cid: bit if present.
			If (name.StartsWith("cid:")) Then
				Dim cidName As String = name.Substring(4)
				For Each p As AlternateView In parts
					If (FixContentID(p.ContentId) = FixContentID(cidName)) Then
						Return p
					End If
				Next
			Else
				' Any other name is matched as a suffix of the absolute URI. "logo.png" therefore
				' matches both ".../logo.png" and ".../mylogo.png", and the first match in list
				' order wins.
				For Each p As AlternateView In parts
					If (p.BaseUri.AbsoluteUri.EndsWith(name)) Then
						Return p
					End If
				Next
			End If
			Return Nothing
		End Function

		Public Function FindPartIndex(ByVal name As String) As Integer
			Dim ef As AlternateView = FindPart(name)
			' -1 signals that no part matches.
			If (ef Is Nothing) Then Return -1
			Return parts.IndexOf(ef)
		End Function

		Public ReadOnly Property PartCount() As Integer
			Get
				If (parts Is Nothing) Then Return 0
				Return parts.Count
			End Get
		End Property

#End Region


#Region "Public Methods for altering the MIME document"

		Public Sub SetHtmlPart(ByVal text As String)
			Try
				If (parts Is Nothing OrElse parts.Count = 0) Then
					parts = New List(Of AttachmentBase)
					Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(text))
					AddPart("file://c:/", ms, "text/html")
					parts(0).ContentType.CharSet = "utf-8" ' utf8
				Else
					If text Is Nothing Then text = ""
					Dim content As New MemoryStream(Encoding.UTF8.GetBytes(text))
					ReplacePartContentStream(0, content)
				End If
			Catch ex As Exception

			End Try
		End Sub

		Public Sub ReplacePartContentStream(ByVal index As Integer, ByVal contentStm As Stream)
			Dim oldPart As AttachmentBase = parts(index)
			' Only AlternateView parts are replaced; an Attachment at that index stays unchanged.
			If TypeOf (oldPart) Is AlternateView Then
				' Keeps the old media type, base URI and content ID, and sets the charset to utf-8
				' because callers pass UTF-8 bytes.
				Dim newPart As AlternateView = New AlternateView(contentStm, oldPart.ContentType)
				newPart.BaseUri = CType(oldPart, AlternateView).BaseUri
				newPart.ContentId = FixContentID(CType(oldPart, AlternateView).ContentId)
				newPart.ContentType.CharSet = "utf-8" ' set the content type to encode utf-8
				parts(index) = newPart
			End If
		End Sub

		Public Sub ReplacePartContentStream(ByVal part As AlternateView, ByVal contentStm As Stream)
			' Looks up the part by reference and replaces it by index.
			Dim i As Integer = parts.IndexOf(part)
			ReplacePartContentStream(i, contentStm)
		End Sub

		Public ReadOnly Property Headers() As MailHeaderCollection
			Get
				Return mHeaders
			End Get
		End Property

#End Region

#Region "Private methods to create MHT file"

		''' <summary>
		''' Creates a string builder to store the MHT file.
		''' </summary>
		Private Sub AppendMhtHeader()
			' Writes the header block the parser expects. Content-Type is folded onto tab-indented
			' lines, which Header state unfolds, and it names _MimeBoundaryTag. X-MimeOLE carries
			' the type name and assembly version.
			_MhtBuilder = New StringBuilder
			AppendMhtLine("From: <Saved by " & Environment.UserName & " on " & Environment.MachineName & ">")
			AppendMhtLine("Subject: garveLinReport")

			' Uses the same format that the Date property parses.
			AppendMhtLine("Date: " & Date.Now.ToString("ddd, d MMM yyyy HH:mm:ss zzz"))


			AppendMhtLine("MIME-Version: 1.0")
			AppendMhtLine("Content-Type: multipart/related;")
			AppendMhtLine(vbTab & "type=""text/html"";")
			AppendMhtLine(vbTab & "boundary=""" & _MimeBoundaryTag & """")
			AppendMhtLine("X-MimeOLE: Produced by " & Me.GetType.ToString & " " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
			AppendMhtLine("")
			' A preamble line without a colon, which the parser neither stores as a header nor
			' treats as a boundary.
			AppendMhtLine("This is a multi-part message in MIME format.")
		End Sub

		Private Sub AppendMhtLine(Optional ByVal s As String = "")
			' Lines end with Environment.NewLine, which the reader accepts as CRLF or LF.
			_MhtBuilder.Append(s)
			_MhtBuilder.Append(Environment.NewLine)
		End Sub

		''' <summary>
		''' Every part section starts with a blank line followed by the boundary.
		''' </summary>
		Private Sub AppendMhtBoundary()
			AppendMhtLine("")
			AppendMhtLine("--" & _MimeBoundaryTag)
		End Sub

		Private Sub AppendFinalMhtBoundary()
			AppendMhtLine("")
			AppendMhtLine("--" & _MimeBoundaryTag & "--")
		End Sub

		Private Sub AppendMhtFile(ByVal ef As AlternateView)
			' Media types beginning with "text" are written as quoted-printable; everything else
			' is written as base64.
			If (ef.ContentType.MediaType.StartsWith("text")) Then
				AppendMhtTextFile(ef)
			Else
				AppendMhtBinaryFile(ef)
			End If
		End Sub

		Private Sub AppendMhtTextFile(ByVal ef As AlternateView)
			AppendMhtBoundary()
			AppendMhtLine("Content-Location: " & ef.BaseUri.AbsoluteUri)
			If (Not String.IsNullOrEmpty(ef.ContentId)) Then
				AppendMhtLine("Content-ID: <" & ef.ContentId & ">")
			End If
			AppendMhtLine("Content-Type: " & ef.ContentType.MediaType & ";")
			If (Not String.IsNullOrEmpty(ef.ContentType.CharSet)) Then
				AppendMhtLine(vbTab & "charset=""" & ef.ContentType.CharSet & """")
			End If
			AppendMhtLine("Content-Transfer-Encoding: quoted-printable")
			AppendMhtLine("")
			ef.ContentStream.Position = 0
			Dim sr As New StreamReader(ef.ContentStream)
			' The content is read through StreamReader's UTF-8 default and re-encoded as UTF-8
			' quoted-printable, whatever charset the part declares.
			AppendMhtLine(QuotedPrintableEncode(sr.ReadToEnd, Encoding.UTF8))
		End Sub

		Private Sub AppendMhtBinaryFile(ByVal ef As AlternateView)
			AppendMhtBoundary()
			AppendMhtLine("Content-Location: " & ef.BaseUri.AbsoluteUri)
			If (Not String.IsNullOrEmpty(ef.ContentId)) Then
				AppendMhtLine("Content-ID: <" & ef.ContentId & ">")
			End If
			AppendMhtLine("Content-Type: " & ef.ContentType.MediaType)
			AppendMhtLine("Content-Transfer-Encoding: base64")
			AppendMhtLine("")

			ef.ContentStream.Position = 0
			' Each 57-byte chunk becomes a 76-character base64 line. For 130 bytes the loop writes
			' 57 and 57 bytes, then the remainder writes 16.
			Const chunk As Integer = 57
			Dim size As Integer = CInt(ef.ContentStream.Length)
			Dim i = 0
			While (i + chunk < size)
				AppendLineFromStream(ef.ContentStream, chunk)
				i += chunk
			End While

			If (i < size) Then
				AppendLineFromStream(ef.ContentStream, size - i)
			End If
		End Sub

		''' <summary>
		''' Buffer reused across calls and reallocated only when a chunk does not fit.
		''' </summary>
		Dim buf() As Byte = Nothing
		Public Sub AppendLineFromStream(ByVal stm As Stream, ByVal ChunkSize As Integer)
			If buf Is Nothing OrElse buf.Length < ChunkSize Then
				ReDim buf(ChunkSize)
			End If
			stm.Read(buf, 0, ChunkSize)
			AppendMhtLine(Convert.ToBase64String(buf, 0, ChunkSize))
		End Sub

		''' <summary>
		''' Adds a file as an attachment to the MIME document. The file will be stored
		''' as MIME attatchment to the file after conversion to Base64 encoding.
		''' </summary>
		''' <param name="filename"></param>
		''' <remarks></remarks>
		Public Sub AddFile(ByVal filename As String)
			' Appends the file's base64 straight into the output builder rather than adding a
			' part, so it must run while a builder exists. Each 4096-byte read becomes one line.
			Dim fs As FileStream = Nothing
			Const chunk As Integer = 4096
			Dim inp(chunk) As Byte
			Dim bytesRead As Integer
			Try
				fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
				bytesRead = fs.Read(inp, 0, chunk)
				While (bytesRead > 0)
					AppendMhtLine(Convert.ToBase64String(inp, 0, bytesRead))
					bytesRead = fs.Read(inp, 0, chunk)
				End While
			Finally
				If (fs IsNot Nothing) Then fs.Close()
			End Try
		End Sub

		''' <summary>
		''' Removes the MIME attachment with a particular index
		''' </summary>
		''' <param name="index">The sequence number of the attachment</param>
		Public Sub RemovePart(ByVal index As Integer)
			' Later parts move down one index.
			parts.RemoveAt(index)
		End Sub

		''' <summary>
		''' Completes the creation of the MHT output and returns the resulting string. After that
		''' all resources used to create the MHT output are released, and you can start creating a new 
		''' one.
		''' </summary>
		''' <returns>A string containing the MHT file output</returns>
		''' <remarks></remarks>
		Private Function FinalizeMht() As String
			Dim mhtOutput As String = _MhtBuilder.ToString
			' Releasing the builder means the next output has to start again with AppendMhtHeader.
			_MhtBuilder = Nothing
			Return mhtOutput
		End Function


		Public Shared Function FixContentID(ByVal contentID As String) As String

			If (contentID Is Nothing) Then Return contentID
			' "<abc@x>" becomes "abc@x"; Nothing is returned as Nothing.
			Return contentID.Trim(" "c, vbTab(0), "<"c, ">"c) ' trims <, >, tab, space in arbitrary order
		End Function

#End Region

#Region "Private methods to convert binary data to text"

		''' <summary>
		''' Characters that are "=" or above 126 become =XX for each byte in the given encoding, so
		''' "é" in UTF-8 becomes "=C3=A9"; all other characters are copied as they are. A line is
		''' soft-broken once its counted length reaches 73, after the last space if there was one.
		''' </summary>
		Private Function QuotedPrintableEncode(ByVal s As String, ByVal encoding As Encoding) As String

			Const QP_CHAR_LF As Integer = 10
			Dim ch As Integer
			Dim current_line_length As Integer = 0
			Dim last_possible_breakage As Integer = 0
			Dim iLinesSoftBreaked As Integer = 0
			Dim iLinesExisted As Integer = 0

			Dim o As New StringBuilder
			If (s Is Nothing OrElse s.Length = 0) Then
				Return ""
			Else
				For Each ab As Char In s
					ch = Convert.ToInt32(ab)
					If (ch = Asc("="c) OrElse ch > 126) Then
						For Each b As Byte In encoding.GetBytes(ab)
							o.Append("=")
							o.Append(Convert.ToString(b, 16).ToUpper)
							current_line_length += 3
						Next
					Else
						o.Append(ab)
						current_line_length += 1 ' for each simple char
						' Records the position just after the most recent space as the preferred
						' break point.
						If (ch = Asc(" "c)) Then last_possible_breakage = o.Length
						' A line feed starts a new counted line and forgets the break point.
						If ch = QP_CHAR_LF Then
							current_line_length = 0
							last_possible_breakage = 0
							iLinesExisted += 1
						End If
					End If


					If current_line_length >= 73 Then
						If last_possible_breakage = 0 Then
							o.Insert(o.Length, "=" & Environment.NewLine)
							current_line_length = 0
						Else
							' break the line after the last space
							o.Insert(last_possible_breakage, "=" & Environment.NewLine)
							' Text moved past the inserted break counts toward the new line's
							' length.
							current_line_length = o.Length - last_possible_breakage - 1
						End If

						iLinesSoftBreaked += 1
						last_possible_breakage = 0
					End If
				Next

				' encode a trailing space
				If (iLinesSoftBreaked > 0 AndAlso o(o.Length - 1) = " ") Then
					o.Remove(o.Length - 1, 1)
					o.Append("=20")
				End If

				Return o.ToString
			End If
		End Function

#End Region

#Region "IDisposable implementation"

		Public Sub Dispose() Implements System.IDisposable.Dispose
			' Releases the builder and headers; the parts and their streams are left as they are.
			_MhtBuilder = Nothing
			If mHeaders IsNot Nothing Then
				mHeaders.Clear()
				mHeaders = Nothing
			End If
			GC.SuppressFinalize(Me)
		End Sub

#End Region

#Region "IEnumerable(Of AttachmentBase) and IEnumerable implementation"

		Public Function GetEnumerator() As IEnumerator(Of AttachmentBase) Implements IEnumerable(Of AttachmentBase).GetEnumerator
			' Enumerates parts in document order.
			Return parts.GetEnumerator
		End Function

		Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Me.GetEnumerator
		End Function

#End Region

#Region "Utility methods"


		''' <summary>
		''' Extracts default file extension belonging to a given media type. For example, this method 
		''' returns ".jpeg" for media type of "image/jpeg". 
		''' </summary>
		''' <param name="mediaType">Mime document content type</param>
		''' <param name="emptyWhenNotFound">if "false" then media type will be returned when no extension found in MIME database</param>
		''' <returns>Default file extension for given media type</returns>
		''' <remarks>
		''' Method should work out of the box on Windows 2000 or later, including Windows XP and Vista and Windows 7. 
		''' Windows MIME database contains information about hundreds of media types including "image/jpeg" and a number of unusual
		''' types like "application/x-shockwave-flash" or "video/3gp".
		''' </remarks>
		Public Shared Function GetFileExtensionFromMediaType(ByVal mediaType As String, Optional ByVal emptyWhenNotFound As Boolean = True) As String

			Dim strExt As Object
			' Looks up the extension in the registry under MIME\Database\Content Type; backslashes
			' are replaced so the media type cannot add registry path levels.
			Dim rk = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("MIME\Database\Content Type\" & mediaType.Replace("\", "/"))

			If rk IsNot Nothing AndAlso rk.GetValue("Extension") IsNot Nothing Then

				strExt = rk.GetValue("Extension")
				Return If(strExt?.ToString Is Nothing, "", strExt?.ToString)

			Else

				' Without a registry entry, the subtype is returned instead when requested, so
				' "video/x-foo" gives "x-foo".
				Return If(emptyWhenNotFound, "", mediaType.Split("/"c)(1))

			End If
		End Function


		Public Shared Function GetMimeContentTypeFromFileExtension(ByVal strFileExtension As String) As System.Net.Mime.ContentType

			Return New System.Net.Mime.ContentType(GetMimeTypeFromFileExtension(strFileExtension))

		End Function


		Public Shared Function GetMimeTypeFromFileExtension(ByVal strFileExtension As String) As String

			' Returned when the extension is empty or the registry has no Content Type value for
			' it.
			Dim strRetVal As String = "application/octet-stream"

			If Not String.IsNullOrEmpty(strFileExtension) Then

				' The key name includes the leading dot, such as ".pdf", which is the form
				' Path.GetExtension returns.
				Dim rk = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(strFileExtension)
				If rk IsNot Nothing AndAlso rk.GetValue("Content Type") IsNot Nothing Then
					strRetVal = rk.GetValue("Content Type").ToString() ' eg "text/xml"
				End If

			End If

			Return strRetVal

		End Function

#End Region

    End Class
