' Collects helpers for print jobs: resolving printer names, mapping shipping types to export
' folders, and resolving a job's recipient from its report filter. It also holds the watermark
' settings parsed from a database property, small result and recipient holder types, and the
' status and shipping enums used by the rest of the print job. Two further classes follow: one
' maps share type rows and looks up their latest price, and one builds random bank accounts that
' pass the bank checker.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports System.Threading
Imports mimevel.common.Exceptions

Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier

    ''' <summary>
    ''' Returns the first installed printer whose lowercased name matches the search text as a VB
    ''' Like pattern, with the prefix put back on, or Nothing if no installed printer matches. A
    ''' missing prefix is only traced; the first PrinterPrefix.Length characters are cut off in
    ''' every case.
    ''' </summary>
    Public Shared Function SearchPrinter(ByVal strSearch As String) As String
        If Not strSearch.StartsWith(PrinterPrefix) Then
            mdTracer.TraceWarn("SearchPrinter: strSearch does not start with valid prefix 'Drucker: ': " & " '" & strSearch & "'")
        End If
        Dim strPrinterName As String = strSearch.Substring(PrinterPrefix.Length).ToLower
        ' Like treats [, ], # and ? as pattern characters, so each is wrapped in brackets to match
        ' literally, e.g. "hp#2" becomes "hp[#]2"; * is not escaped and still acts as a wildcard.
        strPrinterName = New Regex("[\[\]#\?]").Replace(strPrinterName,
                                                        Function(foundSpecialChar)
                                                            ' Escape special characters to the likes of "#ABC123#"
                                                            '  by putting them in brackets.
                                                            Return "[" & foundSpecialChar.Value & "]"
                                                        End Function)

        For Each strPrinter As String In PrinterSettings.InstalledPrinters
            If strPrinter.ToLower Like strPrinterName Then
                Return PrinterPrefix & strPrinter
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetDefaultPrinter() As String
        ' A new PrintDocument starts with the system default printer, so its name gives the
        ' default printer.
        Dim pd As New PrintDocument()
        Return PrinterPrefix & pd.PrinterSettings.PrinterName
    End Function

    ''' <summary>
    ''' Takes a plain Integer and compares it against enStandardDesiredShippingType values, e.g. 3
    ''' gives "Hauspost" and 4 gives "Archiv". Any unmatched number, including -1, yields "Invalid",
    ''' never an empty string.
    ''' </summary>
    Public Shared Function GetExportFolderForDesiredShippingType(ByVal nShippingType As Integer) As String
        Dim strFolderName As String = String.Empty
        Select Case nShippingType
            'Post, EMail, Portal, Hauspost, Archiv
            Case enStandardDesiredShippingType.Post : strFolderName = "Post"
            Case enStandardDesiredShippingType.EMail : strFolderName = "EMail"
            Case enStandardDesiredShippingType.Portal : strFolderName = "Portal"
            Case enStandardDesiredShippingType.Hauspost : strFolderName = "Hauspost"
            Case enStandardDesiredShippingType.NurArchivieren : strFolderName = "Archiv"
            Case Else : strFolderName = "Invalid"
        End Select

        Return strFolderName
    End Function

    ''' <summary>
    ''' Sets Recipient to the identifier of a DataBlock row, using either the given table or alias
    ''' or the first two characters of the report filter. If neither yields a table, the recipient
    ''' becomes Nothing.
    ''' </summary>
    Public Sub SetRecipientByFilterFields(Optional strRecipientTableOrAlias As String = Nothing)
        Dim oRID As clRowIdentifier = Nothing
        Dim strTable As String = Nothing

        ' Only the part of the report parameter before the first separator is used as the filter.
        Dim strFilter As String = MakeText(ReportData.Parameter).Split("&&|\\|\\| |;", StringSplitOptions.None)(0)
        If String.IsNullOrEmpty(strRecipientTableOrAlias) Then
            ' A filter shorter than five characters gives no table, so the recipient is cleared
            ' further down.
            If strFilter.Length >= 5 Then
                strTable = strFilter.Left(2)
            End If
        Else
            strTable = strRecipientTableOrAlias
        End If
        If IsNotEmpty(strTable) Then
            Dim oRowData As clRowData = DataBlock.GetRow(strTable, False)
            If oRowData IsNot Nothing Then
                oRID = oRowData.Identifier
            Else
                LogError($"{NameOf(clPrintJob)}.{NameOf(SetRecipientByFilterFields)}", $"Recipient für '{strTable}' nicht gefunden", Nothing)
                ' A named table without a row in the DataBlock is logged and then thrown. It never
                ' silently clears the recipient.
                Throw New MimevelException("Recipient not found in DataBlock")
            End If
        End If
        ' Person, address and archive belong to the old recipient, so they are reset only when the
        ' recipient actually changes. Setting the same recipient again keeps them.
        If Recipient <> oRID Then
            RecipientPerson = Nothing
            RecipientAddress = Nothing
            Archive = Nothing
            Recipient = oRID
        End If
    End Sub

