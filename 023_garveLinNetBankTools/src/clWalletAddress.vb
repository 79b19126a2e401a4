' Checks whether a string is a plausible wallet or account address for a named blockchain and
' reports problems as a list of MimevelError; an empty list means no problem was found.
' ValidateWalletAddress resolves the name or currency symbol through clChain. It then hands the
' address to the validator matching the chain project's technology, and those format-specific
' validators can also be called directly. Blockchains rebuilds its dictionary on every read.
Option Explicit On
Option Compare Binary
Option Infer Off
Option Strict On

Imports mimevel.common.csharp
Imports mimevel.crypto
Imports mimevel.common
Imports mimevel.common.Exceptions

Public Class clWalletAddress
    ''' <summary>
    ''' Liefert bekannte Blockchains als Dictionary (Symbol/Name)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Blockchains As Dictionary(Of String, String)
        Get
            ' Keys are currency symbols, so if two projects share a symbol, the one enumerated
            ' last wins.
            Dim nResult As New Dictionary(Of String, String)
            For Each oProjectPair As KeyValuePair(Of String, clChainProject) In clChainProject.GetProjects()
                nResult(oProjectPair.Value.CurrencySymbol) = oProjectPair.Value.Friendlyname
            Next
            Return nResult
        End Get
    End Property

    ''' <summary>
    ''' Validiert eine Walletaddresse/Accountaddresse zur angegebenen Kryptowährung.
    ''' </summary>
    ''' <param name="strWalletAddress">Zu validiernde Addresse</param>
    ''' <param name="strBlockChain">Blockchain z.B. "Ethein", "BTC", "XRP", ...</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateWalletAddress(strWalletAddress As String, strBlockChain As String) As List(Of MimevelError)
        Dim oReturn As New List(Of MimevelError)
        If String.IsNullOrEmpty(strWalletAddress) Then
            oReturn.Add(New MimevelError("BT-10470", "Walletaddresse ist leer.", "Walletaddress is empty."))
        End If
        ' Checks are cumulative: an empty address and an empty chain yield two entries. The lookup
        ' below still runs, so an unknown chain can add a third.
        If String.IsNullOrEmpty(strBlockChain) Then
            oReturn.Add(New MimevelError("BT-10471", "Blockchain ist leer.", "Blockchain Is Empty."))
        End If
        Dim oChain As clChain = clChain.GetChainByNameOrCurrencySymbol(strBlockChain)
        If oChain Is Nothing Then
            oReturn.Add(New MimevelError("BT-10472", "Blockchain nicht bekannt.", "Unknown blockchain."))
        ElseIf oReturn.Count = 0 Then
            ' A technology not listed here adds no error, so its addresses are accepted once the
            ' chain is known. The CORDA validator likewise accepts every address.
            Select Case oChain.Project.Tech
                Case clChainProject.BlockchainTech.EVM : oReturn.AddRange(ValidateEthereumWalletAddress(strWalletAddress))
                Case clChainProject.BlockchainTech.STELLAR : oReturn.AddRange(ValidateStellarWalletAddress(strWalletAddress))
                Case clChainProject.BlockchainTech.CORDA : oReturn.AddRange(ValidateCordaWalletAddress(strWalletAddress))
                Case clChainProject.BlockchainTech.BITCOIN : oReturn.AddRange(ValidateBitcoinWalletAddress(strWalletAddress))
            End Select
        End If
        Return oReturn
    End Function

    Public Shared Function ValidateStellarWalletAddress(strWalletAddress As String) As List(Of MimevelError)
        Dim oReturn As New List(Of MimevelError)
        ' Stellar keys are exactly 56 characters long. The letter test is case-insensitive, so a
        ' lowercase "s" or "g" also reaches clStellarTools.IsValid.
        If strWalletAddress.Length = 56 Then
            If strWalletAddress.StartsWithAnyOfCI("S", "G") Then
                Try
                    ' Because the length is fixed at 56, the unanchored {56} pattern can only
                    ' match the entire string. A string containing any other character falls to
                    ' the Else branch and gets the start-letter message.
                    If strWalletAddress.StartsWithCI("S") AndAlso strWalletAddress.Match("[0-9A-Za-z]{56}").Success Then
                        ' PrivateKey
                        If Not clStellarTools.IsValid(strWalletAddress) Then
                            oReturn.Add(New MimevelError("BT-10476", "Ungültige Stellar-PrivateKey.", "Invalid Stellar privatekey."))
                        End If
                    ElseIf strWalletAddress.StartsWithCI("G") AndAlso strWalletAddress.Match("[0-9A-Za-z]{56}").Success Then
                        ' PublicKey
                        If Not clStellarTools.IsValid(strWalletAddress) Then
                            oReturn.Add(New MimevelError("BT-10477", "Ungültiger Stellar-Publickey.", "Invalid Stellar publickey."))
                        End If
                    Else
                        oReturn.Add(New MimevelError("BT-10473", "Stellar Adresse muss mit einem 'S' oder 'G' starten.", "Stellar address must start with 'S' or 'G'."))
                    End If
                Catch ex As MimevelException
                    oReturn.Add(ex.Error)
                End Try
            Else
                oReturn.Add(New MimevelError("BT-10473", "Stellar Adresse muss mit einem 'S' oder 'G' starten.", "Stellar address must start with 'S' or 'G'."))
            End If
        Else
            oReturn.Add(New MimevelError("BT-10473", "Ungültige Länge der Wallettadresse.", "Length of wallettaddress is not correct."))
        End If
        Return oReturn
    End Function

    Public Shared Function ValidateEthereumWalletAddress(strWalletAddress As String) As List(Of MimevelError)
        Dim oReturn As New List(Of MimevelError)
        ' Strips the "0x" prefix only when the total is 42 characters and the prefix is the
        ' lowercase "0x". "0x" plus 40 hex digits becomes the bare 40 digits; any other length is
        ' judged as it stands.
        If strWalletAddress.Length = 42 AndAlso strWalletAddress.StartsWith("0x") Then
            strWalletAddress = strWalletAddress.Substring(2) ' 0x wegschneiden, falls vorhanden
        End If
        ' The {40} patterns are unanchored, but they match the whole string because the length is
        ' fixed at 40.
        If strWalletAddress.Length = 40 Then
            ' All-upper or all-lower hex is accepted without a checksum. Only mixed case goes
            ' through clICAP.Encode, and only an MimevelException from it counts as invalid.
            If strWalletAddress.Match("[0-9A-F]{40}").Success OrElse strWalletAddress.Match("[0-9a-f]{40}").Success Then
                ' Nur kleine oder große Letters...
            ElseIf strWalletAddress.Match("[0-9a-fA-F]{40}").Success Then
                ' Gemischt, also ICAP-Check
                Try
                    clICAP.Encode("0x" & strWalletAddress)
                Catch ex As MimevelException
                    oReturn.Add(ex.Error)
                End Try
            Else
                ' Reached for 40 characters that contain anything outside 0-9, a-f and A-F.
                oReturn.Add(New MimevelError("BT-10475", "Walletaddress enthält ungültige Zeichen.", "Walletaddress contains ivnalid characters."))
            End If
        Else
            oReturn.Add(New MimevelError("BT-10473", "Ungültige Länge der Wallettadresse.", "Length of wallettaddress is not correct."))
        End If
        Return oReturn

    End Function

    Public Shared Function ValidateBitcoinWalletAddress(strWalletAddress As String) As List(Of MimevelError)
        Dim oReturn As New List(Of MimevelError)
        Dim strRegExBitcoinLegacy As String = "^[13]{1}[a-km-zA-HJ-NP-Z1-9]{25,34}$"
        ' Bech32 addresses are "bc1" plus 39 to 59 lowercase letters or digits, 42 to 62
        ' characters in total. They are checked by pattern only, with no checksum test.
        Dim strRegExBitcoinBech32 As String = "^bc1[a-z0-9]{39,59}$"

        If strWalletAddress.StartsWithAnyOfCI("1", "3", "bc1") Then
            Try
                ' A legacy address must pass the pattern before clBitcoinTools.CheckAddress
                ' verifies its checksum. Both failures use code BT-10476, with different texts.
                If strWalletAddress.StartsWithCI("1") OrElse strWalletAddress.StartsWithCI("3") Then
                    ' Legacy-Format
                    If Not strWalletAddress.Match(strRegExBitcoinLegacy).Success Then
                        ' Nicht grundlegend valide
                        oReturn.Add(New MimevelError("BT-10476", "Ungültige Bitcoin-Adresse.", "Invalid Bitcoin address."))
                    ElseIf Not clBitcoinTools.CheckAddress(strWalletAddress) Then
                        ' Prüfsumme nicht korrekt
                        oReturn.Add(New MimevelError("BT-10476", "Bitcoin-Adresse Prüfsumme falsch.", "Bitcoin address has wrong checksum."))
                    End If
                ElseIf strWalletAddress.StartsWithCI("bc1") Then
                    If Not strWalletAddress.Match(strRegExBitcoinBech32).Success Then
                        oReturn.Add(New MimevelError("BT-10477", "Ungültige Bitcoin Bech32-Addresse.", "Invalid Bitcoin bech32-address."))
                    End If
                Else
                    oReturn.Add(New MimevelError("BT-10473", "Bitcoin Adresse muss mit '1', '3' oder 'bc1' starten.", "Bitcoin address must start with '1', '3' or 'bc1'."))
                End If
            Catch ex As MimevelException
                ' A MimevelException from the checksum check is reported as a list entry instead
                ' of escaping.
                oReturn.Add(ex.Error)
            End Try
        Else
            oReturn.Add(New MimevelError("BT-10473", "Bitcoin Adresse muss mit '1', '3' oder 'bc1' starten.", "Bitcoin address must start with '1', '3' or 'bc1'."))
        End If
        Return oReturn

    End Function

    Public Shared Function ValidateCordaWalletAddress(strWalletAddress As String) As List(Of MimevelError)
        Dim oReturn As New List(Of MimevelError)
        ' Returns an empty list for any input, so every address on a CORDA chain passes.
        Return oReturn
    End Function

    Public Shared Function IsValidBlockChain(blockchain As String) As Boolean
        ' Uses the same lookup as ValidateWalletAddress, so any chain accepted here is one the
        ' dispatcher can resolve.
        Return clChain.GetChainByNameOrCurrencySymbol(blockchain) IsNot Nothing
    End Function
End Class
