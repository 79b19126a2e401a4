Imports mimevel.crypto

Public Class clTokenSale
    ''' <summary>
    ''' create a token sale for the project to pause/resume/stop a token sale
    ''' this class depends on the dataprovider therefore it has to be implemented in eagenturnet
    ''' </summary>
    ''' <param name=”provider”>cashlink/mimevel</param>
    Public Shared Function Factory(provider As String, SettingsProvider As Func(Of String, Object)) As ITokenSale
        If String.IsNullOrEmpty(provider) Then Return Nothing
        If provider.EqualsCI(“cashlink”) Then
            Return (New cashlinkTokenSale).Factory(SettingsProvider)
        ElseIf provider.EqualsCI(“mimevel”) Then
            Dim newSale = CType((New mimevel.crypto.mimevelTokenSaleMinimalContract).Factory(SettingsProvider), mimevelTokenSaleMinimalContract)
            ' The mainnet flag is true only when the license check returns valid.
            newSale.LicenseMainNet = mdLicense.LicenseCheck(mdLicense.enLicenseTask.StartTokenSale, False) = mdLicense.enLicense.enLicValid
            Return newSale
        End If
        Return Nothing
    End Function

    Friend Shared Function RequiresSignature(registrarProvider As String, action As enTokenSaleActionType) As Boolean
        ' Matching here is case-sensitive. Providers not listed always require a signature.
        Select Case registrarProvider
            Case “cashlink”
                Return False
            Case “mimevel”
                Return action <> enTokenSaleActionType.AddToAllowlist AndAlso action <> enTokenSaleActionType.RemoveFromAllowlist
            Case Else
                Return True
        End Select
    End Function
End Class
