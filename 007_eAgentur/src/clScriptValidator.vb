Public Class clScriptValidator : Inherits clCodeValidator

  Public Sub New()
  End Sub

  ''' <summary>
  ''' The live check is skipped when the debug flag is set, when the code uses BaseCustomForm, or
  ''' when the live version is 5.30.0298 or lower.
  ''' </summary>
  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)
    If strCode.ContainsAnyOfCI("using mimevel.live.", "imports mimevel.live") = True Then
      ' we handle live-scripts differently, as to avoid loading any application into the process that calls the syntax check
      If IsDebugFlagTrue("DISABLE_122850_LiveScriptCheckInSoftware", False) = False Then
        If strCode.ContainsCI("mdBaseScripts.BaseCustomForm") = False Then
          If mdEService.GetMimevelLiveVersion > New Version("5.30.0298") Then
            MimevelLiveClient.ValidateScriptForCore(strCode)
            ' When the live check has run for a live script, the local compile below is not done.
            If strCode.ContainsAnyOfCI("using mimevel.live.", "imports mimevel.live") = True Then
              Exit Sub
            End If
          End If
        End If
      End If
      ScriptManager.GetScript(oDataBlock, strCode, "clScriptValidator.ValidateCode", Nothing)
    Else
      ' Other scripts are compiled locally first, then also given to the live check.
      ScriptManager.GetScript(oDataBlock, strCode, "clScriptValidator.ValidateCode", Nothing)
      ' we handle live-scripts differently, as to avoid loading any application into the process that calls the syntax check
      If IsDebugFlagTrue("DISABLE_122850_LiveScriptCheckInSoftware", False) = False Then
        If strCode.ContainsCI("mdBaseScripts.BaseCustomForm") = False Then
          If mdEService.GetMimevelLiveVersion > New Version("5.30.0298") Then
            MimevelLiveClient.ValidateScriptForCore(strCode)
          End If
        End If
      End If
    End If
  End Sub

End Class
