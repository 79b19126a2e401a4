Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports garveLin.Net.Tools.TaskDialog

''' <summary>
''' Hilfsfunktionen, die das ganze Programm nutzt: Prüfungen auf leere Werte, Bits und Flags,
''' Meldungen an den Benutzer, Pfade und Dateien, Skalierung nach Bildschirmauflösung.
''' </summary>
Partial Public Module mdTools

#Region "Werte prüfen"

    ''' <summary>
    ''' True für Nothing, DBNull und einen leeren String. Leerzeichen zählen als Inhalt.
    ''' </summary>
    Public Function IsEmpty(ByVal o As Object) As Boolean
        Return o Is Nothing OrElse IsDBNull(o) OrElse (TypeOf o Is String AndAlso CStr(o).Length = 0)
    End Function

    Public Function IsNotEmpty(ByVal o As Object) As Boolean
        Return Not IsEmpty(o)
    End Function

    ''' <summary>
    ''' Liefert den ersten Wert, der weder Nothing, DBNull noch ein leerer String ist; sind alle
    ''' leer, den letzten. Macht dasselbe wie IsNullEx.
    ''' </summary>
    Public Function Coalesce(Of T)(ByVal ParamArray arrValues() As T) As T
        If arrValues Is Nothing OrElse arrValues.Length = 0 Then Return Nothing
        For Each v In arrValues
            If IsNotEmpty(v) Then Return v
        Next
        Return arrValues(arrValues.Length - 1)
    End Function

    ''' <summary> Für Werte verschiedener Typen.
    ''' </summary>
    Public Function Coalesce(ByVal ParamArray arrValues() As Object) As Object
        Return Coalesce(Of Object)(arrValues)
    End Function

    ''' <summary>
    ''' Vergleich ob oValue gleich einem der Parameter ist, als Alternative zum IN Sql Operator.
    ''' </summary>
    Public Function IsOneOf(Of T)(ByVal oValue As T, ByVal ParamArray arrOneOf() As T) As Boolean
        Return arrOneOf IsNot Nothing AndAlso arrOneOf.Contains(oValue)
    End Function

    Public Function Between(Of T)(ByVal oValue As T, ByVal oLow As T, ByVal oHigh As T) As Boolean
        Dim cmp = Comparer(Of T).Default
        Return cmp.Compare(oValue, oLow) >= 0 AndAlso cmp.Compare(oValue, oHigh) <= 0
    End Function

    Public Function Max(Of T)(ByVal ParamArray arrValues() As T) As T
        Dim cmp = Comparer(Of T).Default
        Dim oResult As T = arrValues(0)
        For Each v In arrValues
            If cmp.Compare(v, oResult) > 0 Then oResult = v
        Next
        Return oResult
    End Function

    ''' <summary> Für Werte verschiedener Typen: Zahlen werden als Double verglichen.
    ''' </summary>
    Public Function Max(ByVal ParamArray arrValues() As Object) As Object
        Return arrValues.Aggregate(Function(a, b) If(CompareMixed(b, a) > 0, b, a))
    End Function

    Public Function Min(ByVal ParamArray arrValues() As Object) As Object
        Return arrValues.Aggregate(Function(a, b) If(CompareMixed(b, a) < 0, b, a))
    End Function

    Private Function CompareMixed(ByVal a As Object, ByVal b As Object) As Integer
        If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not TypeOf a Is String AndAlso Not TypeOf b Is String Then Return CDbl(a).CompareTo(CDbl(b))
        Return Comparer(Of Object).Default.Compare(a, b)
    End Function

    Public Function Min(Of T)(ByVal ParamArray arrValues() As T) As T
        Dim cmp = Comparer(Of T).Default
        Dim oResult As T = arrValues(0)
        For Each v In arrValues
            If cmp.Compare(v, oResult) < 0 Then oResult = v
        Next
        Return oResult
    End Function

    ''' <summary> Das späteste Datum; leere Werte (Nothing, GetNoDate) zählen nicht, ohne Datum Nothing.
    ''' </summary>
    Public Function DateMax(ByVal ParamArray arrDates() As Date?) As Date?
        Return DateMax(DirectCast(arrDates, IEnumerable(Of Date?)))
    End Function

    Public Function DateMax(ByVal arrDates As IEnumerable(Of Date)) As Date?
        Return DateMax(arrDates.Select(Function(d) New Date?(d)))
    End Function

    Public Function DateMax(ByVal arrDates As IEnumerable(Of Date?)) As Date?
        Return arrDates.Where(Function(d) d.HasValue AndAlso d.Value <> mdTypes.GetNoDate()).Max()
    End Function

    ''' <summary> Das früheste Datum; leere Werte (Nothing, GetNoDate) zählen nicht, ohne Datum Nothing.
    ''' </summary>
    Public Function DateMin(ByVal ParamArray arrDates() As Date?) As Date?
        Return DateMin(DirectCast(arrDates, IEnumerable(Of Date?)))
    End Function

    Public Function DateMin(ByVal arrDates As IEnumerable(Of Date)) As Date?
        Return DateMin(arrDates.Select(Function(d) New Date?(d)))
    End Function

    Public Function DateMin(ByVal arrDates As IEnumerable(Of Date?)) As Date?
        Return arrDates.Where(Function(d) d.HasValue AndAlso d.Value <> mdTypes.GetNoDate()).Min()
    End Function

    ''' <summary> Vergleich ohne Groß-/Kleinschreibung (wie die Erweiterung String.EqualsCI).
    ''' </summary>
    Public Function EqualsCI(ByVal str1 As String, ByVal str2 As String) As Boolean
        Return garveLin.ExtensionMethods.EqualsCI(str1, str2)
    End Function

    ''' <summary> nValue, auf den Bereich nMin bis nMax begrenzt.
    ''' </summary>
    Public Function MinMax(Of T)(ByVal nValue As T, ByVal nMin As T, ByVal nMax As T) As T
        Dim cmp = Comparer(Of T).Default
        If cmp.Compare(nValue, nMin) < 0 Then Return nMin
        If cmp.Compare(nValue, nMax) > 0 Then Return nMax
        Return nValue
    End Function

    Public Function Intersect(Of T)(ByVal lst1 As IEnumerable(Of T), ByVal lst2 As IEnumerable(Of T)) As List(Of T)
        Return lst1.Intersect(lst2).ToList
    End Function

    Public Function Distinct(Of T)(ByVal lst As IEnumerable(Of T)) As List(Of T)
        Return lst.Distinct.ToList
    End Function

    ''' <summary>
    ''' Ein Datensatzbezeichner ist gültig, wenn er Owner, Key und eine Tabelle hat.
    ''' </summary>
    Public Function IsValidIdentifier(ByVal oRI As clRowIdentifier) As Boolean
        Return oRI IsNot Nothing AndAlso Not oRI.IsEmpty()
    End Function

    ''' <summary>
    ''' True, wenn die Auflistung einen Eintrag mit dem Schlüssel strKey hat.
    ''' </summary>
    Public Function IsValidMember(ByVal col As Collection, ByVal strKey As String) As Boolean
        Return col IsNot Nothing AndAlso col.Contains(strKey)
    End Function

    Public Function IsValidMember(ByVal col As clSCollection, ByVal strKey As String) As Boolean
        Return col IsNot Nothing AndAlso col.Exists(strKey)
    End Function

