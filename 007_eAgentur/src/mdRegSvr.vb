''' <summary>
''' Starts a command line under another Windows account through CreateProcessWithLogonW, declared
''' here with several kernel32 imports and the native STARTUPINFO and PROCESS_INFORMATION layouts.
''' RunAs sets the structure size, passes user, domain, password and command line as raw string
''' addresses, and loads that account's profile. It returns 0 when the process was created and -1
''' otherwise. It closes the process and thread handles immediately, so the caller cannot wait on or
''' query the started process.
''' </summary>
Friend Module mdRegSvr

#Region "API-Deklarationen"

	Private Declare Unicode Function LoadLibraryW Lib "kernel32" (ByVal lLibFileName As String) As Integer
	Private Declare Function CreateThread Lib "kernel32" (ByRef lThreadAttributes As Integer, ByVal lStackSize As Integer, ByVal lStartAddress As Integer, ByVal lParameter As Integer, ByVal lCreationFlags As Integer, ByRef lThreadID As Integer) As Integer
	Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal lMilliseconds As Integer) As Integer
	Private Declare Unicode Function GetProcAddress Lib "kernel32" (ByVal hModule As Integer, ByVal lProcName As String) As Integer
	Private Declare Sub FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer)
	Private Declare Sub CloseHandle Lib "kernel32" (ByVal hObject As Integer)
	Private Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Integer, ByRef lExitCode As Integer) As Integer
	Private Declare Sub ExitThread Lib "kernel32" (ByVal lExitCode As Integer)

	Private Declare Function CreateProcessWithLogonW Lib "advapi32" (ByVal lpUserName As Integer, ByVal lpDomain As Integer, ByVal lpPassword As Integer, ByVal dwLogonFlags As Integer, ByVal lpApplicationName As Integer, ByVal lpCommandLine As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInfo As PROCESS_INFORMATION) As Integer

	Private Const LOGON32_LOGON_INTERACTIVE As Short = 2
	Private Const LOGON32_PROVIDER_DEFAULT As Short = 0
	Private Const LOGON_WITH_PROFILE As Short = 1
	Private Const LOGON_NETCREDENTIALS_ONLY As Short = 2

#End Region

#Region "API-Structures"

	''' <summary>
	''' Field order and sizes must match the native layout the API reads, with pointers and handles
	''' held as 32-bit Integers. RunAs leaves every field except cb at zero.
	''' </summary>
	Private Structure STARTUPINFO
		Dim cb As Integer
		Dim lpReserved As Integer
		Dim lpDesktop As Integer
		Dim lpTitle As Integer
		Dim dwX As Integer
		Dim dwY As Integer
		Dim dwXSize As Integer
		Dim dwYSize As Integer
		Dim dwXCountChars As Integer
		Dim dwYCountChars As Integer
		Dim dwFillAttribute As Integer
		Dim dwFlags As Integer
		Dim wShowWindow As Short
		Dim cbReserved2 As Short
		Dim lpReserved2 As Integer
		Dim hStdInput As Integer
		Dim hStdOutput As Integer
		Dim hStdError As Integer
	End Structure
	Private Structure PROCESS_INFORMATION
		Dim hProcess As Integer
		Dim hThread As Integer
		Dim dwProcessId As Integer
		Dim dwThreadId As Integer
	End Structure

#End Region

	Public Function RunAs(ByVal CmdLine As String, ByVal User As String, ByVal Password As String, Optional Domain As String = "") As Integer

		Dim rc As Integer
		Dim Si As STARTUPINFO
		Dim Pi As PROCESS_INFORMATION

		' The API reads cb to recognise the structure size, so it must be set before the call.
		Si.cb = Len(Si)
		' With 0 as the application name, Windows takes the program from the first token of the
		' command line. Creation flags, environment and current directory are passed as 0.
		rc = CreateProcessWithLogonW(StrPtr(User), StrPtr(Domain), StrPtr(Password), LOGON_WITH_PROFILE, 0, StrPtr(CmdLine), 0, 0, 0, Si, Pi)
		RunAs = If(rc <> 0, 0, -1)
		' Closing these handles does not end the new process; it only releases the references
		' returned by the call.
		CloseHandle(Pi.hProcess)
		CloseHandle(Pi.hThread)

	End Function

End Module
