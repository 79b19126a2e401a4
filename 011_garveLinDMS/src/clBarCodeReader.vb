' Shared entry points that configure a clBarCodeEngine from a comma-separated symbology list and
' read a bitmap, plus the types that carry results. GetBarCodes maps each found symbology name to
' the source image. GetBarCodesWithInfo can retry on a vertically flipped copy when "QrMirrored"
' is requested, and it keys the results by decoded text. clBarCodeResult is that text-keyed
' dictionary with page metadata, and clBarCodeFound describes one hit. Helpers for checking a Code
' 39 check character complete the class.
#If WINDOWS Then
Imports System.Drawing.Imaging
#End If
#If Not MIMEVEL_SERVER Then
Imports System.Drawing.Drawing2D
#End If

Public Class clBarCodeReader


    ''' <summary>
    ''' The private constructor stops outside callers from creating instances; the shared functions
    ''' are the intended entry points.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetBarCodes(ByVal source As Bitmap, Optional BarCodeTypes As String = "Code39,Qr") As Dictionary(Of String, Image)
        Dim varBarCodeEngine = New clBarCodeEngine()
        varBarCodeEngine.SymbologiesFromString(BarCodeTypes)
        Dim result As Dictionary(Of String, Image) = New Dictionary(Of String, Image)

        Dim codes As clBarCodeFound() = varBarCodeEngine.ReadBars(source)
        For Each item In codes
            ' Keys are symbology names, so Dictionary.Add throws ArgumentException when two codes
            ' of the same symbology are found.
            result.Add(item.Info, source)
        Next
        Return result
    End Function

    Public Shared Function GetBarCodesWithInfo(ByVal source As Bitmap, oScanOptions As clBarCodeReader.ScanOptions, Optional BarCodeTypes As String = "Code39,Qr") As clBarCodeResult
        Dim do_rotation As Boolean = False

        ' The pseudo-type is removed before parsing, with separators repaired:
        ' "Code39,QrMirrored,Qr" becomes "Code39,,Qr" and then "Code39,Qr", while "QrMirrored,Qr"
        ' becomes ",Qr" and is trimmed to "Qr".
        If BarCodeTypes.Contains("QrMirrored") Then
            ' Normal und Rotiert scannen
            BarCodeTypes = BarCodeTypes.Replace("QrMirrored", "").Replace(",,", ",").Trim(","c)
            do_rotation = True
        End If

        Dim varBarCodeEngine = New clBarCodeEngine()
        varBarCodeEngine.SymbologiesFromString(BarCodeTypes)
        varBarCodeEngine.ScanInterval = 5

        Dim codes As clBarCodeFound() = varBarCodeEngine.ReadBars(source)
        ' The flipped retry runs only when mirroring was requested and the normal pass found
        ' nothing.
        If do_rotation AndAlso codes.Length = 0 Then

            Dim bm As Bitmap = New Bitmap(source.Width, source.Height, PixelFormat.Format24bppRgb)
            ' Zielbild erzeugen und Quellbild vertikal gespiegelt hineinzeichnen
            Using g As Graphics = Graphics.FromImage(bm)
                ' Drawing with a negative height from y = Height - 1 writes the rows bottom-up, so
                ' bm is a vertically mirrored copy of source.
                g.DrawImage(source, 0,
                                     source.Height - 1, source.Width, -source.Height)
            End Using

            codes = varBarCodeEngine.ReadBars(bm)

            ' do_rotation ends True only when the codes came from the flipped image.
            If codes.Length = 0 Then do_rotation = False
        Else
            do_rotation = False
        End If

        Dim result As New clBarCodeResult
        For Each item In codes
            ' The indexer overwrites, so codes with identical decoded text collapse into one entry
            ' and the last one read wins.
            result(item.Data) = item
        Next

        Return result
    End Function

    ''' <summary>
    ''' Draws a 16-pixel, half-transparent, dashed red frame; with invertYAxis the rectangle is
    ''' measured from the bottom, e.g. image height 1000, Top 100, Height 50 gives Y = 850.
    ''' </summary>
    Private Shared Sub MarkBarCode(source As Image, barcode As clBarCodeFound, invertYAxis As Boolean)
        Dim pen As Pen = New Pen(Color.FromArgb(128, Color.Red))
        pen.DashStyle = DashStyle.Dash
        pen.Width = 16
        Dim pos As Rectangle = barcode.Position
        If invertYAxis Then
            pos.Y = source.Height - pos.Top - pos.Height
        End If
        Using g As Graphics = Graphics.FromImage(source)
            g.DrawRectangle(pen, pos)
        End Using
    End Sub

    ''' <summary>
    ''' Result dictionary keyed by decoded barcode text; PageIsBlank is three-state and starts at
    ''' UseDefault.
    ''' </summary>
    Public Class clBarCodeResult
        Inherits Dictionary(Of String, clBarCodeFound)

        Public PageNumber As Integer
        Public PageIsBlank As TriState = TriState.UseDefault
        Public TargetID As Object

        Public Overrides Function ToString() As String
            ' Joins every Data value with ", " and Left drops the trailing separator, so "A, B, "
            ' becomes "A, B".
            If [Count] = 0 Then Return "keine Barcodes gefunden"
            Dim result As String = ""
            For Each item As clBarCodeFound In Values
                result &= item.Data & ", "
            Next
            Return Left(result, result.Length - 2)
        End Function

        ''' <summary>
        ''' Manueller Eintrag
        ''' </summary>
        ''' <param name="strBarcode"></param>
        ''' <param name="strSymbology"></param>
        Public Sub AddResult(strBarcode As String, strSymbology As String)
            Dim neu As New clBarCodeFound
            neu.Data = strBarcode
            neu.Info = strSymbology
            ' Add throws if the same barcode text is already present, unlike the indexer used in
            ' GetBarCodesWithInfo.
            Add(strBarcode, neu)
        End Sub
    End Class

    Public Class clBarCodeFound
        Public Property Data As String
        Public Property Info As String
        Public Property MatchID() As Object
        Public Property Position() As Rectangle
        Public Property Rotation As Double?
        Public Property Size() As Size

    End Class

    Public Structure ScanOptions
        Public ScanBarCodes As Integer
    End Structure

    ''' <summary>
    ''' Expects at least ten characters, or Substring throws: the sum of the Code 39 values of the
    ''' first nine, mod 43, must equal the value of the tenth, e.g. "0000000011" sums to 1 and the
    ''' tenth char "1" is 1, so True.
    ''' </summary>
    Public Function CheckBarcode39(strCode As String) As Boolean
        Dim CheckValue As Integer = 0
        Dim strBeginn As String = strCode.Substring(0, 9)
        Dim ch As String
        For Each ch In strBeginn
            CheckValue += Get39Code(ch)
        Next
        Return CheckValue Mod 43 = Get39Code(strCode.Substring(9, 1))
    End Function

    Private Function Get39Code(strChar As String) As Integer
        Dim strCode As String() = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F",
        "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V",
        "W", "X", "Y", "Z", "-", ".", " ", "$", "/", "+", "%"}
        ' The index in the table is the character's Code 39 value from 0 to 42; a character not in
        ' the table leaves the loop and the function returns the Integer default 0.
        For i As Integer = LBound(strCode) To UBound(strCode)
            If strCode(i) = strChar Then
                Return i
            End If
        Next
    End Function

End Class