#Region "Class clCCWatermarkSettings"
    ''' <summary>
    ''' Holds how the copy watermark is drawn. Field values are the defaults, and the constructor
    ''' overrides them from the CCWatermarkSettings property. Entries parsed before a failing entry
    ''' stay applied.
    ''' </summary>
    Public Class clCCWatermarkSettings
        ''' <summary>
        ''' Shared instance, so the setting is parsed once and reused.
        ''' </summary>
        Public Shared ReadOnly Instance As New clCCWatermarkSettings

        Public Position As Drawing.Point = New Drawing.Point(13, 148)
        Public Angle As Double = 90
        Public Alignment As System.Windows.Forms.HorizontalAlignment = HorizontalAlignment.Center
        Public Color As Drawing.Color = Drawing.Color.Red
        Public Font As Drawing.Font = New Drawing.Font("Arial", 13, FontStyle.Bold)

        Public Text As String = "KOPIE"

        Public Sub New()
            'Beispiel: "Position:(13,138);Angle:-90;Alignment:Left;Color:#FF0000;Font:Arial,13,bold+Underline+italic"
            Dim strParameter As String = "Global"
            Try
                Dim strSetting As String = Settings.DBProps.CCWatermarkSettings.Value
                ' Everything after "Text:" becomes the watermark text verbatim, including any ';'
                ' or ':'. It is cut off before splitting, so it must be the last entry.
                Dim ixText As Integer = strSetting.IndexOf("Text:", StringComparison.CurrentCultureIgnoreCase)
                If ixText > -1 Then
                    Me.Text = strSetting.Substring(ixText + 5)
                    strSetting = strSetting.Left(ixText)
                End If
                Dim arrParams() As String = strSetting.Split(";"c)
                For Each param As String In arrParams
                    ' Remembered so the error message names the entry that failed to parse.
                    strParameter = param
                    Dim splParam() As String = strParameter.Split(":"c)
                    ' Unknown keys and empty entries, such as one after a trailing ';', match no
                    ' case and are ignored. A known key without ':' fails on splParam(1) and is
                    ' reported.
                    Select Case splParam(0).ToLower
                        Case "position"
                            ' "(13,138)" loses its parentheses and splits into X=13, Y=138.
                            Dim arrPos() As String = splParam(1).Trim("("c, ")"c).Split(","c)
                            Me.Position = New Drawing.Point(Integer.Parse(arrPos(0)), Integer.Parse(arrPos(1)))
                        Case "angle"
                            ' Parsed as Integer, so a fractional angle such as "45.5" throws even
                            ' though the field is Double.
                            Me.Angle = Integer.Parse(splParam(1))
                        Case "alignment"
                            If splParam(1).EqualsCI("Left") Then
                                Me.Alignment = HorizontalAlignment.Center
                            ElseIf splParam(1).EqualsCI("Center") Then
                                Me.Alignment = HorizontalAlignment.Left
                            ElseIf splParam(1).EqualsCI("Right") Then
                                Me.Alignment = HorizontalAlignment.Right
                            End If
                        Case "color"
                            ' The hex value is read as a 32-bit ARGB integer whose high byte is
                            ' alpha, e.g. "#FFFF0000" gives opaque red.
                            Me.Color = Drawing.Color.FromArgb(Integer.Parse(splParam(1).TrimStart("#"c),
                                                                            System.Globalization.NumberStyles.HexNumber))
                        Case "font"
                            Dim arrFont() As String = splParam(1).Split(","c)
                            ' Without a third part the style stays Bold. With one, the style
                            ' starts empty and is built only from the listed tokens.
                            Dim style As FontStyle = FontStyle.Bold
                            If arrFont.Length > 2 Then
                                style = Nothing
                                Dim arrStyles() As String = arrFont(2).Split("+"c)
                                For Each fs As String In arrStyles
                                    ' Tokens are compared case-insensitively and joined with Or,
                                    ' so "bold+Underline+italic" gives Bold, Underline and Italic.
                                    ' Unknown tokens add nothing.
                                    If fs.EqualsCI("bold") Then style = style Or FontStyle.Bold
                                    If fs.EqualsCI("italic") Then style = style Or FontStyle.Italic
                                    If fs.EqualsCI("underline") Then style = style Or FontStyle.Underline
                                Next
                            End If
                            ' The size is parsed as Integer, so "13.5" throws.
                            Me.Font = New Drawing.Font(arrFont(0), Integer.Parse(arrFont(1)), style)
                    End Select
                Next
            Catch ex As Exception
                ShowError(ex, _TF("Fehler beim parsen der Einstellung CCWatermarkSettings bei {0}", strParameter), True)
            End Try
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Wraps a worker thread as an IAsyncResult. The thread field must be assigned before
    ''' IsCompleted or EndInvoke is used, and value holds the string the caller receives.
    ''' </summary>
    Public Class ThreadAsyncResult
        Implements IAsyncResult
        Friend thread As Thread
        Friend value As Object

        Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property AsyncWaitHandle As WaitHandle Implements IAsyncResult.AsyncWaitHandle
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
            Get
                ' Completion is judged only by whether the thread has ended.
                Return thread.IsAlive = False
            End Get
        End Property

        ''' <summary>
        ''' Blocks until the thread ends, then returns value cast to String. A non-string value
        ''' throws InvalidCastException.
        ''' </summary>
        Public Function EndInvoke() As String
            If thread.IsAlive Then
                thread.Join()
            End If
            Return DirectCast(value, String)
        End Function

    End Class

    ''' <summary>
    ''' Result of one report run. Its string properties default to empty rather than Nothing.
    ''' </summary>
    Friend Class clReportRunResult
        Public Property ErrorMessage As String = String.Empty
        Public Property Result As String = String.Empty
        Public Property IsOptionalAttachment as Boolean = false
    End Class

    ''' <summary>
    ''' Outcome of selecting a report. SelectedReport stays Nothing unless a report was chosen, and
    ''' Message defaults to empty.
    ''' </summary>
    Friend Class clSelectReportResult
        Friend Message As String = String.Empty
        Friend Property IsOptionalForAttachments As Boolean = false

        Friend SelectedReport As eAgentur.mdReport.IReport = Nothing
    End Class

    ''' <summary>
    ''' Immutable description of one letter recipient, with all fields set once in the constructor.
    ''' </summary>
    Public Class clLetterRecipientInfo
        Public ReadOnly RecipientAddress As clAddress
        Public ReadOnly Reason As String
        Public ReadOnly CCWatermark As Boolean
        Public ReadOnly RecipientType As enLetterRecipientType
        Public ReadOnly DistributionLocked As Boolean

        Public Sub New(oAddress As clAddress, bCCWatermark As Boolean, eRecipientType As enLetterRecipientType, strReason As String, bDistributionLocked As Boolean)
            Me.RecipientAddress = oAddress
            Me.RecipientType = eRecipientType
            Me.CCWatermark = bCCWatermark
            Me.Reason = strReason
            Me.DistributionLocked = bDistributionLocked
        End Sub
    End Class

    Friend Class DistributionLockTypeConverter
        Inherits clDBProperties.clEnumPropertyConverter(Of enDistributionLockAction)

        ''' <summary>
        ''' Shared converter instance, so callers need not create their own.
        ''' </summary>
        Friend Shared Instance As New DistributionLockTypeConverter
    End Class

    Public Delegate Sub StatusChangedEventHandler(sender As clPrintJob, e As EventArgs)

    Public Enum enDistributionLockAction As Integer
        <Description("Abbruch")> [Error] = 0
        <Description("Weiter")> [Continue] = 1
        <Description("Aufbewahren")> Collect = 2
    End Enum

    Public Enum enLetterRecipientType As Integer
        Original = 0
        OriginalWithPreletter = 1
        CarbonCopy = 2
        Verteiler = 3
    End Enum

    Public Enum enPrintJobStatus As Integer
        enInit = 0
        enLoaded = 1
        enFinished = 2
        enArchived = 3
        enPrinted = 4
        enCompleted = 5
        ''' <summary>Wartet auf die Erzeugung des Dokuments; counts, like enFinished, as a completed run (frmPrintPreview).</summary>
        enWaitForGeneration = 6
    End Enum

    Public Enum enStandardDesiredShippingType As Integer
        Invalid = -1
        Post = 0
        EMail = 1
        Portal = 2
        Hauspost = 3
        NurArchivieren = 4
    End Enum

