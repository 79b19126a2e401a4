' Runs the database patch steps at startup and turns any failure into a reported startup error
' with a False result instead of an exception. CheckDB runs the recurring patches, default
' entries, once-only patches and the config check in that order, and returns True at once on the
' web Postgres layer. CheckDBPreFieldMapUpdate runs only the once-only patches meant to come
' before the field map update. Each entry point builds a clDBPatches whose fields cache the
' engine's exec layer and maps for the patch methods. UpdatePreFieldMapUpdatesVersion records the
' last listed pre-field-map patch version when no version is stored yet.
Imports eAgentur.Meldewesen.clDGParser
Imports eAgentur.Meldewesen.clDGParser.clTARIF_NEW
Imports Mimevel.MimevelCrypt
Imports Mimevel.MimevelCrypt.Crypto

Partial Public Class clDBPatches

    Dim DataEngine As clDataEngine
    Dim ExecLayer As clExecLayer
    Dim FieldMap As mdFieldmap.FieldMap
    Dim TableMap As mdFieldmap.TableMap

    ''' <summary>
    ''' Caches the engine's exec layer and maps once, so every patch method of this instance works
    ''' against the same engine.
    ''' </summary>
    Friend Sub New(oDataEngine As clDataEngine)
        DataEngine = oDataEngine
        ExecLayer = oDataEngine.ExecLayer
        FieldMap = oDataEngine.FieldMap
        TableMap = oDataEngine.TableMap
    End Sub

    Friend Shared Function CheckDB(oDataEngine As clDataEngine, Optional ByVal strLimit2TableID As String = "", Optional ByVal bIsNewDatabase As Boolean = False) As Boolean

        If mdGlobals.DBLayer.WebPostgres Then
            Return True
        End If

        Dim oDBPatches As New clDBPatches(oDataEngine)

        Dim strLastPatch As String = ""
        ' Records which step was running, so the error message can name it; a failure inside
        ' UpdateDefaultEntries, for example, is reported as step 2.
        Dim intCheckDBStep As Integer = 0
        Try

            mdTracer.TraceInfo("ExecuteRecurringPatches")
            intCheckDBStep = 1
            ' Recurring - If DB structure is newer than Executable or any recurring patch has not been executed at all
            oDBPatches.ExecuteRecurringPatches(strLimit2TableID, bIsNewDatabase)

            mdTracer.TraceInfo("UpdateDefaultEntries")
            intCheckDBStep = 2
            ' When limited to one table ID, only the recurring patches run, and steps 2 to 4 are
            ' skipped.
            If strLimit2TableID = "" Then
                ' Skipped when the database UID is "test".
                If mdGlobals.Settings.DBProps.UID.Value <> "test" Then
                    oDBPatches.UpdateDefaultEntries()
                End If
            End If

            mdTracer.TraceInfo("ExecuteOnceOnlyPatches")
            intCheckDBStep = 3
            If strLimit2TableID = "" Then
                ' If strLastPatch is non-empty when an exception is caught, the error message
                ' names it as the failing patch.
                oDBPatches.ExecuteOnceOnlyPatches(bIsNewDatabase, strLastPatch)
            End If

            mdTracer.TraceInfo("CheckConfigAndSettings")
            intCheckDBStep = 4
            If strLimit2TableID = "" Then
                ' Check settings
                If mdGlobals.Settings.DBProps.UID.Value <> "test" Then
                    oDBPatches.CheckConfigAndSettings()
                End If
            End If

        Catch ex As Exception
            Dim strLastSQL As String = Nothing
            ' The SQL text is read only for step 3 with a named patch. It comes from the engine's
            ' command object, which still holds the last executed statement.
            If intCheckDBStep = 3 AndAlso mdTools.IsNotEmpty(strLastPatch) Then
                strLastSQL = oDataEngine?.ExecLayer?.moCommand?.CommandText
            End If
            Dim strError As String = _TF("Fehler bei Datenbanküberprüfung" & vbNewLine & "(Schritt {0}{1}){2}", intCheckDBStep, If(mdTools.IsNotEmpty(strLastPatch), ", Patch " & strLastPatch, ""), If(mdTools.IsNotEmpty(strLastSQL), vbNewLine & "Last SQL Statement:" & vbNewLine & "---" & vbNewLine & strLastSQL & vbNewLine & "---", "")) & vbNewLine & "Error:" & vbNewLine & "---" & vbNewLine & ex.Message & vbNewLine & "---"
            mdGlobals.StartUpInfo.AddStartUpError("DBPatches", strError)
            mdTools.ShowError(ex, strError, False)
            Return False
        End Try

        mdTracer.TraceInfo("clDBPatches.CheckDB Finished")
        Return True

    End Function

    Friend Shared Function CheckDBPreFieldMapUpdate(oDataEngine As clDataEngine, Optional ByVal bIsNewDatabase As Boolean = False) As Boolean

        Dim oDBPatches As New clDBPatches(oDataEngine)

        Dim strLastPatch As String = ""
        Try
            oDBPatches.ExecuteOnceOnlyPatchesPreFieldMapUpdate(bIsNewDatabase, strLastPatch)
        Catch ex As Exception
            Dim strLastSQL As String = Nothing
            ' Only with a named patch is the command's last CommandText added to the message.
            If mdTools.IsNotEmpty(strLastPatch) Then
                strLastSQL = oDataEngine?.ExecLayer?.moCommand?.CommandText
            End If
            Dim strError As String = _TF("Fehler bei Datenbanküberprüfung (Pre FieldMapUpdate)" & vbNewLine & "(Schritt {0}){1}", If(mdTools.IsNotEmpty(strLastPatch), ", Patch " & strLastPatch, ""), If(mdTools.IsNotEmpty(strLastSQL), vbNewLine & "Last SQL Statement:" & vbNewLine & "---" & vbNewLine & strLastSQL & vbNewLine & "---", ""))
            mdGlobals.StartUpInfo.AddStartUpError("DBPatches", strError)
            mdTools.ShowError(ex, strError, False)
            Return False
        End Try

        Return True

    End Function

    Friend Shared Sub UpdatePreFieldMapUpdatesVersion(oDataEngine As clDataEngine, bIsNewDatabase As Boolean)

        ' The version is written only when empty, so a stored version is never overwritten here.
        If mdTools.IsEmpty(mdGlobals.Settings.DBProps.PatchVersionPreFieldMapUpdate.StringValue) Then
            Dim oDBPatches As New clDBPatches(oDataEngine)
            mdGlobals.Settings.DBProps.PatchVersionPreFieldMapUpdate.StringValue = oDBPatches.GetPatchesPreFieldMapUpdate().LastOrDefault().Version
        End If

    End Sub

End Class
