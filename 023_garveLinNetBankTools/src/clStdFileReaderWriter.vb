' Models one payment order (clPaymentTransaction) and provides a base class for payment-file
' formats that turn such data into text and back. A transaction keeps its own amount, date,
' purpose lines and mandate. Holder, address and bank identifiers are read live from the wrapped
' clBankAccount, so moAccount must be set before any of those properties is read. Derived readers
' and writers supply CreateContent, LoadContent, an encoding name and a type name. WriteFile and
' ReadFile handle the stream and encoding work around them and record any exception in the shared
' Errors object instead of throwing; neither method clears Errors, so messages pile up until Clear
' is called.
Option Explicit On 
Option Infer On

Imports mimevel.common.csharp

''' <summary>
''' The holder, address, bank and account properties below read through moAccount on every access. A
''' transaction therefore reflects later changes to that account, and throws a
''' NullReferenceException if no account was given.
''' </summary>
Public Class clPaymentTransaction
    Private _rejectionReasonCode As String
    Public Property RejectionReasonCode As String
        Get
            Return _rejectionReasonCode
        End Get
        Set(value As String)
            _rejectionReasonCode = value
        End Set
    End Property

    Public Property Status As String

    Public Property Checked As Boolean = True

    ''' <summary>
    ''' Holds "NOTPROVIDED" rather than an empty value until a caller assigns a real end-to-end ID.
    ''' </summary>
    Public Property EndToEndID As String = "NOTPROVIDED"

    Public moAccount As clBankAccount

    Public ReadOnly Property Icon As Image
        Get
            Return moAccount.Icon
        End Get
    End Property

    Public ReadOnly Property ObjectID As String
        Get
            Return moAccount.ObjectID
        End Get
    End Property

    Public ReadOnly Property Name As mdBankToolGlobal.clTristateString
        Get
            Return moAccount.GetHolder
        End Get
    End Property

    Public ReadOnly Property Street As String
        Get
            Return moAccount.HolderAddress.Street
        End Get
    End Property

    Public ReadOnly Property Town As String
        Get
            Return moAccount.HolderAddress.ZIP_Town
        End Get
    End Property

    Public ReadOnly Property Country As String
        Get
            Return moAccount.HolderAddress.CountryCode
        End Get
    End Property

    Public ReadOnly Property Bankcode As mdBankToolGlobal.clTristateString
        Get
            Return moAccount.BankCode
        End Get
    End Property

    Public ReadOnly Property BankCountry As String
        Get
            Return moAccount.BankAddress.CountryCode
        End Get
    End Property


    Public ReadOnly Property AccountNo As mdBankToolGlobal.clTristateString
        Get
            Return moAccount.AccountNo
        End Get
    End Property

    Public ReadOnly Property IBAN As mdBankToolGlobal.clTristateString
        Get
            Return moAccount.IBAN
        End Get
    End Property

    Public ReadOnly Property BIC As mdBankToolGlobal.clTristateString
        Get
            Return moAccount.BIC
        End Get
    End Property

    ''' <summary>
    ''' Created per instance, so the constructor can call SetValue on it right away.
    ''' </summary>
    Public Property Correspondent As mdBankToolGlobal.clTristateString = New mdBankToolGlobal.clTristateString

    Public Property CostCalculation As Integer?

    Public Property PurposeCode As String

    ''' <summary>
    ''' Reads the Mandate structure field, not the account, so it returns the MandateSigned value
    ''' that was in the mandate info passed to the constructor.
    ''' </summary>
    Public ReadOnly Property MandateSigned As Date
        Get
            Return Mandate.MandateSigned
        End Get
    End Property


    Public ReadOnly Property SECUPAYCONTAINERID As String
        Get
            Return moAccount.SecupayContainerID
        End Get
    End Property

    Public Property Errors As String

    Public Property Value As Decimal

    Public Property Currency As String

    Public Property Purpose As String()

    Public Property ExecutionDate As Date

    Public AbweichendBankleitzahl As String
    Public AbweichendISOWährungscode As String
    Public AbweichendKontonummer As String
    Public KostenverrechnungsschlüsselDTAZV As mdBankToolGlobal.enKostenverrechnungsschlüsselDTAZV
    Public KennzeichenZahlungsartDTAZV As mdBankToolGlobal.enKennzeichenZahlungsartDTAZV = mdBankToolGlobal.enKennzeichenZahlungsartDTAZV.STANDARDÜBERMITTLUNG
    Public Mandate As mdBankToolGlobal.structMandateInfo
    Public SollTrans As Object

    Public Sub New(oAccount As clBankAccount,
                   dExecutionDate As Date,
                   nValue As Decimal,
                   strCurrency As String,
                   arrPurpose As String(),
                   MandateInformation As mdBankToolGlobal.structMandateInfo,
                   Optional strCorrespondent As String = "",
                   Optional nCostCalculation As Integer? = 0,
                   Optional strPurposeCode As String = "")

        Me.moAccount = oAccount
        ' A Date left at its default, Date.MinValue, is taken as "no date given" and becomes
        ' today's date.
        If dExecutionDate = Date.MinValue Then dExecutionDate = Date.Today
        Me.ExecutionDate = dExecutionDate
        Me.Value = nValue
        Me.Currency = strCurrency
        Me.Purpose = arrPurpose
        Me.Mandate = MandateInformation
        Me.Correspondent.SetValue(strCorrespondent, CType(3, mimevel.common.clTristateString.enTristateSetValueMode), False)
        ' Callers that omit nCostCalculation get 0, not Nothing. CostCalculation only becomes
        ' Nothing when Nothing is passed explicitly.
        Me.CostCalculation = nCostCalculation
        Me.PurposeCode = strPurposeCode
    End Sub

    ''' <summary>
    ''' Gibt den gesamten Verwendungszweck als String, mit " " getrennt zurück.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PurposeComplete As String
        Get
            ' Each purpose line is followed by one space, so the result keeps a trailing space:
            ' lines "A" and "B" give "A B ". An empty array gives "", and Purpose must not be
            ' Nothing.
            PurposeComplete = ""
            For nPos As Integer = 0 To Me.Purpose.Length - 1
                PurposeComplete &= Me.Purpose(nPos) & " "
            Next
        End Get
    End Property

    Public ReadOnly Property AccountInfoDTA As String
        Get
            ' Builds text such as "Kto 123, BLZ 456, DE" from account number, bank code and bank
            ' country, skipping empty parts. The comma before "BLZ" is added only when an account
            ' number precedes it.
            AccountInfoDTA = ""
            If Not Me.AccountNo.IsEmpty Then AccountInfoDTA &= "Kto " & Me.AccountNo.Value
            If Not Me.Bankcode.IsEmpty Then
                AccountInfoDTA &= If(String.IsNullOrEmpty(AccountInfoDTA), "", ", ") & "BLZ " & Me.Bankcode.Value
            End If
            If Not String.IsNullOrEmpty(Me.BankCountry) Then
                AccountInfoDTA &= ", " & Me.BankCountry
            End If
        End Get
    End Property

    Public ReadOnly Property AccountInfoSEPA As String
        Get
            ' Yields the IBAN alone, "IBAN, BIC x", or just "BIC x" when only the BIC is set.
            AccountInfoSEPA = ""
            If Not Me.IBAN.IsEmpty Then AccountInfoSEPA &= Me.IBAN.Value
            If Not Me.BIC.IsEmpty Then
                AccountInfoSEPA &= If(String.IsNullOrEmpty(AccountInfoSEPA), "", ", ") & "BIC " & Me.BIC.Value
            End If
        End Get
    End Property

    Public Function GetValue() As String
        ' Rounds commercially to two places and formats with the invariant culture, so the decimal
        ' separator is "." whatever the machine's locale.
        GetValue = Convert.ToString(RoundKfm(Me.Value, 2), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Shifts the value by 10^intDecimals, adds 0.5 and truncates with Int. For example, 0.125 with
    ''' 2 decimals gives 12.5 + 0.5 = 13, which divided by 100 is 0.13. By the same steps, 0.124
    ''' gives 12.4 + 0.5 = 12.9, truncated to 12, so 0.12. The Decimal passed by GetValue arrives
    ''' here as a Double.
    ''' </summary>
    Private Function RoundKfm(dblNumber As Double, intDecimals As Integer) As Decimal
        Dim dblWork, dblMultiplyer As Double
        Dim decToRound As Decimal

        dblMultiplyer = 10 ^ intDecimals        'Rundungsmultiplikator festlegen
        dblWork = dblNumber * dblMultiplyer   'dblWork gleich dem Produkt aus Stellen und dblMultiplyer
        dblWork += 0.5                  '0,5 zu dblWork addieren
        decToRound = dblWork
        RoundKfm = Int(decToRound) / dblMultiplyer                'Runden durch Abschneiden
    End Function ' Round Kaufmännisch

End Class

Public MustInherit Class clStdFileReaderWriter
    ''' <summary>
    ''' Collects two kinds of errors: file-wide MimevelError entries, and per-record message strings
    ''' keyed by an integer ID.
    ''' </summary>
    Public Class clError
        ''' <summary>
        ''' Hier werden grundsätzliche Probleme abgelegt, die allgemein auf die Datei bezogen sind
        ''' </summary>
        ''' <remarks></remarks>
        Public MainErrors As New List(Of MimevelError)

        ''' <summary>
        ''' Die Fehlermeldungen einzelner Datensätze, die innerhalb der Datei auftreten, 
        ''' werden in einer Collection (Key = ID, Objekt = Fehlermeldung) gesammelt. 
        ''' </summary>
        ''' <remarks></remarks>
        Public TransErrors As New Dictionary(Of Integer, String)

        Public Sub SetError(mimevelError As MimevelError)
            Me.MainErrors.Add(mimevelError)
        End Sub

        Public Sub SetErrors(mimevelErrors As List(Of MimevelError))
            Me.MainErrors.AddRange(mimevelErrors)
        End Sub

        ''' <summary>
        ''' Repeated messages for the same ID are joined with a comma: "A" then "B" for ID 5 leave
        ''' "A,B".
        ''' </summary>
        Public Sub SetErrorTrans(strMessage As String, lID As Integer)
            If Me.TransErrors.ContainsKey(lID) Then
                Me.TransErrors(lID) &= "," & strMessage
            Else
                Me.TransErrors(lID) = strMessage
            End If
        End Sub

        Public Function IsError() As Boolean
            ' True as soon as either collection holds anything, so a single record message alone
            ' is enough to report an error state.
            Return (Me.MainErrors.Count + Me.TransErrors.Count) > 0
        End Function

        Public Sub Clear()
            Me.MainErrors.Clear()
            Me.TransErrors.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Shared by all read, write and check calls on this instance. Nothing in this class clears it
    ''' except Clear, so call that before reuse to avoid reporting older errors.
    ''' </summary>
    Public Errors As New clError

    Public Created As Date = Date.Today

    ''' <summary>
    ''' Derived classes build the file text here; WriteFile always passes False for bIsTest.
    ''' </summary>
    Public MustOverride Function CreateContent(bIsTest As Boolean) As String
    Public MustOverride Function LoadContent(strContent As String) As Boolean
    Public MustOverride Function CheckContent(strContent As String) As Boolean
    Public MustOverride Function GetDefaultEncoding() As String
    Public MustOverride Function GetFileTypeName() As String

    ''' <summary>
    ''' The default accepts every transaction; formats override it to add their own checks.
    ''' </summary>
    Public Overridable Function CheckTransaction(oPaymentTransaction As clPaymentTransaction, lID As Integer) As Boolean
        Return True
    End Function
    
    <Obsolete("Use WriteFile with stream instead")>
    Public Function WriteFile(strFileName As String, Optional strEncoding As String = Nothing) As Boolean
        ' FileMode.Create truncates an existing file, and the file is created even when no content
        ' gets written. The Using block closes it after the stream overload returns.
        Using oFileStream As System.IO.Stream = New System.IO.FileStream(strFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
            Return WriteFile(oFileStream, strEncoding)
        End Using
    End Function

    Public Overridable Function WriteFile(oStream As System.IO.Stream, Optional strEncoding As String = Nothing) As Boolean
        Try
            ' A null or empty encoding name falls back to the format's default. An unknown name
            ' makes GetEncoding throw, which the Catch below records.
            If String.IsNullOrEmpty(strEncoding) Then strEncoding = Me.GetDefaultEncoding()
            Dim strContent As String = Me.CreateContent(False)
            ' Empty content returns False without adding an error. A False with no new entry in
            ' Errors therefore means nothing was produced.
            If Not String.IsNullOrEmpty(strContent) Then
                Dim arrByteData As Byte() = System.Text.Encoding.GetEncoding(strEncoding).GetBytes(strContent)
                ' Writes at the stream's current position and leaves the stream open; closing it
                ' is the caller's job.
                oStream.Write(arrByteData, 0, arrByteData.Length)
                WriteFile = True
                Exit Function
            End If
        Catch ex As Exception
            ' An exception becomes a BT-10152 entry carrying the type name and the full exception
            ' text. The method then falls through to return False.
            Me.Errors.SetError(New MimevelError("BT-10152",
                                        "WriteFile: Programmfehler beim Schreiben der {0}-Datei!" & vbNewLine &
                                        "Exception: {1}",
                                        "WriteFile: software-error at writing the {0}-file!" & vbNewLine &
                                        "Exception: {1}",
                                        GetFileTypeName, ex.ToString))
        End Try
        WriteFile = False
    End Function

    <Obsolete("Use ReadFile with stream instead")>
    Public Overridable Function ReadFile(strFileName As String, Optional strEncoding As String = Nothing) As Boolean
        ' Opens the file read-only but with FileShare.ReadWrite, so other processes may keep it
        ' open for writing while it is read.
        Using oFileStream As System.IO.Stream = New System.IO.FileStream(strFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Return ReadFile(oFileStream, strEncoding)
        End Using
    End Function

    Public Overridable Function ReadFile(oStream As System.IO.Stream, Optional strEncoding As String = Nothing) As Boolean
        Try
            If String.IsNullOrEmpty(strEncoding) Then strEncoding = Me.GetDefaultEncoding()
            ' Copies the whole stream into memory (64 KiB initial capacity, growing as needed) and
            ' decodes it in one piece, because LoadContent takes the complete text as a single
            ' string.
            Using oMemoryStream As New System.IO.MemoryStream(65536)
                oStream.CopyTo(oMemoryStream)
                ' Whatever LoadContent returns is passed back unchanged as the result.
                ReadFile = Me.LoadContent(System.Text.Encoding.GetEncoding(strEncoding).GetString(oMemoryStream.ToArray))
                Exit Function
            End Using
        Catch ex As Exception
            ' Read or decode exceptions, including an unknown encoding name, are logged as
            ' BT-10153 and yield False.
            Me.Errors.SetError(New MimevelError("BT-10153",
                                        "ReadFile: Programmfehler beim Lesen der {0}-Datei!" & vbNewLine &
                                        "Exception: {1}",
                                        "ReadFile: software-error at reading the {0}-file!" & vbNewLine &
                                        "Exception: {1}",
                                        GetFileTypeName, ex.ToString))
            ReadFile = False
        End Try
    End Function

End Class
