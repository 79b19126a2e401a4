''' <summary>
''' Compiles short VB.NET expressions and whole script sources into in-memory assemblies, then runs
''' them through instances of a common script base class. clScript holds the source items and pulls
''' in imported scripts named in header lines near the top of the code. It then asks
''' mdScriptCompiler for the assembly and finds the class to instantiate. clSingleLineScript and
''' clMultiSingleLineScript wrap expressions in a generated class and get such a clScript from
''' ScriptManager. Each run creates a new instance, gives it a clVBA, a data-fetch delegate and
''' extra objects, and calls a method by name, while import problems raise clScriptException.
''' </summary>
Public Module mdScriptEngine

    Public Enum enLanguage
        CSharp = 0
        VBNet = 2
        Java = 3
        Unknown = -1
    End Enum

    ''' <summary>
    ''' One compiler or validation error: message, position, error number, file and the offending
    ''' source line.
    ''' </summary>
    <DebuggerDisplay("{Message} Line {Line} in {Filename}")>
    Public Class clErrorInformation
        Public ReadOnly Message As String
        Public ReadOnly Line As Integer
        Public ReadOnly CodeLine As String
        Public ReadOnly Column As Integer
        Public ReadOnly Filename As String
        Public ReadOnly Err As Integer

        Public Sub New(message As String, line As Integer, column As Integer, err As Integer, strFilename As String, strCodeLine As String)
            Me.Column = column
            Me.Line = line
            Me.Message = message
            Me.Err = err
            Me.Filename = strFilename
            Me.CodeLine = strCodeLine
        End Sub

        ''' <summary>
        ''' Copies the fields of a validation error returned by the backoffice API; its ErrorNumber
        ''' becomes Err.
        ''' </summary>
        Public Sub New(oError As mimevel.apiclient.mimevelLive.backoffice.api.v1.system.script.validate.post.ErrorInformation)
            Column = oError.Column
            Line = oError.Line
            Message = oError.Message
            Err = oError.ErrorNumber
            Filename = oError.Filename
            CodeLine = oError.CodeLine
        End Sub
    End Class

    Public Class clScriptException
        Inherits Exception

        ''' <summary>
        ''' Stays empty unless the positioned or the error-array constructor is used; ToString
        ''' checks its length to choose the output format.
        ''' </summary>
        Public ReadOnly Errors() As clErrorInformation = {}
        Public ScriptName As String

        Public Sub New(message As String, strScriptname As String)
            MyBase.New(message)
            Me.ScriptName = MakeText(strScriptname)
        End Sub

        Public Sub New(message As String, strScriptname As String, ex As Exception)
            MyBase.New(message, ex)
            Me.ScriptName = MakeText(strScriptname)
        End Sub

        ''' <summary>
        ''' Wraps one positioned error in a single-element Errors array; the code line is left
        ''' Nothing.
        ''' </summary>
        Public Sub New(message As String, strScriptname As String, line As Integer, col As Integer, err As Integer)
            Dim err1 As New clErrorInformation(message, line, col, err, strScriptname, Nothing)
            ReDim Errors(0)
            Errors(0) = err1
            Me.ScriptName = MakeText(strScriptname)
        End Sub

        Public Sub New(errInfos() As clErrorInformation, strScriptname As String)
            Errors = errInfos
            Me.ScriptName = MakeText(strScriptname)
        End Sub

        Public Overrides Function ToString() As String
            If Errors.Length = 0 Then
                Return Me.Message & vbNewLine & "Script " & Me.ScriptName & vbNewLine & MyBase.ToString
            Else
                Return Me.Message & vbNewLine & "Script " & Me.ScriptName & vbNewLine &
                       String.Join(vbNewLine, Errors.Select(Function(err) MakeText(err.Filename) & "(" & err.Line & ", " & err.Column.ToString & ") " & MakeText(err.Message) & vbTab & MakeText(err.CodeLine) & vbNewLine))
            End If
        End Function
    End Class

    ''' <summary>
    ''' Turns a single expression into a compiled class whose one method, CallScriptFunction,
    ''' returns it, so the expression can be run again and again against different data.
    ''' </summary>
    Public Class clSingleLineScript
        Public Script As clScript
        Public Vba As clVBA
        ''' <summary>
        ''' Field initializers run before the constructor body, so the constructor reads False here;
        ''' changing it afterwards does not recompile the script.
        ''' </summary>
        Public OptionStrict As Boolean = False
        ''' <summary>
        ''' Passed to every new instance through AddObjects before each run.
        ''' </summary>
        Public AdditionalObjects As New Dictionary(Of String, Object)

        Public Sub New(oVba As clVBA, strLine As String, Optional strParameters As String = "", Optional strBaseClass As String = "eAgentur.mdBaseScripts.BaseScript")
            Vba = oVba
            ' A leading "=" is dropped, so "=1+2" becomes the generated line "Return 1+2".
            If strLine.StartsWith("="c) Then
                strLine = strLine.Substring(1)
            End If
            Dim code As String = $""
            code &= "'VB.NET" & vbNewLine
            code &= "Option Explicit" & vbNewLine
            code &= "Option Strict " & If(OptionStrict, "On", "Off") & vbNewLine
            code &= "Imports eAgentur" & vbNewLine
            code &= "Imports System" & vbNewLine
            code &= "Imports Microsoft.VisualBasic" & vbNewLine
            code &= ""
            code &= "Public Class ExecuteLine_Script" & vbNewLine
            ' The generated class derives from strBaseClass so the expression can use that class's
            ' members; strParameters becomes the parameter list of CallScriptFunction.
            code &= "    Inherits " & strBaseClass & vbNewLine
            code &= vbNewLine
            code &= "    Public Function CallScriptFunction(" & strParameters & ") As Object" & vbNewLine
            code &= vbNewLine
            code &= "        Return " & strLine & vbNewLine
            code &= vbNewLine
            code &= "    End Function" & vbNewLine
            code &= "End Class"

            ' Vba?. passes Nothing as the data block when no clVBA was given.
            Script = ScriptManager.GetScript(Vba?.GetDataBlock, code, "clVBA.ExecuteScript", Nothing)
        End Sub

        ''' <summary>
        ''' Caches one compiled wrapper per raw text for the life of the process; the key is the
        ''' unparsed text while the compiled line is ParseXText's result, and the clVBA built for
        ''' the first request is the one kept.
        ''' </summary>
        Friend Shared Function GetScript(DataBlock As clDataBlock, strXText As String, strCreator As String) As clSingleLineScript
            Static dict As New Dictionary(Of String, clSingleLineScript)

            SyncLock dict
                ' Check and insert happen under the lock so two threads cannot add the same text
                ' twice.
                If Not dict.ContainsKey(strXText) Then
                    dict.Add(strXText, New clSingleLineScript(New clVBA(DataBlock, strCreator), ParseXText(strXText)))
                End If
            End SyncLock

            Return dict(strXText)
        End Function

        ''' <summary>
        ''' Each call gets a new instance, so state set during one run does not carry into the next;
        ''' the clVBA wraps the given data block.
        ''' </summary>
        Public Function Execute(DataBlock As clDataBlock, FetchData As mdBaseScripts.BaseScript.FetchDataDelegate) As Object
            Dim scr As mdBaseScripts.BaseScript = Script.GetInstance()
            scr.vb = New clVBA(DataBlock, "SingeLineScript.Executed")
            scr.FetchData = FetchData
            scr.AddObjects(AdditionalObjects)

            Return scr.Run("CallScriptFunction")
        End Function

        ''' <summary>
        ''' Like the overload above, but passes Parameters to CallScriptFunction, so they must fit
        ''' the strParameters given at construction.
        ''' </summary>
        Public Function Execute(DataBlock As clDataBlock, FetchData As mdBaseScripts.BaseScript.FetchDataDelegate, Parameters() As Object) As Object
            Dim scr As mdBaseScripts.BaseScript = Script.GetInstance()
            scr.vb = New clVBA(DataBlock, "SingeLineScript.Executed")
            scr.FetchData = FetchData
            scr.AddObjects(AdditionalObjects)

            Return scr.Run("CallScriptFunction", Parameters)
        End Function

        ''' <summary>
        ''' Uses the caller's clVBA as it is instead of building one from a data block.
        ''' </summary>
        Public Function Execute(oVba As clVBA, FetchData As mdBaseScripts.BaseScript.FetchDataDelegate) As Object
            Dim scr As mdBaseScripts.BaseScript = Script.GetInstance()
            scr.vb = oVba
            scr.FetchData = FetchData
            scr.AddObjects(AdditionalObjects)

            Return scr.Run("CallScriptFunction")
        End Function

    End Class

    ''' <summary>
    ''' Collects many named expressions and compiles them into one class with one function per name,
    ''' so a single compilation serves them all.
    ''' </summary>
    Public Class clMultiSingleLineScript
        Public Script As clScript

        ''' <summary>
        ''' dictLines and dictParams share keys: AddCode fills both, and Compile looks up dictParams
        ''' by each dictLines key, so an entry put into dictLines alone makes Compile throw.
        ''' </summary>
        Public dictLines As New Dictionary(Of String, String)
        Public dictParams As New Dictionary(Of String, String)
        Public OptionStrict As Boolean = True
        Public ShowErrors As Boolean = True

        ''' <summary>
        ''' Call this after all AddCode calls; later additions stay uncompiled until Compile runs
        ''' again and replaces Script.
        ''' </summary>
        Public Sub Compile(DataBlock As clDataBlock)
            Dim code As String = $""
            code &= "'VB.NET" & vbNewLine
            code &= "Option Explicit" & vbNewLine
            code &= "Option Strict " & If(OptionStrict, "On", "Off") & vbNewLine
            code &= "Imports eAgentur" & vbNewLine
            code &= "Imports System" & vbNewLine
            code &= "Imports Microsoft.VisualBasic" & vbNewLine
            code &= MakeText("")
            code &= "Public Class ExecuteLine_Script" & vbNewLine
            code &= "    Inherits eAgentur.mdBaseScripts.BaseScript" & vbNewLine
            code &= vbNewLine

            For Each kvp As KeyValuePair(Of String, String) In dictLines
                Dim strText As String = kvp.Value
                Dim strName As String = kvp.Key
                If strText.StartsWith("=") Then
                    strText = strText.Substring(1)
                End If

                ' The brackets let a name that is a VB keyword, such as "Date", serve as the
                ' function name.
                code &= "    Public Function [" & strName & "](" & dictParams(kvp.Key) & ") As Object" & vbNewLine
                code &= vbNewLine
                code &= "        Return " & strText & vbNewLine
                code &= vbNewLine
                code &= "    End Function" & vbNewLine
            Next

            code &= "End Class"

            ' The generated source goes to ScriptManager, which returns the clScript that Execute
            ' instantiates.
            Script = ScriptManager.GetScript(DataBlock, code, "clVBA.ExecuteScript")
        End Sub

        ''' <summary>
        ''' Dictionary.Add throws on a repeated name, so each name can be added only once.
        ''' </summary>
        Friend Sub AddCode(strName As String, strCode As String, Optional strParameters As String = "")
            Me.dictLines.Add(strName, strCode)
            Me.dictParams.Add(strName, strParameters)
        End Sub

        ''' <summary>
        ''' ScriptName selects the generated function by its AddCode name, and params become its
        ''' arguments.
        ''' </summary>
        Public Function Execute(Datablock As clDataBlock, ScriptName As String, FetchData As mdBaseScripts.BaseScript.FetchDataDelegate, ParamArray params() As Object) As Object
            Dim scr As mdBaseScripts.BaseScript = Me.Script.GetInstance()
            ' Copied onto every instance so the caller's setting governs error display for all
            ' runs.
            scr.ShowErrors = ShowErrors
            scr.vb = New clVBA(Datablock, "MultiSingleLineScript.Executed")
            scr.FetchData = FetchData

            Return scr.Run(ScriptName, params)
        End Function

        ''' <summary>
        ''' Calls the named function without arguments, for names added with an empty parameter
        ''' list.
        ''' </summary>
        Public Function Execute(Datablock As clDataBlock, ScriptName As String, FetchData As mdBaseScripts.BaseScript.FetchDataDelegate) As Object
            Dim scr As mdBaseScripts.BaseScript = Me.Script.GetInstance()
            scr.ShowErrors = ShowErrors
            scr.vb = New clVBA(Datablock, "MultiSingleLineScript.Executed")
            scr.FetchData = FetchData

            Return scr.Run(ScriptName)
        End Function
    End Class

    ''' <summary>
    ''' Container für ein uebersetzes File (vbasic dotnet, c#)
    ''' </summary>
    Public Class clScript
        ''' <summary>
        ''' Set by SetSource to the class that FindType found; stays Nothing until a compilation
        ''' succeeds or when no class matches.
        ''' </summary>
        Public CompiledType As System.Type = Nothing
        Friend Assembly As System.Reflection.Assembly = Nothing

        Private _methods As Dictionary(Of String, Reflection.MethodInfo)
        Private _ClassName As String = String.Empty

        ''' <summary>
        ''' Built on first access from CompiledType's public methods, keyed by lower-case name;
        ''' overloads share one key, so the last one returned by GetMethods wins. CompiledType must
        ''' be set before the first access.
        ''' </summary>
        Public ReadOnly Property Methods As Dictionary(Of String, Reflection.MethodInfo)
            Get
                If _methods Is Nothing Then
                    _methods = New Dictionary(Of String, Reflection.MethodInfo)

                    SyncLock _methods
                        _methods.Clear()
                        For Each oInfo As Reflection.MethodInfo In CompiledType.GetMethods()
                            _methods(oInfo.Name.ToLower()) = oInfo
                        Next
                    End SyncLock
                End If

                Return _methods
            End Get
        End Property

        Public Property ClassName As String
            Get
                Return _ClassName
            End Get
            Set(value As String)
                _ClassName = value
            End Set
        End Property

        ''' <summary>
        ''' Runs once, before clScript is first used, so the resolver is attached a single time for
        ''' the AppDomain.
        ''' </summary>
        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf ResolveAssembly)
        End Sub

        Private ReadOnly mLanguage As enLanguage
        Public ReadOnly Property Language As enLanguage
            Get
                Return mLanguage
            End Get
        End Property

        Public Creator As String


#Region "Source Code"
        Protected moSource() As clCodeItems.clCode
        ''' <summary>
        ''' Cached declaration lines for FunctionExists; SetSource clears the cache.
        ''' </summary>
        Private mstrSourceForFunctionSearch As String  ' zum Finden von Funktionen...
        Public Name As String

        ''' <summary>
        ''' Counts the items SetSource stored after dropping empty ones and duplicates.
        ''' </summary>
        Public ReadOnly Property NumberOfCodeFiles As Integer
            Get
                Return moSource.Length
            End Get
        End Property

        ''' <summary>
        ''' Abspeichern der Source hierher
        ''' </summary>
        Public Sub SetSource(DataBlock As clDataBlock, strSource As String, strName As String)
            ' Wraps one VB.NET source text as a filled code item named strName.
            SetSource(DataBlock, New clCodeItems.clCode() {New clCodeItems.clCode() With {.Name = strName, .Code = strSource, .Filled = True, .CodeType = "VB.NET"}})
        End Sub

        ''' <summary>
        ''' Abspeichern der Source hierher
        ''' </summary>
        Public Sub SetSource(DataBlock As clDataBlock, oCode As clCodeItems.clCode)
            SetSource(DataBlock, New clCodeItems.clCode() {oCode})
        End Sub

        ''' <summary>
        ''' Treats two code items as equal when their code text matches, so Distinct in SetSource
        ''' drops an import whose text is already present.
        ''' </summary>
        Public Class clCodeItemsComparer
            Implements IEqualityComparer(Of clCodeItems.clCode)

            Public Function Equals(x As clCodeItems.clCode, y As clCodeItems.clCode) As Boolean Implements IEqualityComparer(Of clCodeItems.clCode).Equals
                If x.Code = y.Code Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Function GetHashCode(obj As clCodeItems.clCode) As Integer Implements IEqualityComparer(Of clCodeItems.clCode).GetHashCode
                Return obj.Code.GetHashCode
            End Function
        End Class

        ''' <summary>
        ''' Abspeichern der Source hierher
        ''' </summary>
        Public Sub SetSource(DataBlock As clDataBlock, arrCode() As clCodeItems.clCode)
            ' An empty array leaves the previous source, assembly and type untouched.
            If arrCode.Length = 0 Then Exit Sub
            ' The trace records the names of all items together with the time spent.
            Using trace = mdTracer.TraceTimed("clScript.SetSource", String.Join(", ", arrCode.Select(Function(c) c.Name)))

                Try
                    ' Imports behandeln
                    ' Code Name->clCode
                    Dim CodeByID As New Dictionary(Of String, clCodeItems.clCode)(StringComparer.CurrentCultureIgnoreCase)
                    ' Fills CodeByID with every import, found recursively and keyed by row
                    ' identifier; the stored source then lists the given items first, then the
                    ' imports, with empty items dropped and equal texts kept once.
                    ProcessImports(DataBlock, arrCode, CodeByID)

                    ' Speichern der Module (die Imports als Dependencies)
                    moSource = Append(arrCode, CodeByID.Values.ToArray).Where(Function(c) mdTools.IsNotEmpty(c.Code)).Distinct(New clCodeItemsComparer).ToArray

                    ' Die Strings, um nach Function-Definitionen im Code zu suchen, löschen.
                    ' Setzen des Namens von diesem Code
                    mstrSourceForFunctionSearch = String.Empty
                    ' A class name set beforehand takes precedence; otherwise it comes from the
                    ' first item or, failing that, its imports.
                    If String.IsNullOrEmpty(ClassName) Then ClassName = GetClassName(arrCode(0))
                    Name = String.Join(", ", arrCode.Select(Function(c) c.Name))

                    ' Compiles only when something non-empty remains; FindType then picks the
                    ' IScript class that matches ClassName.
                    If moSource.Length > 0 Then
                        Assembly = mdScriptCompiler.GetAssembly(moSource, Me.Creator)
                        CompiledType = FindType(ClassName)
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End Using
        End Sub

        Friend Shared Sub ProcessImports(DataBlock As clDataBlock, strSource As clCodeItems.clCode, oSource As Dictionary(Of String, clCodeItems.clCode))
            ProcessImports(DataBlock, New clCodeItems.clCode() {strSource}, oSource)
        End Sub

        ''' <summary>
        ''' Verarbeiten der Imports
        ''' </summary>
        Friend Shared Sub ProcessImports(DataBlock As clDataBlock, arrSource() As clCodeItems.clCode, oSource As Dictionary(Of String, clCodeItems.clCode))
            Static regexCSharp As New Text.RegularExpressions.Regex("^.imports (..)/(.+)$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            Static regexVBNet As New Text.RegularExpressions.Regex("^..using (..)/(.+);", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase) ' ";" am Zeilenende angehängt

            For Each oCode As clCodeItems.clCode In arrSource
                ' With the debug flag set, each item is traced: by its code for the generated
                ' single-line class, otherwise by name or identifier.
                If mdTools.IsDebugFlagTrue("EAGENTUR_SCRIPT_DEBUG") Then
                    If oCode.Name = "ExecuteLine_Script" Then
                        mdTracer.TraceInfo("mdScriptEngine.ProcessImports: processing singleline script " & oCode.Code)
                    ElseIf oCode.Identifier Is Nothing Then
                        mdTracer.TraceInfo("mdScriptEngine.ProcessImports: processing source " & oCode.Name)
                    Else
                        mdTracer.TraceInfo("mdScriptEngine.ProcessImports: processing source " & oCode.Identifier.FullID)
                    End If
                End If

                If Not String.IsNullOrEmpty(oCode.Code) Then
                    Dim regex As Text.RegularExpressions.Regex = Nothing

                    ' C# code is scanned with the pattern for "using TT/key;" lines, and VB.NET
                    ' code with the pattern for lines of one leading character, "imports", a
                    ' two-character table id, "/" and a key; other languages get no imports.
                    Select Case oCode.Language
                        Case enLanguage.CSharp
                            regex = regexVBNet
                        Case enLanguage.VBNet
                            regex = regexCSharp
                    End Select

                    If regex IsNot Nothing Then
                        ' Only the first 2000 characters are searched, so import lines must sit
                        ' near the top of the source.
                        For Each match As Text.RegularExpressions.Match In regex.Matches(oCode.Code.Left(2000))
                            If match.Groups.Count = 3 Then
                                ' Group 1 is the table id looked up in the table map and group 2
                                ' is the key; the entry's default owner completes the row
                                ' identifier.
                                Dim oEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(match.Groups(1).Value)
                                Dim strKey As String = match.Groups.Item(2).Value.Trim
                                Dim oIdent As New clRowIdentifier(strKey, oEntry.DefaultOwner, oEntry)

                                If mdTools.IsDebugFlagTrue("EAGENTUR_SCRIPT_DEBUG") Then
                                    mdTracer.TraceInfo("mdScriptEngine.ProcessImports: adding import " & oIdent.FullID)
                                End If

                                ' Keying by FullID means each import is fetched once per run, and
                                ' scripts that import each other stop here instead of recursing
                                ' without end.
                                If oSource.ContainsKey(oIdent.FullID) = False Then
                                    Dim oNewCode As clCodeItems.clCode = GetImportCode(DataBlock, oIdent)
                                    oSource.Add(oIdent.FullID, oNewCode)
                                    oCode.Imports.Add(oNewCode)
                                    ' The recursion pulls in imports of imports; each new one is
                                    ' also recorded on the item that first referenced it.
                                    ProcessImports(DataBlock, New clCodeItems.clCode() {oNewCode}, oSource)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Loads the row behind an import identifier and returns its first VB.NET or C# code item,
        ''' or Nothing when the row has none.
        ''' </summary>
        Public Shared Function GetImportCode(DataBlock As clDataBlock, ri As clRowIdentifier) As clCodeItems.clCode
            Dim rd As clRowData = DataBlock.QueryRow(ri)
            Dim strCodeType As String

            ' The table id chooses which field of the row holds the code; any other table throws a
            ' clScriptException naming table/key.
            Select Case ri.Table.TableID
                Case "33"
                    strCodeType = "33001"
                Case "62"
                    strCodeType = "62001"
                Case "93"
                    strCodeType = "93001"
                Case "91"
                    strCodeType = "91001"
                    ' The custom form is loaded through GetCustomForm before the row is read
                    ' again.
                    GetCustomForm(DataBlock, ri.Key)
                    rd = DataBlock.QueryRow(ri)
                Case "9H"
                    strCodeType = "9H801"
                    ' For this table the key is matched against a column instead of being used as
                    ' the row key, and the first result row is taken.
                    Dim sql As New clSQLQueryNew(xtbl.WS.Table, enSqlFlags.None)
                    sql.Where.AddSimplePart("9H800", ri.Key)
                    rd = sql.GetFirstRowData(DataBlock)
                Case Else
                    Throw New clScriptException("Code-Imports von Tabelle " & ri.Table.TableID & " sind nicht implementiert!", ri.TableID & "/" & ri.Key)
            End Select

            ' A row that is not ready means the import target was not found, which is raised as
            ' clScriptException.
            If rd.Status <> clRowData.enRowStatus.enReady Then
                Throw New clScriptException("Import-Script '" & ri.TableID & "/" & ri.Key & "' nicht gefunden!", ri.TableID & "/" & ri.Key)
            End If

            For Each oCode As clCodeItems.clCode In clCodeItems.clCode.Factory(rd, strCodeType, False)
                If oCode.CodeType.IsAnyOf("VB.NET", "C#") Then
                    Return oCode
                End If
            Next

            Return Nothing
        End Function
        ''' <summary>
        ''' Language and creator are fixed at construction; the creator is passed to the compiler
        ''' together with the source.
        ''' </summary>
        Public Sub New(Lang As enLanguage, strCreator As String)
            mLanguage = Lang
            Creator = strCreator
        End Sub

        Public Overridable Sub Dispose()
            MyBase.Finalize()
        End Sub

        ''' <summary>
        ''' Liefert den Skripttyp (C#, VB...)
        ''' </summary>
        Public Shared Function GetScript(Lang As enLanguage, strCreator As String) As clScript
            ' Only C# and VB.NET yield a container; any other language is traced as fatal and
            ' gives Nothing.
            Select Case Lang
                Case enLanguage.CSharp, enLanguage.VBNet
                    Return New clScript(Lang, strCreator)
                Case Else
                    mdTracer.TraceFatal("Unknown script language " & Lang.ToString)
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Searches the declaration lines of the first source item only; they are collected once
        ''' and cached.
        ''' </summary>
        Public Function FunctionExists(strFunction As String) As Boolean
            If String.IsNullOrEmpty(mstrSourceForFunctionSearch) Then
                mstrSourceForFunctionSearch = vbNewLine
                For Each token As String In moSource(0).Code.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    token = token.Trim.ToLower
                    ' "overrides " is ten characters long, so "overrides function foo" is cut down
                    ' to "function foo".
                    If token.StartsWith("overrides") Then token = token.Substring(10)
                    If token.StartsWith("public") OrElse token.StartsWith("sub") OrElse token.StartsWith("function") Then
                        mstrSourceForFunctionSearch &= token & vbCrLf
                    End If
                Next
            End If

            ' Looks for a space followed by the name, ignoring case: "Public Function Calc(x)" is
            ' stored as "public function calc(x)", so FunctionExists("calc") is True, and so is
            ' any prefix of a declared name.
            Return InStr(1, mstrSourceForFunctionSearch, " " & strFunction, CompareMethod.Text) > 0
        End Function

        Public Shared Function ResolveAssembly(sender As Object, args As System.ResolveEventArgs) As System.Reflection.Assembly
            If mdTools.IsDebugFlagTrue("TraceResolveAssembly") Then
                mdTracer.TraceInfo("clScript.ResolveAssembly " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & " requesting " & args.Name & " from assembly " & args.RequestingAssembly?.FullName)
            End If

            Dim cur As New System.Reflection.AssemblyName(args.Name)
            ' A host assembly named dalmeRia* answers requests for eAgenturNET with the assembly
            ' that contains clScript. Returning Nothing leaves resolution to other handlers.
            If System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.StartsWith("dalmeRia") AndAlso cur.Name.EqualsCI("eAgenturNET") Then
                Return GetType(clScript).Assembly
            End If
            ' A host named eAgenturNET* answers requests for eAgentur.DMS with the assembly that
            ' holds clBarCodeReader.
            If System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.StartsWith("eAgenturNET") AndAlso cur.Name.Equals("eAgentur.DMS") Then
                Return GetType(garveLin.DMS.clBarCodeReader).Assembly
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Gibt mir den Typ zurück, dessen Interface "IScript" ist.
        ''' </summary>
        Public Function FindType(strClassName As String) As System.Type
            ' Types are checked in GetTypes order: the first IScript implementer whose name
            ' matches, or any one when strClassName is empty, is returned. Reaching a type whose
            ' base class is named RemoteScriptBase ends the search with Nothing.
            For Each tp In Me.Assembly.GetTypes
                If tp.GetInterface("IScript", True) IsNot Nothing Then
                    If Not String.IsNullOrEmpty(strClassName) AndAlso tp.Name.EqualsCI(strClassName) = False Then Continue For
                    Return tp
                End If

                If tp.BaseType IsNot Nothing AndAlso tp.BaseType.Name = "RemoteScriptBase" Then Return Nothing
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the same search rule as FindType for classes derived directly from ucCustomForm; a
        ''' match is created through CompiledType's assembly, so CompiledType must already be set.
        ''' </summary>
        Public Function FindCustomForm(strClassName As String) As ucCustomForm
            For Each tp In Me.Assembly.GetTypes
                If tp.BaseType Is GetType(ucCustomForm) Then
                    If Not String.IsNullOrEmpty(strClassName) AndAlso tp.Name.EqualsCI(strClassName) = False Then Continue For
                    Return CompiledType.Assembly.CreateInstance(tp.FullName)
                End If

                If tp.BaseType IsNot Nothing AndAlso tp.BaseType.Name = "RemoteScriptBase" Then Return Nothing
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Starter source for a new script in the container's language; every language but C# gets
        ''' the VB.NET template.
        ''' </summary>
        Public Function GetTemplate() As String
            Select Case Me.Language
                Case enLanguage.CSharp
                    Return "// Vorlagescript für C#

Using System;
Using System.Collections;
Using eAgentur;

Public Class ScriptClass : IScript
{
	// Zugriff via 'scriptVar[""variablenName""]'
	private Hashtable scriptVar = new Hashtable();

	// merkt sich den Wert der Scriptvariablen im Script
	public void AddObject(String name, Object value) 
	{
		scriptVar.Add(name, value);
	}

	// wird aufgerufen, wenn das Script ausgeführt wird
	public Object Run(Object[] para)
	{
		// hier ergänzen...
		return null;
	}
}
"
                Case Else
                    Return "' Vorlagescript für VB.NET

Imports System
Imports System.Collections
Imports eAgentur

Public Class SampleVBScript 
	Implements mdScriptEngine.IScript 

	Private scriptVar as New Hashtable()

	' Merkt sich den Wert der Scriptvariablen im Script
	Public Sub AddObject(name As String, val As Object) Implements IScript.AddObject
		scriptVar.Add(name, val)
	End Sub

	Public Function Run(parameter() As Object) As Object Implements IScript.Run
		' hier ergänzen
	End Function
End Class
"
            End Select
        End Function

        ''' <summary>
        ''' Captures the text after "Class", on any line with an optional leading "Public", up to
        ''' the first word boundary that is followed by a non-word character.
        ''' </summary>
        Private Shared ReadOnly mutClass As New System.Text.RegularExpressions.Regex("^\s*(?:Public\s+)?Class\b(.+?)\b[\W]", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline)

        ''' <summary>
        ''' For "Public Class ExecuteLine_Script" followed by a line break, group 1 is "
        ''' ExecuteLine_Script" and the trim yields "ExecuteLine_Script"; only the first class in
        ''' the text is found.
        ''' </summary>
        Public Shared Function GetClassName(strCode As String) As String
            Dim result As System.Text.RegularExpressions.Match = mutClass.Match(strCode)

            If result.Groups.Count > 1 Then
                Return clStrUtil.Trim(result.Groups(1).Value)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Falls back to the direct imports, in order, when the item itself declares no class.
        ''' </summary>
        Public Shared Function GetClassName(oCode As clCodeItems.clCode) As String
            Dim strClass As String = GetClassName(oCode.Code)
            If mdTools.IsNotEmpty(strClass) Then Return strClass

            For Each oImport As clCodeItems.clCode In oCode.Imports
                strClass = GetClassName(oImport.Code)
                If mdTools.IsNotEmpty(strClass) Then Return strClass
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' While the expression is evaluated, the global interactive flag is the opposite of
        ''' bNonInteractive. Any exception is shown with the expression text and yields Nothing.
        ''' </summary>
        Public Function ExecuteLine(vb As clVBA, strLine As String, bNonInteractive As Boolean) As Object
            Try
                Dim bOldInteractiveMode As Boolean = mdGlobals.InteractiveMode
                mdGlobals.InteractiveMode = Not bNonInteractive
                Dim obj As Object = EvalLine(vb, strLine)
                mdGlobals.InteractiveMode = bOldInteractiveMode
                Return obj
            Catch ex As Exception
                ShowError(ex, _TF("Fehler in Ausdruck: {0}", strLine) & vbNewLine, True)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Compiles a throwaway class whose shared Eval returns the expression, so the expression
        ''' can refer to "vb", which is set through reflection before the call; every call compiles
        ''' again.
        ''' </summary>
        Private Function EvalLine(vb As clVBA, strLine As String) As Object
            Dim strSource As String = $"Imports eAgentur
