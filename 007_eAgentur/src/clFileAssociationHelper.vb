' Looks up the Windows shell association for a file extension, such as its executable or friendly
' application name, through Shlwapi's AssocQueryString.
Imports System.Runtime.InteropServices
Imports System.Text
Public Class clFileAssociationHelper

    Public Class Win32
        <DllImport("Shlwapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function AssocQueryString(ByVal flags As AssocF, ByVal str As AssocStr, pszAssoc As String, pszExtra As String, pszOut As StringBuilder, ByRef pcchOut As UInt32) As UInt32
        End Function
    End Class


    ''' <summary>
    ''' Prefixes a missing dot, so "pdf" is queried as ".pdf", and returns whatever the call wrote
    ''' into the 2048-character buffer.
    ''' </summary>
    Public Shared Function GetAssociationInfoForFileSuffix(what As AssocStr, fileExtension As String) As String

        Dim pcchOut As UInt32 = 2048

        Dim Out As New StringBuilder(2048)

        If Not fileExtension.StartsWith("."c) Then fileExtension = "." & fileExtension
        ' Verify checks the association exists; IgnoreUnknown stops unknown extensions resolving
        ' to a generic handler.
        Win32.AssocQueryString(AssocF.Verify Or AssocF.IgnoreUnknown, what, fileExtension, Nothing, Out, pcchOut)

        Return Out.ToString()

    End Function

    <Flags()>
    Enum AssocF As Integer
        Init_NoRemapCLSID = &H1
        Init_ByExeName = &H2

        Open_ByExeName = &H2

        Init_DefaultToStar = &H4
        Init_DefaultToFolder = &H8

        NoUserSettings = &H10
        NoTruncate = &H20

        Verify = &H40

        RemapRunDll = &H80

        NoFixUps = &H100

        IgnoreBaseClass = &H200

        IgnoreUnknown = &H400
    End Enum

    ''' <summary>
    ''' Values start at 1 and count upward, matching the Win32 ASSOCSTR order.
    ''' </summary>
    Enum AssocStr As Integer
        Command = 1
        Executable
        FriendlyDocName
        FriendlyAppName
        NoOpen
        ShellNewValue
        DDECommand
        DDEIfExec
        DDEApplication
        DDETopic
    End Enum


End Class
