Imports System.IO

''' <summary>
''' Holds a file path set through FullPathName and queries the file system for version, existence
''' and last write time on every property read.
''' </summary>
Public Class clFileInfo
	Private mstrPathName As String

	WriteOnly Property FullPathName As String

		Set(value As String)
			mstrPathName = value
		End Set

	End Property

	ReadOnly Property VerFile As String

		Get
			Return FileVersionInfo.GetVersionInfo(mstrPathName).FileVersion
		End Get

	End Property

	ReadOnly Property FileExists As Boolean

		Get
			Return File.Exists(mstrPathName)
		End Get

	End Property

	ReadOnly Property ModifyTime As DateTime

		Get
			Return File.GetLastWriteTime(mstrPathName)
		End Get

	End Property

End Class
