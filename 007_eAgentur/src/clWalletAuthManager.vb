' Obtains a wallet password or a wallet-connect confirmation for one wallet address.
' AskPasswordAsync checks its sources in a fixed order: a stored web setting, then the
' HandlePassword delegate, then a dialog through the progress callback, and finally a modal input
' box owned by Form. SetInteractionMode installs delegates for both requests that route them
' through the progress callback. Once it has been called, AskPasswordAsync and AskWalletConnect
' use those delegates in place of their own fallbacks. AskPassword is the blocking form and passes
' no progress callback.
Imports System.Threading.Tasks
Imports eAgentur.clSettings
Imports mimevel.common

Public Class clWalletAuthManager
    Public Property Address As String
    Public Property Form As mdGlobals.clFormWrapper
    Public Property HandlePassword As Func(Of String, String)
    Public Property HandleWalletConnect As Func(Of String, String)
    Public Sub New(oForm As mdGlobals.clFormWrapper, strAddress As String)
        Address = strAddress
        Form = oForm
    End Sub

    ''' <summary>
    ''' With a delegate set, its result is returned. Otherwise the URL is URL-encoded into a query
    ''' string, opened through StartProcessOnFile, and Nothing is returned.
    ''' </summary>
    Public Function AskWalletConnect(url As String) As String
        If HandleWalletConnect IsNot Nothing Then
            Return HandleWalletConnect(url)
        Else
            mdCommonTools.StartProcessOnFile($"https://walletconnect.example/walletconnect/?data={mdEService.UrlEncode(url)}")
        End If
        Return Nothing
    End Function

    Public Function AskPassword() As String
        ' Blocks on the async version with no progress callback, so only the stored setting,
        ' HandlePassword or the input box can supply the password.
        Return AskPasswordAsync(Nothing).Result
    End Function

    Public Sub SetInteractionMode(Progress As clProgressCallback)
        ' The title argument (AskPasswordAsync passes Address) is not used; the prompt text is
        ' built from Me.Address.
        Me.HandlePassword = Function(title As String)
                                Dim p = New clUserInteraction.clPart("pwd")
                                p.Title = _TF("Bitte geben sie das Passwort für das Wallet {0} ein?", Me.Address)
                                p.Message = _T("")
                                p.PartType = clUserInteraction.clPart.enInteractionPartType.Password
                                Dim res = Progress.ShowUserActionAsync(New clUserInteraction() With {
                                    .Parts = {p},
                                    .Style = New clUserInteraction.clStyle With {.Icon = "info"}
                                }).Result
                                ' A cancelled dialog yields Nothing, the same result the other
                                ' routes give on cancel.
                                If res = DialogResult.Cancel Then Return Nothing
                                ' The entered value passes through MakeText here, whereas the
                                ' progress route inside AskPasswordAsync returns p.Result
                                ' unchanged.
                                Return MakeText(p.Result)
                            End Function
        ' Shows the payload as a QR part and waits until the dialog closes; the dialog result is
        ' discarded and Nothing is always returned.
        Me.HandleWalletConnect = Function(strPayload As String)
                                     Dim p = New clUserInteraction.clPart("wc")
                                     p.Title = _TF("Bitte verbinden sie ihr Wallet {0}", Me.Address)
                                     p.Message = _T("")
                                     p.Details = strPayload
                                     p.PartType = clUserInteraction.clPart.enInteractionPartType.Qr
                                     Progress.ShowUserActionAsync(New clUserInteraction() With {
                                        .Parts = {p},
                                        .Style = New clUserInteraction.clStyle With {.Icon = "info"}
                                    }).Wait()
                                     Return Nothing
                                 End Function
    End Sub

    Public Async Function AskPasswordAsync(Progress As clProgressCallback) As Task(Of String)
        ' A stored password for this address wins over every interactive route and is returned as
        ' stored, whatever its value.
        Dim cwS = clWebSettings.GetWebSetting("Wallet", Address)
        If cwS IsNot Nothing Then
            Return cwS.GetSetting("Password")
        End If
        Dim strName = "Wallet entsperren"
        Dim strText = "Bitte geben Sie das Passwort für das Wallet {0} ein"
        ' When a handler is set, both dialog routes are skipped and the Progress argument is
        ' ignored.
        If HandlePassword IsNot Nothing Then
            Return HandlePassword(Address)
        End If

        If Progress IsNot Nothing Then
            Dim p = New clUserInteraction.clPart("inputpwd")
            p.Title = _T(strName)
            p.Message = _TF(strText, Me.Address)
            p.PartType = clUserInteraction.clPart.enInteractionPartType.Password
            Dim res = Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = {p}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}}).Result
            If res = DialogResult.Cancel Then Return Nothing
            Return p.Result
        End If

        Dim ret As String = ""
        Dim iDlgRes As DialogResult
        ' The dialog is owned by Form; only OK returns ret, and any other result returns Nothing.
        iDlgRes = PasswordInputBox(Me.Form, _T(strName), _TF(strText, Me.Address), ret)
        If iDlgRes = Windows.Forms.DialogResult.OK Then
            Return ret
        Else
            Return Nothing
        End If
    End Function


End Class
