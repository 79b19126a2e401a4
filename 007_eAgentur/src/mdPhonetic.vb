''' <summary>
''' Builds a rough phonetic key from a string by lowercasing it, replacing listed characters with
''' substitutes and dropping a character whenever it equals the one produced just before it.
''' </summary>
Module mdPhonetic

    Const strIn As String = "äöüßtywqjklxmazp'#-_!§$%&/()=?`´'+,|<>[]{}\"
    Const strOU As String = "eousdivoigiknesb                           "
    Function Phonetic(strInput As String) As String
        Dim strOutput As String = ""
        Dim cActual As String
        Dim cOld As String = ""
        Dim lZeichenZahl As Integer = Len(strInput) * 2 - 1, lZeichen As Integer
        Dim lPos As Integer
        strInput = LCase(strInput)
        Dim sByteInput As Byte() = System.Text.Encoding.Unicode.GetBytes(strInput)
        ' Only the low byte of each UTF-16 character is read, stepping over the high byte.
        For lZeichen = 0 To lZeichenZahl Step 2
            cActual = Chr(sByteInput(lZeichen))
            lPos = InStr(1, strIn, cActual)
            ' The listed punctuation becomes a space.
            If lPos > 0 Then cActual = Mid(strOU, lPos, 1)
            ' Repeats are checked after substitution, so "Otto" gives "odo".
            If cActual <> cOld Then
                strOutput += cActual
            End If
            cOld = cActual
        Next lZeichen
        Return strOutput
    End Function
End Module
