' Builds and drives a ballot panel inside a custom form's group box, with one row per TOP and, for
' visible TOPs, one letter-coded input for each enVotingTypes value: a text box plus five radio
' buttons. LoadFrame must run first to create the controls and fill Tops, and ChangeTeilnehmer
' then loads the attendee's vote rows into Votes and mirrors them into the controls. Input from
' radios, header buttons or typing lands in the text boxes, whose TextChanged handler ValidateVote
' writes the value into the vote row and moves focus to the next TOP, saving the form after the
' last one. Save enforces per-group limits, forwards votes along representation chains when needed
' and writes all open TOPs in one bulk. The IsLoading counter mutes these handlers and form layout
' while code changes the controls itself.
Imports System.ComponentModel
Imports eAgentur.Meldewesen
Imports eAgentur.Kongressverwaltung

Public Class clConventionBallot
    Private DataBlock As clDataBlock
    Private Convention As clConvention
    Private CustomForm As ucCustomForm
    Private Frame As ucGroupBox
    ''' <summary>
    ''' Clone of the attendee passed to ChangeTeilnehmer; its "7D000" value decides whether to
    ''' reload, is stamped into representative fields and starts the representation query.
    ''' </summary>
    Private CurrentAttendent As clRowData
    ''' <summary>
    ''' Nesting counter behind IsLoading: each True adds one and each False removes one, so nested
    ''' load steps such as LoadFrame and ActivateType only count as finished once every True has
    ''' been matched.
    ''' </summary>
    Private mnLoading As Integer = 0
    Private Property IsLoading As Boolean
        Get
            Return mnLoading > 0
        End Get
        Set(value As Boolean)
            Dim bOldValue As Boolean = IsLoading
            If value Then
                mnLoading += 1
            Else
                mnLoading -= 1
            End If
            ' Layout is suspended only on the step from 0 to 1 and resumed only on the step from 1
            ' to 0, so True, True, False, False suspends once and resumes once; before LoadFrame
            ' sets CustomForm and Frame only the counter moves.
            If Not CustomForm Is Nothing AndAlso Not Frame Is Nothing AndAlso bOldValue <> IsLoading Then
                'Turn Autoupdate off
                If value Then
                    Me.CustomForm.SuspendLayout()
                    Me.Frame.SuspendLayout()
                Else
                    'turn autoupdate on
                    Me.Frame.ResumeLayout()
                    Me.CustomForm.ResumeLayout()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' TOP rows shown in the panel, keyed by TOP key and filled in the order LoadTops met them;
    ''' SetNextFocus and the save loops walk them in this enumeration order.
    ''' </summary>
    Private Tops As New Dictionary(Of String, clRowData)
    ''' <summary>
    ''' Vote rows of the current attendee keyed by TOP key, replaced on each ChangeTeilnehmer;
    ''' LoadVoting, SetValueToRow and Save index it directly, so every visible TOP needs an entry.
    ''' </summary>
    Private Votes As New Dictionary(Of String, clRowData)
    ''' <summary>
    ''' GetDescription of each value serves as the key that prefixes all control names of that side,
    ''' e.g. key &amp; "_Vote_" &amp; TOP key for the text box and "chk" &amp; key for the check
    ''' box.
    ''' </summary>
    Public Enum enVotingTypes
        <Description("Weisung")> WEISUNG = 0
        <Description("Ergebnis")> VOTE
    End Enum

    ''' <summary>
    ''' Starts on WEISUNG, matching LoadHeader, which checks that side's box and enables only its
    ''' buttons.
    ''' </summary>
    Private mVotingType As enVotingTypes = enVotingTypes.WEISUNG
    ''' <summary>
    ''' When False, InvokeSave does nothing, so neither the X entry nor leaving the last TOP saves
    ''' the form.
    ''' </summary>
    Public Property AutoSave As Boolean = True
    Public Sub New(oDataBlock As clDataBlock, oConvention As clConvention)
        DataBlock = oDataBlock
        Convention = oConvention
    End Sub

    ''' <summary>
    ''' strTOPID limits the panel to one TOP; nSizeModifier shifts every x position and width, e.g.
    ''' -100 gives a frame 637 wide.
    ''' </summary>
    Public Sub LoadFrame(oCustomForm As ucCustomForm, oFrame As ucGroupBox, Optional strTOPID As String = Nothing, Optional bPoll As Boolean = False, Optional nSizeModifier As Integer = 0)
        If nSizeModifier < -275 Then Throw New mimevel.common.Exceptions.MimevelException("Size Modifier not supported")

        IsLoading = True
        CustomForm = oCustomForm
        Frame = oFrame
        Frame.Text = "Abstimmergebnis"
        ' Height 71 covers the header only; LoadTops adds 22 for every TOP row.
        Frame.Size = New Size(737 + nSizeModifier, 71)

        ' LoadHeader must come first because LoadTops lengthens the "shpSplitter" line created
        ' there.
        LoadHeader(nSizeModifier)
        LoadTops(strTOPID, bPoll, nSizeModifier)

        IsLoading = False
    End Sub

    Public Property VotingType As enVotingTypes
        Get
            Return mVotingType
        End Get
        Set(value As enVotingTypes)
            ' Assigning the current value again does not rebuild the enabled states.
            If mVotingType <> value Then
                mVotingType = value
                ActivateType()
            End If
        End Set
    End Property

    'Liefert ob alle Stimmen noch dem Original (Stimmen-O) entsprechen
    Public ReadOnly Property IsClean As Boolean
        Get
            ' An empty "7H801" counts as unchanged; only a non-empty value other than "O" makes
            ' the result False, and an empty Votes gives True.
            For Each rdVote In Votes.Values
                Dim strOrig As String = rdVote.FieldData("7H801").ValueString
                If IsNotEmpty(strOrig) AndAlso strOrig <> "O" Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Private Sub ActivateType()
        IsLoading = True
        ' Both types are visited so the active side is enabled and the other disabled in one pass;
        ' setting Checked raises CheckedChanged, which CheckWeisungChanged and
        ' CheckErgebnisChanged ignore because IsLoading is set.
        For Each bVotingType In {enVotingTypes.WEISUNG, enVotingTypes.VOTE}
            Dim bActive As Boolean = Me.VotingType = bVotingType
            Dim strKey As String = GetDescription(bVotingType)
            CType(Frame.Controls("chk" & strKey), ucCustomFormCheckBox).Checked = bActive

            ' Header buttons are named "btn" & key & letter, with the letters from
            ' VoteNumberToText 0 to 4.
            For i = 0 To 4
                Dim strButton As String = VoteNumberToText(i)
                Frame.Controls("btn" & strKey & strButton).Enabled = bActive
            Next

            For Each rdTOP In Tops.Values
                ' Only TOPs with "7G803" set have a vote text box and radio group; the others
                ' exist as description rows only.
                If rdTOP.FieldData("7G803").ValueBoolean Then
                    Dim strName As String = strKey & "_Group_" & rdTOP.Key
                    Dim oGroup As ucCustomFormShape = Frame.Controls(strName)
                    Dim strTextName As String = strKey & "_Vote_" & rdTOP.Key
                    CType(Frame.Controls(strTextName), ucCustomFormTextBox).ReadOnly = Not bActive
                    For i = 0 To 4
                        Dim strButton As String = VoteNumberToText(i)
                        Dim strRadio As String = strKey & "_" & strButton & "_" & rdTOP.Key
                        oGroup.Controls(strRadio).Enabled = bActive
                    Next
                End If
            Next

            ' Runs once, for the active type; with no TOP having "7G803" set, SetNextFocus finds
            ' nothing and reaches InvokeSave.
            If bActive Then SetFirstFocus()
        Next
        IsLoading = False
    End Sub

    Public Sub ChangeTeilnehmer(oTeilnehmer As clRowData, Optional bForceReload As Boolean = True)
        ' Reloads when there is no attendee yet, when the "7D000" value differs, or always when
        ' bForceReload is True, which is the default.
        If CurrentAttendent Is Nothing OrElse CurrentAttendent.FieldData("7D000").ValueString <> oTeilnehmer.FieldData("7D000").ValueString OrElse bForceReload Then
            IsLoading = True
            CurrentAttendent = oTeilnehmer.Clone
            'IMPORTANT: The order of this action are quite special. Do not simply move around any function.
            Votes = Convention.GetVotes(CurrentAttendent.Key)
            ' Without TOPs or vote rows the panel is disabled instead of filled.
            If Tops Is Nothing OrElse Tops.Count = 0 OrElse Votes Is Nothing OrElse Votes.Count = 0 Then
                MsgBox(_T("Es wurden keine TOPs angelegt oder es ist ein Fehler bei der initialisierung aufgetreten."))
                Frame.Enabled = False
            Else
                ' LoadVoting runs while the count is still raised, so the text it writes neither
                ' reaches ValidateVote nor marks the form dirty.
                LoadVoting()
                IsLoading = False
                SetFirstFocus()
                ' Hides any message left from the previous attendee's save.
                CType(Frame.Controls("ctrValidator"), ucCustomFormValidationResult).Hide()
            End If
        End If
    End Sub

    Private Sub LoadVoting()
        IsLoading = True
        For Each rdTOP In Tops.Values
            If rdTOP.FieldData("7G803").ValueBoolean Then
                ' Throws KeyNotFoundException when Votes has no row for a visible TOP.
                Dim rdVote As clRowData = Votes(rdTOP.Key)
                Dim strTypeKey As String = GetDescription(enVotingTypes.WEISUNG)
                ' Text is set first; the stored letter then picks the radio named key & "_" &
                ' letter & "_" & TOP key, so a radio exists only for J, N, E, U or O.
                CType(Frame.Controls(strTypeKey & "_Vote_" & rdTOP.Key), ucCustomFormTextBox).Text = rdVote.FieldData("7H800").ValueString 'Weisung
                Dim oWeisungGroup As ucCustomFormShape = Frame.Controls(strTypeKey & "_Group_" & rdTOP.Key)
                If IsNotEmpty(rdVote.FieldData("7H800").ValueString) Then
                    CType(oWeisungGroup.Controls(strTypeKey & "_" & rdVote.FieldData("7H800").ValueString & "_" & rdTOP.Key), ucCustomFormRadioButton).Checked = True
                Else
                    ' An empty value unchecks all five radios of the group.
                    For i = 0 To 4
                        CType(oWeisungGroup.Controls(strTypeKey & "_" & VoteNumberToText(i) & "_" & rdTOP.Key), ucCustomFormRadioButton).Checked = False
                    Next
                End If

                ' Same steps for the other side, reading "7H801" instead of "7H800".
                strTypeKey = GetDescription(enVotingTypes.VOTE)
                CType(Frame.Controls(strTypeKey & "_Vote_" & rdTOP.Key), ucCustomFormTextBox).Text = rdVote.FieldData("7H801").ValueString 'Ergebnis
                Dim oVoteGroup As ucCustomFormShape = Frame.Controls(strTypeKey & "_Group_" & rdTOP.Key)
                If IsNotEmpty(rdVote.FieldData("7H801").ValueString) Then
                    CType(oVoteGroup.Controls(strTypeKey & "_" & rdVote.FieldData("7H801").ValueString & "_" & rdTOP.Key), ucCustomFormRadioButton).Checked = True
                Else
                    For i = 0 To 4
                        CType(oVoteGroup.Controls(strTypeKey & "_" & VoteNumberToText(i) & "_" & rdTOP.Key), ucCustomFormRadioButton).Checked = False
                    Next
                End If
            End If
        Next
        IsLoading = False
    End Sub

    ''' <summary>
    ''' A name without TOP makes SetNextFocus focus the first TOP with "7G803" set, on the side of
    ''' the current VotingType.
    ''' </summary>
    Public Sub SetFirstFocus()
        Dim oNextName As New clStructuredName
        oNextName.Prefix = GetDescription(VotingType)
        oNextName.Subfix = "Vote"
        SetNextFocus(oNextName)
    End Sub

    ''' <summary>
    ''' Sets the current side's text box of a known TOP; unknown TOP keys are ignored and an
    ''' unchanged value does not mark the form dirty.
    ''' </summary>
    Public Sub SetVote(strTOPID As String, strStimme As String)
        If Tops.ContainsKey(strTOPID) Then
            Dim oVoteTextBox As ucCustomFormTextBox = Frame.Controls(GetDescription(VotingType) & "_Vote_" & strTOPID)
            If oVoteTextBox.Text <> strStimme Then
                oVoteTextBox.Text = strStimme
                SetDirty()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Limits are checked first so that reset groups already show "U", then votes are forwarded to
    ''' represented participants, then the vote rows of all open TOPs are collected, and one bulk
    ''' save writes everything.
    ''' </summary>
    Public Sub Save()
        'Check if Acceptionrate is correct
        Dim bAcceptionRate As Boolean = Not CheckAcceptionRate()

        'Check if there are closed changed records
        Dim bChanged As Boolean = False

        'Save Votes
        Dim oNewValues As New clRowObjectsBulk

        'Prüfung auf Vertretung im TOP: @7D813
        If CurrentAttendent.FieldData("7D813").ValueBoolean Then 'muss vertreten werden
            If String.IsNullOrEmpty(CurrentAttendent.FieldData(GetVertreterField).ValueString) Then 'und hat noch keinen Vertreter
                'Teilnehmer soll vertreten, ist aber noch keinem Vertreter zugewiesen. Also suchen wir einen personellen Vertreter
                For Each rdTOP In Tops.Values
                    If rdTOP.FieldData("7G803").ValueBoolean Then 'Ist einsehbar
                        If Not rdTOP.FieldData("7G811").ValueBoolean Then 'Hat auch keine Stimmengewichtung
                            ' For TOPs without "7G811", an attendee whose key equals the
                            ' convention's "7C67D" value is skipped.
                            If Convention.Row.FieldData("7C67D").ValueString = CurrentAttendent.FieldData("7D000").ValueString Then
                                Continue For 'Ich bin der Inhaber
                            End If
                        End If
                        If rdTOP.FieldData("7G810").ValueBoolean Then
                            '@7G810 gesetzt TOP is ge-clossen, da darf nicht mehr gevotet/gewichtet werden.
                            'Hier kann nichts geändert werden.
                            ' (Stimmergebnisse dürfen nicht mehr geändert werden)
                            bChanged = True
                            Continue For
                        Else 'noch nicht geclosed, vote der ZuSTellungsbevollmächtigten erfassen
                            ' The value comes from the current side's text box, not from the vote
                            ' row, and "O" is never forwarded.
                            Dim strVote As String = CType(Frame.Controls(GetDescription(VotingType) & "_Vote_" & rdTOP.Key), ucCustomFormTextBox).Text
                            If strVote <> "O" Then
                                ' Each ballot of this TOP for the attendee and everyone reached
                                ' through the chain gets the vote only while its "7H800" is "O";
                                ' rows are only added to the bulk here, not written.
                                For Each sAttorneyBallot In GetBallotsForAttorney(rdTOP.Key)
                                    Dim rdAttorney As clRowData = DataBlock.QueryRow(sAttorneyBallot, False)
                                    If rdAttorney.FieldData("7H800").ValueString = "O" Then
                                        rdAttorney.SetFieldData(GetStimmenField(), strVote, False)
                                        rdAttorney.SetFieldData(GetVertreterField(), CurrentAttendent.FieldData("7D000").ValueString, False)
                                        rdAttorney.SetFieldData("7H802", False, False) 'Gewichten weg (Wird weiter oben mit O belegt, ist nur im Berater sinnvoll zu kontrollieren)
                                        rdAttorney.SaveBulk(oNewValues)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Every visible open TOP adds its vote row; each visible closed TOP sets bChanged.
        For Each rdTOP In Tops.Values
            If rdTOP.FieldData("7G803").ValueBoolean Then
                If rdTOP.FieldData("7G810").ValueBoolean Then
                    '@7G810 gesetzt TOP is ge-clossen, da darf nicht mehr gevotet/gewichtet werden.
                    'Hier kann nichts geändert werden.
                    bChanged = True
                Else
                    Votes(rdTOP.Key).SaveBulk(oNewValues)
                End If
            End If
        Next
        ' One bulk save writes both the forwarded ballots and the attendee's own vote rows.
        oNewValues.Save(DataBlock)

        'Saving is Done. Check for Messages
        If bAcceptionRate OrElse bChanged Then
            Dim strMessage As String = String.Empty
            If bAcceptionRate Then
                strMessage = strMessage & "Bei ein oder mehreren Optionsgruppen wurden mehr Ja-Stimmen als erlaubt gewählt." & vbNewLine &
                    "Die betroffenen Gruppen wurden auf Ungültig gesetzt." & vbNewLine & vbNewLine
            End If

            If bChanged Then
                strMessage = strMessage & "Es wurde ein bereits geschlossener TOP verändert. Die Änderung des betroffenen TOPs wurde nicht gespeichert."
            End If

            ' Three beeps 350 ms apart mark a warning, a single beep a plain save; DoEvents lets
            ' the form repaint before the validator shows the text.
            For i = 1 To 3
                Beep()
                Threading.Thread.Sleep(350)
            Next
            Application.DoEvents()
            Dim oValidate As ucCustomFormValidationResult = Me.Frame.Controls("ctrValidator")
            oValidate.ValidationResult = New clControlValidatorResult(strMessage)
            oValidate.Duration = 4000
            oValidate.Show()
        Else
            Beep()
        End If
    End Sub

    ''' <summary>
    ''' Walks Tops in order and focuses the oName.Prefix side text box of the first TOP with "7G803"
    ''' set that follows oName.TOP; with A (set), B (not set), C (set), leaving A focuses C, and
    ''' leaving C focuses nothing and falls through to InvokeSave.
    ''' </summary>
    Private Sub SetNextFocus(oName As clStructuredName)
        Dim strLastTOP As String = oName.TOP
        Dim bSetFocus As Boolean = False
        If String.IsNullOrEmpty(strLastTOP) Then bSetFocus = True
        For Each rdTOP In Tops.Values
            If bSetFocus Then
                'Prüfen ob voting auf true und wenn ja dieses Feld fokussieren
                If rdTOP.FieldData("7G803").ValueBoolean Then
                    CType(Frame.Controls(oName.Prefix & "_" & oName.Subfix & "_" & rdTOP.Key), ucCustomFormTextBox).SetFocus()
                    Exit Sub 'SetFocus nur für den ersten Control
                End If
            End If
            If rdTOP.Key = strLastTOP Then
                'Den nächsten Eintrag Focusieren (Beim nächsten durchlauf)
                bSetFocus = True
            End If
        Next

        'kein weiterer Control wurde fokussiert. Also Save wiederholen
        InvokeSave()
    End Sub

    ''' <summary>
    ''' The prefix chooses "7H800" or "7H801"; the representative field that gets emptied follows
    ''' the current VotingType, not strPrefix.
    ''' </summary>
    Private Sub SetValueToRow(strPrefix As String, strVote As String, strTOP As String)
        Votes(strTOP).SetFieldData(GetStimmenField(strPrefix), strVote, False)
        Votes(strTOP).SetFieldData("7H802", False, False) 'Gewichtung ergattert nur als maske ane Bedeutung. Daher nicht an Bediener weitergeben.
        Votes(strTOP).SetFieldData(GetVertreterField, Nothing, False) 'In Berater wird die Stimme für GV als O angelegt => Für Vertretung irelevant
    End Sub

    ''' <summary>
    ''' Returns True when no group is over its limit. A TOP with "7G806" above 0 heads a group whose
    ''' members are the TOPs whose "7G67G" equals its key; if more members of one side show "J" than
    ''' the limit, all of them are set to "U". With limit 2, J, J, J gives 3 &gt; 2 and all become
    ''' U, while J, J, N stays.
    ''' </summary>
    Private Function CheckAcceptionRate() As Boolean
        Dim bDone As Boolean = True
        For Each bVotingType In {enVotingTypes.WEISUNG, enVotingTypes.VOTE}
            Dim strKey As String = GetDescription(bVotingType)
            For Each rdTOP In Tops.Values
                If rdTOP.FieldData("7G806").ValueInteger > 0 Then
                    Dim nYes As Integer = 0
                    For Each rdSubTOP In Tops.Values
                        If rdSubTOP.FieldData("7G67G").ValueString = rdTOP.Key Then
                            Dim oVote As ucCustomFormTextBox = Frame.Controls(strKey & "_Vote_" & rdSubTOP.Key)
                            ' Members without a vote text box are not counted; Controls returns
                            ' Nothing for an unknown name.
                            If Not oVote Is Nothing Then
                                If oVote.Text = "J" Then nYes += 1
                            End If
                        End If
                    Next
                    If nYes > rdTOP.FieldData("7G806").ValueInteger Then
                        For Each rdSubTOP In Tops.Values
                            If rdSubTOP.FieldData("7G67G").ValueString = rdTOP.Key Then
                                Dim oVote As ucCustomFormTextBox = Frame.Controls(strKey & "_Vote_" & rdSubTOP.Key)
                                If Not oVote Is Nothing Then
                                    ' Only the text box changes here; the vote row follows through
                                    ' ValidateVote, the TextChanged handler, as long as IsLoading
                                    ' is not set.
                                    oVote.Text = "U"
                                End If
                            End If
                        Next
                        bDone = False
                    End If
                End If
            Next
        Next
        Return bDone
    End Function

    ''' <summary>
    ''' Ignored while loading so ActivateType and LoadHeader can set Checked without switching
    ''' sides.
    ''' </summary>
    Public Sub CheckWeisungChanged(oSender As Object, oEvent As EventArgs)
        If Not IsLoading Then VotingType = enVotingTypes.WEISUNG
    End Sub

    Public Sub CheckErgebnisChanged(oSender As Object, oEvent As EventArgs)
        If Not IsLoading Then VotingType = enVotingTypes.VOTE
    End Sub

    ''' <summary>
    ''' Header button handler that writes the button's letter into the current side's text box of
    ''' each visible TOP.
    ''' </summary>
    Public Sub MultiSelect(oSender As Object, oEvent As EventArgs)
        Dim oButton As ucCustomFormButton = oSender
        'Check if any Top has already a vote
        Dim bJustEmpty As Boolean = True
        ' The first visible TOP whose text is not "O", empty included, triggers one question and
        ' ends the scan. With O, J, empty and button N, No gives N, J, N and Yes gives N, N, N.
        For Each rdTOP In Tops.Values
            If rdTOP.FieldData("7G803").ValueBoolean Then
                If CType(Frame.Controls(GetDescription(VotingType) & "_Vote_" & rdTOP.Key), ucCustomFormTextBox).Text <> "O" Then
                    If MsgBox(_T("Sollen bereits bestehende Abstimm-Ergebnisse umgesetzt werden?"), MsgBoxStyle.YesNo, _T("Stimmabgabe")) = MsgBoxResult.Yes Then
                        bJustEmpty = False
                        Exit For
                    End If
                    Exit For
                End If
            End If
        Next

        'Set New Value
        For Each rdTOP In Tops.Values
            If rdTOP.FieldData("7G803").ValueBoolean Then
                Dim oVote As ucCustomFormTextBox = Frame.Controls(GetDescription(VotingType) & "_Vote_" & rdTOP.Key)
                If String.IsNullOrEmpty(oVote.Text) OrElse oVote.Text = "O" OrElse Not bJustEmpty Then 'Immer überschreiben akzeptieren
                    ' Each assignment runs ValidateVote, which stores the value and moves focus
                    ' onward.
                    oVote.Text = oButton.Text
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A radio being checked copies its letter, the Subfix of its name, into the text box of the
    ''' same side and TOP; unchecking does nothing.
    ''' </summary>
    Public Sub VoteChanged(oSender As Object, oEvent As EventArgs)
        Dim oRadio As ucCustomFormRadioButton = oSender
        If oRadio.Checked Then
            Dim oName As New clStructuredName(oRadio.Name)
            Dim oVote As ucCustomFormTextBox = Frame.Controls(oName.Prefix & "_Vote_" & oName.TOP)
            oVote.Text = oName.Subfix
        End If
    End Sub

    ''' <summary>
    ''' Raising IsLoading first keeps this method's own Text changes and the radio changes below
    ''' from re-entering it through TextChanged and VoteChanged.
    ''' </summary>
    Public Sub ValidateVote(oSender As Object, oEvent As EventArgs)
        If Not IsLoading Then
            IsLoading = True

            SetDirty() 'Default for normal Textbox
            Dim oVote As ucCustomFormTextBox = oSender
            Dim oName As New clStructuredName(oVote.Name)
            ' Makes j and J the same; the assignment raises TextChanged again, which is ignored
            ' while loading.
            oVote.Text = oVote.Text.ToUpper
            ' Empty or unknown input opens an input box repeatedly: it loops while the box is
            ' empty, or while the value is unknown and the dialog was not closed with OK.
            If String.IsNullOrEmpty(oVote.Text) OrElse (IsNotEmpty(oVote.Text) AndAlso Not IsOneOf(oVote.Text, "J", "N", "E", "U", "O", "X")) Then
                Dim strInput As String = String.Empty
                Dim nResult As DialogResult
                Do
                    nResult = TextInputBox(Me.CustomForm?.ParentForm, _T("Abstimmergebniss erfassen"),
                                           _T("Abstimmergebniss erfassen" & vbNewLine &
                                              "Erlaubte Werte: J, N, E, U, O" & vbNewLine &
                                              "X - Speichern"),
                                           strInput)
                    oVote.Text = strInput
                Loop While String.IsNullOrEmpty(oVote.Text) OrElse
                    (IsNotEmpty(oVote.Text) AndAlso Not IsOneOf(oVote.Text, "J", "N", "E", "U", "O", "X") AndAlso nResult <> DialogResult.OK)
            End If

            'Special treatment: Save if oVote = X
            If oVote.Text = "X" Then
                ' The count is released before saving; the X stays in the text box and is not
                ' written to the vote row.
                IsLoading = False
                InvokeSave()
                Exit Sub
            End If

            ' Checks the radio matching the letter on the same side, then stores the letter in the
            ' vote row.
            CType(CType(Frame.Controls(oName.Prefix & "_Group_" & oName.TOP), ucCustomFormShape).Controls(oName.Prefix & "_" & oVote.Text & "_" & oName.TOP), ucCustomFormRadioButton).Checked = True
            SetValueToRow(oName.Prefix, oVote.Text, oName.TOP)

            ' A Weisung entry is copied to the other side of the same TOP, so both fields hold the
            ' same letter until that side is edited.
            If oName.Prefix = GetDescription(enVotingTypes.WEISUNG) Then
                'Das Selber macht man nicht, aber irgendwie ist es logisch
                CType(CType(Frame.Controls(GetDescription(enVotingTypes.VOTE) & "_Group_" & oName.TOP), ucCustomFormShape).Controls(GetDescription(enVotingTypes.VOTE) & "_" & oVote.Text & "_" & oName.TOP), ucCustomFormRadioButton).Checked = True
                SetValueToRow(GetDescription(enVotingTypes.VOTE), oVote.Text, oName.TOP)
            End If

            ' Released before SetNextFocus so a save after the last TOP runs with handlers active.
            IsLoading = False
            SetNextFocus(oName)
        End If

    End Sub

    Public Sub KeyPress(oSender As Object, oKey As KeyPressEventArgs)
        If oKey.KeyChar = Chr(13) Then
            'Prevent Sound
            oKey.Handled = True
        End If
    End Sub

    Private Sub InvokeSave()
        If AutoSave Then Me.CustomForm.InvokeSave(Nothing, Nothing)
    End Sub

    Private Sub SetDirty()
        ' Marks the hosting form dirty with the frame as sender.
        CustomForm.SetDirty(Frame, Nothing)
    End Sub

    ''' <summary>
    ''' Collects the ballot ids of this TOP for the current attendee and every participant it
    ''' represents directly or through a chain.
    ''' </summary>
    Private Function GetBallotsForAttorney(strTOPID As String) As List(Of clRowIdentifier)
        Dim dResult As New List(Of clRowIdentifier)
        ' The side decides the representation column: "VE_VertreterGemeldet" for WEISUNG,
        ' "VE_Vertreter" otherwise.
        Dim strVertreterBezug As String = If(VotingType = enVotingTypes.WEISUNG, "VE_VertreterGemeldet", "VE_Vertreter")
        ' The recursive CTE starts at the attendee and keeps adding participants whose
        ' representation column names someone already found; if B names A and C names B, starting
        ' at A gives A, B and C. Single quotes in the inserted keys are doubled so the literals
        ' stay whole.
        Dim strSQL As String = "
