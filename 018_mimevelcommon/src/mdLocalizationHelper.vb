''' <summary>
''' Module to add functionality to translate or localize strings
''' </summary>
Friend Module mdLocalizationHelper

    Private gmLocalizer As mimevel.interfaces.ILocalization

    ''' <summary>
    ''' set localizer to translate with
    ''' </summary>
    ''' <param name="localizer"></param>
    Public Sub Init(localizer As mimevel.interfaces.ILocalization)
        gmLocalizer = localizer
    End Sub

    ''' <summary>
    ''' Translates the key passed in the first parameter. If no translation is avaiable, then this string is returned.
    ''' </summary>
    ''' <param name="strKey">Key to translate</param>
    ''' <returns>translated or original key</returns>
    Public Function _T(strKey As String, Optional strDefaultText As String = Nothing) As String
        Return gmLocalizer.Translate(strKey, strDefaultText)

    End Function

End Module
