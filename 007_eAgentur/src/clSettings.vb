' Keeps the application's local settings as key/value elements in an XML file and its database
' parameters in the global and per-user parameter tables, and holds the serializable types for
' web, SMTP, JWT, color scheme and authenticator settings that are stored as XML strings. Local
' reads and writes go through two delegates, which Init points at the XML document unless
' SetHandler installed others first and no settings file exists. An XML write that changes a value
' is saved to a temporary file, read back, compared and then copied over the settings file. InitDB
' must run before the database methods, because it sets the data engine and reconciles paths and
' owner with the database properties. Connection strings can be stored with a marker and symmetric
' encryption, and several values are cached in fields once loaded.
Imports System.Xml
Imports System.IO
Imports System
Imports System.Net.Mail
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Data.Common
Imports eAgentur.xtbl
Imports System.Text
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Reflection
Imports mimevel.common.Exceptions
Imports eAgentur.Net.Tools
Imports Newtonsoft.Json
''' <summary>
''' Several members, such as LoadDBSettings, SaveDBSetting and ChangeOwner, call the global Settings
''' object instead of Me, so part of their behaviour comes from that object's state.
''' </summary>
Public Class clSettings

	'Konstante für den Owner in der System_PM_Parameters (Global)
	Const cstrParametersOwner As String = "System"

	''' <summary>
	''' Loader delegate called with key and default value; LoadSetting passes a Nothing result
	''' through unchanged and runs FixPath on any other result.
	''' </summary>
	Private FuncLoadSetting As System.Func(Of String, String, String)
	''' <summary>
	''' Writer delegate called with key and value; SaveSetting decides whether it is called at all.
	''' </summary>
	Private FuncSaveSetting As System.Action(Of String, String)
	''' <summary>
	''' In-memory settings document with root element "xml", each setting a direct child element
	''' named by its key; it stays Nothing when a custom handler was set and no settings file
	''' exists.
	''' </summary>
	Private moXmlDOM As XmlDocument
	Private mstrXmlFile As String

    'Die folgenden Einstellungen müssen in der Config verschlüsselt sein
    '/!\ Wenn die Settings als verschlüsselt angelegt werden sollen, auch in SingleSignOn die Settings verschlüsselt eingetragen werden (kein Link zu in SingleSingon)
    Private mstrDSN As String = Nothing
    ''' <summary>
    ''' Prefix that marks a connection string stored encrypted; text without it is treated as plain.
    ''' </summary>
    Const cstr_DSN_CRYPT_MARKER As String = "$OBFDSN1$"
    ''' <summary>
    ''' Key material for the symmetric AES calls of all four connection strings, so a value
    ''' encrypted with different material cannot be decoded here.
    ''' </summary>
    Const cstr_DSN_CRYPT_SALT As String = "<DSN_CRYPT_SALT>"
    ''' <summary>
    ''' These caches are filled lazily by their getters; an empty string counts as not loaded, so an
    ''' empty stored value is read again on each access.
    ''' </summary>
    Private mstrWebDSN As String = Nothing
    Private mstrMimevelLiveRemoteDbDSN As String = Nothing
    Private mstrPostgresDSN As String = Nothing
    'Falls die DSN per Kommandozeile geändert wurde, ist ihre Verwendung limitiert://!NUR FÜR TEMPORÄRE SESSION!
    Private mstrTemporaryDSN As String = Nothing
    '//!NUR für die TEMPORÄRE SESSION: falls die DB die UID per Kommandozeile geändert hat,
    'wird UID nicht geschrieben (vgl UID.set)
    Private mstrUID As String = Nothing

    ''' <summary>
    ''' Limits the settings-file backup to one copy per instance; it is set even when the copy
    ''' failed.
    ''' </summary>
    Private mbBackedUpOldSettings As Boolean = False
	''' <summary>
	''' Set by InitDB to whether a data engine was passed.
	''' </summary>
	Public DBSettingsReady As Boolean = False

	''' <summary>
	''' Replaces both delegates. With no settings file this only takes effect if called before Init,
	''' because Init installs the XML handlers whenever the file exists and otherwise only when no
	''' loader is set yet.
	''' </summary>
	Public Sub SetHandler(fSave As Action(Of String, String), fLoad As Func(Of String, String, String))
		FuncLoadSetting = fLoad
		FuncSaveSetting = fSave
	End Sub

	Public Sub Init(strSettingsFile As String)
		mstrXmlFile = strSettingsFile
		' An existing file is loaded and the XML handlers replace any custom handler.
		If FileExist(strSettingsFile) Then
			'Standard XML handler
			FuncLoadSetting = AddressOf LoadSettingXML
			FuncSaveSetting = Sub(a, b) SaveSettingXML(a, b)
			moXmlDOM = New XmlDocument()
			moXmlDOM.Load(mstrXmlFile)
		Else
			'Nur wenn DB-Datei nicht XML ist: XML Handler laden (wenn kein Custom-Handler geladen)
			If FuncLoadSetting Is Nothing Then
				'Standard XML handler
				FuncLoadSetting = AddressOf LoadSettingXML
				FuncSaveSetting = Sub(a, b) SaveSettingXML(a, b)
				moXmlDOM = New XmlDocument()

				Dim oNewElement As XmlElement = moXmlDOM.CreateElement("xml")
				moXmlDOM.AppendChild(oNewElement)
			End If
		End If
		' Seeds defaults with bOverwrite False, so SaveSetting writes only where IsBad rejects the
		' current value. Through the XML handler an empty default only creates an empty element in
		' memory, because SaveSettingXML finds the inner text already "" and returns before
		' saving; only the non-empty defaults DataPath and UpdatePath can trigger a file write
		' here, e.g. DataPath = ApplicationDir & "\data\".
		SaveSetting("DataPath", CommandLine.ApplicationDir & "\data\", False)
		SaveSetting("DSN", "", False)
        SaveSetting("UpdatePath", CommandLine.ApplicationDir & "\support\", False)
        SaveSetting("UID", "", False)
        SaveSetting("DBType", "", False)
        SaveSetting("WebDSN", "", False)
        'Nur falls PostgresDSN noch nie gesetzt wurde, wird der leere Wert gesetzt. Verhindert Überschreiben des korrekten Wertes in configmgmt.
        SaveSetting("PostgresDSN", "", False)

    End Sub

    ''' <summary>
    ''' The path passed to Init; every XML save and backup targets it.
    ''' </summary>
    Public ReadOnly Property SettingsFilePath As String
		Get
			Return mstrXmlFile
		End Get
	End Property

	Public Property DSN As String
		Get
			' A DSN set through SetTemporaryDSN takes precedence and is never written to the
			' settings.
			If mstrTemporaryDSN IsNot Nothing Then
				Return mstrTemporaryDSN
			Else
				' The stored value is decoded and cached; while the cache is empty the setting is
				' read and decoded again.
				If String.IsNullOrEmpty(mstrDSN) Then
					mstrDSN = DecodeDSN(LoadSetting("DSN", ""))
				End If
				Return mstrDSN
			End If
		End Get
		Set(strValue As String)
            ' The form written depends on the value cached before this assignment: if it carries
            ' the marker the new value is encrypted, otherwise it is written as passed and cached
            ' decoded. Example: cache "Server=a", new "Server=b" is written as "Server=b".
            Dim bEncryptedDSN As Boolean = IsEncryptedDSN(mstrDSN)
            Me.mstrDSN = strValue
            If bEncryptedDSN Then
                SaveSetting("DSN", EncodeDSN(strValue), True)
            Else
                SaveSetting("DSN", strValue, True)
                mstrDSN = DecodeDSN(strValue)
            End If
        End Set
    End Property

    Private Function IsEncryptedDSN(strValue As String) As Boolean
        ' True only for non-Nothing text that begins with the marker.
        Return strValue IsNot Nothing AndAlso strValue.StartsWith(cstr_DSN_CRYPT_MARKER)
    End Function

    Public Function EncodeDSN(value As String) As String
        ' Nothing and values that already carry the marker come back unchanged, so encoding twice
        ' does not wrap a value twice.
        If value Is Nothing OrElse value.StartsWith(cstr_DSN_CRYPT_MARKER) Then Return value
        ' Matches case-insensitively a timeout that follows a semicolon, so the timeout stays
        ' readable outside the encrypted part; a timeout at the very start, with no leading
        ' semicolon, is encrypted with the rest.
        Dim timeoutRegex As New Regex(";Connect Timeout=\d+", RegexOptions.IgnoreCase)
        Dim connectTimeoutValue As String = ""
        Dim valueWithoutTimeout As String
        Dim match As Match = timeoutRegex.Match(value)
        If match.Success Then
            ' Replace removes every timeout occurrence, while only the first match is appended
            ' again after "$".
            valueWithoutTimeout = timeoutRegex.Replace(value, "")
            connectTimeoutValue = "$" & match.Value
        Else
            valueWithoutTimeout = value
        End If

        ' Example: "Server=s;Connect Timeout=30" becomes the marker, the encryption of "Server=s",
        ' then "$;Connect Timeout=30".
        Return cstr_DSN_CRYPT_MARKER + clCryptoAPI.EncryptSymmetricAes(valueWithoutTimeout, cstr_DSN_CRYPT_SALT) + connectTimeoutValue
    End Function

    Private Function DecodeDSN(value As String) As String
        ' Reverses EncodeDSN; Nothing and unmarked values come back unchanged.
        If value Is Nothing OrElse Not value.StartsWith(cstr_DSN_CRYPT_MARKER) Then Return value

        Dim strippedValue As String = value.Substring(cstr_DSN_CRYPT_MARKER.Length)
        Dim connectTimeoutValue As String = ""
        ' Splitting at the first "$" or ";" into at most two parts separates ciphertext from
        ' timeout. Example: "CIPHER$;Connect Timeout=30" gives "CIPHER" and ";Connect Timeout=30",
        ' which TrimStart and the added ";" turn back into ";Connect Timeout=30". The split
        ' assumes the ciphertext contains neither character.
        Dim components As String() = strippedValue.Split(New Char() {"$"c, ";"c}, 2)
        If components.Length > 1 Then
            strippedValue = components(0)
            'timeout extra händeln
            connectTimeoutValue = ";" + components(1).TrimStart(";"c)
        End If

        Return clCryptoAPI.DecryptSymmetricAes(strippedValue, cstr_DSN_CRYPT_SALT) + connectTimeoutValue
    End Function

	Public Property AzureTenantID As String
		Get
			' Stored locally under the property name itself.
			Return LoadSetting(NameOf(AzureTenantID), "")
		End Get
		Set(value As String)
			SaveSetting(NameOf(AzureTenantID), value)
			' The new tenant is also passed on to mdMicrosoftEntraID right after it is saved.
			mdMicrosoftEntraID.SetEntraIdTenant(value)
		End Set
	End Property

	Public Property WebDSN As String
		Get
			' Same lazy decoded cache as DSN.
			If String.IsNullOrEmpty(mstrWebDSN) Then
                mstrWebDSN = DecodeDSN(LoadSetting("WebDSN", ""))
            End If
            Return mstrWebDSN
        End Get
        Set(value As String)
            ' The file always gets the marker form, since EncodeDSN passes marked input through
            ' unchanged; the cache ends up holding value as passed, because DecodeDSN returns
            ' unmarked text unchanged.
            Dim bEncryptedDSN As Boolean = IsEncryptedDSN(value)
            Me.mstrWebDSN = value
            SaveSetting("WebDSN", EncodeDSN(value), True)
            If Not bEncryptedDSN Then mstrWebDSN = DecodeDSN(value)
        End Set
    End Property

    Public Property MimevelLiveRemoteDbDSN As String
        Get
            If String.IsNullOrEmpty(mstrMimevelLiveRemoteDbDSN) Then
                mstrMimevelLiveRemoteDbDSN = DecodeDSN(LoadSetting("MimevelLiveRemoteDbDSN", ""))
            End If
            Return mstrMimevelLiveRemoteDbDSN
        End Get
        Set(value As String)
            ' Same scheme as DSN: whether the new value is encrypted follows the marker on the
            ' previously cached value.
            Dim bEncryptedDSN As Boolean = IsEncryptedDSN(mstrMimevelLiveRemoteDbDSN)
            Me.mstrMimevelLiveRemoteDbDSN = value
            If bEncryptedDSN Then
                SaveSetting("MimevelLiveRemoteDbDSN", EncodeDSN(value), True)
            Else
                SaveSetting("MimevelLiveRemoteDbDSN", value, True)
                mstrMimevelLiveRemoteDbDSN = DecodeDSN(value)
            End If
        End Set
    End Property

    Public Property PostgresDSN As String
        Get
            If String.IsNullOrEmpty(mstrPostgresDSN) Then
                mstrPostgresDSN = DecodeDSN(LoadSetting("PostgresDSN", ""))
            End If
            Return mstrPostgresDSN
        End Get
        Set(value As String)
            ' Written in marker form like WebDSN; a marked input is cached decoded, a plain one as
            ' passed.
            Dim bEncryptedDSN As Boolean = IsEncryptedDSN(value)
            Me.mstrPostgresDSN = value
            SaveSetting("PostgresDSN", EncodeDSN(value), True)
            If bEncryptedDSN Then mstrPostgresDSN = DecodeDSN(value)
        End Set
    End Property

    ''' <summary>
    ''' Sets the session-only override returned by the DSN getter; passing Nothing clears it.
    ''' </summary>
    Friend Sub SetTemporaryDSN(mstrDSN As String)
        Me.mstrTemporaryDSN = mstrDSN
    End Sub


    Public Property UpdatePath As String
		Get
			' InitDB keeps this in step with DBProps.UpdatePath.
			Return LoadSetting("UpdatePath", "")
		End Get
		Set(value As String)
			SaveSetting("UpdatePath", value)
		End Set
	End Property

	Public Property DataPath As String
		Get
			Return LoadSetting("DataPath", "")
		End Get
		Set(value As String)
			SaveSetting("DataPath", value)
		End Set
	End Property

	Friend Sub SetSettingsUIDFromDb(strUid As String)
		' Session override returned by the UID getter; it is not written to the settings by
		' itself.
		Me.mstrUID = strUid
	End Sub

	Public Property UID As String
		Get
			If mstrUID IsNot Nothing Then Return mstrUID
			Return LoadSetting("UID", "")
		End Get
		Set(value As String)
			' Writes only while the stored UID counts as bad by IsBad, so an existing owner id is
			' kept; InitDB writes a database UID straight through SaveSettingXML when it has to
			' replace it.
			If IsBad(MakeText(LoadSetting("UID", ""))) Then SaveSetting("UID", value)
		End Set
	End Property

	Public ReadOnly Property SetupUsername As String
		Get
			' The Setup.* keys are only read here; with the XML handler they are child elements
			' with a dot in their name.
			Return LoadSetting("Setup.Username", "")
		End Get
	End Property
	Public ReadOnly Property SetupPassword As String
		Get
			Return LoadSetting("Setup.Password", "")
		End Get
	End Property
	Public ReadOnly Property SetupApiKey As String
		Get
			Return LoadSetting("Setup.ApiKey", "")
		End Get
	End Property
	Public ReadOnly Property SetupCreateDB As Boolean
		Get
			' Defaults to "false" when the key is absent.
			Return MakeBool(LoadSetting("Setup.CreateDB", "false"))
		End Get
	End Property
	Public ReadOnly Property SetupEnvironment As mdPublicEnums.enEnvironmentType
		Get
			Try
				' An environment text the converter rejects falls back to DEV through the catch.
				Return clDBProperties.clEnvironmentTypeConverter.Instance.ValueFromString(LoadSetting("Setup.Environment", "DEV"))
			Catch ex As Exception
				Return mdPublicEnums.enEnvironmentType.DEV
			End Try
		End Get
	End Property
	Public ReadOnly Property BackgroundWorker As Boolean
		Get
			' Unlike SearchEngine, an empty default is handed to MakeBool.
			Return MakeBool(LoadSetting("BackgroundWorker", ""))
		End Get
	End Property
	Public ReadOnly Property SearchEngine As Boolean
		Get
			' The key is "SearchEngine.BackgroundWorker", while SearchEngineUrl reads
			' "Searchengine.Url"; XML element names are case-sensitive, so the two spellings
			' address different elements.
			Return MakeBool(LoadSetting("SearchEngine.BackgroundWorker", "false"))
		End Get
	End Property

	Public ReadOnly Property SearchEngineUrl As String
		Get
			Return LoadSetting("Searchengine.Url", "")
		End Get
	End Property

	Public Property DBType As clDataEngine.enDBType
		Get
			Dim oDBType As clDataEngine.enDBType
			' An empty or unknown stored text leaves TryParse with the enum's default value, which
			' is then returned.
			[Enum].TryParse(Of clDataEngine.enDBType)(LoadSetting("DBType", ""), oDBType)
			Return oDBType
		End Get
		Set(value As clDataEngine.enDBType)
			Dim eOldDBType As clDataEngine.enDBType
			[Enum].TryParse(Of clDataEngine.enDBType)(LoadSetting("DBType", ""), eOldDBType)
			' Acts only on a change: saves the name and replaces mdGlobals.DBLayer with the
			' matching layer; both Postgres types share clDBLayerPostgres, and any other value
			' changes only the stored setting.
			If eOldDBType <> value Then
                SaveSetting("DBType", value.ToString())
                If value = clDataEngine.enDBType.SQL_SQLSERVER Then
                    mdGlobals.DBLayer = New clDBLayerSQLServer
                ElseIf value = clDataEngine.enDBType.SQL_Postgres OrElse value = clDataEngine.enDBType.SQL_WebPostgres Then
                    mdGlobals.DBLayer = New clDBLayerPostgres(False)
                ElseIf value = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb Then
                    mdGlobals.DBLayer = New clDBLayerMimevelLiveRemoteDb
                End If
            End If
		End Set
	End Property

	Private Sub SaveSetting(strKey As String, strValue As String, Optional bOverwrite As Boolean = True)
		' With bOverwrite False the writer is called only when the current value counts as bad,
		' which lets Init seed defaults without replacing stored ones.
		If bOverwrite OrElse IsBad(LoadSetting(strKey, "")) Then
			FuncSaveSetting(strKey, strValue)
		End If
	End Sub

	Private Function LoadSetting(strKey As String, Optional strDefaultValue As String = "") As String
		' Without a loader the default comes back; a Nothing result is passed through and every
		' other result goes through FixPath.
		If FuncLoadSetting Is Nothing Then Return strDefaultValue
		Dim strResult As String = FuncLoadSetting(strKey, strDefaultValue)
		If strResult Is Nothing Then Return Nothing
		Return FixPath(strResult)
	End Function

	Private Sub SaveSettingsXmlWithRetries(strFileName As String)
		Dim retries As Int32 = 0
		Dim lastException As Exception = Nothing
		' Each failed save is logged and followed by a 500 ms pause; the number of attempts is
		' bounded by retries counted through IncAfter against 10.
		Do While IncAfter(retries, 1) < 10
			Try
				moXmlDOM.Save(strFileName)
				' Clearing the exception on success keeps an earlier failed attempt from being
				' rethrown below.
				lastException = Nothing
				Exit Do
			Catch ex As Exception
				LogError("clSettings.SaveSettingsXmlWithRetries", "Retrying after 500ms. Retry#" & retries & " strFileName=" & strFileName, ex.ToString)
				lastException = ex
				Threading.Thread.Sleep(500)
			End Try
		Loop
		' Reached with an exception only when no attempt succeeded; the last error is rethrown.
		If lastException IsNot Nothing Then Throw (lastException)
	End Sub

	Private Sub WriteFileWithRetries(strFileName As String, strContents As String)
		Dim retries As Int32 = 0
		Dim lastException As Exception = Nothing
		' Same retry scheme as SaveSettingsXmlWithRetries, for writing finished text.
		Do While IncAfter(retries, 1) < 10
			Try
				File.WriteAllText(strFileName, strContents)
				lastException = Nothing
				Exit Do
			Catch ex As Exception
				LogError("clSettings.WriteFileWithRetries", "Retrying after 500ms. Retry#" & retries & " strFileName=" & strFileName, ex.ToString)
				lastException = ex
				Threading.Thread.Sleep(500)
			End Try
		Loop
		If lastException IsNot Nothing Then Throw (lastException)
	End Sub

	Private Sub SaveSettingXML(strKey As String, strValue As String, Optional bOverwrite As Boolean = True)

		' Keys serve as element names and XPath steps, so a key that is not a valid XML name makes
		' this lookup throw.
		Dim oNode As XmlNode = moXmlDOM.SelectSingleNode("xml").SelectSingleNode(strKey)

		' Existence is tested through LoadSetting with a Nothing default; with the XML loader a
		' missing element returns that Nothing and the element is created here, unless the value
		' itself is Nothing.
		If LoadSetting(strKey, Nothing) Is Nothing Then
			If strValue Is Nothing Then Exit Sub
			oNode = moXmlDOM.CreateElement(strKey)
			moXmlDOM.SelectSingleNode("xml").AppendChild(oNode)
		End If

		' An unchanged value returns before anything is written, leaving file and backup
		' untouched.
		If oNode.InnerText = strValue Then Exit Sub
		If IsDBNull(strValue) Then Exit Sub

		oNode.InnerText = strValue

		' The first change per instance copies the current file to a ".backup-" file named with a
		' timestamp; a failed copy only shows an error and the save continues.
		If Not mbBackedUpOldSettings AndAlso FileExist(mstrXmlFile) Then
			Try
				File.Copy(mstrXmlFile, mstrXmlFile & ".backup-" & Date.Now.ToString("yyMMdd-HHmmss.ffff"))
			Catch ex As Exception
				ShowError("Could not backup current settings file " & mstrXmlFile & ": Error " & ex.Message & vbCrLf & "-> Please back it up yourself and press OK")
			End Try
			mbBackedUpOldSettings = True
		End If

		Try
			' The document goes to a temporary file first and is read back as text, so the
			' settings file is replaced only with complete content and only when that content
			' differs from the file.
			Dim tempFileName = GetTemporaryFileName("mimevelNET", True, "", "").BuildUp
			SaveSettingsXmlWithRetries(tempFileName)

			Dim strNewSettingsFileContents As String = File.ReadAllText(tempFileName)
			'Wenn strNewSettingsFileContents leer ist, sofort eine Meldung zeigen und die Verarbeitung abbrechen
			If File.Exists(mstrXmlFile) Then
				'Datei existiert bereits, nur schreiben wenn sich der Inhalt geändert hat
				If strNewSettingsFileContents <> File.ReadAllText(mstrXmlFile) Then
					' Content that would be empty shows an error and leaves the file as it is.
					If IsEmpty(strNewSettingsFileContents) Then
						ShowError(_T("The content of the settingfile would be empty, config management not available", Nothing))
                        Exit Sub
                    End If
					'Settings ohne leere DBType Children, da wir nie abspeichern wollen müssen, wenn die XML falsch ist.
					'Fehler in XML darf nicht weiter gegeben werden, da eAgenturWeb damit erst einen Fehler generiert, dann wiederhergestellt hat und deshalb unnötigen Configmanagement Backup erstellt um den Fehler wieder zu korrigieren.
					Dim isEdited As Boolean = False
					' Empty or whitespace-only DBType elements anywhere in the document are
					' removed from the document itself, so they also vanish from memory; the
					' document is then saved to a new temporary file. This runs only when the file
					' exists and its content differs.
					For Each oNode In moXmlDOM.SelectNodes("//DBType[not(normalize-space())]")
						oNode.ParentNode.RemoveChild(oNode)
						isEdited = True
					Next
					If isEdited Then
						tempFileName = GetTemporaryFileName("mimevelNET", True, "", "").BuildUp
						moXmlDOM.Save(tempFileName)
						strNewSettingsFileContents = File.ReadAllText(tempFileName)
					End If
					Try
						WriteFileWithRetries(mstrXmlFile, strNewSettingsFileContents)
					Catch ex As UnauthorizedAccessException
						' When access is denied, TryKillOrRename is tried on the file before one
						' more write with retries.
						TryKillOrRename(mstrXmlFile)
						WriteFileWithRetries(mstrXmlFile, strNewSettingsFileContents)
					End Try
				End If
			Else
				' A file that does not exist yet is written once the content is non-empty.
				If IsEmpty(strNewSettingsFileContents) Then
					ShowError(_T("The content of the settingfile would be empty, config management not available", Nothing))
                    Exit Sub
                End If
				WriteFileWithRetries(mstrXmlFile, strNewSettingsFileContents)
            End If
		Catch ex As Exception
			' Any other failure is shown with the file name and not thrown to the caller.
			ShowError(ex, _TF("Die Datei {0} konnte nicht durch eine aktualisierte Version ersetzt werden", mstrXmlFile), True)
		End Try

	End Sub

	Private Function LoadSettingXML(strKey As String, Optional strDefaultValue As String = "") As String
		Try
			' Returns the element's inner text, or the default when the element is missing or the
			' lookup throws, e.g. for a key that is not a valid XPath step.
			Dim oNode As XmlNode = moXmlDOM.SelectSingleNode("xml").SelectSingleNode(strKey)
			If oNode Is Nothing Then Return strDefaultValue
			Return oNode.InnerText

		Catch ex As Exception
			Return strDefaultValue
		End Try
	End Function

	''' <summary>
	''' Database parameter object, replaced by a new instance on each InitDB call.
	''' </summary>
	Public Property DBProps As clDBProperties

	''' <summary> Die Einstellungen des Mietentwicklung-Forecasts (Datenschlüssel der Zeitreihen); sie stehen in DBProps.</summary>
	Public ReadOnly Property ForecastAndPlanningDBProps As clDBProperties
		Get
			Return DBProps
		End Get
	End Property

	''' <summary>
	''' Set by InitDB; without it the database members throw, return defaults or exit, depending on
	''' the member.
	''' </summary>
	Private moDataEngine As clDataEngine


	Public Sub InitDB(oDataEngine As clDataEngine)
		moDataEngine = oDataEngine
		' Fresh properties are created on each call, so values cached in an earlier DBProps object
		' are not carried over.
		DBProps = New clDBProperties

        DBSettingsReady = oDataEngine IsNot Nothing

		' Path reconciliation is skipped for the remote database layer.
		If Not mdGlobals.DBLayer.MimevelLiveRemoteDb Then
			If String.IsNullOrEmpty(DBProps.UpdatePath.FixedPathValue) Then
				DBProps.UpdatePath.Value = UpdatePath
			Else
				If DBProps.UpdatePath.FixedPathValue <> UpdatePath Then
					UpdatePath = DBProps.UpdatePath.Value
				End If
			End If
		End If

		' A database UID that differs from its default and from the local one becomes the session
		' override and is written straight to the XML document, past both the handler and the
		' once-only rule of the UID setter.
		If DBProps.UID.Value <> DBProps.UID.GetDefaultValue Then
			If DBProps.UID.Value <> UID Then
				SetSettingsUIDFromDb(DBProps.UID.Value)
				Me.SaveSettingXML("UID", DBProps.UID.Value)
			End If
		End If

		If DBProps.UID.Value <> UID Then
			' The setter then writes only if the stored UID is still bad.
			UID = DBProps.UID.Value
		End If

		If Not mdGlobals.DBLayer.MimevelLiveRemoteDb Then
			' DataPath flows only from local to database, and only while the database value is
			' empty.
			If IsEmpty(DBProps.DataPath.FixedPathValue) Then
				If DBProps.DataPath.FixedPathValue <> DataPath Then
					DBProps.DataPath.Value = DataPath
				End If
			End If
		End If
    End Sub

    ''' <summary>
    ''' Global settings live in the table named by enPM_tName; user settings in
    ''' Config_UP_UserParameters, keyed by key and logon user.
    ''' </summary>
    Public Enum enSettingType
		enGlobalSetting
		enUserSetting
    End Enum
    Public Function LoadDBSetting(strKey As String, Optional strDefaultValue As String = Nothing,
									Optional bDecode As Boolean = True,
									Optional nSettingType As enSettingType = enSettingType.enGlobalSetting) As String
        Dim strSQL As String = Nothing

        ' Throws instead of returning the default when no data engine is set.
        If moDataEngine Is Nothing Then
            'Die Einstellung konnte nicht geladen werden, da keine Datenbankverbindung besteht!
            Throw New MimevelException("Die Einstellung " & strKey & " konnte nicht geladen werden, da keine Datenbankverbindung besteht!")
		End If

		Dim params As New List(Of DbParameter)
		' The user branch adds the logon user as a second parameter; both branches filter by the
		' parameterized key.
		Select Case nSettingType
			Case enSettingType.enGlobalSetting
				strSQL = "Select " & enPM_tPM_FID_Value & " FROM " & enPM_tName & " WHERE " & enPM_tPM_FID_Key & " = @key"
			Case enSettingType.enUserSetting
				strSQL = "Select UP_Value FROM Config_UP_UserParameters WHERE UP_Key = @key And UP_Username = @user"
				params.Add(DBLayer.NewParameter("user", User.LogonUserID))
		End Select

		params.Add(DBLayer.NewParameter("key", strKey))

		' Sequential access reads column 0 once; the Using disposes the reader before each return.
		Using oDr As DbDataReader = moDataEngine.ExecLayer.ExecuteDataReader(strSQL, params, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

			If oDr IsNot Nothing Then
				If oDr.Read Then
					If bDecode Then
						Return Decode(MakeText(oDr.GetValue(0)))
					Else
						Return MakeText(oDr.GetValue(0))
					End If
				End If
			End If

		End Using

		' Reached when no reader came back or no row matched the key.
		Return strDefaultValue

	End Function

	Public Function LoadDBSettings(Optional nSettingType As enSettingType = enSettingType.enGlobalSetting) As Dictionary(Of String, String)
		' The global XmlEncodeDatabaseFields flag is set first through the global Settings object:
		' from the stored text when present, otherwise True only for databases that
		' clDBProperties.IsNewDb reports as not new. That call already throws when the global
		' object has no data engine.
		Dim encode As String = Settings.LoadDBSetting("XmlEncodeDatabaseFields", "", False, enSettingType.enGlobalSetting)
		If IsNotEmpty(encode) Then
			XmlEncodeDatabaseFields = MakeBool(encode)
		Else
			XmlEncodeDatabaseFields = Not clDBProperties.IsNewDb
		End If

		Dim oDct As New Dictionary(Of String, String)
		If moDataEngine Is Nothing Then
            'Die Einstellungen konnten nicht geladen werden, da keine Datenbankverbindung besteht!
            Throw New MimevelException("Die Einstellungen konnten nicht geladen werden, da keine Datenbankverbindung besteht!")
		End If

		Dim params As New List(Of System.Data.Common.DbParameter)
		Dim strSQL As String = Nothing
		Select Case nSettingType
			Case enSettingType.enGlobalSetting
				strSQL = "Select " & enPM_tPM_FID_Key & ", " & enPM_tPM_FID_Value & " FROM " & enPM_tName
			Case enSettingType.enUserSetting
				strSQL = "Select UP_Key, UP_Value FROM Config_UP_UserParameters WHERE UP_Username = @user"
				params.Add(DBLayer.NewParameter("user", User.LogonUserID))
		End Select

		' Every row's value is decoded; keys are lower-cased, rows with empty keys skipped, and
		' keys that differ only in case keep the last row read.
		For Each oRow As DataRow In moDataEngine.ExecLayer.ExecuteDataTable(strSQL, params, Nothing, True, -1).Rows
			Dim strKey As String = MakeText(oRow(0))
			Dim strValue As String = Decode(MakeText(oRow(1)))
			If IsNotEmpty(strKey) Then
				oDct(strKey.ToLower) = strValue
			End If
		Next

		Return oDct

	End Function

	Public Sub SaveDBSetting(strKey As String, strValue As String,
								Optional bEncode As Boolean = True, Optional bAddNew As Boolean = False,
								Optional nSettingType As enSettingType = enSettingType.enGlobalSetting,
								Optional strCategory As String = Nothing)
		' Throws when no data engine is set, before any encoding or lookup.
		If moDataEngine Is Nothing Then
            'Die Einstellung konnte nicht gespeichert werden, da keine Datenbankverbindung besteht!
            Throw New MimevelException("Die Einstellung " & strKey & " konnte nicht gespeichert werden, da keine Datenbankverbindung besteht!")
		End If

		Dim bConfigmanagementParamTag As Boolean = False
		' Encoding happens before the existence check, and the same flag decides whether the old
		' value is decoded.
		If bEncode Then strValue = Encode(strValue)

		' The sentinel tells a missing row from a stored empty value; an existing row forces an
		' UPDATE, so bAddNew matters only for new keys, and a new key with bAddNew False runs an
		' UPDATE that matches no row.
		Dim strOldValue As String = LoadDBSetting(strKey, "<NOTEXISTING>", bEncode, nSettingType)
		If strOldValue = "<NOTEXISTING>" Then
			strOldValue = Nothing
		Else
			bAddNew = False
		End If

		Dim strSQL As String = Nothing
		Dim params As New List(Of DbParameter)
		Dim strSaveModule As String = Nothing
		Select Case nSettingType
			Case enSettingType.enGlobalSetting
				' Without a given category it comes from the CategoryAttribute of the
				' clDBProperties property named like the key; the two FE_Version keys built from
				' VersionSettingName map to FrontEndVersionNET and FrontEndForceDowngrade. A
				' ConfigmanagementSetting attribute marks the key for the config hash step below.
				If strCategory Is Nothing Then
					strCategory = ""
					'Retrieve category from DBProperties
					Dim oPI As PropertyInfo = GetType(clDBProperties).GetProperty(strKey, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
					'Changes to the Version Setting of the Frontends should appear in another category
					If strKey.StartsWith("FE_Version") Then
						If strKey = VersionSettingName Then
							oPI = GetType(clDBProperties).GetProperty(NameOf(clDBProperties.FrontEndVersionNET))
						End If
						If strKey = (VersionSettingName & "_Downgrade") Then
							oPI = GetType(clDBProperties).GetProperty(NameOf(clDBProperties.FrontEndForceDowngrade))
						End If
					End If
					If oPI IsNot Nothing Then
						Dim oAttributes As Object() = oPI.GetCustomAttributes(GetType(CategoryAttribute), False)
						If oAttributes.Length > 0 Then
							strCategory = (DirectCast(oAttributes(0), CategoryAttribute)).Category
						End If
						oAttributes = oPI.GetCustomAttributes(GetType(clDBProperties.ConfigmanagementSetting), False)
						If oAttributes.Length > 0 Then bConfigmanagementParamTag = True
					Else
						'View DBProperties for CONST_XmlTagData for decision which setting gets which category assigned
						If strKey.StartsWith("ImportBag") Then
							strCategory = "Import"
						ElseIf strKey.StartsWith("CounterPattern") Then
							strCategory = "Zähler"
						ElseIf strKey.StartsWith("DynamicValue_") Then
							strCategory = cstrParametersOwner
						ElseIf strKey = "XmlEncodeDatabaseFields" Then
							strCategory = cstrParametersOwner
						End If
					End If
				End If
				' The UPDATE also rewrites the category, so a stored category is replaced by the
				' derived one.
				params.Add(DBLayer.NewParameter("category", strCategory))

				If bAddNew Then
					strSQL = "INSERT INTO " & enPM_tName &
								" ( " & enPM_tPM_FID_Key & ", " & enPM_tPM_FID_Value & ", " & enPM_tPM_FID_Category & ", " & enPM_tPM_FID_Owner & ", " & enPM_tPM_FID_Changed & ")" &
								" VALUES (@key, @value, @category, @owner, @changed)"
				Else
					strSQL = "UPDATE " & enPM_tName &
								" SET " & enPM_tPM_FID_Value & " = @value, " & enPM_tPM_FID_Category & " = @category, " & enPM_tPM_FID_Owner & " = @owner, " & enPM_tPM_FID_Changed & " = @changed WHERE " & enPM_tPM_FID_Key & " = @key"
				End If
				' Module code for the change-right check and for the change event's row
				' identifier; the check runs before the statement executes.
				strSaveModule = "93"
				params.Add(DBLayer.NewParameter("owner", cstrParametersOwner))
				clDataEngine.RequiresDatabaseChangeRight(strSaveModule)
			Case enSettingType.enUserSetting
				params.Add(DBLayer.NewParameter("user", User.LogonUserID))

				If bAddNew Then
					strSQL = "INSERT INTO Config_UP_UserParameters ( UP_ID, UP_Key, UP_Value, UP_Username, UP_Owner, UP_Changed)" &
								" VALUES (@id, @key, @value, @user, @owner, @changed)"
					' A new user row takes its id from counter "9I", the same code used as its
					' module.
					params.Add(DBLayer.NewParameter("id", clCounter.GetInstance.CounterValue(moDataEngine, "9I")))
				Else
					strSQL = "UPDATE Config_UP_UserParameters Set UP_Value = @value, UP_Owner = @owner, UP_Changed = @changed" &
								" WHERE UP_Key = @key  AND UP_Username = @user"
				End If
				' User rows record the local UID as owner, global rows the constant owner.
				params.Add(DBLayer.NewParameter("owner", Settings.UID))
				strSaveModule = "9I"
		End Select

		params.Add(DBLayer.NewParameter("key", strKey))
		' Nothing is stored as DBNull, and the changed flag is set on every write.
		params.Add(DBLayer.NewParameter("value", IIf(Of Object)(strValue Is Nothing, DBNull.Value, strValue)))
		params.Add(DBLayer.NewParameter("changed", True))

		moDataEngine.ExecLayer.ExecuteWithParameters(strSQL, params, True, 0)

		' Change logging and config hashing run only once clSystemBoot reports the data engine
		' initialized; the row identifier uses the constant owner for both setting types.
		If clSystemBoot.IsDataEngineInitialized Then
			Dim oRowIdentifier As New clRowIdentifier(strKey, cstrParametersOwner, strSaveModule)
			clDataChangeEvent_Logger.LogEvent(moDataEngine.ExecLayer,
												oRowIdentifier,
												If(bAddNew, clDataChangeEventMgr.enChangeEventMessageType.AddNew, clDataChangeEventMgr.enChangeEventMessageType.Update),
												User?.UserID, strOldValue, strValue, Date.MinValue, Nothing)

			If bConfigmanagementParamTag = True Then
				Dim oDataBlock = New clDataBlock(moDataEngine, New clCache(), "clSettings Set Config Data")
				' A flagged setting is reread as a row, given owner "configuration" and recorded
				' with file name and hash through clDataChangeEvent_ConfigHash.
				Dim oRowData As clRowData = ChangeOwnerInConfigurationRow(oDataBlock.QueryRow(oRowIdentifier, False), "configuration")
				clDataChangeEvent_ConfigHash.SetConfigElement(oDataBlock, oRowData, GetFileName(oRowData, ""), GetGitHash(oRowData))
			End If
		End If

		' For global settings the remote cache is refreshed on another thread, only for service
		' versions above 5.31.0323; errors there are logged and never reach the caller.
		If nSettingType = enSettingType.enGlobalSetting Then
			'update MimevelLive Cache
			StartInThread(Sub()
							  Try
								  If GetMimevelLiveVersion() > New Version("5.31.0323") Then
									  MimevelLiveClient.RefreshCache(CType(1, Global.mimevel.apiclient.mimevelLive.backoffice.api.v1.system.cache.RefreshCacheType))
								  End If
							  Catch ex As Exception
								  LogException("clSetttings.SaveDBSetting", ex)
							  End Try
						  End Sub)
		End If

	End Sub

	Friend Sub SetDBSettingNoLogWithAutoCreate(strKey As String, strCategory As String, strValue As String)
		' Upserts a global setting in one batch: the INSERT adds the row only when the key is
		' missing, and the UPDATE then sets the values, so the row ends the same either way. No
		' right check, change event, config hash or cache refresh happens, the untraced execution
		' is used, and moDataEngine is used without a check.
		Dim strNoLogSQL As String = "INSERT INTO " & enPM_tName &
							" ( " & enPM_tPM_FID_Key & ", " & enPM_tPM_FID_Value & ", " & enPM_tPM_FID_Category & ", " & enPM_tPM_FID_Owner & ", " & enPM_tPM_FID_Changed & ") " & vbCrLf &
						  vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  SELECT @key, @value, @category, @owner, @changed WHERE NOT EXISTS (SELECT * FROM " & enPM_tName & " AS PM2 WHERE PM2." & enPM_tPM_FID_Key & " = @key);" & vbCrLf &
						  vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  UPDATE " & enPM_tName &
								" SET " & enPM_tPM_FID_Value & " = @value, " & enPM_tPM_FID_Category & " = @category, " & enPM_tPM_FID_Owner & " = @owner, " & enPM_tPM_FID_Changed & " = @changed WHERE " & enPM_tPM_FID_Key & " = @key"
		Dim params As New List(Of DbParameter)
		params.Add(DBLayer.NewParameter("key", strKey))
		params.Add(DBLayer.NewParameter("value", IIf(Of Object)(strValue Is Nothing, DBNull.Value, strValue)))
		params.Add(DBLayer.NewParameter("category", strCategory))
		params.Add(DBLayer.NewParameter("owner", cstrParametersOwner))
		params.Add(DBLayer.NewParameter("changed", True))
		moDataEngine.ExecLayer.ExecuteWithParametersNoTrace(strNoLogSQL, params, True, 0)
	End Sub

	Public Sub DeleteDBSetting(strKey As String)
		' Returns quietly without a data engine; it touches global parameters only and logs no
		' change event.
		If moDataEngine Is Nothing Then Exit Sub
		Dim strSQL As String = "delete from " & enPM_tName & " where " & enPM_tPM_FID_Key & " = @key"
		Dim params As New List(Of DbParameter)
		params.Add(DBLayer.NewParameter("key", strKey))
		moDataEngine.ExecLayer.ExecuteWithParameters(strSQL, params, True, 0)
	End Sub

	Public ReadOnly Property Database As String
		Get
			' Empty until a data engine exists.
			If moDataEngine Is Nothing Then
				Return ""
			Else
				Return moDataEngine.DBInfo.Database
			End If
		End Get
	End Property

	Public ReadOnly Property Server As String
		Get
			' Static local, so the server name is fetched once per instance and kept once
			' non-empty; an empty result is fetched again on the next access.
			Static dns As String = ""
            If String.IsNullOrEmpty(dns) Then
                If moDataEngine IsNot Nothing Then
                    dns = MakeText(DBLayer.GetServername(moDataEngine))
                End If
            End If
            Return dns
        End Get
    End Property

    Public ReadOnly Property ServerDate As Date
        Get
            If moDataEngine Is Nothing Then Return Nothing
            ' Uses the SQL Server GetDate function; without an engine the Nothing return yields
            ' Date's default value.
            Return MakeDate(moDataEngine.ExecLayer.ExecuteScalar("SELECT GetDate()", Nothing, -1, True), Nothing)
        End Get
    End Property

    Public ReadOnly Property Products As String()
        Get
            Dim oProducts As New List(Of String)
            ' Any error is swallowed, leaving the owners read so far, or none, in the returned
            ' array.
            Try
                If moDataEngine IsNot Nothing Then
                    Dim oTable As DataTable = moDataEngine.ExecLayer.ExecuteDataTable("SELECT PR_Owner From Agentur_PR_Produkte", Nothing, Nothing, True, -1)
                    For Each oRow As DataRow In oTable.Rows
                        oProducts.Add(MakeText(oRow(0)))
                    Next
                End If
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
            Return oProducts.ToArray
        End Get
    End Property

    Default Public ReadOnly Property LicenseValue(strSQL As String) As Decimal
        Get
            ' Returns 0 without a data engine or on any error, otherwise the scalar result of the
            ' given SQL as Decimal.
            LicenseValue = 0D ' Standard

            Try
                If moDataEngine Is Nothing Then
                    Exit Property
                End If


                LicenseValue = MakeDecimal(moDataEngine.ExecLayer.ExecuteScalar(strSQL, Nothing, -1, True), Nothing)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shared, so one successful query serves every instance for the life of the process; while
    ''' still Nothing, the next access queries again.
    ''' </summary>
    Private Shared mLicValueContracts As Int32? = Nothing

    Public ReadOnly Property LicenseValueContracts As Int32
        Get
            ' A failed query is swallowed and the getter returns 0, leaving the cache empty for a
            ' later retry.
            If mLicValueContracts Is Nothing AndAlso moDataEngine IsNot Nothing Then
                Try
                    QueryLicValue()
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
            If mLicValueContracts IsNot Nothing Then Return mLicValueContracts.Value
            Return 0
        End Get
    End Property

    Private Shared mLicValueVolume As Int32? = Nothing

    Public ReadOnly Property LicenseValueVolume As Int32
        Get
            If mLicValueVolume Is Nothing AndAlso moDataEngine IsNot Nothing Then
                Try
                    QueryLicValue()
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
            If mLicValueVolume IsNot Nothing Then Return mLicValueVolume.Value
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' One query fills both shared caches from a single row: the contract count and the summed
    ''' VT_Verssumme; if no row is read they stay Nothing.
    ''' </summary>
    Private Sub QueryLicValue()
        With moDataEngine.ExecLayer
            ' The quarter start uses integer division: in August ((8-1)/3*3)+1 = 7, so
            ' @QuartalErster is July 1. Open contract end and dissolution dates count as
            ' 2099-12-31; contracts must start by the quarter start and end no earlier than
            ' January 1 of the previous year.
            Using oDr As DbDataReader = .ExecuteDataReader(<sql><![CDATA[
-- Query liefert die Anzahl der aktiven Verträge zum 31.12. des Vorjahres
DECLARE @Stichtag DATE = GetDate()
DECLARE @QuartalErster DATE = DATEFROMPARTS(Year(@Stichtag), ((Month(@Stichtag)-1) / 3  * 3) + 1, 1)
DECLARE @AktjahrErster DATE = DATEFROMPARTS(Year(@Stichtag), 1, 1)
DECLARE @VorjahrErster DATE = DATEFROMPARTS(Year(@Stichtag) - 1, 1, 1)
 
SELECT COUNT(*), Sum(VT_Verssumme)
FROM Agentur_VT_Vertraege
LEFT JOIN Agentur_PR_Produkte ON PR_Produktname = VT_Owner AND PR_Produktname = VT_Owner
LEFT JOIN Agentur_AD_Adressen ON AD_ID = PR_AddressID AND AD_Owner = PR_Vertrieb
WHERE
 
-- 1. Verträge die nicht storniert wurden
VT_DateStorno IS NULL
 
-- 2. nur Verträge die vor oder am 1.1. dieses Jahres begonnen haben (des Quartals weil laufende Auswertung)
AND VT_VertragsBeginn <= @QuartalErster
 
-- 3. nur Verträge die mindestens einen Tag aktiv waren
AND VT_VertragsBeginn <= IsNull(VT_VertragsEnde, '20991231')
 
-- 4. nur Verträge deren Vertragsende im Vorjahr oder später war (oder noch nicht erfolgt ist)
AND @VorjahrErster <= IsNull(VT_VertragsEnde, '20991231')
 
-- 5. nur Verträge deren Produktauflösung im Vorjahr oder später war (oder noch nicht erfolgt ist)
AND @VorjahrErster <= IsNull(AD_FirmaAufloesung,'20991231')
]]></sql>.Value, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

                If oDr.Read Then
                    mLicValueContracts = MakeInt(oDr.GetValue(0))
                    mLicValueVolume = MakeInt(oDr.GetValue(1))
                End If
            End Using
        End With
	End Sub

	Public ReadOnly Property LicenseSQLVersion As String
		Get
			Try
				If moDataEngine IsNot Nothing Then
					Return moDataEngine.ExecLayer.GetSQLVersion
				End If
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
			Return ""
		End Get
	End Property

	Public Sub ChangeOwner(Optional oForm As clFormWrapper = Nothing)

		Dim strNewOwner As String = String.Empty
		' Cancelling the input dialog ends without change.
		If TextInputBox(oForm, _T("Neue Besitzerkennung", Nothing), _T("Für diese Datenbank ändern, falls der Besitzer bereits existiert, werden die Daten zusammengeführt.", Nothing), strNewOwner, Nothing, Nothing) <> System.Windows.Forms.DialogResult.OK Then Return

        Dim oldUID = Settings.DBProps.UID.Value

        ' Empty input or the current owner id ends without change.
        If String.IsNullOrEmpty(strNewOwner) OrElse strNewOwner = oldUID Then Exit Sub

        Using oProgressCallback As New clProgressCallback(TableMap.Count, oForm)
            ' The database UID is set first and the data engine then moves the data, with progress
            ' over TableMap.Count steps; only when both succeed is the local UID updated, license
            ' and activation cleared and the application restarted.
            If Settings.DBProps.UID.SetValue(strNewOwner) AndAlso moDataEngine.ChangeOwner(oldUID, strNewOwner, enOwnerType.enOwnerVertrieb, oProgressCallback) Then
                ' The UID setter writes only if the stored UID is still bad.
                Settings.UID = strNewOwner
                ShowInfo(oForm, _T("Der Besitzer wurde geändert", Nothing),
                         _T("Die Anwendung wird jetzt neu gestartet!", Nothing),
                         Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                ClearLicenseAndActivation(False)
                RestartApp()
            Else
                ShowInfo(oForm, _T("Der Besitzer wurde nicht geändert", Nothing), _T("", Nothing),
                         Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            End If
        End Using

    End Sub

	Public Shared Function GetDBSettingsProperties(oDbProps As clDBProperties, showDeprecatedSettings As Boolean) As List(Of PropertyDescriptor)
		' Returns browsable descriptors of the object, leaving out hidden and deprecated ones
		' unless showDeprecatedSettings is True.
		Dim oPdc As PropertyDescriptorCollection = TypeDescriptor.GetProperties(oDbProps)
		Dim colSections As New List(Of PropertyDescriptor)

		For Each oProp As PropertyDescriptor In oPdc
			If oProp.IsBrowsable AndAlso Not IsHiddenAttribute(oProp, showDeprecatedSettings) Then
				colSections.Add(oProp)
			End If
		Next
		Return colSections
	End Function


	Private Shared Function IsHiddenAttribute(propertydescriptor As PropertyDescriptor, showDeprecatedSettings As Boolean) As Boolean
		For Each attr As Attribute In propertydescriptor.Attributes
			' With showDeprecatedSettings True nothing counts as hidden; otherwise a HiddenSetting
			' attribute, or a DeprecatedSetting whose IsDeprecated is True, hides the property.
			If TypeOf attr Is clDBProperties.DeprecatedSetting AndAlso DirectCast(attr, clDBProperties.DeprecatedSetting).IsDeprecated AndAlso showDeprecatedSettings = False Then
				Return True
			ElseIf TypeOf attr Is clDBProperties.HiddenSetting AndAlso showDeprecatedSettings = False Then
				Return True
			End If
		Next
		Return False
	End Function


    ''' <summary>
    ''' Eine Klasse zum Verarbeiten von WebSettings
    ''' Die WebSettings sind im XML-Format in der Datenbank gespeichert und
    ''' werden in diese Klasse eingelesen und von ihr gelesen oder auch verändert
    ''' </summary>
    <XmlType(TypeName:="websettings")>
    <JsonObject(Title:="websettings")>
    Public Class clWebSettings
		''' <summary>Kennung der Websettings die verschlüsselt sind</summary>
		Public Const cstr_ParamCryptoMarker As String = "$WSAES$"

        ''' <summary>
        ''' Reserved parameter keys read by clWebSetting.Deactivated and TestsystemUsed.
        ''' </summary>
        Public Const SETTING_DEACTIVATED As String = "deactivated"
        Public Const SETTING_USE_TESTSYSTEM As String = "useTestSystem"

        ''' <summary>
        ''' Gibt einen individuellen Token für die Benutzung von AESCrypto-Operationen
        ''' </summary>
        ''' <param name="strCategory">Kategorie des Webservers</param>
        ''' <param name="strName">Name des Webservers</param>
        ''' <param name="strKey">Feldwert</param>
        ''' <returns>Token</returns>
        Public Shared Function GetCryptoToken(strCategory As String, strName As String, strKey As String) As String
			' Empty category or name throws. The token joins URL-encoded category, name, key and
			' database UID with "__" and lower-cases it, e.g. "Mail", "Srv1", "Password" and UID
			' "AB" give "mail__srv1__password__ab"; renaming category or name, or another UID,
			' therefore changes the key.
			If String.IsNullOrEmpty(strCategory) OrElse String.IsNullOrEmpty(strName) Then Throw New MimevelException("Kategorie oder Name des Websettings ist leer")

			Return (UrlEncode(strCategory) & "__" & UrlEncode(strName) & "__" & UrlEncode(strKey) & "__" & UrlEncode(Settings.DBProps.UID.Value)).ToLower
		End Function

		''' <summary>
		''' Verschlüsselt einen ausgewählten Wert mit Hilfe des Kategorie-Namen-Tokens und des Schlüssels
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		''' <param name="strName">Name</param>
		''' <param name="StrKey">Schlüssel</param>
		''' <param name="strValue">Wert</param>
		''' <returns>Wert wenn nicht verschlüsselbar, andernfalls verschlüsselter Wert</returns>
		Public Shared Function EncryptValue(strCategory As String, strName As String, StrKey As String, strValue As String) As String
			Try
				' Empty values come back unchanged without encryption.
				If Not String.IsNullOrEmpty(strValue) Then
					Return cstr_ParamCryptoMarker & clCryptoAPI.EncryptSymmetricAes(strValue, GetCryptoToken(strCategory, strName, StrKey))
				End If
			Catch ex As Exception
				' With an empty name the token throws, so an error is shown and the plain value
				' returned; other failures are rethrown.
				If String.IsNullOrEmpty(strName) Then
					ShowError(_T("Geben Sie zuerst den Namen ein. Dieser wird für die Verschlüsselung verwendet.", Nothing))
				Else
					Throw
				End If
			End Try
			Return strValue
		End Function

		''' <summary>
		''' Entschlüsselt einen ausgewählten Wert mit Hilfe des Kategorie-Namen-Tokens und des Schlüssels
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		''' <param name="strName">Name</param>
		''' <param name="strKey">Schlüssel</param>
		''' <param name="strValue">Wert</param>
		''' <returns>Entschlüsselter Wert</returns>
		Public Shared Function DecryptValue(strCategory As String, strName As String, strKey As String, strValue As String) As String
			' Only marked values are decrypted; a failed decryption returns the text
			' "Decrypt-Error" instead of throwing, and unmarked values pass through.
			If Not String.IsNullOrEmpty(strValue) AndAlso strValue.StartsWith(cstr_ParamCryptoMarker) Then
				Try
					Return clCryptoAPI.DecryptSymmetricAes(strValue.Substring(cstr_ParamCryptoMarker.Length), GetCryptoToken(strCategory, strName, strKey))
				Catch ex As Exception
					Return "Decrypt-Error"
				End Try
			End If
			Return strValue
		End Function

		''' <summary>
		''' Konstruktur mit XML als Parameter
		''' </summary>
		''' <param name="strSettings">XML</param>
		Public Sub New(strSettings As String)
			SetXml(strSettings)
        End Sub

        ''' <summary>
        ''' Parsed settings; Nothing only until a constructor fills it.
        ''' </summary>
        Public colWebSettings As List(Of clWebSetting) = Nothing
		Private strSettings As String = ""

		Public Sub New()
			colWebSettings = New List(Of clWebSetting)()
		End Sub

		Public Sub SetXml(strXML As String)
			Me.strSettings = strSettings
			Try
				' Empty XML gives an empty list; XML the serializer rejects with
				' InvalidOperationException is logged and also gives an empty list, so parse
				' errors do not reach the caller.
				If String.IsNullOrEmpty(strXML) Then
					colWebSettings = New List(Of clWebSetting)()
				Else
					' Cached serializer for a list with root element "websettings".
					Dim oSer As XmlSerializer = GetCachedXmlSerializer(GetType(List(Of clWebSetting)), Nothing, {GetType(clWebSettingParam), GetType(clWebSetting)}, New XmlRootAttribute("websettings"), Nothing, Nothing)
					colWebSettings = DirectCast(oSer.Deserialize(New clXmlStringReader(strXML)), List(Of clWebSetting))
				End If
			Catch ex As System.InvalidOperationException
				LogException("Set WebserversettingsXML", ex)
				colWebSettings = New List(Of clWebSetting)()
			End Try
		End Sub


		''' <summary>
		''' StringWriter whose Encoding property reports the encoding passed in, instead of
		''' StringWriter's fixed UTF-16.
		''' </summary>
		Private Class clCustomEncodingStringWriter
			Inherits StringWriter
			Private mEncoding As Encoding = Nothing

			Public Sub New(oEncoding As Encoding)
				mEncoding = oEncoding
			End Sub

			Public Overrides ReadOnly Property Encoding() As Encoding
				Get
					Return mEncoding
				End Get
			End Property

		End Class

		Public Function GetXml() As String

			Dim writerSettings As New XmlWriterSettings()
			' The same Windows-1252 code page is used to write and to decode the bytes, so the
			' returned string matches what was serialized.
			writerSettings.Encoding = Encoding.GetEncoding(1252)
			writerSettings.Indent = True

			Using ms As New MemoryStream()
				Using writer As XmlWriter = XmlWriter.Create(ms, writerSettings)
					Dim emptyNamespace As New XmlSerializerNamespaces()
					emptyNamespace.Add("", "")

					' The declaration is written explicitly, with standalone="yes".
					writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")

					Dim oSer As XmlSerializer = GetCachedXmlSerializer(GetType(List(Of clWebSetting)), Nothing, {GetType(clWebSettingParam), GetType(clWebSetting)}, New XmlRootAttribute("websettings"), Nothing, Nothing)
					oSer.Serialize(writer, colWebSettings, emptyNamespace)

					Return writerSettings.Encoding.GetString(ms.ToArray)
				End Using
			End Using

			Return ""
		End Function

		''' <summary>
		''' Gibt alle Duplikate in den Websettings zurück 
		''' </summary>
		''' <returns>Dictionary: Kategorie / Name</returns>
		Public Function GetDuplicates() As Dictionary(Of String, String)
			Dim oHashtable As New Dictionary(Of String, String)

			' Names are grouped by category and a name that occurs more than once is recorded,
			' compared case-sensitively; a category with two different duplicated names makes Add
			' throw, since the category is the dictionary key.
			For Each oGroup In colWebSettings.GroupBy(Function(oSetting) oSetting.Category, Function(oSetting) oSetting.Name)
				For Each oName In oGroup.ToList().GroupBy(Function(strName) strName, Function(strName) strName).Where(Function(oList) oList.Count > 1)
					oHashtable.Add(oGroup.Key, oName.Key)
				Next
			Next

			Return oHashtable
		End Function

		''' <summary>
		''' Gibt die Kategorien zurück, bei den kein Name vergeben wurde
		''' </summary>
		''' <returns>Liste mit den betreffenden Kategorien</returns>
		Public Function GetEmptyNames() As List(Of String)
			Dim colCategories As New List(Of String)


			' Each category with at least one setting whose name is empty, listed once.
			colCategories.AddRange(
				colWebSettings.Where(Function(oSetting) IsEmpty(oSetting.Name)) _
					.Select(Function(oSetting) oSetting.Category) _
					.Distinct())

			Return colCategories
		End Function

		''' <summary>
		''' Gibt das Websetting anhand der Kategorie und des Namens zurück.
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		''' <param name="strName">Name des Webservers</param>
		''' <returns>Entsprechendes Websetting</returns>
		Public Function GetSingleWebSetting(strCategory As String, strName As String) As clWebSetting
			For Each oWebsetting In colWebSettings
				' Category and name match case-insensitively; deactivated entries are skipped and
				' the first active match wins.
				If String.Equals(oWebsetting.Category, strCategory, StringComparison.OrdinalIgnoreCase) _
					AndAlso String.Equals(oWebsetting.Name, strName, StringComparison.OrdinalIgnoreCase) _
					AndAlso Not oWebsetting.Deactivated Then
					Return oWebsetting
				End If
			Next
			Return Nothing
		End Function


		''' <summary>
		''' Gibt das Websetting anhand der Kategorie und des Namens zurück.
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		''' <param name="strName">Name des Webservers</param>
		''' <returns>Entsprechendes Websetting</returns>
		Public Shared Function GetWebSetting(strCategory As String, strName As String) As clWebSetting
			' DBProps.WebServerSettings is parsed anew on each call, so changes to the returned
			' object are not stored by themselves.
			Dim oSetting As New clWebSettings(Settings.DBProps.WebServerSettings.StringValue)
			Return oSetting.GetSingleWebSetting(strCategory, strName)
		End Function

		''' <summary>
		''' Gibt alle Websettings zurück
		''' </summary>
		''' <returns>Liste der Websettings</returns>
		Public Shared Function GetWebSettings() As List(Of clWebSetting)
			Dim colSettings As New List(Of clWebSetting)()

			' Active settings only, sorted by name with String.CompareTo, which is
			' culture-sensitive.
			If Not String.IsNullOrEmpty(Settings.DBProps.WebServerSettings.StringValue) Then
				Dim oSettings As New clWebSettings(Settings.DBProps.WebServerSettings.StringValue)
				For Each oWebSetting In oSettings.colWebSettings
					If Not oWebSetting.Deactivated Then
						colSettings.Add(oWebSetting)
					End If
				Next
			End If
			colSettings.Sort(Function(oSettingA, oSettingB) oSettingA.Name.CompareTo(oSettingB.Name))
			Return colSettings
		End Function

		''' <summary>
		''' Gibt alle Settings einer bestimmten Kategorie zurück
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		''' <returns>Liste der entsprechenden Websettings</returns>
		Public Shared Function GetWebSettingsOfCategory(strCategory As String) As List(Of clWebSetting)
			Dim colSettings As New List(Of clWebSetting)()
			If Not String.IsNullOrEmpty(Settings.DBProps.WebServerSettings.StringValue) Then
				Dim oSettings As New clWebSettings(Settings.DBProps.WebServerSettings.StringValue)
				For Each oWebSetting In oSettings.colWebSettings
					' Same as GetWebSettings restricted to one category, compared
					' case-insensitively.
					If String.Equals(oWebSetting.Category, strCategory, StringComparison.OrdinalIgnoreCase) Then
						If Not oWebSetting.Deactivated Then
							colSettings.Add(oWebSetting)
						End If
					End If
				Next
			End If
			colSettings.Sort(Function(oSettingA, oSettingB) oSettingA.Name.CompareTo(oSettingB.Name))
			Return colSettings
		End Function

	End Class

	''' <summary>
	''' Klasse für die Websettings
	''' </summary>
	<Serializable>
	<XmlType(TypeName:="settings")>
	<JsonObject(Title:="settings")>
	Public Class clWebSetting
        ''' <summary>Kategorie</summary>

        <XmlAttribute(AttributeName:="category")>
        <JsonProperty("category")>
        Public Property Category As String
        ''' <summary>Name</summary>
        <XmlAttribute(AttributeName:="name")>
        <JsonProperty("name")>
        Public Property Name As String
            Get
                Return mstrName
            End Get
            Set(value As String)
                ' Renaming re-encrypts password parameters: the new name is stored first, then
                ' their values are decrypted with the old name's token and written back through
                ' SetSetting, which encrypts with the new one. During deserialization the old name
                ' is Nothing, so loaded values are kept as they are.
                Dim strOldName As String = mstrName
                mstrName = value
                'Bei Namensänderung die Passwörter mit dem neuen Namen neu verschlüsseln
                If strOldName IsNot Nothing AndAlso Not strOldName.Equals(value) Then
                    For Each oParam In colSettings
                        If Not String.IsNullOrEmpty(oParam.Value) AndAlso oParam.Type = enWebSettingType.enPassword OrElse (oParam.Type = enWebSettingType.enStrongPassword OrElse oParam.Type = enWebSettingType.enUltraStrongPassword) Then
                            SetSetting(oParam.Key, clWebSettings.DecryptValue(Category, strOldName, oParam.Key, oParam.Value))
                        End If
                    Next
                End If
            End Set
        End Property
        Private mstrName As String = Nothing

        ''' <summary>Liste mit den einzelnen Parametern</summary>
        <XmlIgnore()>
        <JsonIgnore()>
        Public colSettings As New List(Of clWebSettingParam)
        ''' <summary>Liste mit Parametern (nur für Serialisierung)</summary>
        <XmlElement(ElementName:="setting")>
        <JsonProperty("setting")>
        Public Property arrSettings As clWebSettingParam()
            Get
                ' Only parameters with non-empty values are serialized, so empty parameters are
                ' dropped on save and are recreated by AddMissingParams.
                Return colSettings.FindAll(AddressOf FindSettingsParameters).ToArray
            End Get
            Set(value As clWebSettingParam())
				' Deserialization appends the parsed parameters to the current list.
				If value IsNot Nothing Then colSettings.AddRange(value)
			End Set
		End Property

		Public Sub New()
		End Sub

		''' <summary>
		''' Konstruktor mit Kategorie als Übergabewert
		''' </summary>
		''' <param name="strCategory">Kategorie</param>
		Public Sub New(strCategory As String)
			Me.Category = strCategory
        End Sub

        ''' <summary>
        ''' Liefert alle Websettings die gefunden werden können
        ''' und ausgefüllt sind
        ''' </summary>
        ''' <param name="oWebSetting">Individuelle Einstellung</param>
        ''' <returns>True wenn der Wert ausgefüllt ist, andernfalls false</returns>
        Private Function FindSettingsParameters(oWebSetting As clWebSettingParam) As Boolean
            ' Filter for arrSettings: keeps parameters with a non-empty value.
            Return Not String.IsNullOrEmpty(oWebSetting.Value)
        End Function

        ''' <summary>
        ''' Speichert ein Setting in den Einstellungen
        ''' </summary>
        ''' <param name="strKey">Name des Settings</param>
        ''' <param name="value">Parameter für das Setting</param>
        ''' <example>SetSetting("Port",PortNummer)</example>

        Public Sub SetSetting(strKey As String, value As Object)
			' Strings are trimmed. An existing key, matched case-sensitively, takes the value as
			' text, encrypted when its type is a password type; a new key is added without
			' encryption, typed enBool for Boolean values and enString otherwise.
			If TypeOf value Is String Then value = CStr(value).Trim()

			For Each oParam In colSettings
				If oParam.Key.Equals(strKey) Then
					oParam.Value = EncryptValue(oParam, MakeText(value))
					Exit Sub
				End If
			Next

			If TypeOf value Is [Boolean] Then
				colSettings.Add(New clWebSettingParam(strKey, value, enFieldType.enBool))
            Else
				colSettings.Add(New clWebSettingParam(strKey, value, enFieldType.enString))
			End If
		End Sub

        ''' <summary>
        ''' Verschlüsselt den Wert eines Parameters
        ''' </summary>
        ''' <param name="oParam">Parameter</param>
        ''' <param name="strValue">Wert</param>
        ''' <returns></returns>
        Private Function EncryptValue(oParam As clWebSettingParam, strValue As String) As String
            Try
                If Not String.IsNullOrEmpty(strValue) Then
                    ' Only non-empty values of the three password types are encrypted; failures
                    ' are handled like the shared EncryptValue, and other values return unchanged.
                    If oParam.Type = enWebSettingType.enPassword OrElse oParam.Type = enWebSettingType.enStrongPassword OrElse oParam.Type = enWebSettingType.enUltraStrongPassword Then
                        Return clWebSettings.EncryptValue(Category, Name, oParam.Key, strValue)
                    End If
                End If
            Catch ex As Exception
                If String.IsNullOrEmpty(Name) Then
                    ShowError(_T("Geben Sie zuerst den Namen ein. Dieser wird für die Verschlüsselung verwendet.", Nothing))
                Else
                    Throw
                End If
            End Try
            Return strValue
        End Function

        ''' <summary>
        ''' Lädt den betreffenden Parameter zum Setting
        ''' </summary>
        ''' <param name="strKey">Name des Settings</param>
        ''' <returns>Parameter</returns>
        Public Function GetSetting(strKey As String) As String
			' Returns Nothing for a missing key and the decrypted text for an existing one, so
			' callers can tell missing from empty.
			For Each oParam In colSettings
				If oParam.Key.Equals(strKey) Then
					Return DecryptValue(oParam, MakeText(oParam.Value))
				End If
			Next
			Return Nothing
        End Function

        ''' <summary>
        ''' Entschlüsselt einen Wert beim betroffenen Parameter
        ''' </summary>
        ''' <param name="oParam">Parameter</param>
        ''' <param name="strValue">Wert</param>
        ''' <returns>Entschlüsselter Text</returns>
        Private Function DecryptValue(oParam As clWebSettingParam, strValue As String) As String
            ' Only password-type values carrying the marker are decrypted; a failure yields
            ' "Decrypt-Error".
            If Not String.IsNullOrEmpty(strValue) AndAlso
                  (oParam.Type = enWebSettingType.enPassword OrElse oParam.Type = enWebSettingType.enStrongPassword OrElse oParam.Type = enWebSettingType.enUltraStrongPassword) AndAlso
                  strValue.StartsWith(clWebSettings.cstr_ParamCryptoMarker) Then
                Try
                    Return clWebSettings.DecryptValue(Category, Name, oParam.Key, strValue)
                Catch ex As Exception
                    Return "Decrypt-Error"
                End Try
            End If
            Return strValue
        End Function


        ''' <summary>
        ''' Lädt den betreffenden Parameter zum Setting
        ''' </summary>
        ''' <param name="strKey">Name des Settings</param>
        ''' <returns>Parameter</returns>
        Private Function GetSettingObject(strKey As String) As clWebSettingParam
			' Returns the parameter object itself, so callers can set its type and sort in place.
			For Each oParam In colSettings
				If oParam.Key.Equals(strKey) Then
					Return oParam
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Fügt fehlende Parameter hinzu
		''' </summary>
		Public Sub AddMissingParams()
			' Parameters come from lookup list "WS_" & Category; when it is not cached, the lookup
			' cache is filled once from a pooled data block and read again, and if still missing
			' the user is asked to restart.
			Dim lstParams As List(Of clLookupList.clLookupEntry) = LookupList.GetList("WS_" & Category, False, "")
			If lstParams Is Nothing Then
				Using oDataBlock = clDataBlockPool.Acquire("clSettings.clWebSettings.AddMissingParams")
					LookupList.Fill(oDataBlock.DataBlock)
				End Using
				lstParams = LookupList.GetList("WS_" & Category, False, "")
				If lstParams Is Nothing Then
					LogError("clSettings.clWebSettings.AddMissingParams", "Lookupliste WS_" & Category & " ist nicht im cache", Nothing)
					ShowHint(_T("Die Nachschlagsliste WS_" & Category & " ist nicht im Cache. Bitte starten Sie die Software neu und versuchen Sie es erneut.", Nothing))
					Exit Sub
				End If
			End If

			Dim blnNotExisting As Boolean = False
			' A "deactivated" entry with Boolean type and sort "9999" is added when the lookup
			' list lacks it, and removed from the list again at the end.
			If lstParams.Find(Function(oLookupEntry As clLookupList.clLookupEntry) oLookupEntry.Key = clWebSettings.SETTING_DEACTIVATED) Is Nothing Then
                Dim oNewLookupEntry As New clLookupList.clLookupEntry("WS_" & Category, Guid.NewGuid.ToString, clWebSettings.SETTING_DEACTIVATED, clWebSettings.SETTING_DEACTIVATED, "9999", "", False)
                oNewLookupEntry.AdditionalText = MakeText(MakeInt(clSettings.enWebSettingType.enBool))
                lstParams.Add(oNewLookupEntry)
                blnNotExisting = True
            End If

            For Each oLookupEntry As clLookupList.clLookupEntry In lstParams
                ' Missing parameters are added with an empty value; each parameter from the list
                ' then takes its type and sort from the lookup entry.
                If GetSetting(oLookupEntry.Key) Is Nothing Then
                    SetSetting(oLookupEntry.Key, "")
                End If
				With GetSettingObject(oLookupEntry.Key)
					.Type = MakeInt(oLookupEntry.AdditionalText)
					.Sort = oLookupEntry.Sort
				End With
			Next


			If blnNotExisting Then lstParams.RemoveAll(Function(oLookupEntry As clLookupList.clLookupEntry) oLookupEntry.Key = clWebSettings.SETTING_DEACTIVATED)
			' Sorts by the Sort string, then by key, through clWebSettingParam.CompareTo.
			colSettings.Sort()
		End Sub

		Public Function GetSettingHashMap() As Dictionary(Of String, Object)
			Dim oDictionary As New Dictionary(Of String, Object)

			' Each non-empty parameter becomes a typed value: types 1, 4, 5 and 6 as text, 2
			' integer, 7 date, 8 float, 9 timestamp, 10 binary, and any other type, including 3,
			' as text.
			For Each oSetting In arrSettings
				Dim oFieldMapEntry As New FieldMap.Entry
				oFieldMapEntry.FieldID = "Z0800"
				Select Case oSetting.Type
					Case 1, 4, 5, 6
						oFieldMapEntry.FieldType = enFieldType.enString
					Case 2
						oFieldMapEntry.FieldType = enFieldType.enInt
					Case 7
						oFieldMapEntry.FieldType = enFieldType.enDate
					Case 8
						oFieldMapEntry.FieldType = enFieldType.enFloat
					Case 9
						oFieldMapEntry.FieldType = enFieldType.enTimeStamp
					Case 10
						oFieldMapEntry.FieldType = enFieldType.enBLOB
					Case Else
						oFieldMapEntry.FieldType = enFieldType.enString
				End Select

				Dim oFieldData As clRowData.clFieldData
				' A file parameter holds a file sequence id; its bytes are loaded from the
				' archive, and an empty id or a missing file gives Nothing.
				If oSetting.Type = enWebSettingType.enBLOB Then
					Dim sFileSequence As String = GetSetting(oSetting.Key)
					Dim oFileContent As Byte() = Nothing
					If IsNotEmpty(sFileSequence) Then
						Using oDataBlock = clDataBlockPool.Acquire("WebSettings:GetFile")
							Dim oFile = clFile.GetFileBySequenceID(oDataBlock.DataBlock, sFileSequence)
							If oFile IsNot Nothing AndAlso IsNotEmpty(oFile.File) Then oFileContent = clArchiveStorage.ReadAllBytes(oFile.File)
						End Using
					End If
					oFieldData = New clRowData.clFieldData(oFieldMapEntry, oFileContent)
				Else
					oFieldData = New clRowData.clFieldData(oFieldMapEntry, GetSetting(oSetting.Key))
				End If

				' Add throws if two parameters share a key.
				oDictionary.Add(oSetting.Key, oFieldData.Value)
			Next
			Return oDictionary

		End Function

        ''' <summary>
        ''' Gibt zurück ob die Einstellung deaktiviert ist
        ''' </summary>
        <XmlIgnore()>
        <JsonIgnore()>
        Public ReadOnly Property Deactivated As Boolean
            Get
                ' Only a Boolean-typed "deactivated" parameter counts, read with MakeBool; a
                ' missing one or one of another type means active.
                Dim oParam As clSettings.clWebSettingParam = colSettings.Find(Function(oSettingParam As clSettings.clWebSettingParam) clWebSettings.SETTING_DEACTIVATED.Equals(oSettingParam.Key))
                If oParam Is Nothing Then
                    'kein Einstellung gefunden, also wird es nicht deaktiviert sein
                    Return False
                ElseIf oParam.Type = MakeInt(clSettings.enWebSettingType.enBool) Then
                    Return MakeBool(oParam.Value)
                Else
                    'bei keinen ja/nein Type würde ich sagen, dass nicht deaktiviert
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' Gibt zurück ob die Einstellung auf das Testsystem verweist
        ''' </summary>
        <XmlIgnore()>
        <JsonIgnore()>
        Public ReadOnly Property TestsystemUsed As Boolean
            Get
                ' Same rule as Deactivated, for the "useTestSystem" key.
                Dim oParam As clSettings.clWebSettingParam = colSettings.Find(Function(oSettingParam As clSettings.clWebSettingParam) clWebSettings.SETTING_USE_TESTSYSTEM.Equals(oSettingParam.Key))
                If oParam Is Nothing Then
                    'kein Einstellung gefunden, also wird es nicht das testsystem benutzen.
                    Return False
                ElseIf oParam.Type = MakeInt(clSettings.enWebSettingType.enBool) Then
                    Return MakeBool(oParam.Value)
                Else
                    'bei keinen ja/nein Type würde ich sagen, dass nicht das Testsystem benutzt wird
                    Return False
                End If
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Klasse um einen Parameter für ein Websetting zu erstellen
    ''' </summary>
    <Serializable>
	<XmlType(TypeName:="setting")>
	<JsonObject(Title:="setting")>
	Public Class clWebSettingParam
		Implements IComparable
		<XmlAttribute(AttributeName:="key")>
		<JsonProperty("key")>
		Public Property Key As [String] = ""
		<XmlAttribute(AttributeName:="value")>
		<JsonProperty("value")>
		Public Property Value As [String] = ""
		<XmlAttribute(AttributeName:="type")>
		<JsonProperty("type")>
		Public Property Type As Integer = enWebSettingType.enString
		<XmlIgnore()>
		<JsonIgnore()>
		Public Sort As [String] = ""

		''' <summary>
		''' The type is stored as the integer of an enFieldType, while Type is compared elsewhere
		''' with enWebSettingType values.
		''' </summary>
		Public Sub New(strKey As String, oValue As Object, Optional oType As enFieldType = enFieldType.enString)
			Me.Key = strKey
			Me.Value = MakeText(oValue)
			Me.Type = CInt(oType)
		End Sub

		Public Sub New()

		End Sub

        ''' <summary>
        ''' Orders by Sort, then Key, both with culture-sensitive String.CompareTo; Nothing sorts
        ''' before any parameter, and other types throw ArgumentException.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If obj Is Nothing Then
                Return 1
            End If

            Dim webSetting = TryCast(obj, clWebSettingParam)
            If webSetting IsNot Nothing Then
                Dim result = Sort.CompareTo(webSetting.Sort)
                If result = 0 Then
                    result = Key.CompareTo(webSetting.Key)
                End If
                Return result
            Else
                Throw New ArgumentException("Object is not a clWebSetting")
            End If
        End Function
    End Class

	''' <summary>
	''' These numbers are stored in the "type" attribute and read as raw numbers by
	''' GetSettingHashMap, so renumbering changes how stored data is read.
	''' </summary>
	Public Enum enWebSettingType
		<Description("Text")> enString = 1
		<Description("Ganzzahl")> enInt = 2
		<Description("Ja/Nein")> enBool = 3
		<Description("Passwort")> enPassword = 4
		<Description("Starkes Passwort")> enStrongPassword = 5
		<Description("Sehr starkes Passwort")> enUltraStrongPassword = 6
		<Description("Datum")> enDate = 7
		<Description("Kommazahl")> enFloat = 8
		<Description("Datum und Uhrzeit")> enTimeStamp = 9
		<Description("Datei")> enBLOB = 10
	End Enum

	''' <summary>
	''' Klasse um einen Wert für SMTP zu verwalten
	''' </summary>

	Public Class clSMTPSettings
		''' <summary>
		''' Serialized as the element list inside root "SMTPSettings".
		''' </summary>
		Public SMTPSettings As clSMTPSetting() = New clSMTPSetting() {}

		Public Sub New()

		End Sub

		Public Sub New(strSettingsXML As String)
			' The trimmed XML is parsed; XML that cannot be parsed gives an empty array.
			SMTPSettings = FromXML(Trim(strSettingsXML)).SMTPSettings
		End Sub

		''' <summary>
		''' Gibt die Settings für den Versand zurück
		''' </summary>
		''' <param name="strFrom">Sender</param>
		''' <returns>Smtpsettings</returns>
		Public Shared Function GetSMTPSetting(strFrom As String) As clSMTPSetting
			' Parses DBProps.SMTPSettings on each call. An exact From match wins first, then a
			' From equal to the sender's domain, then the default; an address MailAddress cannot
			' parse is logged and falls through to the default, and Nothing comes back when none
			' matches.
			Dim oSetting As New clSMTPSettings(Settings.DBProps.SMTPSettings.StringValue)
			If oSetting.SMTPSettings IsNot Nothing Then
				If IsNotEmpty(strFrom) Then
					'Zuerst direkt anhand von der From Adresse suchen
					For Each oSmtp In oSetting.SMTPSettings
						If oSmtp.From.EqualsCI(strFrom) Then
							Return oSmtp
						End If
					Next
					'Liefert uns die Domain, die dann mit den From Adressen der SMTP-Settings verglichen wird
					'Also strFrom = max.muster@firma.example => Host = firma.example => From = firma.example
					Try
						Dim host As String = New System.Net.Mail.MailAddress(strFrom).Host
						For Each oSmtp In oSetting.SMTPSettings
							If oSmtp.From.EqualsCI(host) Then
								Return oSmtp
							End If
						Next
					Catch ex As Exception
						LogException("clSettings:clSMTPSettings:GetSMTPSetting", ex)
					End Try
				End If
				'Nach der Subdomain und Domain Regel keine Kofiguration gefunden, dann versuche Default Konfiguration
				For Each oSetting2 In oSetting.SMTPSettings
					If oSetting2.Default Then
						Return oSetting2
					End If
				Next
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Gibt die Default Konfiguration zurück, falls nicht vorhanden, wird sie erzeugt
		''' </summary>
		''' <returns>Smtpsettings die als Default gekennzeichnet ist.</returns>
		Public Function GetDefaultSetting() As clSMTPSetting
			' Returns the first default; if none exists, a new empty default is appended to
			' SMTPSettings and returned, so the caller has to serialize to keep it.
			If SMTPSettings IsNot Nothing Then
				For Each oSetting In SMTPSettings
					If oSetting.Default Then
						Return oSetting
					End If
				Next
			End If
			Dim oNewSetting As New clSMTPSetting()
			oNewSetting.Default = True
			If SMTPSettings Is Nothing Then
				SMTPSettings = New clSMTPSetting() {oNewSetting}
			Else
				' Union compares by reference, since clSMTPSetting defines no equality, so it
				' appends the new entry and drops repeated references.
				SMTPSettings = SMTPSettings.Union(New clSMTPSetting() {oNewSetting}).ToArray()
			End If
			Return oNewSetting
		End Function

		''' <summary>
		''' Gibt alle individuellen Einstellungen ohne Default zurück
		''' </summary>
		''' <returns>Smtpsettings die nicht als Default gekennzeichnet ist.</returns>
		Public Function GetIndividualSettings() As clSMTPSetting()
			If SMTPSettings IsNot Nothing Then
				' Everything except default entries, or an empty array when there is no list.
				Return SMTPSettings.Where(Function(oSetting) Not oSetting.Default).ToArray()
			End If
			Return New clSMTPSetting() {}
		End Function

		''' <summary>
		''' Setzt alle individuellen Einstellungen, bei Default bleibt es aktuell
		''' </summary>
		''' <param name="oSettings">Die neuen Einstellungen die nicht als Default gekennzeichnet sind.</param>
		Public Sub SetIndividualSettings(oSettings As clSMTPSetting())
			' Default entries are kept and all others replaced by oSettings; with no array yet,
			' oSettings is taken as it is, even Nothing.
			If SMTPSettings Is Nothing Then
				SMTPSettings = oSettings
			Else
				Dim lstSettings As List(Of clSMTPSetting) = SMTPSettings.ToList()
				lstSettings.RemoveAll(Function(oSetting) Not oSetting.Default)
				If oSettings IsNot Nothing Then
					lstSettings.AddRange(oSettings)
				End If
				SMTPSettings = lstSettings.ToArray()
			End If
		End Sub

		Public Function FromXML(strXML As String) As clSMTPSettings
			' Empty XML gives an empty instance; parse errors are logged together with the XML and
			' also give an empty instance.
			If IsEmpty(strXML) Then
				Return New clSMTPSettings()
			Else
				Try
					Dim oSer As XmlSerializer = GetCachedXmlSerializer(GetType(clSMTPSettings), Nothing, {GetType(clSMTPSetting)}, New XmlRootAttribute("SMTPSettings"), Nothing, Nothing)
					Return DirectCast(oSer.Deserialize(New clXmlStringReader(strXML)), clSMTPSettings)
				Catch ex As Exception
					LogException($"Fehler in SMTPSettings XML. Setzte SMTPSettings auf leer {vbCrLf}{strXML}", ex)
					Return New clSMTPSettings()
				End Try
			End If
		End Function

		Public Function ToXML() As String

			Dim writerSettings As New XmlWriterSettings()
			writerSettings.Encoding = Encoding.GetEncoding(1252)
			writerSettings.Indent = True

			Using ms As New MemoryStream()
				Using writer As XmlWriter = XmlWriter.Create(ms, writerSettings)
					Dim emptyNamespace As New XmlSerializerNamespaces()
					emptyNamespace.Add("", "")

					Dim oSer As XmlSerializer = GetCachedXmlSerializer(GetType(clSMTPSettings), Nothing, {GetType(clSMTPSetting)}, New XmlRootAttribute("SMTPSettings"), Nothing, Nothing)
					' Serializes this instance as indented Windows-1252 XML under root
					' "SMTPSettings", without namespaces.
					oSer.Serialize(writer, Me, emptyNamespace)
					Return writerSettings.Encoding.GetString(ms.ToArray)
				End Using
			End Using
			Return ""
		End Function

	End Class

	Public Class clSMTPSetting

		Public Sub New()

		End Sub
		''' <summary>
		''' Copies every field except Default, so a copy starts as non-default.
		''' </summary>
		Public Sub New(oSetting As clSMTPSetting)
			Me.Name = oSetting.Name
			Me.From = oSetting.From
			Me.Server = oSetting.Server
			Me.Username = oSetting.Username
			Me.Password = oSetting.Password
			Me.ErrorsAddress = oSetting.ErrorsAddress
		End Sub
		<NoColumn()>
		Public Property Server As String
		<NoColumn()>
		Public Property Username As String
		''' <summary>
		''' Kept out of XML and JSON; only EncryptedPassword carries the password into serialized
		''' data.
		''' </summary>
		<XmlIgnore()>
		<NoColumn()>
		<JsonIgnore()>
		Public Property Password As String
			Get
				Return Me.mstrPassword
			End Get
			Set(value As String)
				Me.mstrPassword = value
			End Set
		End Property
		Private Property mstrPassword As String
		<NoColumn()>
		Public Property EncryptedPassword As String
			Get
				' The serialized form is "°$:" plus the saved-password AES encryption; an empty
				' password serializes as an empty string.
				If IsEmpty(mstrPassword) Then Return String.Empty
				Return "°$:" & clCryptoAPI.EncryptSavedPasswordAes(mstrPassword)
			End Get
			Set(value As String)
				If IsEmpty(value) Then
					mstrPassword = String.Empty
				Else
					' The setter drops the first three characters without checking that they are
					' the prefix.
					mstrPassword = clCryptoAPI.DecryptSavedPasswordAes(value.Substring("°$:".Length))
				End If
			End Set
		End Property

		Public Property From As String
		Public Property Name As String
		<NoColumn()>
		Public Property ErrorsAddress As String
		<NoColumn()>
		Public Property [Default] As Boolean

		Public Sub TestConfig(Optional oForm As clFormWrapper = Nothing)
			Using oProgressCb As New clProgressCallback(0, oForm)
				' Sends a test mail through clSendTestMailForSMTPSettingInteraction with this
				' setting and shows either success or the progress messages.
				Using oInteraction As New clSendTestMailForSMTPSettingInteraction(oProgressCb, SessionInfo.DataBlock.GetRow(xtbl.MN.Table, False).Identifier)
					oInteraction.SMTPSetting = Me
					oInteraction.Run()
					If oInteraction.Progress.Success Then
						ShowInfo(_T("SMTP-Server konfiguration erfolgreich", Nothing), Nothing)
					Else
						ShowHint(_T("SMTP-Server konfiguration nicht erfolgreich", Nothing) & vbCrLf & oInteraction.Progress.MainMessage & vbCrLf & oInteraction.Progress.SubMessage)
					End If
				End Using
			End Using
		End Sub

        Public Sub TestSMTPConfiguration(ByVal toAddress As String, ByVal subject As String, ByVal body As String)
            Dim oSmtpSetting = Me
            ' Server, recipient and sender are checked first and throw ArgumentException when
            ' blank; the success message is shown only if SendMail returns without an exception.
            If String.IsNullOrWhiteSpace(oSmtpSetting.Server) Then Throw New ArgumentException("SMTP-Server ist nicht vorhanden")
            If String.IsNullOrWhiteSpace(toAddress) Then Throw New ArgumentException("Die E-Mail-Adresse des Empfängers ist leer")
            If String.IsNullOrWhiteSpace(oSmtpSetting.From) Then Throw New ArgumentException("Die E-Mail-Adresse des Absenders ist leer")

            Using oSMTP As New SmtpClient(oSmtpSetting.Server)
                Dim objMsg As MailMessage = CreateMail(oSmtpSetting.From, toAddress, "", subject, body, Nothing, Nothing, Nothing, Nothing)
                SendMail(objMsg, Nothing, Nothing, Nothing)
            End Using
            ShowInfo(_T("SMTP-Server konfiguration erfolgreich", Nothing), Nothing)
        End Sub
    End Class


    Public Class clJwtSecrets
        Public Secrets As clJwtSecret() = New clJwtSecret() {}

        ''' <summary>
        ''' Shared cached serializer with root "JwtSecrets".
        ''' </summary>
        Private Shared moSerializer As XmlSerializer = GetCachedXmlSerializer(GetType(clJwtSecrets), Nothing, {GetType(clJwtSecret)}, New XmlRootAttribute("JwtSecrets"), Nothing, Nothing)

        Public Shared Function FromXML(strXML As String) As clJwtSecrets
            If IsEmpty(strXML) Then
                Return New clJwtSecrets()
            Else
                ' Unlike the SMTP settings, XML that cannot be parsed throws to the caller here.
                Return DirectCast(moSerializer.Deserialize(New clXmlStringReader(Trim(strXML))), clJwtSecrets)
            End If
        End Function

        Public Function ToXML() As String
            Dim writerSettings As New XmlWriterSettings()
            writerSettings.Encoding = Encoding.GetEncoding(1252)
            writerSettings.Indent = True

            Using ms As New MemoryStream()
                Using writer As XmlWriter = XmlWriter.Create(ms, writerSettings)
                    Dim emptyNamespace As New XmlSerializerNamespaces()
                    emptyNamespace.Add("", "")

                    moSerializer.Serialize(writer, Me, emptyNamespace)
                    ' Indented Windows-1252 XML without namespaces, decoded with the same code
                    ' page.
                    Return writerSettings.Encoding.GetString(ms.ToArray)
                End Using
            End Using
            Return ""
        End Function
    End Class

    Public Class clColorScheme
        ''' <summary>
        ''' Plain serializer using the type's default root element name.
        ''' </summary>
        Private Shared ReadOnly moSerializer As XmlSerializer = New XmlSerializer(GetType(clColorScheme))

        Public Property ColorScheme As String = ""
        Public Property PerformanceMode As Boolean = False
        Public Property SelectionColor As String = ""
        Public Property PrimaryColor As String = ""
        Public Property SelectionTextColor As String = ""
        Public Property PrimaryTextColor As String = ""
        Public Property HeaderBackColor As String = ""

        Public Sub New()

        End Sub

        Public Sub New(strSetting As String, bSetting As Boolean,
                       Optional strSelectionColor As String = "", Optional strPrimaryColor As String = "",
                       Optional strSelectionTextColor As String = "", Optional strPrimaryTextColor As String = "",
                       Optional strHeaderBackColor As String = "")
            Me.ColorScheme = strSetting
            Me.PerformanceMode = bSetting
            Me.SelectionColor = strSelectionColor
            Me.PrimaryColor = strPrimaryColor
            Me.SelectionTextColor = strSelectionTextColor
            Me.PrimaryTextColor = strPrimaryTextColor
            Me.HeaderBackColor = strHeaderBackColor
        End Sub

        Public Shared Function FromXML(strXML As String) As clColorScheme
            ' Blank text or "Standard" yields the default scheme without parsing.
            If String.IsNullOrWhiteSpace(strXML) OrElse strXML = "Standard" Then Return New clColorScheme

            Try
                ' The text is turned into Windows-1252 bytes, matching ToXML; a failure logs a
                ' warning and returns the defaults.
                Using oMemStream As New MemoryStream(Encoding.GetEncoding(1252).GetBytes(strXML))
                    Return DirectCast(moSerializer.Deserialize(oMemStream), clColorScheme)
                End Using
            Catch ex As Exception
                LogWarning("clSettings.clColorScheme.FromXML", _T("Konnte den clColorScheme Wert nicht umwandeln. Benutze Standard Colorscheme stattdessen", Nothing), ex.ToString())
                Return New clColorScheme()
            End Try
        End Function

        Public Function ToXML() As String
            Dim writerSettings As New XmlWriterSettings() With {.Encoding = Encoding.GetEncoding(1252), .Indent = True}

            Using ms As New MemoryStream()
                Using writer As XmlWriter = XmlWriter.Create(ms, writerSettings)
                    Dim emptyNamespace As New XmlSerializerNamespaces()
                    emptyNamespace.Add("", "")

                    moSerializer.Serialize(writer, Me, emptyNamespace)
                    Return writerSettings.Encoding.GetString(ms.ToArray)
                End Using
            End Using
        End Function
    End Class

    Public Class clJwtSecret
        Public Sub New()

		End Sub


		<NoColumn()>
		Public Property Kid As Int32
		<NoColumn()>
		Public Property Secret As String
		<NoColumn()>
		Public Property ValidFrom As DateTime
	End Class


	<XmlRoot("Authenticators")>
	Public Class clAuthenticatorList

		Public Sub New()
			Me.Items = New List(Of clAuthenticator)
		End Sub

		<XmlElement("Authenticator")>
		Public Property Items As List(Of clAuthenticator)

		''' <summary>
		''' Shared cached serializer with root "Authenticators"; each item becomes an
		''' "Authenticator" element.
		''' </summary>
		Shared ReadOnly moSerializer As XmlSerializer = GetCachedXmlSerializer(GetType(clAuthenticatorList), Nothing, {GetType(clAuthenticator)}, New XmlRootAttribute("Authenticators"), Nothing, Nothing)
		''' <summary>
		''' Erstellt einen clAuthenticatorList Wert aus dem XML wert
		''' </summary>
		''' <param name="strXML">XML Authenticators as String</param>
		''' <returns>clAuthenticatorList</returns>
		Public Shared Function FromXML(strXML As String) As clAuthenticatorList
			If IsEmpty(strXML) Then
				Return New clAuthenticatorList()
			Else
				' XML that cannot be parsed throws to the caller.
				Return DirectCast(moSerializer.Deserialize(New clXmlStringReader(Trim(strXML))), clAuthenticatorList)
			End If
		End Function

		''' <summary>
		''' Wandelt die Klasse in XML als String um
		''' </summary>
		''' <returns>XML als String</returns>
		Public Function ToXML() As String
			Dim writerSettings As New XmlWriterSettings()
			writerSettings.Encoding = Encoding.GetEncoding(1252)
			writerSettings.Indent = True

			Using ms As New MemoryStream()
				Using writer As XmlWriter = XmlWriter.Create(ms, writerSettings)
					Dim emptyNamespace As New XmlSerializerNamespaces()
					emptyNamespace.Add("", "")

					moSerializer.Serialize(writer, Me, emptyNamespace)
					Return writerSettings.Encoding.GetString(ms.ToArray)
				End Using
			End Using
			Return ""
		End Function
	End Class

	Public Class clAuthenticator
		Public Sub New()

		End Sub

		<XmlElement("Name")>
		Public Property Name As String
		<XmlElement("AAGUID")>
		Public Property AAGUID As String
		<XmlElement("SecretAllowed")>
		Public Property SecretAllowed As Boolean
	End Class

End Class
