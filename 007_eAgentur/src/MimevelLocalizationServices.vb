' Adapts the shared translation routine to ILocalization through one reusable instance, forwarding
' each key and optional default text to mdGlobals._T.
Imports mimevel.interfaces

Friend Class MimevelLocalizationServices
    Implements ILocalization

    Friend Shared ReadOnly Instance As New MimevelLocalizationServices

    Public Function Translate(strKey As String, Optional strDefaultText As String = Nothing) As String Implements ILocalization.Translate
        Return mdGlobals._T(strKey, strDefaultText)
    End Function

End Class
