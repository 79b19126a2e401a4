' Collects warnings and errors raised during startup, grouped by category, and records the
' software version that ran before. Messages are added only through the Friend methods, so only
' code in the same assembly can record them. Each category keeps its messages in the order they
' were first added, and a message is stored at most once per category. Readers get copies of the
' collections, ErrorString formats every error as text, and PublicStartupInfo reports success only
' while no error has been added.
Imports System.Text

Public Class clStartUpInformation
    Private mstrSoftwareVersionBefore As String
    ''' <summary>
    ''' Category name maps to its messages. The same text may appear under several categories but
    ''' only once within one category.
    ''' </summary>
    Private mDictStartupWarnings As New Dictionary(Of String, List(Of String))
    Private mDictStartupErrors As New Dictionary(Of String, List(Of String))

    Public Property SoftwareVersionBefore As String
        Get
            Return mstrSoftwareVersionBefore
        End Get
        Friend Set(value As String)
            mstrSoftwareVersionBefore = value
        End Set
    End Property


    Public ReadOnly Property StartUpWarnings As Dictionary(Of String, List(Of String))
        Get
            ' Each list is copied as well as the dictionary, so a caller that edits the returned
            ' lists cannot change the recorded warnings. StartUpErrors works the same way.
            Dim dictCopy As New Dictionary(Of String, List(Of String))
            For Each kvp As KeyValuePair(Of String, List(Of String)) In mDictStartupWarnings
                dictCopy.Add(kvp.Key, New List(Of String)(kvp.Value.ToArray))
            Next
            Return dictCopy
        End Get
    End Property

    Public ReadOnly Property StartUpErrors As Dictionary(Of String, List(Of String))
        Get
            Dim dictCopy As New Dictionary(Of String, List(Of String))
            For Each kvp As KeyValuePair(Of String, List(Of String)) In mDictStartupErrors
                dictCopy.Add(kvp.Key, New List(Of String)(kvp.Value.ToArray))
            Next
            Return dictCopy
        End Get
    End Property

    Friend Sub AddStartUpWarning(strCategory As String, strWarning As String)
        ' A category is created on its first message. List.Contains compares strings
        ' case-sensitively, so "Disk full" and "disk full" are both kept.
        If Not mDictStartupWarnings.ContainsKey(strCategory) Then mDictStartupWarnings.Add(strCategory, New List(Of String))
        If Not mDictStartupWarnings(strCategory).Contains(strWarning) Then
            mDictStartupWarnings(strCategory).Add(strWarning)
        End If
    End Sub

    Friend Sub AddStartUpError(strCategory As String, strError As String)
        ' Same rule as for warnings. Adding an error to any category is enough to make
        ' PublicStartupInfo report failure.
        If Not mDictStartupErrors.ContainsKey(strCategory) Then mDictStartupErrors.Add(strCategory, New List(Of String))
        If Not mDictStartupErrors(strCategory).Contains(strError) Then
            mDictStartupErrors(strCategory).Add(strError)
        End If
    End Sub

    ''' <summary>
    ''' Only errors are formatted here, not warnings. An empty error dictionary gives an empty
    ''' string. For category "DB" with two errors, the output is "DB :", then a "Detailed Error1
    ''' ----" header, the message, a dashed line and a blank line, then the same block for "Detailed
    ''' Error2", and finally one blank line.
    ''' </summary>
    Public Function ErrorString() As String
        Dim strError As New StringBuilder
        For Each kvp As KeyValuePair(Of String, List(Of String)) In mDictStartupErrors
            strError.AppendLine($"{kvp.Key} :")
            ' Numbering restarts at 1 for each category.
            Dim nErrorCount As Integer = 1
            For Each err As String In kvp.Value
                strError.AppendFormat("Detailed Error{0} ------------------------", nErrorCount)
                strError.AppendLine()
                strError.AppendLine(err)
                strError.AppendLine("------------------------")
                strError.AppendLine()
                nErrorCount += 1
            Next
            strError.AppendLine
        Next
        Return strError.ToString
    End Function

    Public Function PublicStartupInfo() As String
        ' Warnings alone still give "Startup: OK".
        If mDictStartupErrors.Count = 0 Then
            Return "Startup: OK"
        Else
            Return "Startup: Failed"
        End If
    End Function

End Class
