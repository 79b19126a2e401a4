' Resolves the application's UI colors from the active theme settings and caches them, with
' brushes built from them, in shared fields. Init picks a source by scheme name: the default
' scheme for "Standard" or empty, system colors for "System", and the individual HTML color
' strings in the current settings otherwise. If any of those strings fails to parse, it falls back
' to system colors. GetColorScheme runs Init lazily. The other getters only read the cached
' fields, so before Init completes they return empty colors and Nothing brushes.
Option Explicit On
Option Strict On
Option Infer Off

Public Class PrimaryColor

    Private Shared mPrimaryColor As Color
	Private Shared mPrimaryColorBrush As SolidBrush
	Private Shared mSelectionColor As Color
	Private Shared mSelectionColorBrush As SolidBrush
	Private Shared mTextSelectionColor As Color
	Private Shared mTextPrimaryColor As Color
	Private Shared mHeaderBackColor As Color
	Friend Shared CaptionTextBrush As SolidBrush

	''' <summary>
	''' Set only at the end of Init. The early exit for missing DBProps leaves it False, so
	''' GetColorScheme retries Init on every call until DBProps exists.
	''' </summary>
	Private Shared mbInitialized As Boolean = False

	' Die Farben von den Systemdefaults auf die Druckfarben eAgentur umlegen
	Friend Shared Sub Init()

		' Ohne DBProps gehts nicht
		If Settings.DBProps Is Nothing Then
			' This path leaves the brushes, header color and selection color untouched.
			mTextSelectionColor = SystemColors.Window
			mTextPrimaryColor = SystemColors.Window
			mPrimaryColor = SystemColors.Control
			Exit Sub
		End If

		Select Case clTheme.CurrentSettings.ColorScheme
			Case "Standard", ""
				' Standard Schema
				Dim uiColors As clSettings.clColorScheme = clTheme.GetDefaultScheme()

				mTextSelectionColor = ColorTranslator.FromHtml(uiColors.SelectionTextColor)
				mTextPrimaryColor = ColorTranslator.FromHtml(uiColors.PrimaryTextColor)
				mPrimaryColor = ColorTranslator.FromHtml(uiColors.PrimaryColor)
				mSelectionColor = ColorTranslator.FromHtml(uiColors.SelectionColor)
				' A header color set in the current settings overrides the scheme's default header
				' color.
				If mdTools.IsNotEmpty(clTheme.CurrentSettings.HeaderBackColor) Then
					mHeaderBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.HeaderBackColor)
				Else
					mHeaderBackColor = ColorTranslator.FromHtml(uiColors.HeaderBackColor)
				End If
				clTheme.CurrentSettings.SelectionColor = uiColors.SelectionColor
				CaptionTextBrush = New SolidBrush(mTextPrimaryColor)
			Case "System"
				mTextSelectionColor = SystemColors.ControlText
				mTextPrimaryColor = SystemColors.ControlText
				mPrimaryColor = SystemColors.Control
				If mdTools.IsNotEmpty(clTheme.CurrentSettings.HeaderBackColor) Then
					mHeaderBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.HeaderBackColor)
				Else
					mHeaderBackColor = SystemColors.Window
				End If
				CaptionTextBrush = New SolidBrush(mTextPrimaryColor)
				mSelectionColor = SystemColors.Highlight
				' The literal "System" is stored in place of an HTML code.
				clTheme.CurrentSettings.SelectionColor = "System"

			Case Else

				' Any FromHtml failure jumps to the catch, which reassigns every field, so no mix
				' of parsed and fallback colors survives.
				Try
					Dim newPrimaryCol As Color = ColorTranslator.FromHtml(clTheme.CurrentSettings.PrimaryColor)
					mTextSelectionColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionTextColor)
					mTextPrimaryColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.PrimaryTextColor)
					mHeaderBackColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.HeaderBackColor)
					CaptionTextBrush = New SolidBrush(mTextPrimaryColor)

					mPrimaryColor = newPrimaryCol
					mSelectionColor = ColorTranslator.FromHtml(clTheme.CurrentSettings.SelectionColor)
				Catch ex As Exception
					mdTools.ShowInfoOnce(Nothing, _TF("Der Farbcode {0} kann nicht als HTML Farbe geparsed werden.", clTheme.CurrentSettings.ColorScheme))
					mTextSelectionColor = SystemColors.Window
					mTextPrimaryColor = SystemColors.Window
					mPrimaryColor = SystemColors.Control
					mHeaderBackColor = SystemColors.Control
					CaptionTextBrush = New SolidBrush(mTextPrimaryColor)
					mSelectionColor = SystemColors.Highlight
				End Try

		End Select
		' Both brushes are built after the Select, from whichever colors the chosen branch
		' produced.
		mSelectionColorBrush = New SolidBrush(mSelectionColor)

		mPrimaryColorBrush = New SolidBrush(mPrimaryColor)

		mbInitialized = True
	End Sub

	Public Shared Function GetColorScheme() As Color
        If Not mbInitialized Then Init()
        Return mPrimaryColor
	End Function

	''' <summary>
	''' Like the getters below it, this does not call Init.
	''' </summary>
	Friend Shared Function GetBrush() As Brush
        Return mPrimaryColorBrush
	End Function

	Friend Shared Function GetSelctionColor() As Color
		Return mSelectionColor
	End Function

	Friend Shared Function GetSelectionBrush() As Brush
        Return mSelectionColorBrush
	End Function

	Friend Shared Function GetPrimaryTextColor() As Color
        Return mTextPrimaryColor
	End Function

    Friend Shared Function GetHeaderBackColor() As Color
        Return mHeaderBackColor
	End Function

	Friend Shared Function GetTextSelectionColor() As Color
		Return mTextSelectionColor
	End Function

End Class
