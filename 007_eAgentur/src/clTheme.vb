' Decides which visual theme the WinForms client uses and lets controls draw their non-client
' border with it. The color scheme is merged from three sources: user settings, the global scheme
' stored in the database properties, and built-in defaults chosen by software. Init turns the
' scheme name into a theme drawer kept in Current. Controls call MustCallWndProcFirst and
' HandleWndProc from their window procedure. Under a non-system theme, these calls grow the
' non-client area by the theme's border sizes and paint that area. Under the system theme they let
' every message pass untouched.
Imports System.Drawing
Imports System.Windows.Forms
Imports eAgentur.clSettings
Imports eAgentur.Win32

Public Class clTheme

	''' <summary>
	''' These are scheme names and the keys used to read the matching values from user settings.
	''' </summary>
	Public Const NewTheme = "Standard"
	Public Const OldTheme = "System"
	Public Const CustomTheme = "Custom"
	Public Const Scheme = "ColorScheme"
	Public Const PerformanceMode = "PerformanceMode"
	Public Const PrimaryColor = "PrimaryColor"
	Public Const PrimaryTextColor = "PrimaryTextColor"
	Public Const SelectionColor = "SelectionColor"
	Public Const SelectionTextColor = "SelectionTextColor"
	Public Const HeaderBackColor = "HeaderBackColor"

	''' <summary>
	''' The drawer is shared by all controls. Nothing stands for the system theme.
	''' </summary>
	Private Shared mCurrentTheme As IWinformsThemeDrawer = Nothing

	Friend Shared Property Current As IWinformsThemeDrawer
		Get
			Return mCurrentTheme
		End Get
		Set
			mCurrentTheme = Value
		End Set
	End Property

	''' <summary>
	''' This field is filled from ColorScheme when the type initializes. Init reloads it only while
	''' it is still Nothing.
	''' </summary>
	Public Shared CurrentSettings As clSettings.clColorScheme = ColorScheme

	Public Shared Property ColorScheme As clSettings.clColorScheme
		Get
			' Without settings, a DSN, an execution layer or a user, no stored scheme can be read,
			' so the system theme with performance mode is returned.
			If Settings Is Nothing OrElse DBLayer Is Nothing OrElse IsEmpty(Settings.DSN) OrElse DBLayer.ExecLayer Is Nothing OrElse User Is Nothing Then
				Return New clSettings.clColorScheme With {
					.ColorScheme = OldTheme,
					.PerformanceMode = True
				}
			End If

			Dim oAppSettings = GetDefaultScheme()
			Dim oGlobalSettings = GetGlobalColorScheme()

			Try
				' Each value is coalesced in the order user setting, global database scheme,
				' built-in default. For example, with no user or global PrimaryColor under
				' enIxbeRen, the result is "#a8161f".
				Return New clSettings.clColorScheme With {
					.ColorScheme = Coalesce(User(Scheme), oGlobalSettings.ColorScheme, oAppSettings.ColorScheme),
					.PerformanceMode = Coalesce(MakeBool(User(PerformanceMode)), oGlobalSettings.PerformanceMode, oAppSettings.PerformanceMode),
					.SelectionColor = Coalesce(User(SelectionColor), oGlobalSettings.SelectionColor, oAppSettings.SelectionColor),
					.SelectionTextColor = Coalesce(User(SelectionTextColor), oGlobalSettings.SelectionTextColor, oAppSettings.SelectionTextColor),
					.PrimaryColor = Coalesce(User(clTheme.PrimaryColor), oGlobalSettings.PrimaryColor, oAppSettings.PrimaryColor),
					.PrimaryTextColor = Coalesce(User(PrimaryTextColor), oGlobalSettings.PrimaryTextColor, oAppSettings.PrimaryTextColor),
					.HeaderBackColor = Coalesce(User(clTheme.HeaderBackColor), oGlobalSettings.HeaderBackColor, oAppSettings.HeaderBackColor)
				}
			Catch ex As Exception
				' A failed read shows the error and returns an empty scheme instead of throwing.
				ShowError(_T("Fehler beim laden des Farbschemas: ", Nothing) & ex.Message)
				Return New clSettings.clColorScheme
			End Try
		End Get
		Set(value As clSettings.clColorScheme)
			' Setting writes the global database property as XML, not the user's settings. It does
			' not refresh CurrentSettings or Current.
			Settings.DBProps.ColorSchemeProperty.Value = value.ToXML()
		End Set
	End Property

	Public Shared Function GetGlobalColorScheme() As clSettings.clColorScheme
		Return clSettings.clColorScheme.FromXML(Settings.DBProps.ColorSchemeProperty.Value)
	End Function

	Friend Shared Sub Init()

		If CurrentSettings Is Nothing Then
			CurrentSettings = ColorScheme
		End If

		' The System theme leaves Current as Nothing, which is what IsSystemTheme checks. Every
		' other scheme name uses clMimevel2023Theme.
		If CurrentSettings.ColorScheme = OldTheme Then
			Current = Nothing
			Exit Sub
		End If

		Current = (New clMimevel2023Theme)
	End Sub

	Friend Shared ReadOnly Property IsSystemTheme As Boolean
		Get
			Return Current Is Nothing
		End Get
	End Property

	Friend Shared Function IsSystemColor(color As Color) As Boolean
		' Static keeps this array after the first call instead of rebuilding it each time.
		Static sSystemColors As Color() = {
			SystemColors.Control,
			SystemColors.ControlDark,
			SystemColors.ControlDarkDark,
			SystemColors.ControlLight,
			SystemColors.ControlLightLight,
			SystemColors.ActiveBorder,
			SystemColors.InactiveBorder,
			SystemColors.Window,
			SystemColors.WindowFrame,
			SystemColors.Menu,
			SystemColors.MenuBar,
			SystemColors.MenuHighlight
		}
		' Color equality also compares known-color identity. An ARGB color with the same value as
		' SystemColors.Control therefore does not match.
		Return sSystemColors.Contains(color)
	End Function

	''' <summary>
	''' Moves each edge of the window rectangle passed ByRef by the theme's border sizes for this
	''' control.
	''' </summary>
	Friend Shared Sub ApplyPadding(ctl As Control, ByRef rc As RECT)
		Dim padding = Current.GetNcAreaBorderSizes(ctl)
		rc.top += padding.Top
		rc.left += padding.Left
		rc.right += padding.Right
		rc.bottom += padding.Bottom
		rc.bottom += padding.Bottom	 'Irgendein AbstandsPlugin?
	End Sub

	''' <summary>
	''' Grows the rectangle outward by the border sizes. For example, 10,10-110,60 with a padding of
	''' 2 on every side becomes 8,8-112,62.
	''' </summary>
	Friend Shared Function GetInflatedWithPadding(ctl As Control, rect As Rectangle) As Rectangle
		Dim padding = Current.GetNcAreaBorderSizes(ctl)
		Return Rectangle.FromLTRB(rect.Left - padding.Left, rect.Top - padding.Top, rect.Right + padding.Right, rect.Bottom + padding.Bottom)
	End Function

	''' <summary>
	''' True for the messages that HandleWndProc takes over (non-client size and paint under a
	''' non-system theme): the default handling runs first and the theme then works on its result.
	''' </summary>
	Friend Shared Function MustCallWndProcFirst(ByRef m As Message) As Boolean
		Return Not IsSystemTheme AndAlso (m.Msg = WM_NCCALCSIZE OrElse m.Msg = WM_NCPAINT)
	End Function

	Friend Shared Function HandleWndProc(ctl As Control, ByRef m As Message) As Boolean
		If IsSystemTheme Then
			Return False
		ElseIf m.Msg = WM_NCCALCSIZE Then
			' A zero WParam means LParam points to a single RECT. Otherwise it points to
			' NCCALCSIZE_PARAMS, whose first rectangle is adjusted. In both cases StructureToPtr
			' writes the change back so the window sees it.
			If m.WParam = IntPtr.Zero Then
				Dim rc = CType(m.GetLParam(GetType(RECT)), RECT)
				ApplyPadding(ctl, rc)
				System.Runtime.InteropServices.Marshal.StructureToPtr(rc, m.LParam, True)
				m.Result = IntPtr.Zero
				Return True
			Else
				Dim csp = CType(m.GetLParam(GetType(NCCALCSIZE_PARAMS)), NCCALCSIZE_PARAMS)
				ApplyPadding(ctl, csp.rgrc0)
				System.Runtime.InteropServices.Marshal.StructureToPtr(csp, m.LParam, True)
				Return True
			End If
		ElseIf m.Msg = WM_NCPAINT Then
			' Detached, hidden or zero-sized controls return False, so the default non-client
			' painting stays in place.
			If ctl.Parent Is Nothing OrElse Not ctl.Visible OrElse ctl.Width <= 0 OrElse ctl.Height <= 0 Then
				Return False
			End If
			' A window DC also covers the non-client area. The Finally block releases it even if
			' painting throws.
			Dim hdc = Win32.GetWindowDC(ctl.Handle)
			Try
				Using gh = Graphics.FromHdc(hdc)
					Dim padding = Current.GetNcAreaBorderSizes(ctl)
					' The origin is shifted by the left and top border sizes before the theme
					' paints.
					gh.TranslateTransform(padding.Left, padding.Top)
					Current.DoNcPaint(gh, ctl, False)
				End Using
			Finally
				Win32.ReleaseDC(ctl.Handle, hdc)
			End Try
			' A result of 1 together with True tells the caller the message was fully handled.
			m.Result = New IntPtr(1)
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Text and header colors default to SystemColors.Window as HTML strings. Primary and selection
	''' colors are set for only two software values and stay unset for all others.
	''' </summary>
	Public Shared Function GetDefaultScheme() As clSettings.clColorScheme
		Dim oDefault As New clSettings.clColorScheme

		oDefault.SelectionTextColor = ColorTranslator.ToHtml(SystemColors.Window)
		oDefault.PrimaryTextColor = ColorTranslator.ToHtml(SystemColors.Window)
		oDefault.HeaderBackColor = ColorTranslator.ToHtml(SystemColors.Window)

		Select Case Software
			Case enSoftware.enIxbeRen
				oDefault.PrimaryColor = "#a8161f"
				oDefault.SelectionColor = "#a8161f"

			Case enSoftware.enDalmeRia
				oDefault.PrimaryColor = "#e68900"
				oDefault.SelectionColor = "#e68900"
		End Select

		Return oDefault
	End Function
End Class