End Class

''' <summary>
''' Maps rows of table "8C" to share type properties through the FieldID attributes.
''' </summary>
Public Class clShareType
    Inherits clRowObjectsBase

    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Identifies the row by share type and owner within table "8C".
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strShareType As String, strOwner As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strShareType, strOwner, "8C"))
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "8C"
        End Get
    End Property

    <FieldID("8C000")> Public Property ID As String
    <FieldID("8C803")> Public Property Category As String
    <FieldID("8C800")> Public Property Description As String
    <FieldID("8C804")> Public Property Details As String
    <FieldID("8C802")> Public Property VAT As Decimal
    <FieldID("8C801")> Public Property VertriebBeendet As Boolean
    <FieldID("8C6P7")> Public Property AssetID As String
    <FieldID("8C7P7")> Public Property AssetOwner As String
    <FieldID("8C805")> Public Property NominalPrice As Decimal?
    <FieldID("8C806")> Public Property Precision As Integer?
    <FieldID("8C807")> Public Property DeliveryPaused As Boolean

    ''' <summary>
    ''' Loads the latest price dated on or before the reference date. Ties on the same date go to
    ''' the highest AP_ID.
    ''' </summary>
    Public Function GetPrice(dStichtag As Date) As clSharePrice
        ' An unset Date (its default value) means today.
        If dStichtag = Nothing Then dStichtag = Date.Today
        ' Single quotes in owner and ID are doubled for the SQL literal. The date is written as
        ' yyyyMMdd, so the <= compare runs on that text form.
        Return New clSharePrice(DataBlock, DataBlock.DataEngine.GetRowDataFromQuery("SELECT TOP 1 * FROM Fonds_AP_AnteilsPreise WHERE AP_Owner = '" & Replace(Owner, "'", "''") & "' AND AP_Anteilsart = '" & Replace(ID, "'", "''") & "' AND AP_Datum <= '" & dStichtag.ToString("yyyyMMdd") & "' ORDER BY AP_Datum DESC, AP_ID DESC", Nothing))
    End Function

End Class

''' <summary>
''' Produces random test data for German ("DE") banks.
''' </summary>
Public Class clRandomDataGenerator

    Private Const Land = "DE"
    Private oRandom As Random
    Private oBanks As garveLin.Net.BankTools.clBanks


    Public Sub New()
        ' Seeded from the current millisecond, so only 1000 seeds are possible. Instances created
        ' in the same millisecond give the same sequence.
        oRandom = New Random(Date.Now.Millisecond)
        oBanks = garveLin.Net.BankTools.clBanks.GetAccountChecker(Land)
    End Sub

    Public Function RandomAddress() As clAddress
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the n-th bank (n from 1 to 19) that has a BIC and whose PLZ_Ort starts with the
    ''' postcode, then generates a random account number the checker accepts for that bank's BLZ.
    ''' </summary>
    Public Function RandomBankAccount(plz As String) As garveLin.Net.BankTools.clBankAccount
        Dim cntBank As Integer = oRandom.Next(1, 20)
        Dim length As Integer = plz.Length

        ' The count carries across passes, and each pass after a full sweep drops one trailing
        ' postcode character to widen the match. E.g. with n=3 and one match for "80331", pass two
        ' looks for "8033" with 2 left. At length 0 every bank with a BIC matches.
        Do While cntBank > 0
            For Each bank In oBanks
                If Not String.IsNullOrEmpty(bank.BIC) _
                AndAlso bank.PLZ_Ort.StartsWith(plz.Left(length)) Then
                    cntBank -= 1
                    If cntBank = 0 Then
                        Dim accNr As String
                        ' Random numbers from 10000 to 99999999 are tried until CheckAccountNo
                        ' accepts one for this BLZ.
                        Do
                            Dim nUniqNr As Integer = oRandom.Next(10000, 100000000)
                            accNr = nUniqNr.ToString
                        Loop Until oBanks.CheckAccountNo(bank.BLZ, accNr)

                        Return New garveLin.Net.BankTools.clBankAccount(New garveLin.Net.BankTools.clAddress(),
                                                                            New garveLin.Net.BankTools.clAddress With {.CountryCode = Land},
                                                                            bank.BLZ,
                                                                            accNr,
                                                                            Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                End If
            Next
            length = Math.Max(0, length - 1)

        Loop

        Return Nothing
    End Function

End Class