#End Region

#Region "Zähler, Bits und Flags"

    ''' <summary> Erhöht n um nStep und liefert den neuen Wert.
    ''' </summary>
    Public Function Inc(ByRef n As Integer, Optional ByVal nStep As Integer = 1) As Integer
        n += nStep
        Return n
    End Function

    Public Function Inc(ByRef n As Long, Optional ByVal nStep As Long = 1) As Long
        n += nStep
        Return n
    End Function

    Public Function Inc(ByRef n As Decimal, Optional ByVal nStep As Decimal = 1) As Decimal
        n += nStep
        Return n
    End Function

    Public Function Inc(ByRef n As Double, Optional ByVal nStep As Double = 1) As Double
        n += nStep
        Return n
    End Function

    ''' <summary> Erhöht n um nStep und liefert den Wert vor der Erhöhung (wie n++).
    ''' </summary>
    Public Function IncAfter(ByRef n As Integer, Optional ByVal nStep As Integer = 1) As Integer
        IncAfter = n
        n += nStep
    End Function

    Public Function IncAfter(ByRef n As Long, Optional ByVal nStep As Long = 1) As Long
        IncAfter = n
        n += nStep
    End Function

    ''' <summary> Bit Nummer nBitNo (0 = niedrigstes Bit) gesetzt?
    ''' </summary>
    Public Function IsBitSet(ByVal nValue As Long, ByVal nBitNo As Integer) As Boolean
        Return (nValue And (1L << nBitNo)) <> 0
    End Function

    Public Function SetBit(ByVal nValue As Long, ByVal nBitNo As Integer) As Long
        Return nValue Or (1L << nBitNo)
    End Function

    Public Function ClearBit(ByVal nValue As Long, ByVal nBitNo As Integer) As Long
        Return nValue And Not (1L << nBitNo)
    End Function

    ''' <summary> Ist eines der Bits der Maske nMask gesetzt?
    ''' </summary>
    Public Function CheckBit(ByVal nValue As Long, ByVal nMask As Long) As Boolean
        Return (nValue And nMask) <> 0
    End Function

    ''' <summary> Sind alle Bits des Flags nFlag gesetzt?
    ''' </summary>
    Public Function IsFlagSet(ByVal nValue As Long, ByVal nFlag As Long) As Boolean
        Return (nValue And nFlag) = nFlag
    End Function

#End Region

