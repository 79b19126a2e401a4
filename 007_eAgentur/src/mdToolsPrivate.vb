' Shared helpers for the application, grouped in one module: string wrappers that tolerate empty
' input, value formatting, pixel and twip conversion, and derived fonts served from a shared font
' cache. It also holds the support-user flow, which picks the person using the machine and an
' optional ticket number, stores both in the local user's suffix, and reports them to a remote
' support log. The status bar text, the master key prompt and check, and a one-time deprecation
' warning also live here. The module-level flag and the static guards make sure event handlers are
' registered once and that the support dialog never opens twice at the same time.
Imports eAgentur.mdTools
Imports eAgentur.Net.Tools
Imports mimevel.common
Imports eAgentur.Net.BankTools
Imports iTextSharp.text.pdf
Imports eAgentur.clShellExecuteHandler
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Module mdToolsPrivate

    ''' <summary>
    ''' Re-entrancy guard for ChooseCurrentMimevelSupportUser; it is set while the dialog flow runs
    ''' and reset in its Finally, so a session switch that fires during the dialog is ignored.
    ''' </summary>
    Private CurrentlyChoosingMimevelSupportUser As Boolean = False

    Public Function Trim(ByVal str As String) As String
        Return clStrUtil.Trim(str)
    End Function

    Public Function Trim(ByVal str As Object) As String
        Return clStrUtil.Trim(str)
    End Function

    ''' <summary>
    ''' Only turns the two-character sequences backslash-n and backslash-t into a real newline and
    ''' tab; other escapes stay as they are, and a Nothing input throws on the first Replace.
    ''' </summary>
    Public Function ReplaceEscapes(ByVal str As String) As String
        Dim strResult As String

        strResult = str.Replace("\n", vbNewLine)
        strResult = strResult.Replace("\t", vbTab)

        Return strResult
    End Function

    ''' <summary>
    ''' Replaces every occurrence under the given comparison, so the default is case-sensitive but
    ''' case-insensitive replacement is possible; Nothing or empty base or search text returns the
    ''' base unchanged.
    ''' </summary>
    Public Function Replace(ByVal strBase As String, ByVal strOldValue As String, ByVal strNewValue As String,
                            Optional nCompareMode As StringComparison = StringComparison.InvariantCulture) As String


        Replace = strBase

        If strBase Is Nothing OrElse strBase.Length = 0 OrElse
           strOldValue Is Nothing OrElse strOldValue.Length = 0 Then
            Exit Function
        End If

        Dim nPos As Integer = strBase.IndexOf(strOldValue, nCompareMode)
        While nPos > -1
            strBase = strBase.Remove(nPos, strOldValue.Length)
            strBase = strBase.Insert(nPos, strNewValue)
            ' Searching resumes after the inserted text, so a replacement that contains the search
            ' text is not matched again: "aaa" with "a"→"aa" gives "aaaaaa" and the loop ends.
            nPos = nPos + strNewValue.Length
            nPos = strBase.IndexOf(strOldValue, nPos, nCompareMode)
        End While

        Return strBase
    End Function


    ''' <summary>
    ''' nStartIndex is 1-based and cuts the base before any replacing, so the result starts at that
    ''' position: "xxabc" with start 3 works on and returns "abc"; 0 or less keeps the whole string.
    ''' </summary>
    Public Function Replace(ByVal strBase As String, ByVal strOldValue As String, ByVal strNewValue As String,
                            ByVal nStartIndex As Integer, ByVal nCompareMode As StringComparison) As String


        If (nStartIndex > 0) Then
            strBase = strBase.Substring(nStartIndex - 1)
        End If

        Replace = strBase

        If strBase Is Nothing OrElse strBase.Length = 0 OrElse
           strOldValue Is Nothing OrElse strOldValue.Length = 0 Then
            Exit Function
        End If

        Dim nPos As Integer = strBase.IndexOf(strOldValue, nCompareMode)
        While nPos > -1
            strBase = strBase.Remove(nPos, strOldValue.Length)
            strBase = strBase.Insert(nPos, strNewValue)
            nPos = nPos + strNewValue.Length
            nPos = strBase.IndexOf(strOldValue, nPos, nCompareMode)
        End While

        Return strBase
    End Function

    ''' <summary>
    ''' Generic IIf that returns the chosen value without boxing it into Object; both arguments are
    ''' evaluated before the call, and when the false value is left out it is the default of T.
    ''' </summary>
    Public Function IIf(Of T)(ByVal bLogic As Boolean, ByVal oTrue As T, Optional ByVal oFalse As T = Nothing) As T
        If bLogic Then
            Return oTrue
        Else
            Return oFalse
        End If
    End Function

    ''' <summary>
    ''' Unlike Strings.Split, which returns one empty element, this returns an empty array for
    ''' Nothing, empty or whitespace-only input, so callers can loop over the result directly.
    ''' </summary>
    Public Function Split(ByVal Expression As String, Optional ByVal Delimiter As String = "", Optional ByVal Limit As Integer = -1,
                          Optional ByVal Compare As CompareMethod = CompareMethod.Text) As String()
        Split = Nothing
        If Expression Is Nothing OrElse Trim(Expression) = "" Then
            Split = {}
        Else
            Split = Strings.Split(Expression, Delimiter, Limit, Compare)
        End If
    End Function

    ''' <summary>
    ''' Chooses a path from the format string: an "N&lt;digits&gt;" number format, a custom numeric
    ''' pattern, a grouping scheme for account-style codes, a pass-through for some text codes, or a
    ''' date pattern turned into .NET casing. Nothing or DBNull gives "" and any exception during
    ''' the final formatting gives Nothing.
    ''' </summary>
    Public Function Format(ByVal dValue As Object, ByVal strFormat As String, Optional oLocale As Object = Nothing) As String
        ' The regex is built on the first call and kept for later calls; it matches "N2" anywhere
        ' in the format string.
        Static rxNumberFormat As Text.RegularExpressions.Regex

        If IsDBNull(dValue) OrElse dValue Is Nothing Then Return ""

        If rxNumberFormat Is Nothing Then
            rxNumberFormat = New Text.RegularExpressions.Regex("N\d+")
        End If

        If rxNumberFormat.Match(strFormat).Success Then
            ' For example 1234.5 with "N2" is made decimal and formatted with the culture from
            ' oLocale, giving "1,234.50" under an English culture.
            Return MakeDecimal(dValue).ToString(strFormat, GetCultureFromLocale(oLocale))

        ElseIf strFormat.Contains("#") OrElse (strFormat.Contains("0") AndAlso Not rxNumberFormat.Match(strFormat).Success) Then
            'Bei Zahlenstrings muss die Zahl erst konvertiert werden
            If TypeOf dValue Is String Then
                dValue = MakeDouble(CType(dValue, String).Replace(" ", ""), oLocale)
            End If

        ElseIf IsOneOf(Of String)(strFormat, "IBAN", "BLZ", "TIN", "BLZ-WALLETID") Then
            ' Spaces are removed first, so already grouped input is grouped again from scratch.
            Dim s As String = MakeText(dValue).Replace(" ", "").Trim
            If strFormat = "BLZ-WALLETID" Then
                ' Values that start with "0x" or with G or g are returned unchanged, without
                ' grouping.
                If s.StartsWith("0x") OrElse s.ToUpper.StartsWith("G"c) Then
                    Return s
                End If
            End If
            ' Insertions run from right to left, so earlier indices stay valid. IBAN groups by 4
            ' ("AB12345678" → "AB12 3456 78"), BLZ by 3 ("12345678" → "123 456 78"), and TIN
            ' starts one position earlier ("12345678901" → "12 345 678 901").
            Dim nSkip As Integer = If(strFormat = "IBAN", 4, 3)
            For i As Integer = (s.Length - 1) \ nSkip * nSkip - If(strFormat = "TIN", 1, 0) To nSkip - 1 Step -nSkip
                s = s.Insert(i, " ")
            Next
            Return s
        ElseIf IsOneOf(Of String)(strFormat, "FSAK-ZNR", "TEL", "LEI")
            Return MakeText(dValue)
        Else
            ' Turns VB-style date tokens into .NET casing; for example "DD.mm.YYYY" becomes
            ' "dd.MM.yyyy". Minutes stay lowercase only between colons or outside the dash and dot
            ' patterns.
            If strFormat.Contains("YY") Then strFormat = strFormat.Replace("YY", "yy")
            If strFormat.Contains("DD") Then strFormat = strFormat.Replace("DD", "dd")
            If strFormat.Contains("-mm-") Then strFormat = strFormat.Replace("-mm-", "-MM-")
            If strFormat.Contains(".mm.") Then strFormat = strFormat.Replace(".mm.", ".MM.")
            If strFormat.Contains("mmm") Then strFormat = strFormat.Replace("mmm", "MMM")
            If strFormat.Contains("mmmm") Then strFormat = strFormat.Replace("mmmm", "MMMM")
            If strFormat.Contains("hh") Then strFormat = strFormat.Replace("hh", "HH")
            If strFormat.Contains("SS") Then strFormat = strFormat.Replace("SS", "ss")
            If strFormat.Contains(":MM:") Then strFormat = strFormat.Replace(":MM:", ":mm:")
        End If

        Try
            ' The culture from oLocale is used only for IFormattable values and only when a locale
            ' was given; otherwise Strings.Format uses the current culture.
            If oLocale IsNot Nothing AndAlso TypeOf dValue Is IFormattable Then
                Return DirectCast(dValue, IFormattable).ToString(strFormat, GetCultureFromLocale(oLocale))

            Else
                Return Strings.Format(dValue, strFormat)
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function FormatDate(ByVal dValue As Object) As String
        ' A value that MakeDate turns into DateTime.MinValue counts as empty and gives "", so
        ' unset dates do not show as 01.01.0001.
        If dValue Is Nothing OrElse MakeDate(dValue) = #1/1/0001# Then
            Return ""
        Else
            Return MakeDate(dValue).ToShortDateString
        End If
    End Function

    ''' <summary>
    ''' A negative length throws, while Nothing or empty gives "" instead of throwing; the cut
    ''' itself is done by the string extension Left.
    ''' </summary>
    Public Function Left(ByVal str As String, ByVal Length As Integer) As String
        If Length < 0 Then Throw New ArgumentException("length < 0")

        If String.IsNullOrEmpty(str) Then Return ""

        Return str.Left(Length)
    End Function

    ''' <summary>
    ''' Same rules as Left, with the cut done by the string extension Right.
    ''' </summary>
    Public Function Right(ByVal str As String, ByVal Length As Integer) As String
        If Length < 0 Then Throw New ArgumentException("length < 0")

        If String.IsNullOrEmpty(str) Then Return ""

        Return str.Right(Length)
    End Function

    ''' <summary>
    ''' Start is 1-based as in VB Mid. A start past the end gives "" and a length past the end is
    ''' clipped: Mid("abcdef", 2, 3) = "bcd" and Mid("abcdef", 5, 10) = "ef".
    ''' </summary>
    Public Function Mid(ByVal str As String, ByVal Start As Integer,
                        Optional ByVal Length As Integer = Integer.MaxValue) As String
        If Start <= 0 Then Throw New ArgumentException("Start <= 0")
        If Length < 0 Then Throw New ArgumentException("Length < 0")

        If String.IsNullOrEmpty(str) Then Return ""

        Dim nLen As Integer = str.Length
        If Start > nLen Then Return ""
        If Length > (nLen - Start) Then Return str.Substring(Start - 1)
        Return str.Substring(Start - 1, Length)
    End Function


    ''' <summary>
    ''' Twips per pixel for each axis; they are filled lazily by SetUpTwipsPerPixel and fixed at 15,
    ''' the value for 96 DPI.
    ''' </summary>
    Private m_TwipsPerPixelX As Double
    Private m_TwipsPerPixelY As Double

    Private m_IsTwipsPerPixelSetUp As Boolean = False

    ''' <summary>
    ''' Sets the fixed factor 15 once for both axes; every conversion below calls this first, so the
    ''' fields are never read before they hold a value.
    ''' </summary>
    Private Sub SetUpTwipsPerPixel(Optional ByVal Force As Boolean = False)
        If Not m_IsTwipsPerPixelSetUp Then
            m_TwipsPerPixelX = 15
            m_TwipsPerPixelY = 15

            m_IsTwipsPerPixelSetUp = True
        End If
    End Sub

    ''' <summary>
    ''' For example 10 pixels give 150 twips, and TwipsToPixelsX(150) gives 10 again.
    ''' </summary>
    Public Function PixelsToTwipsX(ByVal X As Double) As Double
        SetUpTwipsPerPixel()
        PixelsToTwipsX = X * m_TwipsPerPixelX
    End Function

    Public Function PixelsToTwipsY(ByVal Y As Double) As Double
        SetUpTwipsPerPixel()
        PixelsToTwipsY = Y * m_TwipsPerPixelY
    End Function

    Public Function TwipsToPixelsX(ByVal X As Double) As Double
        SetUpTwipsPerPixel()
        TwipsToPixelsX = X / m_TwipsPerPixelX
    End Function

    Public Function TwipsToPixelsY(ByVal Y As Double) As Double
        SetUpTwipsPerPixel()
        TwipsToPixelsY = Y / m_TwipsPerPixelY
    End Function

    ''' <summary>
    ''' Array.Clone makes a shallow copy: a new array, but reference elements are shared with the
    ''' source.
    ''' </summary>
    Public Function CopyArray(ByVal arr As Array) As Array
        Return CType(arr.Clone(), Array)
    End Function

    ''' <summary>
    ''' erzeugt einen Font mit gleicher Schriftgroesse und Stil auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont"></param>
    ''' <param name="fontName"></param>
    ''' <returns></returns>
    Public Function FontChangeName(ByVal fntFont As Font, ByVal fontName As String) As Font
        ' Keeps size, style and unit and changes only the family. The returned Font is a shared
        ' cache instance, so callers must not dispose it.
        Return FontCache.GetFont(fontName, fntFont.Size, fntFont.Style, fntFont.Unit)
    End Function

    ''' <summary>
    ''' erzeugt einen Font mit gleicher Schriftgroesse, Style und Typ auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont">zu aenderner Font</param>
    ''' <param name="eStyle">neue Font-Eigenschaft (gilt als TRUE wenn vorhanden, ansonsten false)</param>
    ''' <returns></returns>
    Private Function GetFontWithNewStyle(ByVal fntFont As Font, ByVal isOn As Boolean, ByVal eStyle As FontStyle) As Font
        Dim newFontStyle As FontStyle

        If isOn Then
            newFontStyle = CType((fntFont.Style Or eStyle), FontStyle)
        Else
            newFontStyle = CType((fntFont.Style And (Not (eStyle))), FontStyle)
        End If

        If newFontStyle <> fntFont.Style Then
            Return FontCache.GetFont(fntFont.FontFamily, fntFont.Size, newFontStyle, fntFont.Unit)
        Else
            Return fntFont
        End If
    End Function

    ''' <summary>
    '''erzeugt einen Font mit gleicher Schriftgroesse, Style und Typ auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont">zu aenderner Font</param>
    ''' <param name="isOn">neue Font-Eigenschaft</param>
    ''' <returns></returns>
    Public Function FontChangeBold(ByVal fntFont As Font, ByVal isOn As Boolean) As Font
        Return GetFontWithNewStyle(fntFont, isOn, FontStyle.Bold)
    End Function

    ''' <summary>
    '''erzeugt einen Font mit gleicher Schriftgroesse, Style und Typ auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont">zu aenderner Font</param>
    ''' <param name="isOn">neue Font-Eigenschaft</param>
    ''' <returns></returns>
    Public Function FontChangeItalic(ByVal fntFont As Font, ByVal isOn As Boolean) As Font
        Return GetFontWithNewStyle(fntFont, isOn, FontStyle.Italic)
    End Function
    ''' <summary>
    '''erzeugt einen Font mit gleicher Schriftgroesse, Style und Typ auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont">zu aenderner Font</param>
    ''' <param name="isOn">neue Font-Eigenschaft</param>
    ''' <returns></returns>
    Public Function FontChangeUnderline(ByVal fntFont As Font, ByVal isOn As Boolean) As Font
        Return GetFontWithNewStyle(fntFont, isOn, FontStyle.Underline)
    End Function
    ''' <summary>
    '''erzeugt einen Font mit gleicher Schriftgroesse, Style und Typ auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont">zu aenderner Font</param>
    ''' <param name="isOn">neue Font-Eigenschaft</param>
    ''' <returns></returns>
    Public Function FontChangeStrikeout(ByVal fntFont As Font, ByVal isOn As Boolean) As Font
        Return GetFontWithNewStyle(fntFont, isOn, FontStyle.Strikeout)
    End Function

    ''' <summary>
    ''' erzeugt einen Font mit neuer Schriftgroesse und gleichem Stil auf Basis eines bestehenden Fonts
    ''' </summary>
    ''' <param name="fntFont"></param>
    ''' <param name="size"></param>
    ''' <returns></returns>
    Public Function FontChangeSize(ByVal fntFont As Font, ByVal size As Single) As Font
        ' Keeps family, style and unit and changes only the size; the result also comes from the
        ' shared cache.
        Return FontCache.GetFont(fntFont.FontFamily, size, fntFont.Style, fntFont.Unit)
    End Function

    ''' <summary>
    ''' erzeugt einen Sql-Statement
    ''' </summary>
    ''' <param name="oSql">Objekt für Sql-Statement</param>
    ''' <param name="eSqlFlags">Flags für Sql-Statement Erzeugung</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToSql(ByVal oSql As ISQL, ByVal eSqlFlags As enSqlFlags) As String
        ' Statements that also implement ISQLEx get the flags; plain ISQL statements are built
        ' with GetSQL, and the flags are ignored.
        Dim OSqlEx As ISQLEx = TryCast(oSql, ISQLEx)

        If OSqlEx Is Nothing Then
            Return oSql.GetSQL()
        Else
            Return OSqlEx.GetSQLEx(eSqlFlags)
        End If
    End Function


    ''' <summary>
    ''' Richtet den Dialog zum setzen eines IDs aus der Liste des Supports ein.
    ''' Definiert auch Callbacks zum Session-Change in Windowsonfuser-session wechsel
    ''' </summary>
    ''' <param name="oForm">Das Formular, welches ein IMimevelSupportUserMainForm implementiert, dass den Status anzeigt</param>
    Friend Sub InitMimevelSupportUserChooser(ByVal oForm As Form)
        ' Runs only in GUI mode and when the debug flag is set. The static guard makes the
        ' SessionSwitch handler register only once, and that handler keeps the form passed on the
        ' first call.
        If Not ConsoleOnly AndAlso IsDebugFlagTrue("FEATURE_67833") Then
            Static addedEventHandler As Boolean = False

            If Not addedEventHandler Then
                AddHandler Microsoft.Win32.SystemEvents.SessionSwitch, Sub(s As Object, e As Microsoft.Win32.SessionSwitchEventArgs)
                                                                           ' The name of the session switch reason, for example
                                                                           ' SessionUnlock, is sent to the remote support log
                                                                           ' as the reason.
                                                                           ChooseCurrentMimevelSupportUser(oForm, e.Reason.ToString())

                                                                       End Sub
                addedEventHandler = True
            End If


            ' The first call asks right away, with the reason "Start".
            ChooseCurrentMimevelSupportUser(oForm, "Start")

        End If
    End Sub


    ''' <summary>
    ''' Fragt den Benutzer nach seinem Namen, wenn der Windowsuser derjenige ist, welchem der Rechner zugeordnet wurde.
    ''' Dies ist für Supportzwecke, um zentral zu erfassen welcher Nutzer wann den Rechner genutzt hat
    ''' Eine Frage zum Ticketsystem wird ebenfalls hier gestellt
    ''' </summary>
    ''' <param name="frmParent">Das Formular</param>
    ''' <param name="strReason">Begründung für den Zugriff</param>
    Public Sub ChooseCurrentMimevelSupportUser(ByVal frmParent As Form, ByVal strReason As String)
        ' Static guard so the ApplicationExit handler further down is added only once, even though
        ' the flow runs again on each session switch.
        Static addedEventHandler As Boolean = False

        If Not CurrentlyChoosingMimevelSupportUser Then
            Try
                CurrentlyChoosingMimevelSupportUser = True
                ' Keeps looping until a user name is known; the only ways out without a name are
                ' ending the software or an exception.
                Dim isFirstRun As Boolean = True

                While isFirstRun
                    Dim currentuser As String = ""
                    Dim connectinguser As String = ""

                    ' On a terminal server the user name comes from the RDP client info; if that
                    ' fails, currentuser stays empty and the dialog must supply it.
                    If clRDPClientHelper.IsRunningOnWTSServer() Then
                        Try
                            Dim details As String() = clRDPClientHelper.GetCurrentUserInfo()

                            connectinguser = details(0) & "\" & details(1)
                            currentuser = details(1)
                        Catch ex As Exception
                            TraceInfo("Could not fetch current user from rdp client")
                        End Try
                    Else
                        currentuser = Environment.UserName
                    End If

                    Dim strSupportListe As String
                    Try
                        ' The downloaded list is cached in a DB setting when it changed, so a
                        ' later failed download can fall back to the last known list.
                        strSupportListe = clInetTransfer.DownloadPage("https://lic.vendor.example/support/users.php?UID=" & Settings.UID & "&version=1")

                        If IsNotEmpty(strSupportListe) Then
                            If strSupportListe <> Settings.LoadDBSetting("SupportUsersList") Then
                                Settings.SaveDBSetting("SupportUsersList", strSupportListe)
                            End If
                        End If
                    Catch ex As Exception
                        LogException("ChooseCurrentMimevelSupportUser", "Hersteller Support User Liste konnte nicht heruntergeladen werden", ex)

                        ' If the download throws, the cached setting is used, or the built-in
                        ' default list with one name per line when no cache exists.
                        strSupportListe = Settings.LoadDBSetting("SupportUsersList",
                                                                 "amuster bbeispiel cdemo dtest email emuster fbeispiel gdemo htest " &
                                                                 "info info info imuster jbeispiel kdemo ltest mmuster nbeispiel".Replace(" ", vbNewLine))
                    End Try

                    ' Lines are normalised to LF, split, sorted and deduplicated before they fill
                    ' the dialog list.
                    Dim supportListe As String() = strSupportListe.Replace(vbNewLine, vbLf).Split(vbLf).Select(Function(x) x).OrderBy(
                        Function(x) x).Distinct().ToArray()

                    Dim strSelectedSupportUser As String = ""
                    Dim frmMain As New frmAskMimevelUserAndTicket()

                    frmMain.Fill(supportListe)
                    frmMain.SupportUser = currentuser

                    Dim strLast As String = ""
                    ' Pre-fills the ticket number from the stored suffix, whose form is
                    ' "<user>;Ticket#<number>": "abc;Ticket#42" gives "42", with a trailing "("
                    ' and spaces removed.
                    If TypeOf User Is clUserLocal AndAlso IsNotEmpty(DirectCast(User, clUserLocal).MimevelSupportUserSuffix) Then
                        Dim arrParts As String() = DirectCast(User, clUserLocal).MimevelSupportUserSuffix.Split(New String() {";Ticket#"}, StringSplitOptions.RemoveEmptyEntries)
                        If arrParts.Length >= 2 Then
                            strLast = arrParts(1).Trim().TrimEnd("("c).Trim()
                        End If
                    End If

                    frmMain.TicketNumber = strLast

                    If frmMain.ShowDialog(frmParent) = DialogResult.OK Then
                        strSelectedSupportUser = frmMain.SupportUser
                    End If

                    ' Cancelling the dialog keeps the detected Windows or RDP user as currentuser.
                    If IsNotEmpty(strSelectedSupportUser) Then
                        currentuser = strSelectedSupportUser
                    End If
                    If IsEmpty(currentuser) Then
                        ' With no user at all, the person can enter one (1000) or end the software
                        ' (2000); any answer other than 2000 runs the loop again.
                        Dim intUserResult As Integer = ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), Nothing, Nothing,
                                                                New String() {_Option("User eingeben", 1000), _Option("Software beenden", 2000)},
                                                                TaskDialog.TaskDialogIcon.Information, False, -1, -1)

                        If intUserResult = 2000 Then
                            ExitApplication()
                            ' Return leaves the Try, so the Finally still resets the guard flag.
                            Return
                        End If

                        isFirstRun = True
                        Continue While
                    Else
                        isFirstRun = False
                    End If


                    Try
                        ' Rechner fuert evtl noch keine User Info, welch ein Ticket zugrunde liegt, daher erst nachfragen
                        If TypeOf GetMainForm.Form Is IMainForm AndAlso IsNotEmpty(frmMain.TicketNumber) Then
                            ' Loads the ticket with the entered number and saves the first match
                            ' into the current data block; any failure is only logged and does not
                            ' stop the flow.
                            Dim tickets = GetTicketList(DirectCast(GetMainForm.Form, IMainForm).DataBlock, New Integer() {MakeInt(frmMain.TicketNumber)})
                            If tickets.Count > 0 Then
                                tickets(0).Save(DirectCast(GetMainForm.Form, IMainForm).DataBlock)
                            End If
                        End If
                    Catch ex As Exception
                        LogException("mdToolsPrivate:ChooseSupportUser", ex)
                    End Try



                    If TypeOf User Is clUserLocal Then
                        ' Stores the suffix that the status bar shows and that the next run reads
                        ' back for the ticket pre-fill.
                        DirectCast(User, clUserLocal).SetMimevelSupportUserSuffix(currentuser & If(IsNotEmpty(frmMain.TicketNumber),
                                                                                           ";Ticket#" & frmMain.TicketNumber, ""))
                    End If

                    ' Reports the start to the remote support log with the reason, machine, logon
                    ' user, support user and ticket number, all URL-encoded.
                    clInetTransfer.DownloadPage("https://lic.vendor.example/support/log.php?status=gestartet&detail=" & mdEService.UrlEncode(strReason) &
                    "&UID=" & mdEService.UrlEncode(Settings.UID) &
                    "&computer=" & mdEService.UrlEncode(Environment.GetEnvironmentVariable("COMPUTERNAME")) &
                    "&rdpuser=" & mdEService.UrlEncode(User.LogonUserID) &
                    "&supportuser=" & mdEService.UrlEncode(currentuser) &
                    "&ticketnumber=" & mdEService.UrlEncode(frmMain.TicketNumber))

                    If Not addedEventHandler Then
                        ' Registered once; when the application ends it reports the end, with "-"
                        ' as the support user.
                        AddHandler System.Windows.Forms.Application.ApplicationExit, Sub(sender As Object, e As EventArgs)
                                                                                  clInetTransfer.DownloadPage("https://lic.vendor.example/support/log.php?status=Programmende&detail=Programmende" &
                                                                                                               "&UID=" & mdEService.UrlEncode(Settings.UID) &
                                                                                                               "&computer=" & mdEService.UrlEncode(Environment.GetEnvironmentVariable("COMPUTERNAME")) &
                                                                                                               "&rdpuser=" & mdEService.UrlEncode(User.LogonUserID) &
                                                                                                               "&supportuser=" & "-")
                                                                              End Sub
                        addedEventHandler = True
                    End If

                    LogInfo("vendor-support", "Software start durch " & currentuser & " Ticket #" & frmMain.TicketNumber)
                End While

                ' Refreshes the main form's status bar so the new suffix shows.
                If TypeOf GetMainForm.Form Is IMainForm Then
                    DirectCast(GetMainForm.Form, IMainForm).SetStatusInformation()
                End If


            Finally
                CurrentlyChoosingMimevelSupportUser = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gibt Informationen zum Datenbankbenutzer zurück, da dieser unter Citrix bei Bearbeitung von Tickets 
    ''' als Citrix-Sessionuserseinträge erfolgen können, wird auch hier das WTS Subkürzel ausgegeben
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    ''' <returns></returns>
    Public Function GetUserDatabaseInformationForStatusbar(ByVal oDataBlock As clDataBlock) As String
        ' Builds text such as "User <full name><suffix> | DB <server>/<database> | Version
        ' <version>(x64)"; the DB part appears only when the ShowDBName setting is on.
        Dim strUserInfo As String = "User " & UserInformation.GetFullUserName(User.LogonUserID)

        If TypeOf User Is clUserLocal AndAlso IsNotEmpty(DirectCast(User, clUserLocal).MimevelSupportUserSuffix) Then
            strUserInfo = strUserInfo & DirectCast(User, clUserLocal).MimevelSupportUserSuffix
        End If


        If Settings.DBProps.ShowDBName.Value Then strUserInfo = strUserInfo &
            " | DB " & oDataBlock.DataEngine.DBInfo.Server.Split("?"c)(0) & "/" & oDataBlock.GetDataEngine().DBInfo.Database

        strUserInfo = strUserInfo & " | Version " & SoftwareVersion & IIf(Of String)(mdAutoUpdate.Isx64, "(x64)", "(x32)")

        Return strUserInfo
    End Function

    ''' <summary>
    ''' Repeats until the entered key checks out and is stored, or the input box is cancelled, or
    ''' the person picks Abbrechen (2000) after a failed check.
    ''' </summary>
    Public Sub PromptForMasterkey()
        Do
            Dim strInput As String = String.Empty

            If TextInputBox(_T("", Nothing), _T("", Nothing), strInput) = DialogResult.OK Then
                If IsMasterkeyValid(strInput) Then
                    Settings.DBProps.MasterKey.Value = strInput
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop While Ask(Nothing, _T("", Nothing), _T("", Nothing),
                       New _TextWithValue() {New _TextWithValue("Wiederholen", 1000, True), New _TextWithValue("Abbrechen", 2000, True)},
                       TaskDialog.TaskDialogIcon.Information, False, -1, -1) <> 2000
    End Sub

    ''' <summary>
    ''' The key is the Base64 text of an AES key. It is checked by decrypting the first encrypted
    ''' value present, in order: the check value, the DB password, then the e-letter provider
    ''' password with the "°$:" prefix. Bad Base64 or a failed decrypt gives False, and if none of
    ''' the three is present, every input gives True.
    ''' </summary>
    Friend Function IsMasterkeyValid(ByVal strMasterkey As String) As Boolean
        Try
            If IsNotEmpty(Settings.DBProps.MasterKeyCheck.EncryptedValue) Then
                clCryptoAPI.DecryptSymmetricAes(Settings.DBProps.MasterKeyCheck.EncryptedValue, Convert.FromBase64String(strMasterkey))
            ElseIf Settings.DBProps.PWD.IsEncrypted Then
                clCryptoAPI.DecryptSymmetricAes(Settings.DBProps.PWD.EncryptedValue, Convert.FromBase64String(strMasterkey))
            ElseIf Settings.DBProps.EBriefProviderPasswordEncrypted.StartsWith("°$:") Then
                clCryptoAPI.DecryptSymmetricAes(Settings.DBProps.EBriefProviderPasswordEncrypted.Substring("°$:".Length), Convert.FromBase64String(strMasterkey))
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Read-only wins over hot because it is assigned last. The renderer always uses part 1 of the
    ''' element's class, with the TextBoxState number as the state.
    ''' </summary>
    Friend Function GetVisualStyle(ByVal visualStyleElement As VisualStyles.VisualStyleElement, ByVal [readOnly] As Boolean, ByVal enabled As Boolean, ByVal hot As Boolean) As VisualStyles.VisualStyleRenderer
        Dim state As VisualStyles.TextBoxState = VisualStyles.TextBoxState.Normal
        If hot Then
            state = VisualStyles.TextBoxState.Hot
        End If
        If [readOnly] Then
            state = VisualStyles.TextBoxState.Readonly
        End If
        Return New VisualStyles.VisualStyleRenderer(visualStyleElement.ClassName, 1, CInt(state))
    End Function


    ''' <summary>
    ''' Hilfsfunktion welche verhindert, das eine veraltete Funktion mehrfach aufgerufen wird
    ''' </summary>
    Private mlstMethodDeprecationMessageShown As New List(Of String)
    ''' <summary>
    ''' The key is the full stack trace text without this frame, so the warning shows once per
    ''' distinct call path and not once per method. The list lives in the module and is never
    ''' cleared while the program runs.
    ''' </summary>
    Friend Sub ShowDeprecationErrorOnce(ByVal strMethod As String)
        Dim strCodePath As String = Use(New Diagnostics.StackTrace(1, True)).ToString()

        If Not mlstMethodDeprecationMessageShown.Contains(strCodePath) Then
            mlstMethodDeprecationMessageShown.Add(strCodePath)
            ShowError(New mimevel.common.Exceptions.MimevelException("Obsolete Method called. Please update Script Code"), _
                      $"Eine veraltete Methode {strMethod} wurde aufgerufen. Bitte Scriptcode aktualisieren. Die Methode wird im nächsten Release entfernt" & vbNewLine &
                      strCodePath, True)
        End If
    End Sub

    ''' <summary>
    ''' Win32 entry points for device capabilities, screen device contexts and window placement; a
    ''' DC obtained with GetDC must be given back with ReleaseDC.
    ''' </summary>
    Public Class NativeMethods
        ''' <summary>
        ''' Retrieves device-specific information about a specified device.
        ''' </summary>
        ''' <param name="hDC"></param>
        ''' <param name="nIndex"></param>
        ''' <returns></returns>
        Friend Declare Auto Function GetDeviceCaps Lib "gdi32" (ByVal hDC As IntPtr, ByVal nIndex As Integer) As Integer

        ''' <summary>
        ''' Retrieves a handle to a display device context (DC) for the client area of a specified window or for the entire screen.
        ''' </summary>
        ''' <param name="hWnd"></param>
        ''' <returns></returns>
        Friend Declare Auto Function GetDC Lib "user32" (ByVal hWnd As IntPtr) As IntPtr

        ''' <summary>
        ''' The ReleaseDC function releases a device context (DC), freeing it for use by other applications.
        ''' </summary>
        ''' <param name="hWnd"></param>
        ''' <param name="hDC"></param>
        ''' <returns></returns>
        Friend Declare Auto Function ReleaseDC Lib "user32" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer

        <DllImport("user32.dll")>
        Public Shared Function SetWindowPos(ByVal hWnd As HandleRef, ByVal hWndInsertAfter As HandleRef, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As Integer) As Boolean
        End Function
    End Class

#Region "Font Cache"

    ''' <summary>
    ''' Cachet Fonts
    ''' </summary>
    Public Class FontCache
        ''' <summary>
        ''' Der Font, welhcer geladen werden soll
        ''' </summary>
        ''' <param name="fontFamily"></param><param name="size"></param><param name="style"></param><param name="unit"></param>
        Public Shared Function GetFont(ByVal fontFamily As FontFamily, ByVal size As Single, ByVal style As FontStyle, ByVal unit As GraphicsUnit) As Font
            ' Only the family name is used, so the same font asked for by FontFamily or by name
            ' hits the same cache entry.
            Return GetFont(fontFamily.Name, size, style, unit)
        End Function

        ''' <summary>
        ''' Der Font, welhcer geladen werden soll
        ''' </summary>
        ''' <param name="fontName"></param><param name="size"></param><param name="style"></param><param name="unit"></param>
        Public Shared Function GetFont(ByVal fontName As String, ByVal size As Single, ByVal style As FontStyle, ByVal unit As GraphicsUnit) As Font
            ' Creates each distinct name, size, style and unit combination once and returns the
            ' same instance after that. Entries are never removed, so the cached fonts live as
            ' long as the process, and disposing one would break every later user.
            Dim strKey As String = MakeKey(fontName, size, style, unit)

            Dim fnt As Font = Nothing
            ' The dictionary is locked because fonts can be requested from more than one thread,
            ' and TryGetValue followed by Add must not race.
            SyncLock (cachedFonts)
                If Not cachedFonts.TryGetValue(strKey, fnt) Then
                    fnt = New Font(fontName, size, style, unit)
                    cachedFonts.Add(strKey, fnt)
                End If
            End SyncLock

            Return fnt
        End Function

        Public Shared Function MakeKey(ByVal fontName As String, ByVal size As Single, ByVal style As FontStyle, ByVal unit As GraphicsUnit) As String
            ' For example Arial at 10 points in Bold gives "Arial/10/1/3" (FontStyle.Bold is 1,
            ' GraphicsUnit.Point is 3). The size text follows the current culture, so 8.5 becomes
            ' "8,5" under German settings.
            Return fontName & "/" & size & "/" & style & "/" & unit
        End Function

        ''' <summary>
        ''' Der Cache zu halten der Schriften
        ''' </summary>
        Private Shared cachedFonts As Dictionary(Of String, Font) = New Dictionary(Of String, Font)()
    End Class
#End Region

End Module
