Imports eAgentur
Imports eAgentur.mdBaseScripts
Imports eAgentur.mdScriptEngine

Namespace Global.garveLin

    Public Class clScriptManager

        Private gScriptCodeToScriptCache As New Dictionary(Of String, clScript)
        Private gScriptNameToScriptObjectCache As New Dictionary(Of String, clScript)(StringComparer.CurrentCultureIgnoreCase)
        Private gScriptNameToClassNames As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Private gScriptPre As New List(Of clRowIdentifier)

        Public Shared Tables As String() = {"93", "91", "23", "62", "9H"}

        ''' <summary>
        ''' Vorbereitung ohne komplexe Includes.
        ''' Funktioniert nur bei Scripts die nur aus silben Tabelle importieren.
        ''' </summary>
        Friend Sub Queue(ByVal ri As clRowIdentifier)
            ' This uses the same lock as GetScript. Monitor locks are re-entrant, so calling Queue
            ' from inside that lock does not deadlock.
            SyncLock gScriptNameToScriptObjectCache
                gScriptPre.Add(ri)
            End SyncLock
        End Sub

        Friend Sub Queue(ByVal arrRI As IEnumerable(Of clRowIdentifier))
            SyncLock gScriptNameToScriptObjectCache
                gScriptPre.AddRange(arrRI)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Only the name-based caches are cleared. The source-text cache and any queued rows are
        ''' kept.
        ''' </summary>
        Public Sub ClearCache()
            SyncLock gScriptNameToScriptObjectCache
                gScriptNameToScriptObjectCache.Clear()
                gScriptNameToClassNames.Clear()
            End SyncLock
        End Sub

        Friend Sub ClearCache(strTableID As String)
            SyncLock gScriptNameToScriptObjectCache
                Dim KeysToDelete = New List(Of String)
                ' This matches on the cached script's Name, not on the dictionary key. The
                ' underscore keeps table "93" from matching names that start with "930_".
                For Each kvp In gScriptNameToScriptObjectCache.Where(Function(x) x.Value.Name.StartsWith(strTableID + "_"))
                    KeysToDelete.Add(kvp.Key)
                Next
                For Each strKey In KeysToDelete
                    gScriptNameToScriptObjectCache.Remove(strKey)
                    gScriptNameToClassNames.Remove(strKey)
                Next
            End SyncLock
        End Sub

        Private Sub Compile(DataBlock As clDataBlock)
            ' Compile is only called with the name-cache lock held. Rows whose names are already
            ' cached are dropped here so they are not compiled a second time.
            gScriptPre.RemoveAll(Function(ri) gScriptNameToScriptObjectCache.ContainsKey(clCodeItems.clCode.GetName(ri)))
            Dim rows = DataBlock.QueryRows(gScriptPre.ToArray, False)
            ' Rows with empty code are left out, so such a name is never cached and the lookup
            ' returns Nothing.
            Dim arrCodes As clCodeItems.clCode() = rows.Select(Function(oRow) New clCodeItems.clCode(oRow)).Where(Function(c) c.Code.IsNotEmpty).ToArray()

            ' The queue is emptied before compiling, so rows from a failed batch are not retried
            ' on a later call unless they are queued again.
            gScriptPre.Clear()

            If arrCodes.Length Then
                Try

                    If arrCodes.Length = 0 Then Exit Sub
                    ' All queued rows are compiled into a single script object. Every row name in
                    ' the batch then maps to that same instance.
                    Dim script = New clScript(enLanguage.VBNet, NameOf(clScriptManager) & "." & NameOf(Compile))

                    script.SetSource(DataBlock, arrCodes)

                    For Each code In arrCodes
                        ' Several names share one script here, so removing one name from the cache
                        ' leaves the others pointing at the same compiled object.
                        gScriptNameToScriptObjectCache(code.Name) = script
                        gScriptNameToClassNames(code.Name) = clScript.GetClassName(code)
                    Next
                Catch ex As Exception
                    If TypeOf (ex) Is clScriptException Then
                        Dim sex = CType(ex, clScriptException)
                        Dim strText As String

                        If sex.Errors IsNot Nothing AndAlso sex.Errors.Length > 0 Then
                            ' Produces one line per error, for example "File:12 BC30451 Message.
                            ' > code".
                            strText = String.Join(vbCrLf, CType(ex, clScriptException).Errors.Select(Function(x) x.Filename & ":" & x.Line & " " & x.Err & " " & x.Message & ".  > " & x.CodeLine))
                        Else
                            strText = arrCodes(0).ClassName & ": " & ex.Message
                        End If

                        ' Startup errors are only collected while startup is running outside
                        ' production. The dialog below is shown in every case.
                        If StartupProgress IsNot Nothing AndAlso StartupProgress.Running AndAlso Settings.DBProps.Environment <> enEnvironmentType.Production Then
                            StartUpInfo.AddStartUpError("Scriptfehler", strText)
                        End If
                        ShowError(Nothing, _T("Scriptfehler"), _T("Fehler beim compilieren einer oder mehrerer Scriptdateien"), strText, Nothing)
                    Else
                        ShowError(ex, Nothing, True)
                    End If
                    ' Both error kinds are logged and then swallowed, so callers only see that the
                    ' name was not cached.
                    mdLogger.LogException(NameOf(clScriptManager) & "." & NameOf(Compile), ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns an instance of a base script by its class identifier (e.g., "Table/Script.Class").
        ''' </summary>
        Public Function GetScriptInstance(Datablock As clDataBlock, strClassIdentifier As String) As mdBaseScripts.BaseScript
            ' Expects "Table/Script" or "Table/Script.Class". Text without "/" fails at sParts(1).
            ' For "S.A.B" the class is "A" and the rest is ignored.
            Dim sParts = strClassIdentifier.Split("/"c)
            Dim TableMap = sParts(0)
            Dim strScriptName = sParts(1)
            Dim strClassName As String = Nothing

            If strScriptName.Contains(".") Then
                Dim p = strScriptName.Split("."c)
                strScriptName = p(0)
                strClassName = p(1)
            End If
            Dim rowId = New clRowIdentifier(strScriptName, mdGlobals.TableMap(TableMap).DefaultOwner, mdGlobals.TableMap(TableMap))

            Return GetScriptInstance(Datablock, rowId, strClassName)
        End Function

        ''' <summary>
        ''' Returns the compiled script class for a given code row.
        ''' </summary>
        ''' <param name="DataBlock">The data block context (used for bootstrapping and dependency resolution).</param>
        ''' <param name="ri">The row identifier pointing to the source code to compile or load from cache.</param>
        ''' <param name="strClassName">Optional class name to load (in case of multiple classes within one script).</param>
        ''' <returns>A compiled <see cref="clScript"/> instance.</returns>
        Public Function GetScript(DataBlock As clDataBlock, ri As clRowIdentifier, strClassName As String) As clScript
            Dim strName = clCodeItems.clCode.GetName(ri)

            SyncLock gScriptNameToScriptObjectCache
                ' If the batch fails to compile, no name from it is cached and the queue is
                ' already cleared, so this row is queued again and compiled on its own. One broken
                ' script in a shared batch then cannot keep this one from loading.
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) AndAlso Not gScriptPre.Contains(ri) Then Queue(ri)
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then Compile(DataBlock)
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then
                    Queue(ri)
                    Compile(DataBlock)
                End If
            End SyncLock

            If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then
                Return Nothing
            Else
                If String.IsNullOrEmpty(strClassName) AndAlso gScriptNameToClassNames.ContainsKey(strName) Then strClassName = gScriptNameToClassNames(strName)
                Return gScriptNameToScriptObjectCache(strName)
            End If
        End Function

        ''' <summary>
        ''' Returns an instance of a script class for a given code row.
        ''' </summary>
        ''' <param name="DataBlock">The data block context (used for bootstrapping and dependency resolution).</param>
        ''' <param name="ri">The row identifier pointing to the source code to compile or load from cache.</param>
        ''' <param name="strClassName">Optional class name to instantiate (in case of multiple classes within one script).</param>
        ''' <returns>A concrete instance of the compiled script class.</returns>
        Public Function GetScriptInstance(DataBlock As clDataBlock, ri As clRowIdentifier, strClassName As String) As BaseScript
            Dim strName = clCodeItems.clCode.GetName(ri)

            SyncLock gScriptNameToScriptObjectCache
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) AndAlso Not gScriptPre.Contains(ri) Then Queue(ri)
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then Compile(DataBlock)
                If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then
                    Queue(ri)
                    Compile(DataBlock)
                End If
            End SyncLock

            If Not gScriptNameToScriptObjectCache.ContainsKey(strName) Then
                Return Nothing
            Else
                ' A batch script holds the classes of several rows, so without a class name the
                ' one recorded for this row at compile time is used.
                If String.IsNullOrEmpty(strClassName) AndAlso gScriptNameToClassNames.ContainsKey(strName) Then strClassName = gScriptNameToClassNames(strName)
                Dim inst = gScriptNameToScriptObjectCache(strName).GetInstance(strClassName)
                ' The cached script is shared across callers, but each instance gets its own clVBA
                ' bound to the caller's DataBlock.
                inst.vb = New clVBA(DataBlock, NameOf(clScriptManager) & "." & NameOf(GetScriptInstance))
                Return inst
            End If
        End Function

        ''' <summary>
        ''' Compiles a script from raw source code.
        ''' </summary>
        ''' <param name="oDataBlock">The data block that provides context for imports and references.</param>
        ''' <param name="source">The source code of the script to compile.</param>
        ''' <param name="strCreator">Optional description of the code origin (used for debugging).</param>
        ''' <param name="strClassName">Optional class name assigned to the compiled script.</param>
        ''' <returns>A compiled <see cref="clScript"/> instance.</returns>
        Public Function GetScript(oDataBlock As clDataBlock, source As String, strCreator As String, Optional strClassName As String = Nothing) As clScript
            Try
                SyncLock gScriptCodeToScriptCache
                    If gScriptCodeToScriptCache.ContainsKey(source) Then
                        Dim script As clScript = gScriptCodeToScriptCache(source)
                        If script?.NumberOfCodeFiles = 1 Then Return script
                    End If

                    ' The class name taken from the source becomes the code file name, or "SCRIPT"
                    ' when none is found.
                    Dim strSystemId = Coalesce(clScript.GetClassName(source), "SCRIPT")
                    Using mdTracer.TraceTimed(NameOf(GetScript), $"Compile: {strSystemId}")
                        Dim script As clScript = clScript.GetScript(GetLanguageBySource(source), strCreator)

                        If script Is Nothing Then Return Nothing
                        ' The source-text cache is keyed by source alone, so a cached script keeps
                        ' the ClassName set by the call that first compiled it.
                        script.ClassName = strClassName
                        script.SetSource(oDataBlock, New clCodeItems.clCode With {.Code = source, .Filled = True, .Name = strSystemId, .CodeType = If(script.Language = enLanguage.CSharp, "C#", "VB.NET")})
                        If script.NumberOfCodeFiles = 1 Then gScriptCodeToScriptCache.AddOrSet(source, script)
                        Return script
                    End Using
                End SyncLock
            Catch ex As Exception
                Throw
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns an instance of a BaseScript (compiled from raw source) for client-side use.
        ''' </summary>
        ''' <param name="oDataBlock">The data block that provides context for imports and references.</param>
        ''' <param name="source">The source code of the script to compile.</param>
        ''' <param name="strCreator">Optional description of the code origin (used for debugging).</param>
        ''' <param name="strClassName">Optional class name to instantiate.</param>
        ''' <returns>A usable instance of a compiled script class.</returns>
        Public Function GetScriptInstance(oDataBlock As clDataBlock, source As String, strCreator As String, Optional strClassName As String = Nothing) As mdBaseScripts.BaseScript
            Try
                Dim script = GetScript(oDataBlock, source, strCreator, strClassName)
                If script IsNot Nothing Then
                    mdTracer.Trace(NameOf(clScriptManager.GetScript), $"Cache: {script.ClassName}")
                    Return script.GetInstance(strClassName)
                End If
            Catch ex As Exception
                Throw
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the script object for use at client (Web)
        ''' </summary>
        ''' <param name="DataBlock"></param>
        ''' <param name="strScriptName"></param>
        ''' <param name="strCreator"></param>
        ''' <returns></returns>
        Public Function GetScriptInstanceByName(DataBlock As clDataBlock, strScriptName As String, strCreator As String) As BaseScript
            Dim namePart = strScriptName.Split("/"c)
            Dim TableMap = mdGlobals.TableMap(namePart(0))
            Dim rowId = New clRowIdentifier(namePart(1), TableMap.DefaultOwner, TableMap)
            Dim strScript As String = Nothing
            Try
                ' A failed lookup is only logged. An empty result also makes the method return
                ' Nothing.
                strScript = mdScriptEngine.clScript.GetImportCode(DataBlock, rowId).Code
            Catch ex As Exception
                mdLogger.LogError(NameOf(mdScriptEngine), $"Script not found {strScriptName}")
            End Try

            If String.IsNullOrEmpty(strScript) Then Return Nothing
            ' This goes through the source-text cache, so ClearCache does not affect scripts
            ' loaded this way.
            Return GetScriptInstance(DataBlock, strScript, strCreator)
        End Function

        ''' <summary>
        ''' Determines the likely programming language of a script based on special markers in the code.
        ''' </summary>
        ''' <remarks>This function checks for specific tokens in the source code to determine if it is written in VB.NET, C# or Java. It defaults to VB.NET if no known marker is found.</remarks>
        ''' <param name="strSource">The raw source code string to analyze. Should include a comment or keyword identifying the language.</param>
        ''' <returns>
        ''' An enumeration indicating the detected scripting language:
        ''' <list type="bullet">
        ''' <item><description><see cref="enLanguage.CSharp"/> if the source contains a "//C#" marker</description></item>
        ''' <item><description><see cref="enLanguage.Java"/> if the source contains a "//java" marker</description></item>
        ''' <item><description><see cref="enLanguage.VBNet"/> otherwise (default)</description></item>
        ''' </list>
        ''' </returns>
        Public Shared Function GetLanguageBySource(strSource As String) As enLanguage
            strSource = If(strSource, String.Empty)
            ' The VB.NET marker is checked first, so a source containing both markers is treated
            ' as VB. Matching ignores case and finds the marker anywhere in the text.
            If strSource.ContainsCI("'VB.NET") Then
                Return enLanguage.VBNet
            ElseIf strSource.ContainsCI("//C#") Then
                Return enLanguage.CSharp
            ElseIf strSource.ContainsCI("//java") Then
                Return enLanguage.Java
            Else
                Return enLanguage.VBNet
            End If
        End Function


    End Class

End Namespace
