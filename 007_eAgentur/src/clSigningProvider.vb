' Finds, unlocks and uses wallets to sign token-sale payloads and to check gas funding. GetWallet
' looks in the session's Secrets list by address and chain. On a miss, it loads the first crypto
' account for the address and adds it there, so later calls reuse the same helper. ResolveWallet
' hands out only the address and chain. The private ResolveWalletFull returns the unlocked wallet
' that signing and balance checks need.
Imports mimevel.crypto

Public Class clSigningProvider
    Public Function ResolveWallet(dataBlock As clDataBlock, chain As String, address As String) As clWallet
        Dim wallet = GetWallet(dataBlock, chain, address)
        If wallet IsNot Nothing Then
            If Not wallet.IsUnlocked Then wallet.Unlock()
            Return New clWalletReadonly(wallet.Address, wallet.Chain)
        Else
            Return Nothing
        End If
    End Function

    Private Function ResolveWalletFull(dataBlock As clDataBlock, chain As String, address As String) As clWallet
        Dim wallet = GetWallet(dataBlock, chain, address)
        If wallet IsNot Nothing Then
            If Not wallet.IsUnlocked Then wallet.Unlock()
            Return wallet.GetWallet
        Else
            Return Nothing
        End If
    End Function

    Private Function GetWallet(dataBlock As clDataBlock, chain As String, address As String) As clSecretHelper
        Dim wallet = SessionInfo.Secrets.FirstOrDefault(Function(x) x.Address = address AndAlso x.Chain = chain)
        If wallet Is Nothing Then
            Dim secret = clBankAccountLight.GetFirstCryptoAccount(dataBlock, address)
            If secret IsNot Nothing Then wallet = AddWallet(secret, chain)
        End If
        Return wallet
    End Function

    ''' <summary>
    ''' Signs only payloads whose SignatureBlob is empty, so a repeated call skips those already
    ''' signed, and copies gas figures when SignPayload reports them. A wallet that cannot be
    ''' resolved throws. Returns False if any payload is still unsigned afterwards.
    ''' </summary>
    Public Function RequestSigning(dataBlock As clDataBlock, tokenSale As ITokenSale, chain As String, address As String, payloads As List(Of clTokenSaleAction)) As Boolean
        Dim lRet As Boolean = True
        For Each paystring In payloads
            If IsEmpty(paystring.SignatureBlob) Then
                Dim gasResult As mimevel.crypto.GasResult = Nothing
                Dim wallet = ResolveWalletFull(dataBlock, chain, address)
                If wallet Is Nothing Then
                    Throw New InvalidOperationException($"Wallet {address} cannot be unlocked")
                Else
                    paystring.SignatureBlob = tokenSale.SignPayload(wallet, paystring, gasResult)
                    If gasResult IsNot Nothing Then
                        paystring.GasNeededEth = gasResult.GasSumEth
                        paystring.GasPriceGwei = gasResult.GasPriceGwei
                    End If
                End If
            End If
            If IsEmpty(paystring.SignatureBlob) Then lRet = False
        Next

        Return lRet
    End Function

    ''' <summary>
    ''' Sums the positive GasNeededEth values and returns how far the wallet balance falls short.
    ''' For example, gas of 0.03 and 0.02 against a balance of 0.01 gives 0.04. Returns zero when
    ''' there is no gas or the balance covers it.
    ''' </summary>
    Public Function CalculateMissingFunding(dataBlock As clDataBlock, chainName As String, walletAddress As String, payloads As List(Of clTokenSaleAction)) As Decimal
        Dim total As Decimal = 0
        For Each paystring In payloads
            If paystring.GasNeededEth > 0 Then
                total += paystring.GasNeededEth
            End If
        Next
        Dim wallet = ResolveWalletFull(dataBlock, chainName, walletAddress)
        If total > 0 Then
            Dim funding = wallet.GetBalance()
            If funding < total Then
                Return total - funding
            End If
        End If
        Return 0
    End Function

    Friend Function RequestFunding(dataBlock As clDataBlock, chainName As String, walletAddress As String, payloads As List(Of clTokenSaleAction)) As Boolean
        Dim missing = CalculateMissingFunding(dataBlock, chainName, walletAddress, payloads)
        If missing <= 0 Then Return True
        Dim wallet = ResolveWalletFull(dataBlock, chainName, walletAddress)

        ' Requests 20% more than the shortfall, so a shortfall of 0.04 asks for 0.048.
        mimevelFaucet.getETH(wallet, missing * 1.2D)

        Return True
    End Function

    Public Function AddWallet(oWallet As clBankAccountLight, chain As String) As clSecretHelper
        ' Creating the helper and adding it both happen under a lock on the shared Secrets list.
        SyncLock SessionInfo.Secrets
            Dim newItm As New clSecretHelper(oWallet, chain)
            SessionInfo.Secrets.Add(newItm)
            Return newItm
        End SyncLock
    End Function

End Class
