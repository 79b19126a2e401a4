' Holds binary content with a MIME type string and converts it to and from hex strings, streams
' and files. The property setters and Clear raise DataChanged. An empty array stands for no data,
' which BinaryData and HexString report as Nothing and Empty as True. Hex decoding in HexString
' uses a 256-entry nibble table built once by the shared constructor, while FromHex works on its
' own without touching an instance.
Imports System.IO
Imports System.ComponentModel
Public Class clBLOB
	' read this: http://msdn.microsoft.com/en-us/library/4w3ex9c2(VS.80).aspx
	Public Event DataChanged()
	''' <summary>
	''' Kept as an empty array rather than Nothing by Initialize and the BinaryData setter, so
	''' Length can be read without a null check.
	''' </summary>
	Private oData As Byte()
	Private mMimeType As String
	<DefaultValue("")>
	Public Property MimeType() As String
		Get
			Return mMimeType
		End Get
		Set(ByVal Value As String)
			mMimeType = Value
			RaiseEvent DataChanged()
		End Set
	End Property
	<DefaultValue(CType(Nothing, Object))>
	Public Property BinaryData() As Byte()
		Get
			' A zero-length array is returned as Nothing, so callers cannot tell cleared data from
			' data never set.
			If oData.Length > 0 Then
				Return oData
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal Value As Byte())
			If Value Is Nothing Then
				Value = Array.Empty(Of Byte)
			End If
			oData = Value
			RaiseEvent DataChanged()
		End Set
	End Property