#Region "Runden"

    ''' <summary> Kaufmännisch runden (,5 von der Null weg), liefert Decimal
    ''' </summary>
    Public Function RoundKfmDec(ByVal nNumber As Decimal, Optional ByVal nDecimals As Integer = 2) As Decimal
        Return Math.Round(nNumber, nDecimals, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary> Kaufmännisch runden, liefert Double
    ''' </summary>
    Public Function RoundKfm(ByVal nNumber As Double, Optional ByVal nDecimals As Integer = 2) As Double
        Return Math.Round(nNumber, nDecimals, MidpointRounding.AwayFromZero)
    End Function

    Public Function RoundToLong(ByVal nNumber As Decimal) As Long
        Return CLng(Math.Round(nNumber, 0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary> Auf nDigits Nachkommastellen ab- oder (bCeiling) aufrunden.
    ''' </summary>
    Public Function FloorCeiling(ByVal nValue As Decimal, ByVal nDigits As Integer, ByVal bCeiling As Boolean) As Decimal
        Dim nFactor As Decimal = CDec(Math.Pow(10, nDigits))
        Return If(bCeiling, Math.Ceiling(nValue * nFactor), Math.Floor(nValue * nFactor)) / nFactor
    End Function

#End Region

#Region "Debug"

    ''' <summary>
    ''' Debug-Modus: Schalter /debug beim Start, mit bIncludeDebugger auch ein angehängter Debugger.
    ''' </summary>
    Public Function DebugMode(Optional ByVal bIncludeDebugger As Boolean = False) As Boolean
        If bIncludeDebugger AndAlso Debugger.IsAttached Then Return True
        Return mdGlobals.CommandLine IsNot Nothing AndAlso mdGlobals.CommandLine.Switches.ContainsKey(clCommandLineArgs.Switch_Debug)
    End Function

    ''' <summary>
    ''' Entwicklerumgebung: eine mit /debug gestartete Sitzung.
    ''' </summary>
    Public Function DevDomain() As Boolean
        Return DebugMode()
    End Function

    ''' <summary>
    ''' Entwickler-Informationen zeigen (und Testsysteme nutzen): Debug-Modus oder angehängter Debugger.
    ''' </summary>
    Public Function ShowDevInfo() As Boolean
        Return DebugMode(True)
    End Function

    <DebuggerHidden()>
    Public Sub DebugBreak()
        If Debugger.IsAttached Then Debugger.Break()
    End Sub

    ''' <summary>
    ''' Wert eines Debug-Flags aus der Einstellung DebugFlags (";"-getrennte Einträge "NAME" oder
    ''' "NAME=Wert"). Ohne Eintrag "", ohne Wert "true".
    ''' </summary>
    Public Function GetDebugFlag(ByVal strName As String) As String
        If mdGlobals.Settings Is Nothing OrElse mdGlobals.Settings.DBProps Is Nothing Then Return ""
        For Each strItem In MakeText(mdGlobals.Settings.DBProps.DebugFlags.Value).Split(";"c)
            Dim arrParts = strItem.Split({"="c}, 2)
            If String.Equals(arrParts(0).Trim, strName, StringComparison.OrdinalIgnoreCase) Then
                Return If(arrParts.Length > 1, arrParts(1).Trim, "true")
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Ist das Debug-Flag gesetzt? Ohne Eintrag gilt bDefault.
    ''' </summary>
    Public Function IsDebugFlagTrue(ByVal strName As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Dim strValue = GetDebugFlag(strName)
        If strValue = "" Then Return bDefault
        Return MakeBool(strValue)
    End Function

    ''' <summary>
    ''' Markiert eine Stelle, deren Funktion noch fehlt.
    ''' </summary>
    Public Sub YetToImplement()
        Throw New NotImplementedException()
    End Sub

#End Region

#Region "Meldungen"

    Public Enum enButtons
        Button1 = 1000
        Button2 = 2000
        Button3 = 3000
        Button4 = 4000
        Button5 = 5000
        Button6 = 6000
        Button7 = 7000
        Button8 = 8000
        Button9 = 9000
    End Enum

    Public Function ShowInfo(ByVal strMainMessage As String) As Integer
        Return ShowInfo(CType(Nothing, IWin32Window), SoftwareName, strMainMessage)
    End Function

    Public Function ShowInfo(ByVal strTitle As String, ByVal strMainMessage As String, Optional ByVal strSubMessage As String = Nothing) As Integer
        Return ShowInfo(CType(Nothing, IWin32Window), strTitle, strMainMessage, strSubMessage)
    End Function

    Public Function ShowInfo(ByVal strTitle As String, ByVal strMainMessage As String, ByVal strSubMessage As String,
                             ByVal strDetails As String, ByVal buttons As String()) As Integer
        Return ShowInfo(CType(Nothing, IWin32Window), strTitle, strMainMessage, strSubMessage, strDetails, buttons)
    End Function

    ''' <summary>
    ''' Zeigt eine Meldung mit den Auswahlmöglichkeiten buttons ("Text" oder "Text|Rückgabewert";
    ''' ohne Wert gilt 1000, 2000, ... nach der Position) und liefert den Wert der gewählten.
    ''' Nach nTimeoutMs Millisekunden (-1: nie) schließt der Dialog mit nTimeoutResult. Ohne
    ''' Oberfläche (ConsoleOnly) wird die Meldung protokolliert und die erste Auswahl geliefert.
    ''' </summary>
    Public Function ShowInfo(Optional ByVal oParent As IWin32Window = Nothing, Optional ByVal strTitle As String = Nothing, Optional ByVal strMainMessage As String = Nothing,
                             Optional ByVal strSubMessage As String = Nothing, Optional ByVal strDetails As String = Nothing,
                             Optional ByVal buttons As String() = Nothing,
                             Optional ByVal eIcon As TaskDialogIcon = TaskDialogIcon.Information,
                             Optional ByVal bCancelable As Boolean = False,
                             Optional ByVal nTimeoutMs As Integer = -1, Optional ByVal nTimeoutResult As Integer = -1) As Integer
        Dim lstOptions As New List(Of KeyValuePair(Of String, Integer))
        If buttons IsNot Nothing Then
            For i = 0 To buttons.Length - 1
                Dim arrParts = MakeText(buttons(i)).Split("|"c)
                Dim nValue As Integer = (i + 1) * 1000
                If arrParts.Length > 1 Then Integer.TryParse(arrParts(1), nValue)
                lstOptions.Add(New KeyValuePair(Of String, Integer)(arrParts(0), nValue))
            Next
        End If
        If lstOptions.Count = 0 Then lstOptions.Add(New KeyValuePair(Of String, Integer)("OK", enButtons.Button1))

        If ConsoleOnly Then
            LogInfo(strTitle, If(strMainMessage, ""), String.Join(vbCrLf, {strSubMessage, strDetails}.Where(Function(s) IsNotEmpty(s))))
            Return lstOptions(0).Value
        End If

        Using frm As New frmTaskDialog(strTitle, strMainMessage, strSubMessage, strDetails, lstOptions, eIcon, bCancelable, nTimeoutMs, nTimeoutResult)
            frm.ShowDialog(oParent)
            Return frm.Result
        End Using
    End Function

    Private ReadOnly mcolShownOnce As New HashSet(Of String)

    ''' <summary> Zeigt dieselbe Meldung je Programmlauf nur einmal.
    ''' </summary>
    Public Sub ShowInfoOnce(ByVal oParent As IWin32Window, ByVal strMessage As String)
        SyncLock mcolShownOnce
            If Not mcolShownOnce.Add(strMessage) Then Return
        End SyncLock
        ShowInfo(oParent, SoftwareName, strMessage)
    End Sub

    ''' <summary> Auswahl unter arrOptions, liefert deren Rückgabewert.
    ''' </summary>
    Public Function Ask(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strMainMessage As String, ByVal arrOptions() As mdGlobals._TextWithValue,
                        Optional ByVal eIcon As TaskDialogIcon = TaskDialogIcon.None, Optional ByVal bCancelable As Boolean = False,
                        Optional ByVal nTimeoutMs As Integer = -1, Optional ByVal nTimeoutResult As Integer = -1) As Integer
        Return ShowInfo(oParent, strTitle, strMainMessage, Nothing, Nothing, arrOptions.Select(Function(o) o.ToTaskDialogOptionString).ToArray, eIcon, bCancelable, nTimeoutMs, nTimeoutResult)
    End Function

    Public Sub ShowHint(ByVal strHint As String)
        ShowHint(Nothing, strHint)
    End Sub

    Public Sub ShowHint(ByVal oParent As IWin32Window, ByVal strHint As String, Optional ByVal strHintDetail As String = "")
        ShowInfo(oParent, _T("Hinweis"), strHint, strHintDetail, eIcon:=TaskDialogIcon.Warning)
    End Sub

    ''' <summary> Nachricht in der Statuszeile des Hauptfensters, ohne Oberfläche ins Protokoll.
    ''' </summary>
    Public Sub ShowMessage(ByVal strMessage As String)
        Dim oMain = TryCast(GetRunningSingletonFormInstance(GetType(frmMain)), frmMain)
        If ConsoleOnly OrElse oMain Is Nothing Then
            LogInfo("ShowMessage", strMessage)
        Else
            oMain.ShowMessage(strMessage)
        End If
    End Sub

    Public Sub ShowError(ByVal strMessage As String)
        ShowError(Nothing, _T("Fehler"), strMessage, Nothing, Nothing)
    End Sub

    Public Sub ShowError(ByVal ex As Exception, Optional ByVal strReadableErrorMsg As String = Nothing, Optional ByVal bThrowExceptionInBatchMode As Boolean = True)
        ShowError(Nothing, ex, strReadableErrorMsg, bThrowExceptionInBatchMode)
    End Sub

    Public Sub ShowError(ByVal oParent As IWin32Window, ByVal strMessage As String)
        ShowError(oParent, _T("Fehler"), strMessage, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Protokolliert den Fehler und zeigt ihn; ohne Oberfläche wird er mit
    ''' bThrowExceptionInBatchMode weitergeworfen.
    ''' </summary>
    Public Sub ShowError(ByVal oParent As IWin32Window, ByVal ex As Exception, Optional ByVal strReadableErrorMsg As String = Nothing, Optional ByVal bThrowExceptionInBatchMode As Boolean = True)
        LogException(If(strReadableErrorMsg, "ShowError"), ex)
        If ConsoleOnly Then
            If bThrowExceptionInBatchMode AndAlso ex IsNot Nothing Then Throw ex
            Return
        End If
        ShowError(oParent, _T("Fehler"), Coalesce(strReadableErrorMsg, ex?.Message), If(IsEmpty(strReadableErrorMsg), Nothing, ex?.Message), ex?.ToString)
    End Sub

    Public Sub ShowError(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strMainMessage As String, Optional ByVal strSubMessage As String = Nothing, Optional ByVal strDetails As String = Nothing)
        If ConsoleOnly Then
            LogError(strTitle, strMainMessage, String.Join(vbCrLf, {strSubMessage, strDetails}.Where(Function(s) IsNotEmpty(s))))
            Return
        End If
        ShowInfo(oParent, strTitle, strMainMessage, strSubMessage, strDetails, eIcon:=TaskDialogIcon.Error)
    End Sub

    ''' <summary> Zeigt den Fehler mit einer Meldung und Details (etwa der SQL-Anweisung).
    ''' </summary>
    Public Sub ShowErrorWithDetails(ByVal ex As Exception, ByVal strMessage As String, ByVal strDetails As String, Optional ByVal bThrowExceptionInBatchMode As Boolean = True)
        LogException(strMessage, strDetails, ex)
        If ConsoleOnly Then
            If bThrowExceptionInBatchMode Then Throw ex
            Return
        End If
        ShowError(Nothing, _T("Fehler"), strMessage & ex.Message, strDetails, ex.ToString)
    End Sub

    ''' <summary> Zeigt einen längeren Text zum Lesen und Kopieren.
    ''' </summary>
    Public Sub ShowText(ByVal strTitle As String, ByVal strText As String)
        If ConsoleOnly Then
            LogInfo(strTitle, strText)
            Return
        End If
        Using frm As New Form With {.Text = strTitle, .Size = New Size(GetAutoScaledX(600), GetAutoScaledY(400)), .StartPosition = FormStartPosition.CenterParent,
                                    .ShowInTaskbar = False, .MinimizeBox = False}
            frm.Controls.Add(New TextBox With {.Text = strText, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill})
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Fragt einen Text ab; strValue ist Vorgabe und Ergebnis.
    ''' </summary>
    Public Function TextInputBox(ByVal strTitle As String, ByVal strPrompt As String, ByRef strValue As String) As DialogResult
        Return TextInputBox(Nothing, strTitle, strPrompt, strValue)
    End Function

    Public Function TextInputBox(ByVal oParent As IWin32Window, ByVal strTitle As String, ByVal strPrompt As String, ByRef strValue As String,
                                 Optional ByVal strOkText As String = Nothing, Optional ByVal strCancelText As String = Nothing) As DialogResult
        Using frm As New Form With {.Text = strTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                    .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim pnl As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(GetAutoScaledX(10))}
            Dim txt As New TextBox With {.Text = strValue, .Width = GetAutoScaledX(350)}
            Dim pnlButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Width = txt.Width}
            Dim btnCancel As New Button With {.Text = Coalesce(strCancelText, _T("Abbrechen")), .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btnOK As New Button With {.Text = Coalesce(strOkText, "OK"), .DialogResult = DialogResult.OK, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOK})
            pnl.Controls.AddRange({New Label With {.Text = strPrompt, .AutoSize = True, .MaximumSize = New Size(txt.Width, 0)}, txt, pnlButtons})
            frm.Controls.Add(pnl)
            frm.AcceptButton = btnOK
            frm.CancelButton = btnCancel
            TextInputBox = frm.ShowDialog(oParent)
            If TextInputBox = DialogResult.OK Then strValue = txt.Text
        End Using
    End Function

