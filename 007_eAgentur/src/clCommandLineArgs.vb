''' <summary>
''' Parses program arguments into three collections: plain tokens go to Args, "/name" and
''' "/name=value" tokens go to Switches, and "/param=name,value" tokens go to Params, each part with
''' one layer of enclosing quotes removed. Switch names are stored lowercased, while param names
''' keep their case. After parsing, switches and params can be added, replaced or removed.
''' GetCommandLine rebuilds a command line from the current state, writing args first, then
''' switches, then params, so the original token order is not kept. The Switch_ constants hold known
''' switch names.
''' </summary>
Public Class clCommandLineArgs
    Public Const Switch_Settings As String = "settings"
    Public Const Switch_Trace As String = "trace"
    Public Const Switch_Debug As String = "debug"
    Public Const Switch_TestDB As String = "testdb"
    Public Const Switch_CheckFieldMap As String = "checkfieldmap"
    Public Const Switch_Update As String = "update"
    Public Const Switch_AfterUpdateComplete As String = "afterupdatecomplete"
    Public Const Switch_Admin As String = "admin"
    Public Const Switch_Credentials As String = "cred"
    Public Const Switch_Script As String = "script"
    Public Const Switch_BatchJob As String = "batchjob"
    Public Const Switch_BatchJobs As String = "batchjobs"
    Public Const Switch_User As String = "user"
    Public Const Switch_Language As String = "lang"
    Public Const Switch_DisableUpdateCheck As String = "disableupdatecheck"
    Public Const Switch_ResetCustomFormsToCurrentVersion As String = "resetcustomformstocurrentversion"
    Public Const Switch_StartedByVersionStarter As String = "started-by-versionstarter"
    Public Const Switch_InstallPackages As String = "installpackages"

    Public Args As New List(Of String)
    Public Switches As New Dictionary(Of String, String)
    Public Params As New Dictionary(Of String, String)
    Public ApplicationDir As String
    Const cQuote As String = """"
    Const cParam As String = "param"
    Public Sub New(arrArgs As IEnumerable(Of String))

        Diagnostics.Trace.Assert(Not String.IsNullOrWhiteSpace(AppDir))
        ApplicationDir = AppDir

        ' Index 0 is skipped, so the first element is never parsed.
        For i = 1 To arrArgs.Count - 1
            Dim strItem = arrArgs(i)
            If strItem.StartsWith("/"c) Then
                ' The split limit of 2 keeps any further '=' in the value: "/lang=a=b" gives name
                ' "lang" and value "a=b".
                Dim arrParts = strItem.Substring(1).Split("="c, 2)
                If arrParts.Length > 1 Then
                    If arrParts(0).EqualsCI(cParam) Then
                        ' For example, /param=name,"x,y" gives Params("name") = "x,y"; a param
                        ' token without a comma is dropped.
                        Dim arrParam = arrParts(1).Split(","c, 2)
                        If arrParam.Length > 1 Then
                            AddParam(StripQuotes(arrParam(0)), StripQuotes(arrParam(1)))
                        End If
                    Else
                        AddSwitch(StripQuotes(arrParts(0)), StripQuotes(arrParts(1)))
                    End If
                Else
                    AddSwitch(StripQuotes(arrParts(0)), Nothing)
                End If
            Else
                Args.Add(StripQuotes(strItem))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Removes one pair of enclosing double quotes; quotes elsewhere stay.
    ''' </summary>
    Private Function StripQuotes(strWork As String) As String
        If strWork.StartsWith(cQuote) AndAlso strWork.EndsWith(cQuote) Then
            Return strWork.Substring(1, strWork.Length - 2)
        Else
            Return strWork
        End If
    End Function

    Public Function SwitchUsed(strOption As String) As Boolean
        Return Switches.ContainsKey(LCase(strOption))
    End Function

    ''' <summary>
    ''' Names are lowercased so SwitchUsed is case-insensitive, and a repeated switch replaces the
    ''' earlier value.
    ''' </summary>
    Public Sub AddSwitch(strOption As String, Optional strValue As String = Nothing)
        strOption = strOption.ToLower
        Switches.Remove(strOption)
        Switches.Add(strOption, strValue)
    End Sub

    ''' <summary>
    ''' Param names keep their case, and the last value for a name wins.
    ''' </summary>
    Public Sub AddParam(strName As String, Optional strValue As String = Nothing)
        Params.Remove(strName)
        Params.Add(strName, strValue)
    End Sub

    Public Sub RemoveSwitch(strOption As String)
        strOption = strOption.ToLower
        Switches.Remove(strOption)
    End Sub

    Public Function GetCommandLine(Optional strExe As String = Nothing, Optional arrSuppressParams As String() = Nothing) As String
        Dim strRet As String = ""

        For Each strParam In Args
            strRet &= " """ & MakeText(strParam) & """"
        Next
        ' Suppression is compared against the lowercased switch key, but against param names as
        ' stored.
        For Each sw In Switches
            If arrSuppressParams Is Nothing OrElse Not arrSuppressParams.Contains(sw.Key) Then
                ' A switch with an empty or Nothing value is written bare: Switches {trace:
                ' Nothing, lang: "de"} gives /trace /lang="de".
                strRet &= " /" & sw.Key & IIf(String.IsNullOrEmpty(sw.Value), "", "=""" & sw.Value & """")
            End If
        Next
        For Each param In Params
            If arrSuppressParams Is Nothing OrElse Not arrSuppressParams.Contains(param.Key) Then
                strRet &= " /param=" & param.Key & ",""" & param.Value & """"
            End If
        Next

        ' Trim drops the leading space when strExe is Nothing or empty.
        Return Trim(strExe & " " & strRet)
    End Function

End Class
