''' <summary>
''' Holds a table alias lowercased and resolves which name identifies a table-map entry: its alias
''' when it has one, otherwise its table id. An alias is recognized only when the entry is the
''' EntryWithAlias subtype. SEPARATOR "~" is the character the field classes place between an alias
''' and a field id.
''' </summary>
Public Class clAlias
    Public Const SEPARATOR As Char = "~"c

    Private mstrValue As String

    Public ReadOnly Property Value As String
        Get
            Return mstrValue?.ToLower()
        End Get
    End Property

    Public Sub New(strValue As String)
        mstrValue = strValue?.ToLower()
    End Sub

    Public Function Exists() As Boolean
        Return Not mdTools.IsEmpty(mstrValue)
    End Function


    Public Shared Function GetTableIdOrAliasFromTable(oTablemapEntry As mdFieldmap.TableMap.Entry) As String
        Dim strAlias As String = TryGetAliasFromTable(oTablemapEntry)
        Return GetTableIdOrAlias(oTablemapEntry.TableID, strAlias)
    End Function

    ''' <summary>
    ''' An empty or Nothing alias falls back to the table id unchanged, while a present alias comes
    ''' back lowercased.
    ''' </summary>
    Public Shared Function GetTableIdOrAlias(strTableId As String, strAlias As String) As String
        If mdTools.IsEmpty(strAlias) Then
            Return strTableId
        Else
            Return (New clAlias(strAlias)).Value
        End If
    End Function

    Public Shared Function TryGetAliasFromTable(oTablemapEntry As mdFieldmap.TableMap.Entry) As String
        ' A plain TableMap.Entry yields Nothing, so callers treat it as having no alias.
        If TypeOf oTablemapEntry Is mdFieldmap.TableMap.EntryWithAlias Then
            Return DirectCast(oTablemapEntry, mdFieldmap.TableMap.EntryWithAlias).EntryAlias
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function TryGetAliasFromField(oFieldmapEntry As mdFieldmap.FieldMap.Entry) As String
        Return TryGetAliasFromTable(oFieldmapEntry.Table)
    End Function

End Class