WITH Struktur(Teilnehmer, Bevolmaechtigter, Pfad) 
AS 
( 
	SELECT VE_ID, " & strVertreterBezug & ", Convert(VARCHAR(MAX), VE_ID + '/') 
	FROM crm_VE_VeranstaltungsTeilnehmer 
	WHERE VE_ID = '" & Replace(CurrentAttendent.FieldData("7D000").ValueString, "'", "''") & "' 
 
	UNION ALL 
 
	SELECT VE_ID, " & strVertreterBezug & ", Convert(VARCHAR(MAX), Pfad + VE_ID + '/') 
	FROM crm_VE_VeranstaltungsTeilnehmer 
	INNER JOIN Struktur ON " & strVertreterBezug & " = Struktur.Teilnehmer 
) 
 
SELECT SE_ID  
FROM crm_VE_VeranstaltungsTeilnehmer 
INNER JOIN crm_SE_Stimmergebnisse ON SE_Teilnehmer = VE_ID AND SE_Owner = VE_Owner 
WHERE VE_ID IN (SELECT Teilnehmer FROM Struktur) 
	AND SE_TOP = '" & Replace(strTOPID, "'", "''") & "' "
        For Each rwTeilnehmer As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(strSQL).Rows
            ' Each SE_ID becomes an identifier with the default owner and "7H", the form Save
            ' passes to DataBlock.QueryRow.
            dResult.Add(New clRowIdentifier(rwTeilnehmer.Item("SE_ID"), eAgentur.xtbl.SE.Table.DefaultOwner, "7H"))
        Next
        Return dResult
    End Function

    Private Function GetStimmenField() As String
        If VotingType = enVotingTypes.WEISUNG Then
            Return "7H800"
        Else
            Return "7H801"
        End If
    End Function

    ''' <summary>
    ''' Same choice by control-name prefix; any prefix other than the WEISUNG key selects "7H801".
    ''' </summary>
    Private Function GetStimmenField(strPrefix As String) As String
        If strPrefix = GetDescription(enVotingTypes.WEISUNG) Then
            Return "7H800"
        Else
            Return "7H801"
        End If
    End Function

    ''' <summary>
    ''' Save reads this field on the attendee row; SetValueToRow and the forwarding code write it on
    ''' vote rows.
    ''' </summary>
    Private Function GetVertreterField() As String
        If VotingType = enVotingTypes.WEISUNG Then
            Return "7H803"
        Else
            Return "7H37D"
        End If
    End Function

    ''' <summary>
    ''' The index fixes the order of header buttons and radios: item i sits 32·i to the right, so J
    ''' is left-most and O right-most.
    ''' </summary>
    Private Function VoteNumberToText(nValue As Integer) As String
        Select Case nValue
            Case 0
                Return "J"
            Case 1
                Return "N"
            Case 2
                Return "E"
            Case 3
                Return "U"
            Case 4
                Return "O"
            Case Else
                Throw New mimevel.common.Exceptions.MimevelException("Voteing Number needs to be between 0 and 4")
        End Select
    End Function

    ''' <summary>
    ''' Inverse of VoteNumberToText; any other text, lower case included, throws.
    ''' </summary>
    Private Function VoteTextToNumber(strValue As String) As Integer
        Select Case strValue
            Case "J"
                Return 0
            Case "N"
                Return 1
            Case "E"
                Return 2
            Case "U"
                Return 3
            Case "O"
                Return 4
            Case Else
                Throw New mimevel.common.Exceptions.MimevelException("Voteing Text needs to be one of these ""J, N, E, U, O"".")
        End Select
    End Function

    '###########################################################################################################################
    '# Summing CustomElements for performance
    '###########################################################################################################################
    Private Sub LoadHeader(nSizeModifier As Integer)
        Dim oValidation As New ucCustomFormValidationResult
        ' Looked up by this name in ChangeTeilnehmer and Save.
        oValidation.Name = "ctrValidator"
        oValidation.Location = New Point(6, 17)
        oValidation.Size = New Size(20, 20)
        Me.Frame.Controls.Add(oValidation)

        'TOP
        Frame.Controls.Add(GetLabel("lblTOP", "TOP", 6, 43, 232 + nSizeModifier, 20, HorizontalAlignment.Left))
        Frame.Controls.Add(GetShape("shpTOP", 6, 65, 704 + nSizeModifier, 2, System.Drawing.Color.LightGray))
        ' Starts 50 high between the two sides; LoadTops lengthens it by 22 per TOP.
        Frame.Controls.Add(GetShape("shpSplitter", 512 + nSizeModifier, 17, 2, 50, System.Drawing.Color.LightGray))

        'Weisung
        Dim strCaption As String = GetDescription(enVotingTypes.WEISUNG)
        Dim oCheck As ucCustomFormCheckBox = GetCheckBox("chk" & strCaption, strCaption, 348 + nSizeModifier, 17, 90, 20, ContentAlignment.MiddleCenter)
        ' Checked is set before the handler is attached, so no change event runs while building.
        oCheck.Checked = True
        Frame.Controls.Add(oCheck)
        AddHandler oCheck.CheckedChanged, AddressOf CheckWeisungChanged
        ' Buttons step by 32 (26 wide plus 6 gap) from 316, lining up with the radios of
        ' LoadVotingGroup at 244 + 71 + 1 = 316.
        Dim nWeisungStart As Integer = 316 + nSizeModifier
        Dim oBtn1 As ucCustomFormButton = GetButton("btn" & strCaption & "J", "J", nWeisungStart + 0, 43, 26, 20)
        Dim oBtn2 As ucCustomFormButton = GetButton("btn" & strCaption & "N", "N", nWeisungStart + 32, 43, 26, 20)
        Dim oBtn3 As ucCustomFormButton = GetButton("btn" & strCaption & "E", "E", nWeisungStart + 64, 43, 26, 20)
        Dim oBtn4 As ucCustomFormButton = GetButton("btn" & strCaption & "U", "U", nWeisungStart + 96, 43, 26, 20)
        Dim oBtn5 As ucCustomFormButton = GetButton("btn" & strCaption & "O", "O", nWeisungStart + 128, 43, 26, 20)
        Frame.Controls.Add(oBtn1)
        Frame.Controls.Add(oBtn2)
        Frame.Controls.Add(oBtn3)
        Frame.Controls.Add(oBtn4)
        Frame.Controls.Add(oBtn5)
        AddHandler oBtn1.Click, AddressOf MultiSelect
        AddHandler oBtn2.Click, AddressOf MultiSelect
        AddHandler oBtn3.Click, AddressOf MultiSelect
        AddHandler oBtn4.Click, AddressOf MultiSelect
        AddHandler oBtn5.Click, AddressOf MultiSelect
        Frame.Controls.Add(GetShape("shp" & strCaption, 316 + nSizeModifier, 39, 154, 2, System.Drawing.Color.LightGray))

        'Votings
        strCaption = GetDescription(enVotingTypes.VOTE)
        oCheck = GetCheckBox("chk" & strCaption, strCaption, 552 + nSizeModifier, 17, 90, 20, ContentAlignment.MiddleCenter)
        oCheck.Checked = False
        Frame.Controls.Add(oCheck)
        AddHandler oCheck.CheckedChanged, AddressOf CheckErgebnisChanged
        ' Same layout for the VOTE side from 520, matching its radios at 448 + 71 + 1; its buttons
        ' start disabled.
        Dim nVoteStart As Integer = 520 + nSizeModifier
        Dim oBtn1b As ucCustomFormButton = GetButton("btn" & strCaption & "J", "J", nVoteStart + 0, 43, 26, 20, False)
        Dim oBtn2b As ucCustomFormButton = GetButton("btn" & strCaption & "N", "N", nVoteStart + 32, 43, 26, 20, False)
        Dim oBtn3b As ucCustomFormButton = GetButton("btn" & strCaption & "E", "E", nVoteStart + 64, 43, 26, 20, False)
        Dim oBtn4b As ucCustomFormButton = GetButton("btn" & strCaption & "U", "U", nVoteStart + 96, 43, 26, 20, False)
        Dim oBtn5b As ucCustomFormButton = GetButton("btn" & strCaption & "O", "O", nVoteStart + 128, 43, 26, 20, False)
        Frame.Controls.Add(oBtn1b)
        Frame.Controls.Add(oBtn2b)
        Frame.Controls.Add(oBtn3b)
        Frame.Controls.Add(oBtn4b)
        Frame.Controls.Add(oBtn5b)
        AddHandler oBtn1b.Click, AddressOf MultiSelect
        AddHandler oBtn2b.Click, AddressOf MultiSelect
        AddHandler oBtn3b.Click, AddressOf MultiSelect
        AddHandler oBtn4b.Click, AddressOf MultiSelect
        AddHandler oBtn5b.Click, AddressOf MultiSelect
        Frame.Controls.Add(GetShape("shp" & strCaption, 520 + nSizeModifier, 39, 154, 2, System.Drawing.Color.LightGray))
    End Sub

    ''' <summary>
    ''' Adds one 22-pixel row per TOP from y 69; three TOPs sit at 69, 91 and 113 and the frame
    ''' grows from 71 to 137.
    ''' </summary>
    Private Sub LoadTops(strTOPID As String, bPoll As Boolean, nSizeModifier As Integer)
        Dim nTOPTop As Integer = 69
        Dim nTOPLine As Integer = 22
        Tops.Clear()

        For Each rdTOP As clRowData In Convention.GetTops(False)
            ' With no strTOPID every TOP is loaded, otherwise only the matching one.
            If Not IsNotEmpty(strTOPID) OrElse rdTOP.Key = strTOPID Then
                ' TOPs without "7G803" are kept only when "7G806" is above 0, so group heads with
                ' a limit appear as description rows for CheckAcceptionRate.
                If Not rdTOP.FieldData("7G803").ValueBoolean AndAlso rdTOP.FieldData("7G806").ValueInteger = 0 Then Continue For
                LoadTop(nTOPTop, rdTOP, nSizeModifier)
                nTOPTop += nTOPLine
                CType(Me.Frame.Controls("shpSplitter"), ucCustomFormShape).Height += nTOPLine
                Me.Frame.Height += nTOPLine
                ' The form grows by a row only when the frame's bottom comes within 10 pixels of
                ' the form's bottom.
                If Me.Frame.Location.Y + Me.Frame.Height > Me.CustomForm.Height - 10 Then
                    Me.CustomForm.Height += nTOPLine
                End If
                ' Added after its controls exist, so each key in Tops has its row of controls.
                Tops.Add(rdTOP.Key, rdTOP)
            End If
        Next

        'Reserve space for Buttons
        CustomForm.Height += 16
    End Sub

    Private Sub LoadTop(nY As Integer, rdTOP As clRowData, nSizeModifier As Integer)
        Dim strCaption As String = "Beschreibung_" & rdTOP.Key
        ' The "7G801" text is appended after " - " only at the default size.
        Dim strText As String = rdTOP.FieldData("7G800").ValueString & If(nSizeModifier = 0, " - " & rdTOP.FieldData("7G801").ValueString, "")
        Dim nLeft As Integer = 6
        Dim nWidth As Integer = 304 + nSizeModifier
        ' A TOP with "7G67G" set is indented 6 pixels as a group member; pointing at itself only
        ' shows a hint and the row still loads.
        If IsNotEmpty(rdTOP.FieldData("7G67G").ValueString) Then
            If rdTOP.FieldData("7G67G").ValueString = rdTOP.Key Then
                ShowHint(Me.Frame.FindForm, _TF("Der Top ""{0}"" ""{1}"" ({2}) ist in sich selbst als Haupt-TOP hinterlegt. Dies deutet auf eine Fehlkonfiguration hin.",
                                                rdTOP.FieldData("7G800").ValueString, rdTOP.FieldData("7G801").ValueString, rdTOP.Key))
            End If
            nLeft += 6
            nWidth -= 6
        End If
        Frame.Controls.Add(GetTextBox(strCaption, strText, nLeft, nY, nWidth, 20))
        If rdTOP.FieldData("7G803").ValueBoolean Then
            LoadVotingGroup(enVotingTypes.WEISUNG, 244 + nSizeModifier, nY, rdTOP)
            LoadVotingGroup(enVotingTypes.VOTE, 448 + nSizeModifier, nY, rdTOP)
            ' Sits at 448 + 232 + 32 = 712 plus modifier, just right of the VOTE text box at 680,
            ' which is 30 wide.
            Frame.Controls.Add(GetVoteLogButton("LogButton_" & rdTOP.Identifier.FullID, 448 + nSizeModifier + 232 + 32, nY, rdTOP))
        End If
    End Sub

    Private Sub LoadVotingGroup(VotingType As enVotingTypes, nX As Integer, nY As Integer, rdTOP As clRowData)
        ' Passed on as the enabled flag: the VOTE side starts read-only with disabled radios, the
        ' WEISUNG side is editable unless "7G810" is set; ActivateType later switches sides.
        Dim bLocked As Boolean = If(VotingType <> enVotingTypes.WEISUNG, False, Not rdTOP.FieldData("7G810").ValueBoolean)
        Dim strKey As String = GetDescription(VotingType)
        Dim strGroupName As String = strKey & "_Group_" & rdTOP.Key
        ' Passing Nothing as colour leaves the group's background and border at their defaults.
        Dim oGroup As ucCustomFormShape = GetShape(strGroupName, nX + 71, nY, 155, 20, Nothing)
        Frame.Controls.Add(oGroup)
        Dim strVoteName As String = strKey & "_Vote_" & rdTOP.Key
        ' Sits at nX + 232, 30 wide; TextChanged runs ValidateVote and KeyPress swallows Enter.
        Dim oText As ucCustomFormTextBox = GetTextBox(strVoteName, String.Empty, nX + 232, nY, 30, 20, bLocked, HorizontalAlignment.Center)
        Frame.Controls.Add(oText)
        AddHandler oText.TextChanged, AddressOf ValidateVote
        AddHandler oText.KeyPress, AddressOf KeyPress

        For i = 0 To 4
            Dim strText As String = VoteNumberToText(i)
            Dim strName As String = strKey & "_" & strText & "_" & rdTOP.Key
            ' Radio i sits at x 1 + 32·i inside the group, O at 129; names follow key & "_" &
            ' letter & "_" & TOP key, which clStructuredName splits back.
            Dim oRadio As ucCustomFormRadioButton = GetRadioButton(strName, 1 + (32 * i), 0, 26, 20, ContentAlignment.MiddleCenter, bLocked)
            oGroup.Controls.Add(oRadio)
            AddHandler oRadio.CheckedChanged, AddressOf VoteChanged
        Next
    End Sub

    '###########################################################################################################################
    '# Small Procedures to create Elements
    '###########################################################################################################################
    Private Class clStructuredName
        Public Prefix As String
        Public Subfix As String
        Public TOP As String
        ''' <summary>
        ''' Used by SetFirstFocus; TOP stays Nothing, which SetNextFocus treats as starting at the
        ''' first TOP.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(strName As String)
            ' Splits at the first two underscores: "A_J_T_1" gives Prefix "A", Subfix "J" and TOP
            ' "T_1", as further underscores stay in TOP. With fewer than two underscores Substring
            ' throws, a message box shows the error and the remaining fields stay Nothing.
            Try
                Prefix = strName.Substring(0, strName.IndexOf("_"c))
                strName = strName.Substring(strName.IndexOf("_"c) + 1)
                Subfix = strName.Substring(0, strName.IndexOf("_"c))
                strName = strName.Substring(strName.IndexOf("_"c) + 1)
                TOP = strName
            Catch ex As Exception
                MsgBox(_TF("FEHLER BEIM PARSEN DES CONTROL NAMENS" & vbNewLine & "{0}", ex.Message))
            End Try
        End Sub
    End Class

    Private Function GetLabel(strName As String, strText As String,
                              nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer,
                              Optional oAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ucCustomFormLabel
        Dim oResult As New ucCustomFormLabel
        oResult.Name = strName
        oResult.Text = strText
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        oResult.TextAlign = oAlignment
        Return oResult
    End Function

    Private Function GetTextBox(strName As String, strText As String,
                                nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer,
                                Optional bEnabled As Boolean = False, Optional oAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ucCustomFormTextBox
        Dim oResult As New ucCustomFormTextBox
        oResult.Name = strName
        oResult.Text = strText
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        ' bEnabled defaults to False, so text boxes are read-only unless the caller passes True.
        oResult.ReadOnly = Not bEnabled
        oResult.TextAlign = oAlignment
        Return oResult
    End Function

    Private Function GetCheckBox(strName As String, strText As String,
                                 nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer,
                                 Optional oAlignment As System.Drawing.ContentAlignment = Drawing.ContentAlignment.MiddleLeft) As ucCustomFormCheckBox
        Dim oResult As New ucCustomFormCheckBox
        oResult.Name = strName
        oResult.Text = strText
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        oResult.TextAlign = oAlignment
        Return oResult
    End Function

    Private Function GetShape(strName As String,
                               nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer, oColor As System.Drawing.Color) As ucCustomFormShape
        Dim oResult As New ucCustomFormShape
        oResult.Name = strName
        ' Style 1 draws a line; a colour of Nothing equals Color.Empty and keeps the default
        ' background and border.
        oResult.Style = 1 'Line
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        If oColor <> Nothing Then
            oResult.BackColor = oColor
            oResult.BorderStyle = BorderStyle.FixedSingle
        End If
        Return oResult
    End Function

    Private Function GetButton(strName As String, strText As String,
                               nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer, Optional bEnabled As Boolean = True) As ucCustomFormButton
        Dim oResult As New ucCustomFormButton
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)

        oResult.Name = strName
        oResult.Text = strText
        oResult.Enabled = bEnabled
        Return oResult
    End Function

    Private Function GetVoteLogButton(strName As String, nLeft As Integer, nTop As Integer, rdTop As clRowIdentifier) As ucCustomFormPictureButton
        Dim buttoncontrol As ucCustomFormPictureButton = GetPicButton(strName, "", "logg,16", nLeft, nTop, 21, 21)
        ' Each click builds a fresh context menu: the header names the vote row's key, owner and
        ' table, then either a note for rows hiding their log or the menu is handed to
        ' clLogReader; a TOP without a vote row only gets a hint. The vote row is looked up in
        ' Votes at click time, so it belongs to the current attendee.
        AddHandler buttoncontrol.Click,
            Sub(senderx, e)
                Dim liste As New List(Of clRowIdentifier)
                Dim menustrip As New ContextMenuStrip
                Using SetHourglass(Nothing)
                    If Votes.ContainsKey(rdTop.Key) Then
                        Dim ri = Votes(rdTop.Key).Identifier
                        menustrip.Items.Add(_T("Historie: ") & ri.Key & "/" & ri.Owner & "  " & ri.Table.FriendlyName)
                        Dim readablerow As clRowData = DataBlock.GetRow(ri)
                        If readablerow.HideLog Then
                            menustrip.Items.Add(_T("Datensatz wurde anonymisiert. Log kann nicht angezeigt werden."))
                        Else
                            Dim reader As New clLogReader(ri, liste, Frame.FindForm, menustrip, Nothing)
                        End If
                    Else
                        ShowHint(Me.Frame.FindForm, _TF("Für den Top {0} gibt es keinen entsprechenden Stimmergebnisdatensatz", {rdTop.Key}))
                    End If
                End Using
                ' Opens 15 pixels right of and below the button's location inside the frame.
                menustrip.Show(Frame, New Point(buttoncontrol.Location.X + 15, buttoncontrol.Location.Y + 15))
            End Sub
        Return buttoncontrol
    End Function

    Private Overloads Function GetPicButton(strName As String, strText As String, strPicture As String,
                                            nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer, Optional bEnabled As Boolean = True) As ucCustomFormPictureButton
        Dim oResult As New ucCustomFormPictureButton
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        oResult.Name = strName
        oResult.Text = strText
        oResult.Picture = strPicture
        oResult.Enabled = bEnabled
        Return oResult
    End Function

    Private Overloads Function GetRadioButton(strName As String,
                               nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer,
                               Optional oAlignment As System.Drawing.ContentAlignment = Drawing.ContentAlignment.MiddleCenter, Optional bEnabled As Boolean = True) As ucCustomFormRadioButton
        Dim oResult As New ucCustomFormRadioButton
        ' No text is set; the letter lives only in the control name.
        oResult.Name = strName
        oResult.Location = New Point(nLeft, nTop)
        oResult.Size = New Size(nWidth, nHeight)
        oResult.CheckAlign = oAlignment
        oResult.Enabled = bEnabled
        Return oResult
    End Function
End Class
