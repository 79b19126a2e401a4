''' <summary>
''' Pairs a date field with a time text box so callers can read and write one nullable timestamp.
''' The Timestamp setter fills both controls and records the value in mdOldValue. The getter parses
''' the controls back into a date. Validate reads the getter and compares the result with the
''' recorded value, so an unchanged timestamp in the past is still accepted. Both GetFormattedTime
''' overloads produce the "HH:mm" text that the time box holds.
''' </summary>
Public Class TimestampController

    Private mctrDate As ucCustomFormDateField
    Private mctrTime As IWindowlessTextBoxAdapter
    Private mdOldValue As Date?
    Private mbUseTime As Boolean = True

    Public Sub New(ByVal ctrDate As ucCustomFormDateField, ByVal ctrTime As TextBox)
        Me.New(ctrDate, New IWindowlessTextBoxAdapter.ForTextBox(ctrTime))
    End Sub

    Public Sub New(ctrDate As ucCustomFormDateField, ctrTime As IWindowlessTextBoxAdapter)
        mctrDate = ctrDate
        mctrTime = ctrTime
    End Sub

    Public Property Timestamp As Date?
        Get
            Try
                ' Entries such as "930" become "09:30"; when normalizing yields nothing, the raw
                ' text is tried as typed so Date.Parse can accept other forms.
                Dim strTime As String = GetFormattedTime(mctrTime.Text)
                If strTime = "" Then
                    strTime = mctrTime.Text
                End If

                ' Parses with the current culture; any failure ends in Date.MinValue, so the
                ' getter never returns Nothing.
                Return Date.Parse(Trim(mctrDate.Value.ToString() + " " + strTime))
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Get
        Set(ByVal value As Date?)
            mdOldValue = value
            If value Is Nothing Then
                mctrDate.Value = ""
                mctrTime.Text = ""
            Else
                mctrDate.DateValue = value.Value.Date
                ' Without time use the box is cleared and later hidden, so parsing sees the date
                ' alone.
                mctrTime.Text = If(mbUseTime, GetFormattedTime(value.Value), "")
            End If
            mctrTime.Visible = mbUseTime
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return mctrDate.Enabled AndAlso mctrTime.Enabled
        End Get
        Set(value As Boolean)
            mctrDate.Enabled = value
            mctrTime.Enabled = value
        End Set
    End Property

    Public Sub SetToNow()
        mctrDate.DateValue = Now.Date
        mctrTime.Text = GetFormattedTime(Now)
    End Sub

    ''' <summary>
    ''' Colons and spaces are dropped, and a five- or six-digit value loses its last two digits as
    ''' seconds, so "14:30:15" becomes 1430 and gives "14:30". Values up to 2400 are allowed with
    ''' minutes under 60, so "1275" returns an empty string.
    ''' </summary>
    Public Shared Function GetFormattedTime(ByVal strTime As String) As String
        strTime = Replace(Trim(strTime), ":", "", StringComparison.InvariantCulture)
        Dim nTime As Integer = MakeInt(strTime)
        If nTime >= 10000 Then
            nTime = nTime \ 100
        End If

        If IsNumeric(strTime) AndAlso nTime >= 0 AndAlso nTime <= 2400 AndAlso nTime Mod 100 < 60 Then
            Return clStrUtil.FixedLen(nTime \ 100, "0", 2, clStrUtil.enAlignment.enAlignRight, True) & ":" & clStrUtil.FixedLen(nTime Mod 100, "0", 2, clStrUtil.enAlignment.enAlignRight, True)
        Else
            Return String.Empty
        End If
    End Function


    Public Shared Function GetFormattedTime(ByVal dTime As Date) As String
        Return clStrUtil.FixedLen(dTime.Hour, "0", 2, clStrUtil.enAlignment.enAlignRight, True) & ":" & clStrUtil.FixedLen(dTime.Minute, "0", 2, clStrUtil.enAlignment.enAlignRight, True)
    End Function

    Public Function Validate(Optional ByVal bShowMessageOnInvalid As Boolean = True) As Boolean
        Dim dTimestamp As Date? = Timestamp
        If Not dTimestamp Is Nothing AndAlso dTimestamp.Value <> Date.MinValue Then
            If mbUseTime Then
                ' A timestamp more than ten minutes in the past fails only if it differs from the
                ' value last set; a stored 08:00 left untouched at noon still passes.
                If dTimestamp.Value.AddMinutes(10) < Now AndAlso (mdOldValue Is Nothing OrElse dTimestamp.Value <> mdOldValue.Value) Then
                    GoTo Invalid
                Else
                    Return True
                End If
            Else
                ' Without time whole dates are compared: a past date fails unless it equals the
                ' date last set.
                If dTimestamp.Value.Date < Now.Date AndAlso dTimestamp.Value.Date <> mdOldValue.Value.Date Then
                    GoTo Invalid
                Else
                    Return True
                End If
            End If
Invalid:
            If bShowMessageOnInvalid Then
                MsgBox(_T("Achtung: Der eingegebene Zeitpunkt liegt in der Vergangenheit !", Nothing), vbOKOnly, _T(SoftwareName, Nothing))
            End If
        Else
            ' A failed parse lands here; an empty date field gets the missing-date message, and
            ' anything else gets the invalid-timestamp message.
            If bShowMessageOnInvalid Then
                If mctrDate.Value = "" Then
                    MsgBox(_T("Achtung: Es wurde kein Datum eingegeben !", Nothing), vbOKOnly, _T(SoftwareName, Nothing))
                Else
                    MsgBox(_T("Achtung: Der eingegebene Zeitpunkt ist ungültig !", Nothing), vbOKOnly, _T(SoftwareName, Nothing))
                End If
            End If
        End If

        Return False
    End Function

End Class