#End Region

#Region "Pfade und Dateien"

    ''' <summary>
    ''' Setzt für %DataPath% das Basisverzeichnis der Datenablagen ein und passt die Trennzeichen eines
    ''' Dateipfades an das Betriebssystem an. URLs und Ablagen mit Präfix (s3:, elodms:) bleiben unverändert.
    ''' </summary>
    Public Function FixPath(ByVal strPath As String) As String
        If strPath Is Nothing Then Return Nothing
        strPath = strPath.Trim
        Dim strDataPath = Settings?.DBProps?.DataPath.Value
        If IsNotEmpty(strDataPath) AndAlso strPath.IndexOf("%DataPath%", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If Not strDataPath.EndsWith("\") AndAlso Not strDataPath.EndsWith("/") Then strDataPath &= "\"
            strPath = Regex.Replace(strPath, "%DataPath%", strDataPath.Replace("$", "$$"), RegexOptions.IgnoreCase)
        End If
        If Regex.IsMatch(strPath, "^[A-Za-z][A-Za-z0-9+.-]+:") Then Return strPath
        If Path.DirectorySeparatorChar = "/"c Then Return strPath.Replace("\"c, "/"c)
        Return strPath.Replace("/"c, "\"c)
    End Function

    ''' <summary> Ersetzt Zeichen, die in Dateinamen nicht erlaubt sind, durch "_".
    ''' </summary>
    Public Function FixFilename(ByVal strFileName As String) As String
        If strFileName Is Nothing Then Return Nothing
        For Each c In Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
            strFileName = strFileName.Replace(c, "_"c)
        Next
        Return strFileName
    End Function

    ''' <summary>
    ''' Macht aus einem Text einen Namen für Dateien; mit bStrict bleiben nur Buchstaben, Ziffern und
    ''' "_" (für Bezeichner).
    ''' </summary>
    Public Function BeautifyName(ByVal strName As String, Optional ByVal bStrict As Boolean = False) As String
        If strName Is Nothing Then Return Nothing
        strName = ReplaceUmlaute(strName.Trim)
        If bStrict Then Return Regex.Replace(strName, "[^A-Za-z0-9_]", "_")
        Return FixFilename(strName)
    End Function

    Public Function ReplaceUmlaute(ByVal str As String) As String
        If str Is Nothing Then Return Nothing
        Return str.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace("Ä", "Ae").Replace("Ö", "Oe").Replace("Ü", "Ue").Replace("ß", "ss")
    End Function

    Public Function FileExist(ByVal strFileName As String) As Boolean
        Return IsNotEmpty(strFileName) AndAlso File.Exists(FixPath(strFileName))
    End Function

    Public Function DirExist(ByVal strPath As String) As Boolean
        Return IsNotEmpty(strPath) AndAlso Directory.Exists(FixPath(strPath))
    End Function

    ''' <summary>
    ''' Prüft, ob das Verzeichnis von strPath (endet es nicht auf ein Trennzeichen, das Verzeichnis
    ''' der Datei) besteht, und legt es mit bCreate an. Fehler gehen an oErrors oder werden gezeigt.
    ''' </summary>
    Public Function CheckPath(ByVal strPath As String, Optional ByVal bCreate As Boolean = False, Optional ByVal oErrors As List(Of String) = Nothing) As Boolean
        If IsEmpty(strPath) Then Return False
        Dim strDir As String = FixPath(strPath)
        If Not (strDir.EndsWith("\") OrElse strDir.EndsWith("/")) AndAlso Not Directory.Exists(strDir) Then strDir = Path.GetDirectoryName(strDir)
        If Directory.Exists(strDir) Then Return True
        If Not bCreate Then Return False
        Try
            Directory.CreateDirectory(strDir)
            Return True
        Catch ex As Exception
            If oErrors IsNot Nothing Then
                oErrors.Add(ex.Message)
            Else
                ShowError(ex, _TF("Das Verzeichnis {0} konnte nicht angelegt werden.", strDir), False)
            End If
            Return False
        End Try
    End Function

    ''' <summary> Vollständiger Pfad einer Datei unter einem Ablageort aus den Einstellungen.
    ''' </summary>
    Private Function MakeStoragePath(ByVal oProperty As clDBProperties.clDBPropertyPath, ByVal strFileName As String) As String
        If IsEmpty(strFileName) Then Return strFileName
        If Path.IsPathRooted(strFileName) OrElse strFileName.Contains(":") Then Return FixPath(strFileName)
        Return oProperty.FixedPathValue & FixPath(strFileName).TrimStart("\"c, "/"c)
    End Function

    Public Function MakeArchivePath(ByVal strFileName As String) As String
        Return MakeStoragePath(mdGlobals.Settings.DBProps.ArchivePath, strFileName)
    End Function

    Public Function MakeExportPath(ByVal strFileName As String) As String
        Return MakeStoragePath(mdGlobals.Settings.DBProps.ExportPath, strFileName)
    End Function

    Public Function MakeReceiptPath(ByVal strFileName As String) As String
        Return MakeStoragePath(mdGlobals.Settings.DBProps.ReceiptsPath, strFileName)
    End Function

    Public Function MakeCMSPath(ByVal strFileName As String) As String
        Return MakeStoragePath(mdGlobals.Settings.DBProps.CMSPath, strFileName)
    End Function

    Public Function MakePaymentPath(ByVal strFileName As String) As String
        Return MakeStoragePath(mdGlobals.Settings.DBProps.PaymentPath, strFileName)
    End Function

    ''' <summary> Liest höchstens nMaxBytes einer Datei.
    ''' </summary>
    Public Function LoadFile(ByVal strFileName As String, Optional ByVal nMaxBytes As Integer = Integer.MaxValue) As Byte()
        Using fs As New FileStream(FixPath(strFileName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim arrBytes(CInt(Math.Min(fs.Length, nMaxBytes)) - 1) As Byte
            Dim nRead As Integer = 0
            While nRead < arrBytes.Length
                Dim n = fs.Read(arrBytes, nRead, arrBytes.Length - nRead)
                If n = 0 Then Exit While
                nRead += n
            End While
            Return arrBytes
        End Using
    End Function

    ''' <summary> Öffnet eine Datei oder URL mit dem zugeordneten Programm.
    ''' </summary>
    Public Sub ShowFile(ByVal strFileName As String)
        ' Without a user interface there is no one to show the file to: it is only logged.
        If ConsoleOnly Then LogInfo("ShowFile", strFileName) : Return
        Process.Start(New ProcessStartInfo(FixPath(strFileName)) With {.UseShellExecute = True})
    End Sub

    Public Sub ShellExecute(ByVal strVerb As String, ByVal strTarget As String, Optional ByVal strArguments As String = Nothing)
        Dim psi As New ProcessStartInfo(FixPath(strTarget)) With {.UseShellExecute = True, .Arguments = If(strArguments, "")}
        If Not String.Equals(strVerb, "open", StringComparison.OrdinalIgnoreCase) Then psi.Verb = strVerb
        Process.Start(psi)
    End Sub

    ''' <summary> Eingebettete Ressource der Programmdatei als Bytes, Nothing wenn es sie nicht gibt.
    ''' </summary>
    Public Function GetExeResourceAsBytes(ByVal strResourceName As String) As Byte()
        Using s = GetType(mdTools).Assembly.GetManifestResourceStream(strResourceName)
            If s Is Nothing Then Return Nothing
            Using ms As New MemoryStream
                s.CopyTo(ms)
                Return ms.ToArray
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Eine temporäre Datei mit der Endung strExtension; mit bAutoDelete wird sie beim Dispose
    ''' gelöscht.
    ''' </summary>
    Public Class clTemporaryFile
        Implements IDisposable

        Public ReadOnly Path As String
        Public Property AutoDelete As Boolean

        Public Sub New(Optional ByVal strExtension As String = "tmp", Optional ByVal bAutoDelete As Boolean = True)
            Dim strExt = MakeText(strExtension).TrimStart("."c)
            If strExt.Contains("/") Then strExt = strExt.Substring(strExt.LastIndexOf("/"c) + 1)
            Path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & If(strExt = "", "", "." & strExt))
            AutoDelete = bAutoDelete
        End Sub

        ''' <summary> Kopie der Datei als temporäre Datei.
        ''' </summary>
        Public Shared Function CreateFromFile(ByVal strFileName As String, Optional ByVal bAutoDelete As Boolean = True) As clTemporaryFile
            Dim oTemp As New clTemporaryFile(IO.Path.GetExtension(strFileName), bAutoDelete)
            IO.File.Copy(FixPath(strFileName), oTemp.Path)
            Return oTemp
        End Function

        Public ReadOnly Property File As clFileName
            Get
                Return New clFileName(Path)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If AutoDelete AndAlso IO.File.Exists(Path) Then
                Try
                    IO.File.Delete(Path)
                Catch ex As IOException
                    TraceWarn("clTemporaryFile: " & ex.Message)
                End Try
            End If
        End Sub

        Public Shared Widening Operator CType(ByVal oFile As clTemporaryFile) As String
            Return oFile?.Path
        End Operator
    End Class

#End Region

#Region "Oberfläche"

    Private mnDpiX As Single = 0
    Private mnDpiY As Single = 0

    Private Sub InitDpi()
        If mnDpiX > 0 Then Return
        Using g = Graphics.FromImage(New Bitmap(1, 1))
            mnDpiX = g.DpiX
            mnDpiY = g.DpiY
        End Using
    End Sub

    ''' <summary> Rechnet einen Wert für 96 DPI auf die Bildschirmauflösung um.
    ''' </summary>
    Public Function GetAutoScaledX(ByVal n As Integer) As Integer
        InitDpi()
        Return CInt(Math.Round(n * mnDpiX / 96.0F))
    End Function

    Public Function GetAutoScaledY(ByVal n As Integer) As Integer
        InitDpi()
        Return CInt(Math.Round(n * mnDpiY / 96.0F))
    End Function

    ''' <summary> Rechnet einen Wert der Bildschirmauflösung auf 96 DPI zurück.
    ''' </summary>
    Public Function GetAutoScaleRevertedX(ByVal n As Integer) As Integer
        InitDpi()
        Return CInt(Math.Round(n * 96.0F / mnDpiX))
    End Function

    Public Function GetAutoScaleRevertedY(ByVal n As Integer) As Integer
        InitDpi()
        Return CInt(Math.Round(n * 96.0F / mnDpiY))
    End Function

    Public Function GetAutoScaled(ByVal oSize As Size) As Size
        Return New Size(GetAutoScaledX(oSize.Width), GetAutoScaledY(oSize.Height))
    End Function

    Public Function GetAutoScaled(ByVal oPoint As Point) As Point
        Return New Point(GetAutoScaledX(oPoint.X), GetAutoScaledY(oPoint.Y))
    End Function

    Public Function GetAutoScaled(ByVal oRect As Rectangle) As Rectangle
        Return New Rectangle(GetAutoScaled(oRect.Location), GetAutoScaled(oRect.Size))
    End Function

    Public Function GetAutoScaled(ByVal oPadding As Padding) As Padding
        Return New Padding(GetAutoScaledX(oPadding.Left), GetAutoScaledY(oPadding.Top), GetAutoScaledX(oPadding.Right), GetAutoScaledY(oPadding.Bottom))
    End Function

    ''' <summary> Übersetzt die Texte eines Formulars und seiner Steuerelemente.
    ''' </summary>
    Public Sub TranslateControl(ByVal oControl As Control)
        If oControl Is Nothing Then Return
        If IsNotEmpty(oControl.Text) AndAlso Not TypeOf oControl Is TextBoxBase Then oControl.Text = _T(oControl.Text)
        If TypeOf oControl Is ToolStrip Then
            For Each oItem As ToolStripItem In DirectCast(oControl, ToolStrip).Items
                TranslateToolStripItem(oItem)
            Next
        End If
        For Each oChild As Control In oControl.Controls
            TranslateControl(oChild)
        Next
    End Sub

    Private Sub TranslateToolStripItem(ByVal oItem As ToolStripItem)
        If IsNotEmpty(oItem.Text) Then oItem.Text = _T(oItem.Text)
        If IsNotEmpty(oItem.ToolTipText) Then oItem.ToolTipText = _T(oItem.ToolTipText)
        If TypeOf oItem Is ToolStripDropDownItem Then
            For Each oSub As ToolStripItem In DirectCast(oItem, ToolStripDropDownItem).DropDownItems
                TranslateToolStripItem(oSub)
            Next
        End If
    End Sub

    Public Function Scale(ByVal oSize As Size, ByVal oFactor As SizeF) As Size
        Return New Size(CInt(Math.Round(oSize.Width * oFactor.Width)), CInt(Math.Round(oSize.Height * oFactor.Height)))
    End Function

    ''' <summary> Rechnet einen Punkt von oFrom in Koordinaten von oTo um.
    ''' </summary>
    Public Function TranslatePoint(ByVal oPoint As Point, ByVal oFrom As Control, ByVal oTo As Control) As Point
        Return oTo.PointToClient(oFrom.PointToScreen(oPoint))
    End Function

    ''' <summary> Reicht eine Fenstermeldung an ein anderes Fenster weiter (Windows).
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function SendMessage(ByVal hWnd As HandleRef, ByVal nMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary> Ist die Taste gerade gedrückt (Umschalt-, Steuerungs- und Alt-Taste)?
    ''' </summary>
    Public Function KeyIsDown(ByVal eKey As Keys) As Boolean
        Select Case eKey
            Case Keys.ShiftKey, Keys.Shift, Keys.LShiftKey, Keys.RShiftKey
                Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
            Case Keys.ControlKey, Keys.Control, Keys.LControlKey, Keys.RControlKey
                Return (Control.ModifierKeys And Keys.Control) = Keys.Control
            Case Keys.Menu, Keys.Alt, Keys.LMenu, Keys.RMenu
                Return (Control.ModifierKeys And Keys.Alt) = Keys.Alt
        End Select
        Return False
    End Function

    ''' <summary> Schaltet das Neuzeichnen eines Steuerelements ab und wieder an.
    ''' </summary>
    Public Sub SetRedrawEnabled(ByVal oControl As Control, ByVal bEnabled As Boolean)
        If bEnabled Then
            oControl.ResumeLayout()
            oControl.Invalidate(True)
        Else
            oControl.SuspendLayout()
        End If
    End Sub

    ''' <summary>
    ''' Sucht unter den Eltern von oControl (höchstens nMaxLevels Ebenen) das erste vom Typ
    ''' oType, ohne Typ das Formular.
    ''' </summary>
    Public Function FindAncestor(ByVal oControl As Control, Optional ByVal oType As Type = Nothing, Optional ByVal nMaxLevels As Integer = 100) As Control
        Dim oParent = oControl?.Parent
        While oParent IsNot Nothing AndAlso nMaxLevels > 0
            If If(oType Is Nothing, TypeOf oParent Is Form, oType.IsInstanceOfType(oParent)) Then Return oParent
            oParent = oParent.Parent
            nMaxLevels -= 1
        End While
        Return Nothing
    End Function

    Public Function FindAncestor(ByVal oControl As Control, ByVal nMaxLevels As Integer) As Control
        Return FindAncestor(oControl, Nothing, nMaxLevels)
    End Function

    ''' <summary> Das oberste Steuerelement über oControl (höchstens nMaxLevels Ebenen).
    ''' </summary>
    Public Function FindTopLevelAncestor(ByVal oControl As Control, Optional ByVal nMaxLevels As Integer = 100) As Control
        Dim oTop = oControl
        While oTop?.Parent IsNot Nothing AndAlso nMaxLevels > 0
            oTop = oTop.Parent
            nMaxLevels -= 1
        End While
        Return oTop
    End Function

    ''' <summary> Führt action in einem neuen Hintergrund-Thread aus.
    ''' </summary>
    Public Function StartInThread(ByVal action As Threading.ThreadStart, Optional ByVal strName As String = Nothing) As Threading.Thread
        Dim oThread As New Threading.Thread(action) With {.IsBackground = True, .Name = strName}
        oThread.Start()
        Return oThread
    End Function

    ''' <summary> Wartet höchstens nTimeoutMs Millisekunden auf oTask und lässt dabei die Oberfläche weiterlaufen; True, wenn er fertig ist.
    ''' </summary>
    Public Function WaitWithEvents(ByVal oTask As Task, ByVal nTimeoutMs As Integer) As Boolean
        Dim oWatch = Stopwatch.StartNew
        While Not oTask.IsCompleted AndAlso oWatch.ElapsedMilliseconds < nTimeoutMs
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return oTask.IsCompleted
    End Function

    ''' <summary> Führt action nach nDelayMs Millisekunden auf dem Thread von oControl aus.
    ''' </summary>
    Public Function StartDeferredAction(ByVal oControl As Control, ByVal nDelayMs As Integer, ByVal action As Action) As clDeferredAction
        Return New clDeferredAction(oControl, nDelayMs, action)
    End Function

    Public Class clDeferredAction
        Private WithEvents moTimer As Timer
        Private ReadOnly moAction As Action

        Public Sub New(ByVal oControl As Control, ByVal nDelayMs As Integer, ByVal action As Action)
            moAction = action
            moTimer = New Timer With {.Interval = Math.Max(1, nDelayMs)}
            moTimer.Start()
        End Sub

        Private Sub moTimer_Tick(sender As Object, e As EventArgs) Handles moTimer.Tick
            moTimer.Stop()
            moTimer.Dispose()
            moAction()
        End Sub
    End Class

    ''' <summary> Was ein Klick auf einen Link in einer Tabellenspalte tut.
    ''' </summary>
    Public Enum enLinkType
        enAutoDetect
        enDrillDown
        enSetCurrentRecord
        enFile
    End Enum

    ''' <summary> Eintrag einer Liste mit Anzeigetext und Wert.
    ''' </summary>
    Public Class clListboxEntry(Of T)
        Public ReadOnly Value As T
        Public ReadOnly Text As String

        Public Sub New(ByVal oValue As T, Optional ByVal strText As String = Nothing)
            Value = oValue
            Text = If(strText, GetDescription(oValue))
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function

        ''' <summary> Wählt im Kombinationsfeld den Eintrag mit dem Wert oValue; gibt es keinen, ist danach keiner gewählt. </summary>
        Public Shared Sub SelectItemWithValue(ByVal oCombo As ComboBox, ByVal oValue As T)
            oCombo.SelectedItem = oCombo.Items.OfType(Of clListboxEntry(Of T)).FirstOrDefault(Function(oEntry) Object.Equals(oEntry.Value, oValue))
        End Sub
    End Class

#End Region

#Region "Kennwörter"

    Private Const cstrBCryptPrefix As String = "$BCRYPT$"
    Private Const cstrMD5Prefix As String = "$MD5$"

    ''' <summary>
    ''' Gespeicherte Form eines Kennworts: "$BCRYPT$" und der bcrypt-Hash, solange die Einstellung
    ''' EncryptPasswords nicht aus ist. Schon verschlüsselte Werte ($BCRYPT$ oder $MD5$) bleiben.
    ''' </summary>
    Public Function EncryptPassword(ByVal strPassword As String) As String
        If IsEmpty(strPassword) OrElse strPassword.StartsWith(cstrBCryptPrefix) OrElse strPassword.StartsWith(cstrMD5Prefix) Then Return strPassword
        If mdGlobals.Settings?.DBProps IsNot Nothing AndAlso Not mdGlobals.Settings.DBProps.EncryptPasswords.Value Then Return strPassword
        Return cstrBCryptPrefix & BCrypt.Net.BCrypt.HashPassword(strPassword)
    End Function

    ''' <summary>
    ''' Passt das Kennwort zur gespeicherten Form (bcrypt, MD5 oder noch unverschlüsselt)?
    ''' </summary>
    Public Function CheckPassword(ByVal strPassword As String, ByVal strStored As String) As Boolean
        If strPassword Is Nothing OrElse IsEmpty(strStored) Then Return False
        If strStored.StartsWith(cstrBCryptPrefix) Then Return BCrypt.Net.BCrypt.Verify(strPassword, strStored.Substring(cstrBCryptPrefix.Length))
        If strStored.StartsWith(cstrMD5Prefix) Then Return String.Equals(clCryptoAPI.CreateHash(strPassword), strStored.Substring(cstrMD5Prefix.Length), StringComparison.OrdinalIgnoreCase)
        Return strPassword = strStored
    End Function

#End Region

#Region "Texte und Aufzählungen"

    ''' <summary> Die Description eines Enum-Werts, sonst dessen Name; andere Werte als Text.
    ''' </summary>
    Public Function GetDescription(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If TypeOf oValue Is [Enum] Then
            Dim oField = oValue.GetType.GetField(oValue.ToString)
            Dim oAttr = oField?.GetCustomAttribute(Of DescriptionAttribute)()
            If oAttr IsNot Nothing Then Return oAttr.Description
        End If
        Return oValue.ToString
    End Function

    ''' <summary> Description des Werts nValue des Enums mit dem Namen strEnumTypeName.
    ''' </summary>
    Public Function GetEnumDescription(ByVal strEnumTypeName As String, ByVal nValue As Integer) As String
        Dim oType = GetType(mdTools).Assembly.GetTypes.FirstOrDefault(Function(t) t.IsEnum AndAlso
            (t.FullName.Replace("+"c, "."c).EndsWith("." & strEnumTypeName) OrElse t.FullName.Replace("+"c, "."c) = strEnumTypeName))
        If oType Is Nothing Then Return nValue.ToString
        Return GetEnumDescription(oType, nValue)
    End Function

    Public Function GetEnumDescription(ByVal oEnumType As Type, ByVal nValue As Object) As String
        Return GetDescription([Enum].ToObject(oEnumType, nValue))
    End Function

    ''' <summary> Der Wert des Enums oEnumType mit der Description strDescription, sonst Nothing.
    ''' </summary>
    Public Function GetEnumFromDescription(ByVal oEnumType As Type, ByVal strDescription As String) As Object
        For Each v In [Enum].GetValues(oEnumType)
            If GetDescription(v) = strDescription Then Return v
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Feld-ID als Schlüssel, der auch als XML-Name taugt: "_" davor ("78805" wird "_78805").
    ''' Key2Str kehrt das um.
    ''' </summary>
    Public Function Str2Key(ByVal str As String) As String
        Return "_" & str
    End Function

    Public Function Key2Str(ByVal strKey As String) As String
        If strKey IsNot Nothing AndAlso strKey.StartsWith("_"c) Then Return strKey.Substring(1)
        Return strKey
    End Function

    ''' <summary> Besteht der Text nur aus 7-Bit-ASCII-Zeichen?
    ''' </summary>
    Public Function IsPlainAscii(ByVal str As String) As Boolean
        Return str Is Nothing OrElse str.All(Function(c) AscW(c) < 128)
    End Function

    ''' <summary> Lässt sich der Text ohne Verlust in Windows-1252 darstellen?
    ''' </summary>
    Public Function IsWindows1252Encoding(ByVal str As String) As Boolean
        If str Is Nothing Then Return True
        Dim oEncoding = Encoding.GetEncoding(1252, EncoderFallback.ExceptionFallback, DecoderFallback.ExceptionFallback)
        Try
            oEncoding.GetBytes(str)
            Return True
        Catch ex As EncoderFallbackException
            Return False
        End Try
    End Function

    ''' <summary> Setzt Datum, Uhrzeit und Benutzer als neue erste Zeile vor den Text; iSelStart steht danach hinter dem Stempel.
    ''' </summary>
    Public Function AddStamp(ByVal strText As String, ByRef iSelStart As Integer, ByVal strPrefix As String) As String
        Dim strStamp = strPrefix & Now.ToString("dd.MM.yyyy HH:mm") & " " & mdGlobals.User?.UserID & ": "
        iSelStart = strStamp.Length
        Return strStamp & vbCrLf & strText
    End Function

    ''' <summary> DECLARE-Anweisungen für die Parameter, damit eine Anweisung ohne sie lauffähig protokolliert wird.
    ''' </summary>
    Public Function GetDeclaresForParameters(ByVal arrParams As IEnumerable(Of System.Data.Common.DbParameter)) As String
        If arrParams Is Nothing Then Return ""
        Return String.Concat(arrParams.Select(Function(p) mdGlobals.DBLayer.GetDeclareForParameter(p)))
    End Function

    ''' <summary> Je geändertem Feld eine Zeile "Feldname: alter Wert -> neuer Wert".
    ''' </summary>
    Public Function ChangedDataInformation(ByVal oDataBlock As clDataBlock, ByVal colChanged As IEnumerable(Of clRowData.clFieldData)) As String
        If colChanged Is Nothing Then Return ""
        Return String.Join(vbCrLf, colChanged.Select(Function(f) mdGlobals.FieldMap.FriendlyName(f.FieldID) & ": " & MakeText(oDataBlock(f.FieldID).Value) & " -> " & MakeText(f.Value)))
    End Function

    ''' <summary> Zerlegt eine Liste an strDelimiter, ohne leere Einträge und Leerzeichen.
    ''' </summary>
    Public Function ParamSplit(ByVal strList As String, ByVal strDelimiter As String) As String()
        If IsEmpty(strList) Then Return {}
        Return strList.Split({strDelimiter}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToArray
    End Function

    ''' <summary>
    ''' Bedingung für GetDom aus Paaren Feld, Wert ("F1,W1+F2,W2"); ein Feld ohne Wert vergleicht
    ''' mit dem aktuellen Wert des Datenblocks.
    ''' </summary>
    Public Function DomCond(ByVal ParamArray arrFieldsAndValues() As Object) As String
        Dim lstParts As New List(Of String)
        For i = 0 To arrFieldsAndValues.Length - 1 Step 2
            If i + 1 < arrFieldsAndValues.Length Then
                lstParts.Add(MakeText(arrFieldsAndValues(i)) & "," & MakeText(arrFieldsAndValues(i + 1)))
            Else
                lstParts.Add(MakeText(arrFieldsAndValues(i)))
            End If
        Next
        Return String.Join("+", lstParts)
    End Function

    ''' <summary> Rückt jede Zeile um nSpaces Leerzeichen ein.
    ''' </summary>
    Public Function Indent(ByVal strText As String, ByVal nSpaces As Integer) As String
        If strText Is Nothing Then Return Nothing
        Dim strPad As New String(" "c, nSpaces)
        Return strPad & strText.Replace(vbLf, vbLf & strPad)
    End Function

    ''' <summary> Formatiert XML eingerückt; kein gültiges XML bleibt unverändert.
    ''' </summary>
    Public Function BeautifyXML(ByVal strXml As String) As String
        If IsEmpty(strXml) Then Return strXml
        Try
            Return XDocument.Parse(strXml).ToString
        Catch ex As Xml.XmlException
            Return strXml
        End Try
    End Function

    ''' <summary> Wert des Attributs strName, "" wenn es fehlt.
    ''' </summary>
    Public Function AttrVal(ByVal xe As XElement, ByVal strName As String) As String
        Return If(xe?.Attribute(strName)?.Value, "")
    End Function

    ''' <summary> Hängt die Elemente mehrerer Auflistungen aneinander.
    ''' </summary>
    Public Function Append(Of T)(ByVal ParamArray arrLists() As IEnumerable(Of T)) As T()
        Return arrLists.Where(Function(l) l IsNot Nothing).SelectMany(Function(l) l).ToArray
    End Function

    ''' <summary> Wandelt einen JSON-Wert in den passenden .NET-Typ.
    ''' </summary>
    Public Function ConvertJsonValueToStdType(ByVal oValue As Object) As Object
        Dim jv = TryCast(oValue, Newtonsoft.Json.Linq.JValue)
        If jv IsNot Nothing Then Return jv.Value
        Dim jt = TryCast(oValue, Newtonsoft.Json.Linq.JToken)
        If jt IsNot Nothing Then Return jt.ToString(Newtonsoft.Json.Formatting.None)
        Return oValue
    End Function

    ''' <summary> Schreibt eine Tabelle als CSV (";"-getrennt, mit Kopfzeile) in eine Datei oder liefert den Text.
    ''' </summary>
    Public Function ExportDataTableToCSV(ByVal dt As DataTable, Optional ByVal strFileName As String = Nothing, Optional ByVal bShowFile As Boolean = True) As String
        Dim sb As New StringBuilder
        Dim fQuote = Function(o As Object) """" & MakeText(o).Replace("""", """""") & """"
        sb.AppendLine(String.Join(";", dt.Columns.Cast(Of DataColumn).Select(Function(c) fQuote(c.ColumnName))))
        For Each row As DataRow In dt.Rows
            sb.AppendLine(String.Join(";", row.ItemArray.Select(fQuote)))
        Next
        If IsNotEmpty(strFileName) Then
            File.WriteAllText(FixPath(strFileName), sb.ToString, Encoding.UTF8)
            If bShowFile Then ShowFile(strFileName)
        End If
        Return sb.ToString
    End Function

#End Region

#Region "Daten"

    ''' <summary>
    ''' Enthält die Tabelle eine Spalte (Realname oder FieldID) eines Feldes aus FieldsToAnonymise?
    ''' </summary>
    Public Function ContainsSensitiveData(ByVal oTable As DataTable) As Boolean
        If oTable Is Nothing OrElse mdGlobals.Settings Is Nothing OrElse mdGlobals.Settings.DBProps Is Nothing Then Return False
        Dim arrFields = MakeText(mdGlobals.Settings.DBProps.FieldsToAnonymise.Value).Split(","c).Select(Function(s) s.Trim).ToList
        For Each oColumn As DataColumn In oTable.Columns
            Dim strFieldID = If(mdGlobals.FieldMap Is Nothing, Nothing, mdGlobals.FieldMap.FieldIDbyRealName(oColumn.ColumnName))
            If arrFields.Contains(Coalesce(strFieldID, oColumn.ColumnName)) Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Hilfsklassen"

    ''' <summary>
    ''' Sperre gegen Wiedereintritt: Using oLock.Lock() ... End Using, dazwischen ist IsLocked True.
    ''' </summary>
    Public Class clAutoLock
        Private mnLockCount As Integer

        Public ReadOnly Property IsLocked As Boolean
            Get
                Return mnLockCount > 0
            End Get
        End Property

        Public Function Lock() As IDisposable
            Threading.Interlocked.Increment(mnLockCount)
            Return New clUnlock(Me)
        End Function

        Private Class clUnlock
            Implements IDisposable
            Private moLock As clAutoLock

            Public Sub New(ByVal oLock As clAutoLock)
                moLock = oLock
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                If moLock IsNot Nothing Then Threading.Interlocked.Decrement(moLock.mnLockCount)
                moLock = Nothing
            End Sub
        End Class
    End Class

    ''' <summary> Ein IDisposable, das nichts tut.
    ''' </summary>
    Public Class clDummyDisposable
        Implements IDisposable
        Public Shared ReadOnly Instance As New clDummyDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary> XmlReader über einem String, für XmlSerializer.Deserialize.
    ''' </summary>
    Public Class clXmlStringReader
        Inherits Xml.XmlTextReader

        Public Sub New(ByVal strXml As String)
            MyBase.New(New StringReader(strXml))
        End Sub
    End Class

    ''' <summary> Ersetzt mehrere Textstellen nacheinander.
    ''' </summary>
    Public Class clSimpleReplacer
        Private ReadOnly mlstReplacements As New List(Of KeyValuePair(Of String, String))

        Public Sub Add(ByVal strOld As String, ByVal strNew As String)
            mlstReplacements.Add(New KeyValuePair(Of String, String)(strOld, strNew))
        End Sub

        Public Function Replace(ByVal strText As String) As String
            If strText Is Nothing Then Return Nothing
            For Each kvp In mlstReplacements
                strText = strText.Replace(kvp.Key, kvp.Value)
            Next
            Return strText
        End Function
    End Class

    ''' <summary>
    ''' Basis eines Streams, der nur vorwärts gelesen wird: Schreiben, Suchen, Länge und Position werfen.
    ''' </summary>
    Public MustInherit Class clReadonlyStream
        Inherits Stream

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class

    ''' <summary> Using Use(New X(...)): gibt das Objekt zurück, damit es in einem Ausdruck entsteht.
    ''' </summary>
    Public Function Use(Of T)(ByVal o As T) As T
        Return o
    End Function

#End Region

End Module
