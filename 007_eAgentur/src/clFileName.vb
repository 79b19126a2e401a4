<System.Diagnostics.DebuggerDisplay("{BuildUp()}")>
Public Class clFileName
    Public IsDir As Boolean
    Public Drive As String
    Public Directories As New List(Of String)
    Public FileName As String
    Public Extension As String
    ''' <summary>
    ''' Starts as the platform separator; the URL parsers switch it to '/', and WindowsFsSplitUp
    ''' sets it back.
    ''' </summary>
    Public PathSeparator As Char = IO.Path.DirectorySeparatorChar

    Public Sub New()
    End Sub

    Public Sub New(strFileName As String)
        SplitUp(strFileName)
    End Sub

    Public Property Path As String
        Get
            ' Drive already ends with its separator, so each directory just gets one appended;
            ' e.g. Drive "C:\" with Directories {"a","b"} gives "C:\a\b\".
            Dim strRes As String = Drive
            For Each strEntry As Object In Directories
                strRes &= strEntry & PathSeparator
            Next
            Return strRes
        End Get
        Set(value As String)
            ' The appended separator makes the file-system parser read the whole value as
            ' directories, with empty FileName and Extension.
            SplitUp(value & PathSeparator)
        End Set
    End Property

    Public ReadOnly Property Exists As Boolean
        Get
            Exists = mdTools.FileExist(BuildUp())
        End Get
    End Property

    Public Function BuildUp() As String
        ' The dot is always inserted, e.g. "C:\a\" & "x" & "." & "txt" gives "C:\a\x.txt".
        Return Path & FileName & "." & Extension
    End Function

    Public Sub SplitUp(strFN As String)
        If strFN.StartsWithCI("S3://") Then
            S3SplitUp(strFN)
        Else

            If strFN.StartsWithCI("elodms://") Then
                EloSplitUp(strFN)
            Else
                If strFN.StartsWithCI("easydms://") Then
                    EasySplitUp(strFN)
                Else
                    WindowsFsSplitUp(strFN)
                End If
            End If
        End If
    End Sub

    Public Sub S3SplitUp(strFN As String)
        If Not strFN.StartsWithCI("s3://") Then Throw New mimevel.common.Exceptions.MimevelException("invalid s3 path " & strFN)
        ' Separators become '/' so Uri can parse the text; credentials and host form Drive, and
        ' the last path segment becomes the file name, so at least one segment after the host is
        ' needed.
        Dim uri As New Uri(strFN.Replace(IO.Path.DirectorySeparatorChar, "/"))
        IsDir = False
        Drive = "s3://" & uri.UserInfo & "@" & uri.Host & "/"
        PathSeparator = "/"c
        Directories = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        Dim fn = Directories(Directories.Count - 1)
        Directories.RemoveAt(Directories.Count - 1)
        FileName = IO.Path.GetFileNameWithoutExtension(fn)
        Extension = IO.Path.GetExtension(fn).TrimStart("."c)
    End Sub

    Public Sub EloSplitUp(strFN As String)
        If Not strFN.StartsWithCI("elodms://") Then Throw New mimevel.common.Exceptions.MimevelException("invalid elo path " & strFN)
        ' Skips the nine-character prefix; empty entries are dropped, so doubled slashes leave no
        ' empty directory names.
        Dim parts = strFN.Substring(9).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        IsDir = False
        Drive = "elodms://"
        PathSeparator = "/"c
        Directories = parts.ToList()
        Dim fn = Directories(Directories.Count - 1)
        Directories.RemoveAt(Directories.Count - 1)
        FileName = IO.Path.GetFileNameWithoutExtension(fn)
        Extension = IO.Path.GetExtension(fn).TrimStart("."c)
    End Sub

    Public Sub EasySplitUp(strFN As String)
        If Not strFN.StartsWithCI("easydms://") Then Throw New mimevel.common.Exceptions.MimevelException("invalid easy path " & strFN)
        ' Empty entries are dropped, so a slash at the start of the remainder yields no empty
        ' directory.
        Dim parts = strFN.Substring(9).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        IsDir = False
        Drive = "easydms://"
        PathSeparator = "/"c
        Directories = parts.ToList()
        Dim fn = Directories(Directories.Count - 1)
        Directories.RemoveAt(Directories.Count - 1)
        FileName = IO.Path.GetFileNameWithoutExtension(fn)
        Extension = IO.Path.GetExtension(fn).TrimStart("."c)
    End Sub

    Public Sub WindowsFsSplitUp(strFN As String)
        Dim strTemp As String
        Dim A() As String

        Dim lPos As Integer

        PathSeparator = IO.Path.DirectorySeparatorChar

        ' Trim
        strFN = mdToolsPrivate.Trim(strFN)

        strTemp = strFN

        ' remplace double backslahes
        strTemp = mdToolsPrivate.Replace(strTemp, "/", IO.Path.DirectorySeparatorChar, StringComparison.InvariantCulture)
        ' Repeats until a pass no longer shortens the text, so a run of four backslashes also ends
        ' as one separator.
        Do
            lPos = Len(strTemp)
            strTemp = mdToolsPrivate.Replace(strTemp, "\\", IO.Path.DirectorySeparatorChar, StringComparison.InvariantCulture)
        Loop Until lPos = Len(strTemp)

        ' drive letter : UNC
        If mdToolsPrivate.Left(strFN, 2) = "\\" Then
            ' The UNC test uses strFN because collapsing removed the doubled backslash; for
            ' "\\srv\shr\d\f.txt", strTemp is "\srv\shr\d\f.txt", the searches find 5 then 9,
            ' Drive becomes "\\srv\shr\" and strTemp keeps "\d\f.txt".
            lPos = InStr(2, strTemp, IO.Path.DirectorySeparatorChar)
            lPos = InStr(lPos + 1, strTemp, IO.Path.DirectorySeparatorChar)
            Drive = IO.Path.DirectorySeparatorChar & mdToolsPrivate.Left(strTemp, lPos)
            strTemp = mdToolsPrivate.Mid(strTemp, lPos, Integer.MaxValue)
        Else
            ' ex. C: or A:
            If mdToolsPrivate.Mid(strTemp, 2, 1) = ":" Then
                ' E.g. "C:\a\f.txt" gives Drive "C:\" and leaves "\a\f.txt"; a relative path
                ' assigns no Drive, keeping its earlier value.
                Drive = mdToolsPrivate.Left(strTemp, 2) & IO.Path.DirectorySeparatorChar
                strTemp = mdToolsPrivate.Mid(strTemp, 3, Integer.MaxValue)
            ElseIf mdToolsPrivate.Left(strTemp, 1) = IO.Path.DirectorySeparatorChar Then
                ' a rooted path without drive letter (every absolute path under Unix) keeps its root
                Drive = IO.Path.DirectorySeparatorChar
            End If
        End If

        ' just drive...
        If Len(strTemp) > 0 Then
            ' A remainder that is empty or a lone separator leaves Directories, FileName and
            ' Extension unchanged.
            If strTemp <> IO.Path.DirectorySeparatorChar Then
                ' first item can be a directory slash... clear
                If mdToolsPrivate.Left(strTemp, 1) = IO.Path.DirectorySeparatorChar Then
                    strTemp = mdToolsPrivate.Mid(strTemp, 2, Integer.MaxValue)
                End If

                ' is directory 
                If mdToolsPrivate.Right(strTemp, 1) = IO.Path.DirectorySeparatorChar Then
                    ' The trailing separator is cut before splitting so no empty last directory
                    ' appears.
                    A = mdToolsPrivate.Split(mdToolsPrivate.Left(strTemp, Len(strTemp) - 1), IO.Path.DirectorySeparatorChar, -1, CompareMethod.Text)
                    Directories = New List(Of String)
                    For lPos = LBound(A) To UBound(A)
                        Directories.Add(A(lPos))
                    Next
                    IsDir = True
                    FileName = ""
                    Extension = ""
                Else
                    ' extract fileName and extension
                    A = mdToolsPrivate.Split(strTemp, IO.Path.DirectorySeparatorChar, -1, CompareMethod.Text)
                    Directories = New List(Of String)
                    For lPos = LBound(A) To UBound(A) - 1
                        Directories.Add(A(lPos))
                    Next
                    strTemp = A(UBound(A))
                    ' The last dot splits name from extension: "a.b.txt" gives "a.b" and "txt",
                    ' ".cfg" an empty name, "x." an empty extension; a name without any dot is
                    ' kept as one more directory.
                    lPos = InStrRev(strTemp, ".")
                    If lPos > 0 Then
                        FileName = mdToolsPrivate.Left(strTemp, lPos - 1)
                        If lPos = Len(strTemp) Then
                            Extension = ""
                        Else
                            Extension = mdToolsPrivate.Mid(strTemp, lPos + 1, Integer.MaxValue)
                        End If
                    Else
                        FileName = ""
                        Directories.Add(strTemp)
                        IsDir = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses, swaps only the extension and rebuilds; "C:\a\x.txt" with "pdf" gives "C:\a\x.pdf",
    ''' so the extension is passed without its dot.
    ''' </summary>
    Public Shared Function ReplaceExtension(strFileName As String, strExtension As String) As String
        Dim oFN As New clFileName

        oFN.SplitUp(strFileName)

        oFN.Extension = strExtension

        Return oFN.BuildUp()

    End Function

End Class
