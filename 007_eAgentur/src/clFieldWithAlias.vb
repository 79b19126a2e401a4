''' <summary>
''' Wraps a field-map entry and exposes its id and its table alias, where an alias exists only when
''' the entry's Table is an EntryWithAlias. Parse turns "alias~field" or "alias~field,bit" text into
''' an instance, looking the field up in the global field map. ToString rebuilds the "alias~field"
''' form. Setting TableAlias replaces the entry's Table, so it changes the Entry object this
''' instance holds.
''' </summary>
Public Class clFieldWithAlias
    Private ReadOnly moField As mdFieldmap.FieldMap.Entry

    Public ReadOnly Property Field As mdFieldmap.FieldMap.Entry
        Get
            Return moField
        End Get
    End Property
    Public ReadOnly Property FieldId As String
        Get
            If moField IsNot Nothing Then
                Return moField.FieldID
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Property TableAlias As String
        Get
            If moField IsNot Nothing Then
                If TypeOf moField.Table Is mdFieldmap.TableMap.EntryWithAlias Then
                    Return DirectCast(moField.Table, mdFieldmap.TableMap.EntryWithAlias).EntryAlias
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' Wraps whatever Table is there now, so moField must not be Nothing here.
            moField.Table = New mdFieldmap.TableMap.EntryWithAlias(moField.Table, value)
        End Set
    End Property

    Public Sub New(oField As mdFieldmap.FieldMap.Entry, Optional strAliasValue As String = Nothing)
        If mdTools.IsNotEmpty(strAliasValue) Then
            ' Given an alias, the setter acts on a new Entry built from oField rather than on
            ' oField itself; without one, oField is stored as passed.
            moField = New mdFieldmap.FieldMap.Entry(oField)
            Me.TableAlias = strAliasValue
        Else
            moField = oField
        End If
    End Sub

    Public Overrides Function ToString() As String
        If mdTools.IsNotEmpty(TableAlias) Then
            Return TableAlias & clAlias.SEPARATOR & FieldId
        Else
            Return FieldId
        End If
    End Function

    Public Shared Function Parse(strFieldIdWithAlias As String) As clFieldWithAlias
        Dim strAlias As String = Nothing
        Dim strField As String
        ' Text of five characters or fewer is taken whole as the field id even if it holds "~".
        ' For example, "tbl~FLD" splits into alias "tbl" and field "FLD".
        If strFieldIdWithAlias.Length > 5 AndAlso strFieldIdWithAlias.Contains(clAlias.SEPARATOR) Then
            ' Empty parts are dropped, so "~~FIELD" leaves one part: the field with no alias.
            ' Parts after the second are ignored.
            Dim astrPart() As String = strFieldIdWithAlias.Split({clAlias.SEPARATOR}, StringSplitOptions.RemoveEmptyEntries)
            If astrPart.Length > 1 Then
                strField = astrPart(1)
                strAlias = astrPart(0)
            Else
                strField = astrPart(0)
            End If
        Else
            strField = strFieldIdWithAlias
        End If

        ' "FLD,2" makes a bit field with bit 2, while "FLD," leaves one part and gives a plain
        ' field.
        If strField.Contains(clBitFieldWithAlias.BIT_FIELD_SEPARATOR) Then
            Dim astrPart() As String = strField.Split({clBitFieldWithAlias.BIT_FIELD_SEPARATOR}, StringSplitOptions.RemoveEmptyEntries)
            Dim oFieldmap As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.TryGet(astrPart(0))
            ' An id not in the field map makes Parse return Nothing instead of throwing.
            If oFieldmap Is Nothing Then
                Return Nothing
            ElseIf astrPart.Length > 1 Then
                Return New clBitFieldWithAlias(oFieldmap, mdTypes.MakeInt(astrPart(1)), strAlias)
            Else
                Return New clFieldWithAlias(oFieldmap, strAlias)
            End If
        Else
            Dim oFieldmap As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.TryGet(strField)
            If oFieldmap Is Nothing Then
                Return Nothing
            Else
                Return New clFieldWithAlias(oFieldmap, strAlias)
            End If
        End If
    End Function

End Class