Public Class vbDotNetEvalLine
  public Shared vb As clVBA = Nothing
   public Shared Function Eval()
      return {strLine}
   End Function
End Class"
            ' The single compiled item is named after this container's Creator.
            Dim oAssembly As System.Type = mdScriptCompiler.GetAssembly(New clCodeItems.clCode() {New clCodeItems.clCode() With {.Code = strSource, .Filled = True, .CodeType = "VB.NET", .Name = Me.Creator}}, "EvalLine").GetType("vbDotNetEvalLine")

            oAssembly.GetField("vb").SetValue(Nothing, vb)
            Return oAssembly.InvokeMember("Eval", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Without a name, the CompiledType already found is instantiated directly; otherwise
        ''' FindType picks the class, and Nothing is returned when none matches.
        ''' </summary>
        Friend Function GetInstance(Optional strClassName As String = "") As mdBaseScripts.BaseScript
            If String.IsNullOrEmpty(strClassName) AndAlso Me.CompiledType IsNot Nothing Then
                Return Activator.CreateInstance(Me.CompiledType)
            Else
                Dim oType As Type = FindType(strClassName)

                If oType IsNot Nothing Then
                    Return oType.Assembly.CreateInstance(oType.FullName)
                Else
                    Return Nothing
                End If
            End If
        End Function
    End Class
End Module
