''' <summary>
''' Holds a string that is only set through SetValue, which passes input through Clean and then
''' normalizes it by mode: remove spaces, keep digits through EliminateChars with or without leading
''' zeros, remove spaces plus leading zeros, or trim. The second set of enum names shares the same
''' numbers, so Append behaves exactly like enBIC and AlwaysChange like enOnlyClean. Calced ends up
''' True only when the caller passes bIsCalced and the normalized value is not empty. Both CompareTo
''' methods compare the texts with String.CompareTo, treating a Nothing argument as an empty string.
''' </summary>
Public Class clTristateString
    Implements IComparable, IComparable(Of clTristateString)

    Private mValue As String = Nothing
    Public Calced As Boolean = False

    Public ReadOnly Property Value As String 
        Get
            Return mValue
        End Get
        
    End Property

    Public Function IsEmpty() As Boolean
        Return String.IsNullOrEmpty(mValue)
    End Function

    Public Enum enTristateSetValueMode
        enOnlyClean
        enOnlyNumbersRemoveLeadingZeroes
        enOnlyNumbersKeepLeadingZeroes
        enBIC
        enTrim
        ' The same modes under the names the bank tools use.
        AlwaysChange = enOnlyClean
        ChangeRegardingBaseValue = enOnlyNumbersRemoveLeadingZeroes
        ChangeIfNotSet = enOnlyNumbersKeepLeadingZeroes
        Append = enBIC
        ChangeIfEmptyOrSubset = enTrim
    End Enum

    Public Sub SetValue(ByVal strValue As String, lMode As enTristateSetValueMode, Optional bIsCalced As Boolean = False)

        strValue = Clean(strValue)

        Select Case lMode
            Case enTristateSetValueMode.enBIC
                mValue = strValue.Replace(" ", "")
            Case enTristateSetValueMode.enOnlyNumbersRemoveLeadingZeroes
                mValue = EliminateChars(strValue, "0123456789").TrimStart("0"c)
            Case enTristateSetValueMode.enOnlyNumbersKeepLeadingZeroes
                mValue = EliminateChars(strValue, "0123456789")
            Case enTristateSetValueMode.enOnlyClean
                mValue = strValue.Replace(" ", "").TrimStart("0"c)
            Case enTristateSetValueMode.enTrim
                mValue = strValue.Trim()
        End Select

        Calced = bIsCalced AndAlso Not IsEmpty()

    End Sub

    Public Overrides Function ToString() As String
        Return Value
    End Function

    Public Overridable Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If obj Is Nothing Then
            Return ToString.CompareTo(String.Empty)
        End If
        Return ToString.CompareTo(obj.ToString())

    End Function

    Public Overridable Function CompareTo1(other As clTristateString) As Integer Implements IComparable(Of clTristateString).CompareTo
        If other Is Nothing Then
            Return ToString.CompareTo(String.Empty)
        End If
        Return ToString.CompareTo(other.ToString())
    End Function

End Class
