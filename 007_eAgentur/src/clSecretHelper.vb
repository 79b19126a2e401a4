' Caches one account's wallet once it has been unlocked for a given chain. Address and Chain
' identify the helper in the session's secret list. Unlock gets the wallet from the account's
' crypto data through an auth manager. SignTrans and GetWallet use that cached wallet, so Unlock
' must succeed first.
Imports mimevel.crypto

Public Class clSecretHelper
    Dim _wallet As clBankAccountLight
    Public Address As String
    Dim unlockedWallet As clWallet
    Public Chain As String

    Public Sub New(oWallet As clBankAccountLight, strChain As String)
        _wallet = oWallet
        Me.Address = oWallet.KontoNr
        Me.Chain = strChain
    End Sub

    Public Function IsUnlocked() As Boolean
        Return (unlockedWallet IsNot Nothing)
    End Function

    Public Function Unlock() As Boolean
        Dim oAuthProvider As New clWalletAuthManager(Nothing, Me.Address)
        unlockedWallet = _wallet.CryptoData.GetWallet(oAuthProvider, Me.Chain)
        Return unlockedWallet IsNot Nothing
    End Function

    Public Function SignTrans(trans As Nethereum.RPC.Eth.DTOs.TransactionInput) As String
        Return unlockedWallet.SignTransaction(trans)
    End Function

    Friend Function GetWallet() As clWallet
        Return unlockedWallet
    End Function
End Class
