''' <summary>
''' Creates newsletter providers from a named "Newsletter" web setting. The setting's "newsletter"
''' value selects a compiled class named eAgentur.clNewsletter followed by that value. When no such
''' type is found, it selects a script instance instead. Nothing is returned when neither exists.
''' </summary>
Public Class clNewsletter

    Public Shared Function Factory(oDataBlock As clDataBlock, strSettingName As String) As INewsletter
        Dim oSettings As clSettings.clWebSetting = clSettings.clWebSettings.GetWebSetting("Newsletter", strSettingName)
        Return Factory(oDataBlock, oSettings)
    End Function
    Public Shared Function Factory(oDataBlock As clDataBlock, oNewsletterSettings As clSettings.clWebSetting) As INewsletter
        Dim strScriptName As String = mdTypes.MakeText(oNewsletterSettings.GetSetting("newsletter"))
        ' A namespace-qualified name without an assembly is resolved only in the calling assembly
        ' and the core library, so providers found nowhere there fall through to the script path.
        Dim curType As System.Type = System.Type.GetType("eAgentur.clNewsletter" & strScriptName)
        If curType Is Nothing Then
            Dim oScript As mdBaseScripts.BaseNewsletter = mdGlobals.ScriptManager.GetScriptInstance(oDataBlock, "62/Codebase_API_Newsletter_" & strScriptName)
            If oScript IsNot Nothing Then
                ' The script gets the setting object under the name NewsletterSetting before it is
                ' returned.
                oScript.AddObject("NewsletterSetting", oNewsletterSettings)
                Return oScript
            End If
            Return Nothing
        End If

        ' The found type needs a public constructor taking (clDataBlock, clWebSetting), as
        ' clNewsletterBase has; the created instance is returned as INewsletter.
        Return System.Activator.CreateInstance(curType, {oDataBlock, oNewsletterSettings})

    End Function

    Enum enNewsletterAction
        enNoSet = 0
        <System.ComponentModel.Description("Create")>
        enCreate = 1
        <System.ComponentModel.Description("Update")>
        enUpdate = 2
        <System.ComponentModel.Description("Delete")>
        enDelete = 3
        <System.ComponentModel.Description("Subscribe")>
        enSubscribe = 4
        <System.ComponentModel.Description("Desubscribe")>
        enDescubscribe = 5

    End Enum

End Class
