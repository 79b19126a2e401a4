' A search form that scans the code text of a set of code items and passes each match to the
' owning code center form through ShowCode. The constructor stores the owner and the item
' collection, then restores the last table and type checkboxes, regex flag and search term from
' this form's registry section. Each Find click writes those settings back before scanning. An
' item is searched only if its Table equals a checked table tag and its Name ends with a dot plus
' a checked type tag. Matching uses either a case-insensitive regex or the lowered term with
' ContainsCI.
Imports System.Text.RegularExpressions

Public Class frmCodeSearch

	Public moCodeCenter As frmCodeCenter = Nothing

	Public moCodeItems As clCodeItems = Nothing

    Protected Overrides Sub OnLoad(e As System.EventArgs)
		MyBase.OnLoad(e)

		mdLocalizer.TranslateControl(Me)

		Me.Text = (_T("Suchen über Code-Elemente", Nothing))

    End Sub

	Public Sub New(oDataBlock As clDataBlock, frm As frmCodeCenter, data As clCodeItems)

		MyBase.New(oDataBlock, True)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        moCodeCenter = frm
		moCodeItems = data

		' Must follow InitializeComponent, because it sets the checkboxes inside GroupTables and
		' GroupTypes.
		LoadSearchSettings()

        Initialized = True

    End Sub

	Private Sub cmdFind_Click(sender As Object, e As System.EventArgs) Handles cmdFind.Click

		Dim bRegEx As Boolean = chkRegExp.Checked
		Dim oRegex As Regex = Nothing
		Try
			' The pattern is compiled once, before the loop. An invalid pattern shows an error and
			' returns before the settings are saved.
			If (bRegEx) Then
				oRegex = New Regex(txtSearchText.Text, RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)
            End If
        Catch ex As Exception
			mdTools.ShowError(ex, (_T("Ungültiger regulärer Ausdruck", Nothing)), True)
			Exit Sub
		End Try

		Try

			' Settings are saved even when the term is empty and no scan follows.
			SaveSearchSettings()

			If (mdTools.IsNotEmpty(txtSearchText.Text)) Then
				Dim nCounter = 1
				Using oCb = New clProgressCallback(moCodeItems.Count, Me)
					For Each oCode As clCodeItems.clCode In moCodeItems

						' A True result from Increment ends the scan, and the matches already
						' passed to ShowCode stay shown.
						If (oCb.Increment(1, Nothing)) Then Exit For

						oCb.Message = (_TF("Durchsuche {0} ({1}/{2})", oCode.Friendlyname, nCounter, oCb.ProgressMax))
						nCounter += 1

						Dim bTablesOk As Boolean = False
						Dim bTypesOk As Boolean = False
						For Each c As CheckBox In GroupTables.Controls.OfType(Of CheckBox)()
							' The table tag must equal Table exactly, so with no table box checked
							' no item is searched.
							If (bTablesOk = False) AndAlso (c.Checked) AndAlso (oCode.Table = c.Tag.ToString) Then bTablesOk = True : Exit For
						Next

						For Each c As CheckBox In GroupTypes.Controls.OfType(Of CheckBox)()
							' For example, a Name of "Module1.vb" passes when the box tagged "vb"
							' is checked.
							If (bTypesOk = False) AndAlso (c.Checked) AndAlso (oCode.Name.EndsWith("." & c.Tag.ToString)) Then bTypesOk = True : Exit For
						Next

						If (bTablesOk) AndAlso (bTypesOk) Then
							Dim s As String = oCode.GetCode(DataBlock, False)
							If (mdTools.IsNotEmpty(s)) Then
								If (bRegEx) Then
									If (oRegex.Match(s).Success) Then
										moCodeCenter.ShowCode(oCode)
                                    End If
                                Else
									If (s.ContainsCI(txtSearchText.Text.ToLower)) Then
										moCodeCenter.ShowCode(oCode)
                                    End If
                                End If
							End If
						End If

					Next
				End Using
            End If

		Catch ex As Exception
			' Any failure during the scan is only logged, so the loop stops without a message to
			' the user.
			mdLogger.SilentlyIgnoreException(ex)
		End Try

	End Sub


	Private Sub SaveSearchSettings()

		Dim sReg As String = mdFormPosition.GetRegSection(Me)

		Dim sTables As String = String.Empty
		Dim sTypes As String = String.Empty
		For Each c As CheckBox In GroupTables.Controls.OfType(Of CheckBox)()
			If (c.Checked) Then
				' A comma is added only after the first tag, so checked tags "A" and "B" give
				' "A,B". If no box is checked, the setting is an empty string.
				sTables &= mdToolsPrivate.IIf(Of String)(mdTools.IsNotEmpty(sTables), ",", Nothing) & c.Tag.ToString
			End If
		Next
		mdRegistry.SetSetting("SearchTables", sTables, sReg)

		For Each c As CheckBox In GroupTypes.Controls.OfType(Of CheckBox)()
			If (c.Checked) Then
				sTypes &= mdToolsPrivate.IIf(Of String)(mdTools.IsNotEmpty(sTypes), ",", Nothing) & c.Tag.ToString
			End If
		Next
		mdRegistry.SetSetting("SearchTypes", sTypes, sReg)

		mdRegistry.SetSetting("UseRegularExpressions", mdTypes.MakeText(chkRegExp.Checked), sReg)

		mdRegistry.SetSetting("SearchTerm", txtSearchText.Text, sReg)

    End Sub

	Private Sub LoadSearchSettings()
		Dim sReg As String = mdFormPosition.GetRegSection(Me)
		' With no stored value, the default "*" checks every table box and "vb" checks only the
		' type box tagged "vb". A stored empty string splits into one empty element, so no box
		' with a non-empty tag is checked.
		Dim sTables() As String = mdRegistry.GetSetting("SearchTables", "*", sReg).Split(","c)
		Dim sTypes() As String = mdRegistry.GetSetting("SearchTypes", "vb", sReg).Split(","c)

		For Each c As CheckBox In GroupTables.Controls.OfType(Of CheckBox)()
			c.Checked = (Array.IndexOf(sTables, c.Tag.ToString) >= 0) OrElse ((sTables.Length = 1) AndAlso (sTables(0) = "*"))
		Next

		For Each c As CheckBox In GroupTypes.Controls.OfType(Of CheckBox)()
			c.Checked = (Array.IndexOf(sTypes, c.Tag.ToString) >= 0) OrElse ((sTypes.Length = 1) AndAlso (sTypes(0) = "*"))
		Next

		chkRegExp.Checked = mdTypes.MakeBool(mdRegistry.GetSetting("UseRegularExpressions", "", sReg))

		txtSearchText.Text = mdRegistry.GetSetting("SearchTerm", "", sReg)
        ' The restored term is selected, so typing replaces it.
        txtSearchText.SelectAll()
    End Sub

	Private Sub AllTables_Click(sender As Object, e As EventArgs) Handles AllTables.Click

		' The All and None buttons only change check states, and the new selection is saved at the
		' next Find.
		For Each c As CheckBox In GroupTables.Controls.OfType(Of CheckBox)()
			c.Checked = True
		Next

		Return

	End Sub

	Private Sub NoTables_Click(sender As Object, e As EventArgs) Handles NoTables.Click

		For Each c As CheckBox In GroupTables.Controls.OfType(Of CheckBox)()
			c.Checked = False
		Next

		Return

	End Sub

	Private Sub AllTypes_Click(sender As Object, e As EventArgs) Handles AllTypes.Click

		For Each c As CheckBox In GroupTypes.Controls.OfType(Of CheckBox)()
			c.Checked = True
		Next

		Return

	End Sub

	Private Sub NoTypes_Click(sender As Object, e As EventArgs) Handles NoTypes.Click

		For Each c As CheckBox In GroupTypes.Controls.OfType(Of CheckBox)()
			c.Checked = False
		Next

		Return

	End Sub

End Class
