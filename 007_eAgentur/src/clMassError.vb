' Collects errors during a mass operation, either as general messages or attached to individual
' objects of type T, and shows them in one error dialog. Invalid stores per-object errors in a
' dictionary keyed by the object, while Info and Fatal go to a flat list. ShowDialog groups the
' object errors by their severity and description text, so repeated errors appear once with a
' count.
Imports Microsoft.Extensions.Logging

Public Class clMassError(Of T)
    Private Messages As List(Of clError)
    Private ObjectMessages As Generic.Dictionary(Of T, clError())
    Public Sub New()
        Messages = New List(Of clError)
        ObjectMessages = New Generic.Dictionary(Of T, clError())()
    End Sub
    Friend Sub Invalid(oObject As T, strMessage As String, Optional oTarget As clRowIdentifier = Nothing)
        Invalid(oObject, strMessage, Nothing, oTarget)
    End Sub
    Friend Sub Invalid(oObject As T, strMessage As String, strAdditionalInfo As String, Optional oTarget As clRowIdentifier = Nothing)
        ' Objects that are equal as dictionary keys share one error array. Each further error
        ' rebuilds that array with the new entry added at the end.
        If Not ObjectMessages.ContainsKey(oObject) Then
            ObjectMessages(oObject) = {New clError() With {.Description = strMessage, .Severity = LogLevel.Error, .AdditionalInfo = strAdditionalInfo, .TargetIdentifier = oTarget}}
        Else
            ObjectMessages(oObject) = Append(ObjectMessages(oObject), {New clError() With {.Description = strMessage, .Severity = LogLevel.Error, .AdditionalInfo = strAdditionalInfo, .TargetIdentifier = oTarget}}).ToArray
        End If
    End Sub
    Friend Sub Info(strMessage As String)
        Messages.Add(New clError() With {.Description = strMessage, .Severity = LogLevel.Information})
    End Sub
    Friend Sub Fatal(strMessage As String)
        Messages.Add(New clError() With {.Description = strMessage, .Severity = LogLevel.Critical})
    End Sub
    Public Sub ShowDialog(Parent As clFormWrapper, strBaseMessage As String)
        Dim strSummary = ""
        Dim sbText As New Text.StringBuilder
        If Messages.Count > 0 Then
            strSummary = $"Es sind {Messages.Count} Fehler bei der Verarbeitung aufgetreten. "
            For Each oMessage In Messages
                sbText.AppendLine(oMessage.SeverityAndDescription)
            Next
        End If

        Dim sbDetails As New Text.StringBuilder
        ' sbText is copied into the details at this point, so the details hold only the general
        ' messages and not the "Nx" summary lines added to sbText below.
        sbDetails.Append(sbText)

        If ObjectMessages.Count > 0 Then
            ' The grouping key is the severity and description text. Two objects failing with the
            ' same message therefore end up in one group with two entries.
            Dim d As New Generic.Dictionary(Of String, Generic.List(Of Tuple(Of T, clError)))()
            For Each oPair In ObjectMessages
                Dim aMsgs = oPair.Value
                For Each msg In aMsgs
                    If Not d.ContainsKey(msg.SeverityAndDescription) Then
                        d(msg.SeverityAndDescription) = New Generic.List(Of Tuple(Of T, clError))
                    End If
                    d(msg.SeverityAndDescription).Add(New Tuple(Of T, clError)(oPair.Key, msg))
                Next

            Next

            ' The figure counts objects, not errors. One object with two different messages
            ' reports 1 here but produces two groups of 1x each.
            strSummary &= $"Es sind {ObjectMessages.Count} Fehler bei der Einzelverarbeitung aufgetreten."
            For Each oGrp In d
                sbText.AppendLine($"{oGrp.Value.Count}x {oGrp.Key}")
                sbDetails.AppendLine()
                sbDetails.AppendLine(oGrp.Key)
                For Each oPair In oGrp.Value
                    sbDetails.AppendLine(oPair.Item1.ToString + vbTab + oPair.Item2.AdditionalInfo)
                Next
            Next
        End If

        ShowError(Parent, strSummary, sbText.ToString, strBaseMessage, sbDetails.ToString)

    End Sub
    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Info messages also count as errors here, because they are kept in the same list.
            Return Messages.Count > 0 OrElse ObjectMessages.Count > 0
        End Get
    End Property
    Friend ReadOnly Property ErrorMessages As List(Of clError)
        Get
            ' The live list is returned, not a copy, so changes by the caller show up in later
            ' dialogs.
            Return Messages
        End Get
    End Property
    Friend ReadOnly Property ErrorObjects As List(Of T)
        Get
            Return ObjectMessages.Keys.ToList
        End Get
    End Property
    Friend ReadOnly Property Errors As Generic.Dictionary(Of T, clError())
        Get
            Return ObjectMessages
        End Get
    End Property
End Class
