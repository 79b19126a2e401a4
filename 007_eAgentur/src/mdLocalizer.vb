''' <summary>
''' Übersetzung der Oberfläche und der Datenfelder. Übersetzbar sind die Felder, die in den
''' DB-Einstellungen unter FieldsForTranslation stehen: ihre Werte werden über _T übersetzt statt
''' über ihre Lookup-Liste, und ihre Tabelle hat einen Übersetzungskontext. Eine Klasse mit
''' geteilten Mitgliedern, kein Modul: TranslateControl steht auch in mdTools.
''' </summary>
Public NotInheritable Class mdLocalizer

    ''' <summary>Übersetzt die Texte eines Formulars oder Steuerelements und seiner Kinder.</summary>
    Public Shared Sub TranslateControl(ByVal oControl As Control)
        mdTools.TranslateControl(oControl)
    End Sub

    Private Shared Function IsTranslationField(ByVal strFieldID As String) As Boolean
        Return IsNotEmpty(strFieldID) AndAlso mdGlobals.Settings.DBProps.FieldsForTranslation.Contains(strFieldID)
    End Function

    ''' <summary>Kontext der Übersetzungen einer Tabelle; leer, wenn keines ihrer Felder übersetzt wird.</summary>
    Public Shared Function GetTranslationContext(ByVal strTableID As String) As String
        If IsEmpty(strTableID) Then Return ""
        If mdGlobals.Settings.DBProps.FieldsForTranslation.Any(Function(strField) strField.StartsWith(strTableID)) Then
            Return mdGlobals.TableMap(strTableID).FriendlyName
        End If
        Return ""
    End Function

    ''' <summary>Ein übersetzbares Feld mit Lookup wird über seinen Wert übersetzt, nicht über die Lookup-Liste.</summary>
    Public Shared Function IsNotLookupTranslateableField(ByVal strFieldID As String) As Boolean
        Return IsTranslationField(strFieldID)
    End Function

    ''' <summary>Die Rasterspalte eines übersetzbaren Feldes zeigt den übersetzten Text.</summary>
    Public Shared Function IsFormatterTranslateableField(ByVal strFieldID As String) As Boolean
        Return IsTranslationField(strFieldID)
    End Function

    ''' <summary>Eine Spalte, deren Überschrift ein übersetzbares Feld benennt, zeigt den übersetzten Text.</summary>
    Public Shared Function IsCustomizedTranslateableColumn(ByVal strColumnName As String, ByVal strGridName As String) As Boolean
        Return IsNotEmpty(strColumnName) AndAlso mdGlobals.Settings.DBProps.FieldsForTranslation.Any(
            Function(strField) mdGlobals.FieldMap.ContainsKey(strField) AndAlso mdGlobals.FieldMap(strField).FriendlyName = strColumnName)
    End Function

End Class
