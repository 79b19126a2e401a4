' Keeps global settings as typed wrapper objects that are filled from the database and are edited
' through a property grid. InitSettingsFromDataBase walks the properties of clDBProperties by
' reflection and calls Init or InitWithDefault on each wrapper with the value stored under its
' lower-cased name. Each clDBProperty(Of T) converts between the stored string and T in its
' ValueConverterGet/ValueConverterSet pair and writes changes back through Settings.SaveDBSetting.
' In the grid, PropertyConverter sends edits through StringValue and hands the wrapper object
' back, so the grid never replaces it with a plain string. The nested converter classes supply the
' drop-down lists shown for individual settings.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports TXTextControl.DocumentServer.Fields
Imports eAgentur.Net
Imports eAgentur.Net.Tools.TaskDialog

Partial Public Class clDBProperties

    Public Sub ReloadSettings()
        InitSettingsFromDataBase()
    End Sub

    ''' <summary>
    ''' Sets the property values from the database through reflection
    ''' All properties of type IDBPropertyInit that are found in the clDBProperties
    ''' class will be initialized with the value from the database (or the default value
    ''' if the value is not set)
    ''' </summary>
    Private Sub InitSettingsFromDataBase()
        ' Holds the stored global settings, keyed by setting name; it is read once here and shared
        ' by every property in the loop.
        Dim colDBVal As Dictionary(Of String, String) = Settings.LoadDBSettings(clSettings.enSettingType.enGlobalSetting)
        ' Both public and non-public instance properties are included, so private wrappers are
        ' initialised as well.
        Dim objProps() As PropertyInfo = Me.[GetType]().GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each objProp As PropertyInfo In objProps
            Dim strKey As String
            ' Wrappers implementing the interface are handled with typed calls; all other
            ' properties go through the late-bound branch below.
            If GetType(IDBPropertyInit).IsAssignableFrom(objProp.PropertyType) Then
                ' Reading the property runs its getter, which can create the wrapper first.
                Dim objPropInit As IDBPropertyInit = CType(objProp.GetValue(Me, Nothing), IDBPropertyInit)
                Dim strValue As String = ""

                'Key ist case insensitive
                strKey = objPropInit.GetName().ToLower()
                ' The lookup key is lower-cased, so a stored setting is found only when the
                ' dictionary also holds it under a lower-case key or compares keys without regard
                ' to case.
                If colDBVal.TryGetValue(strKey, strValue) Then
                    objPropInit.Init(strValue)
                Else
                    ' A setting that has no stored value is set to its default, and
                    ' InitWithDefault also writes that default through SaveDBSetting.
                    objPropInit.InitWithDefault()
                End If
            Else
                ' SBS 280142 - Reflection über Feld löst keine Initialisierung aus - weil die Property nicht verwendet wird!
                ' Daher über die Benutzung der Property initialisieren, sofern die Property {15A54E1F-9DD0-40BA-91FD-C2337202C8FD}-konform ist.
                Dim objPropInst As Object
                ' The match is on the type's full name and ignores case, so any type whose name
                ' contains this text is reached through its property getter rather than through a
                ' field.
                If objProp.PropertyType.ToString().ContainsCI("cldbpropert") Then
                    objPropInst = objProp.GetValue(Me, Nothing)
                Else
                    ' Falls nicht {15A54E1F-9DD0-40BA-91FD-C2337202C8FD}-konform, dann über das Feld.
                    Dim propField As FieldInfo = Me.[GetType]().GetField("_" + objProp.Name, BindingFlags.Instance Or BindingFlags.NonPublic)
                    ' A property with no backing field named "_" plus the property name is skipped
                    ' and is left uninitialised.
                    If propField Is Nothing Then Continue For
                    objPropInst = propField.GetValue(Me)
                End If

                ' From here on the wrapper is called late-bound by member name, so it must expose
                ' Name, Init(String) and InitWithDefault or the call fails at run time.
                strKey = MakeText(CallByName(objPropInst, "Name", CallType.Get)).ToLower
                Dim strValue As String = ""
                If colDBVal.TryGetValue(strKey, strValue) Then
                    CallByName(objPropInst, "Init", CallType.Method, strValue)
                Else
                    CallByName(objPropInst, "InitWithDefault", CallType.Method)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns a Name of all DBProperties, where the base type contains the "ConfigmanagementSetting"
    ''' </summary>
    ''' <returns>Array of Property Names</returns>
    Public Function ConfigManagementProperties() As String()
        ' Builds the list of names of browsable properties whose ConfigmanagementSetting attribute
        ' reports IsConfigManagementSetting as True.
        Dim lstStrPropertiesNames As New List(Of String)
        ' TypeDescriptor returns the properties with their attributes as seen by the property
        ' grid, so IsBrowsable matches what the grid shows.
        Dim propDescCol As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(Me)

        ' Loop through each property
        For Each propertyDesc As PropertyDescriptor In propDescCol
            ' If the property is browsable (i.e. not hidden from Property Grid)
            If propertyDesc.IsBrowsable Then
                For Each attrMemeberInfo As Attribute In propertyDesc.Attributes
                    If TypeOf attrMemeberInfo Is ConfigmanagementSetting AndAlso CType(attrMemeberInfo, ConfigmanagementSetting).IsConfigManagementSetting() Then
                        lstStrPropertiesNames.Add(propertyDesc.Name)
                        ' Stops at the first matching attribute so that each property name is
                        ' added at most once.
                        Exit For
                    End If
                Next
            End If
        Next

        Return lstStrPropertiesNames.ToArray
    End Function

#Region "special list property definitions"

    ''' <summary>
    ''' Offers the "area" entries of the Immo_AssetSpecialUnits lookup list, with an empty entry
    ''' first so the setting can be cleared.
    ''' </summary>
    Friend Class clAreaUnitListTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New(LookupList.GetList("Immo_AssetSpecialUnits", False, "area"), True)
        End Sub
    End Class

    ''' <summary>
    ''' Offers the BerechnungAnlass lookup entries, with an empty entry first.
    ''' </summary>
    Friend Class clBookingReasonListTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New(LookupList.GetList("BerechnungAnlass", False, ""), True)
        End Sub
    End Class

    ''' <summary>
    ''' String setting whose stored value is always the AES-encrypted form of a key. Reading it
    ''' decrypts with clSystemBoot.gstrMK joined to the licence system token, and that key is
    ''' created on first access.
    ''' </summary>
    Public Class clMasterKeyEntry
        Inherits clDBPropertyString

        Public Sub New(strName As String)
            MyBase.New(strName, "")
        End Sub

        Public Overrides Property Value() As String
            Get
                ' An empty stored value means no key exists yet, so one is created and stored
                ' before the decryption below.
                If IsEmpty(MakeText(MyBase.Value)) Then
                    Dim strKey As String

                    ' bei neuer DB zufälligen MK einfügen. Bei alter DB kann der LizenzSystemToken verwendet werden.
                    If IsNewDb Then
                        ' On a new database the key is 64 bytes from the cryptographic random
                        ' generator, which Base64 turns into an 88-character string.
                        Dim rndGen As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                        Dim rndBytes(63) As Byte

                        rndGen.GetBytes(rndBytes)
                        strKey = Convert.ToBase64String(rndBytes)
                    Else
                        ' On an existing database the key is derived from the licence system
                        ' token, as UTF-8 bytes encoded in Base64.
                        strKey = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(GetLicSystemToken()))
                    End If

                    ' Encrypts with the same gstrMK-plus-token key that the getter and setter use;
                    ' a change in either part makes the stored value unreadable.
                    Dim strValue As String = clCryptoAPI.EncryptSymmetricAes(strKey, clSystemBoot.gstrMK & GetLicSystemToken())
                    ' Stores the encrypted key through DelayedInitValue, which writes it with
                    ' different SaveDBSetting flags than the Value setter and also updates the
                    ' cached value read on the next line.
                    DelayedInitValue(strValue)
                End If
                Return clCryptoAPI.DecryptSymmetricAes(MyBase.Value, clSystemBoot.gstrMK & GetLicSystemToken())
            End Get
            Set
                ' Callers assign plain text, which is encrypted here before it is stored.
                SetEncrypedValue(clCryptoAPI.EncryptSymmetricAes(Value, clSystemBoot.gstrMK & GetLicSystemToken()))
            End Set
        End Property

        ''' <summary>
        ''' Stores text that is already encrypted, without encrypting it again, and writes a fixed
        ''' check string to the MasterKeyCheck setting.
        ''' </summary>
        Public Sub SetEncrypedValue(strVal As String)
            MyBase.Value = strVal
            Settings.DBProps.MasterKeyCheck.Value = "),o6EpA3ROvtMr5o;Uud"
        End Sub
    End Class

    ''' <summary>
    ''' Base class for every setting. It holds the default and the last known value, and subclasses
    ''' define how T is turned into the stored string and back. T must be IComparable so that the
    ''' setter can skip saving when the value has not changed.
    ''' </summary>
    Public MustInherit Class clDBProperty(Of T As IComparable)
        Implements IDBPropertyInit
        Implements IPropertyStringValueAccessor

        ''' <summary>
        ''' When True, every read of Value reloads the setting from the database and ignores the
        ''' cached mValue.
        ''' </summary>
        Private mbLiveProperty As Boolean = False
        Private mDefaultValue As T
        Private mValue As T
        ''' <summary>
        ''' ValueConverterSet turns T into the stored string, and ValueConverterGet parses the
        ''' stored string into T; each subclass must make the two match.
        ''' </summary>
        Public MustOverride Function ValueConverterSet(ByVal Val As T) As String
        Public MustOverride Function ValueConverterGet(ByVal Val As String) As T
        Public Property Name As String
        Public Sub New(ByVal strName As String, ByVal oDefaultValue As T, Optional bLiveProperty As Boolean = False)
            Name = strName
            mDefaultValue = oDefaultValue
            mbLiveProperty = bLiveProperty
        End Sub
        Public Sub Init(ByVal strValue As String) Implements IDBPropertyInit.Init
            mValue = ValueConverterGet(strValue)
        End Sub
        Public Sub InitWithDefault() Implements IDBPropertyInit.InitWithDefault
            'Values are not inserted in DB on startup
            'An update is only made on SaveSettings() to protect DB from overwrite by nonpermitted users
            mValue = mDefaultValue
            ' Writes the default with the XML-encoding option from mdGlobals and a True flag,
            ' unlike the Value setter, which passes True and False.
            Settings.SaveDBSetting(Name, ValueConverterSet(mDefaultValue), mdGlobals.XmlEncodeDatabaseFields, True, clSettings.enSettingType.enGlobalSetting)
        End Sub
        Public Function GetName() As String Implements IDBPropertyInit.GetName
            Return Name
        End Function
        Public Overridable Overloads Property Value As T
            Get
                ' A live property converts the current database string on every read, so changes
                ' made elsewhere appear without a reload.
                If mbLiveProperty Then
                    Return ValueConverterGet(Settings.LoadDBSetting(Name))
                Else
                    Return mValue
                End If
            End Get
            Set
                ' For value types such as Integer or Boolean, Is Nothing is always False, so only
                ' CompareTo decides. For strings, a Nothing on either side also forces a save. For
                ' a live property the comparison uses the cached mValue, not the database value.
                If mValue Is Nothing OrElse
                   Value Is Nothing OrElse
                   mValue.CompareTo(Value) <> 0 Then
                    ' Writes the converted value only when it differs from the cached one; for
                    ' example, setting an Integer setting from 5 to 5 writes nothing.
                    Settings.SaveDBSetting(Name, ValueConverterSet(Value), True, False, clSettings.enSettingType.enGlobalSetting)
                End If

                'Immer ausführen, damit z.B. ungültige Pfade am Client auch so angezeigt werden; sonst dort der Default-Wert
                mValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Sets the value without triggering the value to be saved
        ''' </summary>
        Protected Friend Sub DelayedInitValue(oDefaultValue As T)
            ' The value is written with MakeText, not with ValueConverterSet, and without the
            ' comparison the Value setter makes.
            Settings.SaveDBSetting(Name, MakeText(oDefaultValue), True, True, clSettings.enSettingType.enGlobalSetting)
            mValue = oDefaultValue
        End Sub

        ''' <summary>
        ''' Presents the setting as text to the property grid and to PropertyConverter by going
        ''' through the converters and Value.
        ''' </summary>
        Public Overridable Property StringValue As String Implements IPropertyStringValueAccessor.StringValue
            Get
                Return ValueConverterSet(Value)
            End Get
            Set
                ' Assigns through Me.Value so that a subclass's Value setter runs, for example the
                ' encrypting one in clDBEncryptedPropertyString.
                Me.Value = ValueConverterGet(Value)
            End Set
        End Property
        ''' <summary>
        ''' Lets subclasses compare the current value with the default, as
        ''' clDBPropertyStringProtected.SetValue does.
        ''' </summary>
        Public Function GetDefaultValue() As T
            Return mDefaultValue
        End Function
    End Class

    ''' <summary>
    ''' Plain text setting; MakeText is applied when reading and when converting in both directions.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyString
        Inherits clDBProperty(Of String)

        Public Sub New(ByVal Name As String, Optional ByVal DefaultValue As String = "")
            MyBase.New(Name, DefaultValue)
        End Sub
        Public Overrides Overloads Property Value() As String
            Get
                Return MakeText(MyBase.Value)
            End Get
            Set
                MyBase.Value = Value
            End Set
        End Property

        Public Overrides Function ValueConverterGet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function

        Public Overrides Function ValueConverterSet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function
    End Class

    ''' <summary>
    ''' Text setting whose stored form is cstrEncryptedPwdMarker followed by the encrypted text.
    ''' Reading returns the decrypted text, and plain values stored without the marker are returned
    ''' unchanged.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBEncryptedPropertyString
        Inherits clDBPropertyString

        ''' <summary>
        ''' Cache of the decrypted text; an empty value means it has to be decrypted again on the
        ''' next read.
        ''' </summary>
        Protected mstrDecryptedValue As String = ""

        Public Sub New(ByVal Name As String, ByVal DefaultValue As String)
            MyBase.New(Name, DefaultValue)
        End Sub
        Public Overrides Overloads Property Value() As String
            Get
                Dim strReturn As String = MakeText(MyBase.Value)
                Dim strDecrypted As String

                ' Only values that carry the marker are decrypted; any other stored text is
                ' returned as it is.
                If IsEncrypted Then

                    If IsNotEmpty(mstrDecryptedValue) Then
                        strDecrypted = mstrDecryptedValue
                    Else
                        ' The first read after each assignment decrypts and fills the cache; later
                        ' reads reuse the cache.
                        Try
                            mstrDecryptedValue = clCryptoAPI.DecryptSavedPasswordAes(EncryptedValue)
                            strDecrypted = mstrDecryptedValue
                        Catch ex As Exception
                            ' If decryption fails, the user is notified and the raw stored text,
                            ' marker included, is returned instead of throwing.
                            ShowTrayNotification(_TF("Die Einstellung {0} konnte nicht gelesen werden. Fehler bei der Entschlüsselung des Wertes. Eventuell wurde der Datenbank-Owner oder Datenbankserver geändert", Name))
                            Return strReturn
                        End Try
                    End If

                    Return strDecrypted
                End If

                Return strReturn
            End Get
            Set
                ' The marker is prepended so that IsEncrypted recognises the value on later reads.
                MyBase.Value = cstrEncryptedPwdMarker + clCryptoAPI.EncryptSavedPasswordAes(Value)
                ' Clears the cache so the next read decrypts the newly stored value.
                mstrDecryptedValue = ""
            End Set
        End Property

        Friend ReadOnly Property IsEncrypted() As Boolean
            Get
                Return MyBase.Value.StartsWith(cstrEncryptedPwdMarker)
            End Get
        End Property

        ''' <summary>
        ''' Removes the marker, so decryption receives only the encrypted part.
        ''' </summary>
        Friend ReadOnly Property EncryptedValue() As String
            Get
                If IsEncrypted Then
                    Return MyBase.Value.Substring(cstrEncryptedPwdMarker.Length())
                End If
                Return MyBase.Value
            End Get
        End Property

        ''' <summary>
        ''' Stores text through the base setter, which neither encrypts it nor adds the marker.
        ''' </summary>
        Friend Sub SetFinalValue(strValue As String)
            MyBase.Value = strValue
        End Sub

    End Class

    ''' <summary>
    ''' Encrypted text setting that still keeps the value when encryption fails, storing it as plain
    ''' text without the marker.
    ''' </summary>
    Public Class clDBEncryptedKeyPropertyString
        Inherits clDBEncryptedPropertyString

        Public Sub New(ByVal Name As String, ByVal DefaultValue As String)
            MyBase.New(Name, DefaultValue)
        End Sub

        Public Overrides Overloads Property Value() As String
            Get
                Return MyBase.Value
            End Get
            Set
                ' If encryption throws a CryptographicException, the value is logged and stored
                ' unencrypted through SetFinalValue; other exceptions still propagate.
                Try
                    MyBase.Value = Value
                Catch ex As System.Security.Cryptography.CryptographicException
                    LogWarning("clCryptoAPI.EncryptSavedPasswordAes", "Could not encrypt password because of error decrypting MasterKey. Keeping unencrypted Key!")
                    SetFinalValue(Value)
                End Try
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Temp directory setting: inside a container it is always mdGlobals.TempPath, otherwise the
    ''' stored path or "%DataPath%Temp\".
    ''' </summary>
    Public Class clDBPropertyPathTemp
        Inherits clDBPropertyPath
        Public Sub New(ByVal Name As String)
            MyBase.New(Name, GetDefaultTempPath())
        End Sub

        ''' <summary>
        ''' Chooses the default at construction time according to whether the process runs in a
        ''' container.
        ''' </summary>
        Public Shared Function GetDefaultTempPath() As String
            If RunningInContainer Then
                Return mdGlobals.TempPath
            Else
                Return "%DataPath%Temp\"
            End If
        End Function

        Public Overrides Overloads Property Value() As String
            Get
                ' Inside a container the stored value is ignored on every read.
                If RunningInContainer Then
                    Return mdGlobals.TempPath
                End If

                Return MyBase.Value
            End Get
            Set
                MyBase.Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Value directly and skips the converter, so the container override above also
        ''' applies to the text the grid shows.
        ''' </summary>
        Public Overrides Property StringValue() As String
            Get
                Return Value
            End Get
            Set
                Me.Value = Value              'Dadurch werden die Properties Verzeichnisse aufgrund der Änderung neu angelegt 
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Text setting that can be changed only through SetValue, which may ask the user to confirm;
    ''' assigning Value or StringValue has no effect.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyStringProtected
        Inherits clDBProperty(Of String)

        Public Sub New(ByVal Name As String, ByVal DefaultValue As String)
            MyBase.New(Name, DefaultValue)
        End Sub
        Public Overrides Overloads Property Value() As String
            Get
                Return MyBase.Value
            End Get
            Set
                'Setter wird nicht verwendet.
            End Set
        End Property
        ''' <summary>
        ''' Shows the confirmation dialog only when the current value differs from both the new
        ''' value and the default.
        ''' </summary>
        Public Function SetValue(val As String) As Boolean
            ' An unchanged value returns True without a prompt. A current value equal to the
            ' default is replaced without asking. Otherwise the new value is saved only when the
            ' first button (Speichern) is chosen, and False is returned for any other answer.
            If val = Value Then
                Return True
            ElseIf Value = GetDefaultValue() OrElse
                    ShowInfo(Nothing, _T("Änderung einer Sicherheitseinstellung"), _TF("Sie möchten die Einstellung ""{0}"" ändern." + vbCrLf + "Soll die neue Einstellung ""{1}"" gespeichert werden?", Name, val),,,
                             {_T("Speichern"), _T("Abbrechen")}, TaskDialogIcon.Information) = mdTools.enButtons.Button1 Then
                MyBase.Value = val
                Return True
            End If
            Return False
        End Function
        Public Overrides Function ValueConverterGet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function

        Public Overrides Function ValueConverterSet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function
    End Class

    ''' <summary>
    ''' Directory setting. FixedPathValue returns the normalised path with the separator that fits
    ''' the kind of path.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyPath
        Inherits clDBProperty(Of String)

        Public Sub New(ByVal Name As String, ByVal DefaultValue As String)
            MyBase.New(Name, DefaultValue)
        End Sub
        Public Overrides Function ValueConverterGet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function
        Public Overrides Function ValueConverterSet(ByVal Val As String) As String
            Return MakeText(Val)
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty setting; otherwise returns FixPath's result with a trailing
        ''' separator added when it has none.
        ''' </summary>
        Public ReadOnly Property FixedPathValue As String
            Get
                If IsEmpty(Value) Then Return Nothing
                Dim strVal As String = FixPath(Value)
                Dim strPathSeparator As String
                ' Paths with an s3: or elodms: prefix, in any case, use "/"; for example,
                ' "s3:bucket/dir" becomes "s3:bucket/dir/".
                If strVal.StartsWithCI("s3:") OrElse strVal.StartsWithCI("elodms:") Then
                    ' Patch für S3-Verzeichnis: Verzeichnisendung steht bereit im Verzeichnisnamen:
                    strPathSeparator = "/"
                ElseIf strVal.StartsWith("\\") OrElse (strVal.Length > 2 AndAlso strVal(1) = ":"c) Then
                    ' UNC paths, and paths longer than two characters whose second character is a
                    ' colon, use the platform separator; for example, "C:\Data" becomes "C:\Data\"
                    ' on Windows. A bare "C:" does not match and falls to the next case.
                    strPathSeparator = Path.DirectorySeparatorChar
                Else
                    ' Any other path uses the archive storage separator.
                    strPathSeparator = clArchiveStoragePath.PathSeparatorChar
                End If
                If strVal.EndsWith(strPathSeparator) Then
                    Return strVal
                Else
                    Return strVal + strPathSeparator
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Konvertiert die Property in einen Wert, der in ein boolean gecasted werden kann
    ''' </summary>
    <TypeConverter(GetType(BooleanPropertyConverter))> _
    Public Class clDBPropertyBoolean
        Inherits clDBProperty(Of Boolean)

        ''' <summary>
        ''' Boolean setting that is stored as "0" or "1", parsed with MakeBool, and shown in the
        ''' grid as "Ja" or "Nein".
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal DefaultValue As Boolean)
            MyBase.New(Name, DefaultValue)
        End Sub

        ''' <summary>
        ''' Picks the default once, when the object is constructed, depending on whether the
        ''' database is new.
        ''' </summary>
        Public Sub New(Name As String, DefaultValueForOldDB As Boolean, DefaultValueForNewDB As Boolean)
            MyBase.New(Name, If(IsNewDb, DefaultValueForNewDB, DefaultValueForOldDB))
        End Sub
        Public Overrides Function ValueConverterGet(ByVal Val As String) As Boolean
            Return MakeBool(Val)
        End Function
        Public Overrides Function ValueConverterSet(ByVal Val As Boolean) As String
            If Not Val Then
                Return "0"
            Else
                Return "1"
            End If
        End Function
        Public Overrides Property StringValue As String 'Werte werden als Ja/Nein dargestellt!
            Get
                If Not Value Then
                    Return "Nein"
                Else
                    Return "Ja"
                End If
            End Get
            Set
                ' Text typed in the grid is parsed by the base StringValue setter, which uses
                ' MakeBool.
                MyBase.StringValue = Value
            End Set
        End Property
    End Class

    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyInt
        Inherits clDBProperty(Of Integer)

        ''' <summary>
        ''' Integer setting parsed with MakeInt and stored as its decimal string.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal DefaultValue As Integer)
            MyBase.New(Name, DefaultValue)
        End Sub

        Public Overrides Function ValueConverterGet(ByVal Val As String) As Integer
            Return MakeInt(Val)
        End Function
        Public Overrides Function ValueConverterSet(ByVal Val As Integer) As String
            Return Val.ToString
        End Function
    End Class

    ''' <summary>
    ''' Integer setting created as a live property, so every read of Value fetches the current
    ''' database value.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyLiveState
        Inherits clDBProperty(Of Integer)

        Public Sub New(ByVal Name As String, ByVal DefaultValue As Integer)
            MyBase.New(Name, DefaultValue, True)
        End Sub

        Public Overrides Function ValueConverterGet(ByVal Val As String) As Integer
            Return MakeInt(Val)
        End Function
        Public Overrides Function ValueConverterSet(ByVal Val As Integer) As String
            Return Val.ToString
        End Function
    End Class

    ''' <summary>
    ''' Floating-point setting that is always written with invariant formatting and read back in
    ''' either the invariant or the German format.
    ''' </summary>
    <TypeConverter(GetType(PropertyConverter))> _
    Public Class clDBPropertyDouble
        Inherits clDBProperty(Of Double)

        Public Sub New(ByVal Name As String, ByVal DefaultValue As Double)
            MyBase.New(Name, DefaultValue)
        End Sub

        Public Overrides Function ValueConverterGet(ByVal Val As String) As Double
            ' A value with a comma and no dot, such as "1,5", is first parsed as German, giving
            ' 1.5.
            If Not String.IsNullOrEmpty(Val) AndAlso Val.Contains(",") AndAlso Not Val.Contains(".") Then
                'Cultureinfo de-DE is not always installed
                Try
                    ' If the de-de culture cannot be used, the exception is ignored and the
                    ' general conversion below is tried.
                    Return Double.Parse(Val, Globalization.CultureInfo.GetCultureInfo("de-de"))
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
            ' Replaces a dot with the current culture's currency decimal separator before
            ' MakeDouble; on a German system, "1.5" becomes "1,5", which gives 1.5.
            Return MakeDouble(Val.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator))
        End Function

        Public Overrides Function ValueConverterSet(ByVal Val As Double) As String
            ' Invariant formatting writes 1.5 as "1.5" on every system, matching the dot case that
            ' the reader handles.
            Return Val.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        End Function
    End Class


    ''' <summary>
    ''' Type converter for the wrapper settings in the property grid: text from the grid is applied
    ''' through StringValue, and the wrapper object itself is returned as the property value.
    ''' </summary>
    Public Class PropertyConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        ''' <summary>
        ''' Text input is converted in one of two ways, depending on whether the current property
        ''' value in the grid is a string or a wrapper object.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            ' https://stackoverflow.com/questions/46907798/gridview-string-property-changes-with-tconverter-and-validationproperty-not-sa
            If TypeOf value Is String Then
                ' context is read late-bound, so it must expose PropertyValue.
                Dim objProp As Object = CallByName(context, "PropertyValue", CallType.Get)
                ' When the current value is still a string, the typed text is returned as it is.
                If TypeOf objProp Is String Then
                    ' Conversion for temp reference value:
                    Return value
                Else
                    'wenn es später um den backing Store für die DBProperty geht,
                    '   bekommt er ein assign durch den PropertyGrid, nachdem alle Werte geprüft wurden
                    ' Strings, müssen noch konvertiert werden
                    CallByName(objProp, "StringValue", CallType.Set, value)

                    'Das Ergebnis dürfen wir nicht Strin konvertieren sondern den backing store
                    Return objProp
                End If
            End If
            ' Values that are not strings are handled by the base TypeConverter.
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        ''' <summary>
        ''' Any value that is not a string is shown through its StringValue property, so a Boolean
        ''' setting appears as "Ja" or "Nein".
        ''' </summary>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso (Not TypeOf value Is String) Then
                Return CallByName(value, "StringValue", CallType.Get)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>
    ''' Supplies a fixed list of strings as the standard values for a grid drop-down; subclasses
    ''' fill the list in their constructors.
    ''' </summary>
    Friend Class clFixedStringListTypeConverter
        Inherits PropertyConverter
        ''' <summary>
        ''' The list keeps the order in which entries are added, and that order is the order of the
        ''' drop-down.
        ''' </summary>
        Private list As New Collections.ArrayList

        Protected Sub New()
        End Sub

        Protected Sub New(ParamArray vals As String())
            list.AddRange(vals)
        End Sub

        ''' <summary>
        ''' An optional empty first entry lets the user clear the setting; a Nothing entry list
        ''' leaves only that empty entry or nothing.
        ''' </summary>
        Protected Sub New(ByVal colEntries As List(Of clLookupList.clLookupEntry), ByVal bAddEmptyString As Boolean)
            If bAddEmptyString Then list.Add("")
            If colEntries IsNot Nothing Then
                list.AddRange(colEntries.ConvertAll(AddressOf LookupEntryToKeyString))
            End If
        End Sub

        ''' <summary>
        ''' GetStandardValuesExclusive is not overridden, so the base TypeConverter default applies
        ''' to whether values outside the list are accepted.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(list)
        End Function

        Friend Sub Add(strVal As String)
            list.Add(strVal)
        End Sub
    End Class
    ''' <summary>
    ''' The list entries "Ja" and "Nein" match the text that clDBPropertyBoolean.StringValue
    ''' returns.
    ''' </summary>
    Friend Class BooleanPropertyConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            'Konvertier-Code in PropertyConverter wird aktuell nur verwendet, wenn in Fixed-List-Converter
            '  combobox-Werte enthalten sind
            MyBase.New("Ja", "Nein")
        End Sub
    End Class

    ''' <summary>
    ''' Offers the installed printers, preceded by an empty entry and the "&lt;Ohne Drucker
    ''' layouten&gt;" entry.
    ''' </summary>
    Public Class AvailablePrintersListPropertyConverter
        Inherits StringConverter

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            ' The printer list is read each time the drop-down asks for its values.
            Dim colPrinters As New ArrayList(System.Drawing.Printing.PrinterSettings.InstalledPrinters)
            colPrinters.Insert(0, "")
            colPrinters.Insert(1, "<Ohne Drucker layouten>")
            Return New StandardValuesCollection(colPrinters)
        End Function
    End Class

    ''' <summary>
    ''' Offers the Key of each row returned by clPrintJob.GetPrintersData, with an empty entry
    ''' first.
    ''' </summary>
    Public Class AvailableIxbeRenPrintersListPropertyConverter
        Inherits StringConverter

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Dim colPrinters As New ArrayList(clPrintJob.GetPrintersData().Rows.Select(Function(x) x.Key).ToList)
            colPrinters.Insert(0, "")
            Return New StandardValuesCollection(colPrinters)
        End Function
    End Class

    ''' <summary>
    ''' Maps four delivery method names to the integers 0 to 3. The grid shows the names, and the
    ''' property holds the integers.
    ''' </summary>
    Public Class WunschversandartListPropertyConverter
        Inherits StringConverter
        ''' <summary>
        ''' Shared by all instances and filled once in the shared constructor.
        ''' </summary>
        Private Shared list As Dictionary(Of String, Integer)

        Public Sub New()
            MyBase.New()
        End Sub
        Shared Sub New()
            list = New Dictionary(Of String, Integer)
            list.Add("Post", 0)
            list.Add("E-Mail", 1)
            list.Add("Portal", 2)
            list.Add("Hauspost", 3)
        End Sub

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' The standard values are the dictionary entries themselves, so ConvertTo must handle
        ''' KeyValuePair items.
        ''' </summary>
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(list)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            Dim val As Integer
            ' A known name is converted to its number, so "E-Mail" becomes 1; other text goes to
            ' the base StringConverter.
            If TypeOf value Is String AndAlso list.TryGetValue(CStr(value), val) Then
                Return val
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            ' Drop-down entries are shown by their name.
            If TypeOf value Is KeyValuePair(Of String, Integer) Then
                Return CType(value, KeyValuePair(Of String, Integer)).Key
            ElseIf TypeOf value Is Integer Then
                ' An integer is shown by the name mapped to it, so 3 appears as "Hauspost".
                Return list.GetKeyByValue(CInt(value))
            ElseIf TypeOf value Is String AndAlso destinationType Is GetType(String) Then
                Return value
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>
    ''' Fixed choice between the two export formats, CSV and XLSX.
    ''' </summary>
    Friend Class clDataExportFormatTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New("CSV", "XLSX")
        End Sub
    End Class

    ''' <summary>
    ''' Line ending choices for CSV output, with CRLF first.
    ''' </summary>
    Friend Class clCSVLineEndingsTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New("CRLF", "LF", "CR")
        End Sub
    End Class

    ''' <summary>
    ''' Login field choices for customers; an empty entry is included so the setting can be cleared.
    ''' </summary>
    Friend Class clCustomerWebLoginFieldTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New("", "10000", "email", "nickname", "weblogin")
        End Sub
    End Class

    ''' <summary>
    ''' Same choices as for customers, except that the numeric entry is "50000".
    ''' </summary>
    Friend Class clCarerWebLoginFieldTypeConverter
        Inherits clFixedStringListTypeConverter
        Public Sub New()
            MyBase.New("", "50000", "email", "nickname", "weblogin")
        End Sub
    End Class

    Partial Friend Class clEnumPropertyConverter(Of T)
        Inherits PropertyConverter

        ''' <summary>
        ''' Enum values in the order returned by Enum.GetValues; these are the grid's standard
        ''' values.
        ''' </summary>
        Private list As New List(Of T)
        ''' <summary>
        ''' Maps each enum value to the description text shown in the grid.
        ''' </summary>
        Protected dict As New Dictionary(Of T, String)

        ''' <summary>
        ''' T must be an enum whose members have distinct values; a repeated value makes dict.Add
        ''' throw.
        ''' </summary>
        Protected Sub New()
            'Konvertier-Code in PropertyConverter wird aktuell nur verwendet, wenn in Fixed-List-Converter
            '  combobox-Werte enthalten sind
            For Each eType As [Enum] In [Enum].GetValues(GetType(T))
                Dim str As String = GetDescription(eType)
                list.Add(CType(CObj(eType), T))
                dict.Add(CType(CObj(eType), T), str)
            Next
        End Sub

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(list)
        End Function

        ''' <summary>
        ''' Searches the descriptions in order; text that matches none returns the default of T.
        ''' </summary>
        Friend Function ValueFromString(strVal As String) As T
            ' http://stackoverflow.com/questions/3424828/dictionary-get-key-by-value-linq
            Return (From kvp As KeyValuePair(Of T, String) In dict
                Where kvp.Value = strVal
                Select kvp.Key).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Throws KeyNotFoundException for a value of T that is not a defined member.
        ''' </summary>
        Friend Function ValueToString(val As T) As String
            Return dict(val)
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            ' Only a value whose runtime type is exactly T, converted to String, gets its
            ' description; everything else goes to PropertyConverter.
            If value.GetType() Is GetType(T) AndAlso destinationType Is GetType(String) Then
                Return ValueToString(DirectCast(value, T))
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

#End Region

End Class