#Region "hex convert"
	''' <summary>
	''' Indexed by character code 0 to 255, with -1 for non-hex characters; a code above 255 is out
	''' of range, which the HexString setter turns into a FormatException.
	''' </summary>
	Private Shared ReadOnly arrHexCharToNibble() As SByte
	Shared Sub New()
		ReDim arrHexCharToNibble(255)
		For x As Integer = 0 To 255
			arrHexCharToNibble(x) = HexCharToNibble(x)
		Next
	End Sub
	Public Sub New(value As Byte())
		BinaryData = value
	End Sub
	Public Sub New(value As String)
		HexString = value
	End Sub

	''' <summary>
	''' Example: "b" (98) gives 98 - 97 + 10 = 11; any non-hex code gives -1.
	''' </summary>
	Public Shared Function HexCharToNibble(ByVal i As Integer) As SByte
		' This is only a little faster than the case-equivalent, but it is more concise.
		If i >= Asc("0"c) AndAlso i <= Asc("9"c) Then
			Return CSByte(i - Asc("0"c))
		ElseIf i >= Asc("a"c) AndAlso i <= Asc("f"c) Then
			Return CSByte(i - Asc("a"c) + 10)
		ElseIf i >= Asc("A"c) AndAlso i <= Asc("F"c) Then
			Return CSByte(i - Asc("A"c) + 10)
		Else
			Return -1
		End If
	End Function

	''' <summary>
	''' Two characters form one byte, e.g. "1F" gives 1 &lt;&lt; 4 Or 15 = 31; with an odd length
	''' the last pair reads past the end and throws.
	''' </summary>
	Public Shared Function FromHex(ByVal strIn As String) As Byte()
		Dim retval(strIn.Length \ 2 - 1) As Byte
		Dim upperNibble As Integer
		Dim lowerNibble As Integer
		For index As Integer = 0 To strIn.Length - 1 Step 2
			upperNibble = HexCharToNibble(Convert.ToInt32(strIn.Chars(index)))
			lowerNibble = HexCharToNibble(Convert.ToInt32(strIn.Chars(index + 1)))
			If upperNibble = -1 OrElse lowerNibble = -1 Then Throw New System.FormatException
			retval(index >> 1) = CByte((CInt(upperNibble << 4 Or lowerNibble)))
		Next
		Return retval
	End Function
	Public ReadOnly Property Empty As Boolean
		Get
			Return BinaryData Is Nothing
		End Get
	End Property
	''' <summary>
	''' The MIME type is set on the field directly, so only the BinaryData setter raises
	''' DataChanged.
	''' </summary>
	Public Sub SetData(strMime As String, oData() As Byte)
		mMimeType = strMime
		BinaryData = oData
	End Sub

	Private Const hexChars As String = "0123456789ABCDEF"
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property HexString() As String
		Get
			' Example: byte &HA7 gives "A" from the top nibble and "7" from the bottom; output is
			' uppercase without a prefix.
			If Empty Then
				Return Nothing
			End If
			Dim chars(oData.Length * 2 - 1) As Char
			Dim char_index As Integer = 0
			For i As Integer = 0 To oData.Length - 1
				Dim b As Integer = oData(i)
				' Shift the top four bits into the bottom four.
				chars(char_index) = hexChars.Chars(b >> 4)
				' Mask off the top four bits (by shifting them 
				' into the top four and then shifting them back
				' and converting to the result to character.
				chars(char_index + 1) = (hexChars.Chars(b And &HFI))
				char_index += 2
			Next
			Return New String(chars)
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then Value = ""
			Dim startAt As Integer = 0
			' A lowercase "0x" prefix is skipped and the byte count is (length - prefix) \ 2, so
			' "0x1F2" yields one byte and the trailing character is ignored.
			If Not String.IsNullOrEmpty(Value) AndAlso Value.StartsWith("0x") Then
				startAt = 2
			End If
			ReDim oData((Value.Length - startAt) \ 2 - 1)
			Dim upperNibble As Integer
			Dim lowerNibble As Integer
			' oData is replaced before parsing, so a failed parse leaves a partly filled array and
			' raises no DataChanged.
			Try

				For x As Integer = 0 To oData.Length - 1
					upperNibble = arrHexCharToNibble(Convert.ToInt32(Value.Chars(startAt)))
					lowerNibble = arrHexCharToNibble(Convert.ToInt32(Value.Chars(startAt + 1)))
					If upperNibble = -1 OrElse lowerNibble = -1 Then Throw New System.FormatException
					oData(x) = CByte(upperNibble << 4 Or lowerNibble)
					startAt += 2
				Next
				RaiseEvent DataChanged()
			Catch ex As IndexOutOfRangeException
				Throw New System.FormatException("Error at position " & startAt & " in string " & Value)
			End Try
		End Set
	End Property
#End Region

	Public Sub LoadFile(ByVal strFN As String)
		Dim oFn As New clFileName
		oFn.SplitUp(strFN)
		' The extension from clFileName is stored as the MIME type.
		Dim str As String = oFn.Extension
		SetData(str, mdTools.LoadFile(strFN))
	End Sub
	Public Sub SaveFile(ByVal strFN As String)
		WriteBinaryFile(strFN, BinaryData())
	End Sub
	Public Sub SaveStream(ByVal stm As Stream)
		stm.Write(BinaryData, 0, BinaryData.Length)
	End Sub

	Private Sub Initialize()
		mMimeType = ""
		oData = {}
	End Sub
	Public Sub New()
		Initialize()
	End Sub
	Public Sub Clear()
		Initialize()
		RaiseEvent DataChanged()
	End Sub
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property Stream() As Stream
		Get
			' The stream is a read-only view over the current array; the setter needs a seekable
			' stream with Length and Position and raises no DataChanged.
			Dim strmInput As New MemoryStream(oData, False)
			strmInput.Position = 0
			Return strmInput
		End Get
		Set(ByVal value As Stream)
			ReDim oData(CInt(value.Length - 1))
			value.Position = 0
			value.ReadExactly(oData, 0, CInt(value.Length))
		End Set
	End Property
	''' <summary>
	''' ShouldSerialize naming lets designer serialization skip Stream when no data is held.
	''' </summary>
	Public Function ShouldSerializeStream() As Boolean
		Return (Stream.Length > 0)
	End Function
End Class
