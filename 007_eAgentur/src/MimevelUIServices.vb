' Adapts application dialogs and error reporting to IMimevelUIServices through one shared
' instance; each member forwards its arguments to a form, the eAgentur error helpers or the Visual
' Basic InputBox.
Imports mimevel.interfaces

Public Class MimevelUIServices
    Implements IMimevelUIServices

    Friend Shared ReadOnly Instance As New MimevelUIServices

    Public Function AskComboBoxArray(strTitle As String, strMessage As String, arr As Object, strDefault As String) As String Implements IMimevelUIServices.AskComboBoxArray
        ' strRet starts as the default, and title and message are translated before display; the
        ' caller gets back whatever strRet holds after AskFixedList returns, so the default comes
        ' back unchanged unless that call replaces it.
        Dim strRet As String = strDefault

        frmComboBoxBox.AskFixedList(_T(strTitle), _T(strMessage), arr, "", strRet)

        Return strRet
    End Function

    Public Sub ShowError(message As String) Implements IMimevelUIServices.ShowError
        eAgentur.ShowError(CType(message, String))
    End Sub

    Public Sub ShowError(ex As Exception, strReadableErrorMsg As String, bThrowExceptionInBatchMode As Boolean) Implements IMimevelUIServices.ShowError
        eAgentur.ShowError(CType(ex, Exception), CType(strReadableErrorMsg, String), bThrowExceptionInBatchMode)
    End Sub

    Public Sub ShowError(ex As Exception, strReadableErrorMsg As String) Implements IMimevelUIServices.ShowError
        eAgentur.ShowError(CType(ex, Exception), CType(strReadableErrorMsg, String))
    End Sub

    Public Function InputBox(strPrompt As String, strTitle As String, strDefaultValue As String) As String Implements IMimevelUIServices.InputBox
        Return Interaction.InputBox(strPrompt, strTitle, strDefaultValue)
    End Function
End Class
