''' <summary>
''' Hosts a nested custom form as one control of an outer custom form, so a whole sub-form is read
''' or written as a single Data value. With Serialize on, reading Data gathers the child controls'
''' field values into a row prepared for adding and returns it as XML, and writing parses such XML
''' back into the data block. With Serialize off, Data follows the extension's get and set field
''' IDs. It either returns the gathered field list or resolves a row through a join or a key, then
''' fills the child controls and fires the form-level actions around that fill. CustomForm names the
''' layout, which is reloaded when it differs from the one loaded.
''' </summary>
<DebuggerDisplay("CF={CustomForm} Name={Name}")>
Public Class ucCustomFormControl
    Inherits ucCustomForm
    Implements ICustomFormControl


    Public Property Data() As Object Implements ICustomFormControl.Data
        Get
            If Serialize Then
                ' Collects the values of all child controls. An empty result makes Data Nothing.
                Dim colFields As List(Of clRowData.clFieldData) = clDataBlock.GatherControlDataForUpdate(ControlsInternal)
                If colFields.Count = 0 Then Return Nothing
                Dim oTable As mdFieldmap.TableMap.Entry = colFields(0).Field.Table
                ' The row is keyed to the table of the first gathered field and marked as prepared
                ' for adding before being filled field by field.
                Dim oRow As New clRowData(oTable) With {.Status = clRowData.enRowStatus.enPreparedForAdding}

                For Each oFieldData As clRowData.clFieldData In colFields
                    oRow.SetFieldData(oFieldData)
                Next

                Return oRow.ToXML(False, False, False, False, False, False, Nothing, True, False)
            Else
                'if we are not serializing we try our ExtensionGet (if Row2Field)
                Dim strFieldIDGet As String = moExtension.GetFieldIDGet()
                If mdTools.IsNotEmpty(strFieldIDGet) Then
                    'finally if us ExtensionGet is a field of the current table we might return our internal list of fields that we generated out of our Controls()
                    Dim oFieldEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(strFieldIDGet)
                    ' Only a get field ending in 000, combined with a set field equal to the
                    ' field's table ID followed by XXX, returns the gathered list. Every other
                    ' non-serialized case returns Nothing.
                    If strFieldIDGet.EndsWith("000") AndAlso moExtension.GetFieldIDSet() = oFieldEntry.TableID & "XXX" Then 'only case where we return data as a list of fields

                        Dim colFields As List(Of clRowData.clFieldData) = clDataBlock.GatherControlDataForUpdate(ControlsInternal)
                        If colFields.Count = 0 Then Return Nothing
                        Return colFields
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End If

        End Get
        Set(ByVal value As Object)

            ' Without a data block nothing can be loaded or filled, so the value is dropped.
            If InternalGetDataBlock() Is Nothing Then Exit Property

            ' to make sure that things are displayed at least as they were saved, always reload form
            ' even when data type later does not match
            If CustomFormName <> CustomForm AndAlso CustomForm IsNot Nothing Then
                ' A five-character set field ending in XXX, the same list pattern as in the
                ' getter, hides the log button before the layout is loaded.
                If MakeText(moExtension.GetFieldIDSet()).Length = 5 AndAlso
                    MakeText(moExtension.GetFieldIDSet()).EndsWith("XXX") Then
                    ShowLogButton = False
                End If
                LoadXML(DataBlock, CustomForm, Nothing)
                ' After loading, descriptions and lists are filled without row data. The row
                ' values are filled further down.
                DataBlock.FillControls(ControlsInternal, clDataBlock.enFillMode.enFillDescAndLists, Nothing)
            End If

            ' The default mode fills only field values. The list case below adds list filling.
            Dim iFillMode As clDataBlock.enFillMode = clDataBlock.enFillMode.enFillFields

            Dim strNewData As String = MakeText(value)
            Dim strCurrentData As String = Nothing


            If Extension.TagHandler.Exists("get") Then
                Dim strTableName As String = Extension.TagHandler("get")
                ' Only get tables of five characters whose third character is 3 or 6 use the
                ' cache. All others always refill.
                If strTableName.Length = 5 AndAlso strTableName(2).IsAnyOf("3"c, "6"c) Then
                    Dim strCacheKey As String = "ucCustomFormControl_LastData_Valid_For_" & strTableName
                    strCurrentData = CStr(DataBlock.GetDataEngine().Cache.GetCacheEntry(strCacheKey, 0))
                    ' The new value is stored under the same key before the comparison below, so
                    ' the next assignment is compared against this one.
                    DataBlock.GetDataEngine().Cache.AddCacheEntry(strCacheKey, {strTableName.Right(2)}, strNewData, False, -1)
                End If
            End If

            ' An unchanged value skips the whole reload, so the sub-form is not refilled and its
            ' actions do not run again.
            If strCurrentData = strNewData Then
                Exit Property
            End If

            ' Any non-string value, or empty text, clears the sub-form instead of loading it.
            If Not TypeOf value Is String OrElse String.IsNullOrEmpty(strNewData) Then
                Clear()
                Exit Property
            End If

            Dim oRow As New clRowData
            If Serialize Then
                ' The XML is parsed into a row. A row without a table is ignored.
                oRow.FromOldGermanXML(strNewData)
                If oRow Is Nothing OrElse oRow.Table Is Nothing Then Exit Property
                DataBlock.Rows.Item(oRow.Table) = oRow 'overwrite instead of merge
            Else

                Dim strFieldIDGet As String = moExtension.GetFieldIDGet()
                ' An empty or unknown get field stops here without clearing the form.
                If String.IsNullOrEmpty(strFieldIDGet) OrElse Not mdGlobals.FieldMap.ContainsKey(strFieldIDGet) Then Exit Property
                Dim oFieldEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(strFieldIDGet)
                Dim oJoin As mdFieldmap.JoinMapEntry = oFieldEntry.Table.GetRelevantJoin(oFieldEntry)
                ' With a join and outside the list case, the row is found by following the join
                ' from the current row of the get field's table.
                If oJoin IsNot Nothing AndAlso Not (strFieldIDGet.EndsWith("000") AndAlso moExtension.GetFieldIDSet() = oFieldEntry.TableID & "XXX") Then
                    oRow = DataBlock.GetRow(oJoin.GetIdentifier(DataBlock.GetRow(oFieldEntry.Table, False)), False, False)
                Else
                    ' Without a join, only get fields ending in 000 can be loaded.
                    If Not strFieldIDGet.EndsWith("000") Then Exit Property
                    If moExtension.GetFieldIDSet() = oFieldEntry.TableID & "XXX" Then
                        ' The value is the record key. For product, mandator and mandant tables
                        ' the owner from the parent custom form's FillBase is added. Otherwise the
                        ' identifier holds only the key and the table.
                        If oFieldEntry.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            Dim strProduct As String = FindParentCustomForm().FillBase.Owner
                            oRow = DataBlock.GetRow(New clRowIdentifier(strNewData, strProduct, oFieldEntry.TableID), False, False)
                        ElseIf oFieldEntry.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then
                            Dim strMandator As String = FindParentCustomForm().FillBase.Owner
                            oRow = DataBlock.GetRow(New clRowIdentifier(strNewData, strMandator, oFieldEntry.TableID), False, False)
                        ElseIf oFieldEntry.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
                            Dim strMandant As String = FindParentCustomForm().FillBase.Owner
                            oRow = DataBlock.GetRow(New clRowIdentifier(strNewData, strMandant, oFieldEntry.TableID), False, False)
                        Else
                            oRow = DataBlock.GetRow(New clRowIdentifier(strNewData, oFieldEntry.Table), False, False)
                        End If

                        ' The sub-form records whether the row is new and keeps its identifier as
                        ' fill base, and lists are filled along with the fields.
                        IsNewRecord = oRow.Status.Equals(clRowData.enRowStatus.enPreparedForAdding)
                        moFillBase = oRow.Identifier
                        iFillMode = iFillMode Or clDataBlock.enFillMode.enFillLists
                    Else
                        ' Outside the list case, the current row of the get field's table is used.
                        oRow = DataBlock.GetRow(oFieldEntry.TableID, False)
                    End If

                    If oRow Is Nothing Then Exit Property
                End If
            End If

            ' An empty row is promoted to ready before the fill.
            If oRow.Status = clRowData.enRowStatus.enEmpty Then
                oRow.Status = clRowData.enRowStatus.enReady
            End If

            ' The three form actions run only for rows with a valid identifier: one before the
            ' fill and two after it, the last one with True.
            If mdTools.IsValidIdentifier(oRow) Then ExecuteAction(Me, "Form", ucCustomForm.enControlEvent.enBeforeControlEvalButBehindDataBlockFill, Nothing)
            DataBlock.FillControls(ControlsInternal, iFillMode, oRow)
            If mdTools.IsValidIdentifier(oRow) Then ExecuteAction(Me, "Form", ucCustomForm.enControlEvent.enBehindControlEvalBeforeDataBlockFill, Nothing)
            If mdTools.IsValidIdentifier(oRow) Then ExecuteAction(Me, "Form", ucCustomForm.enControlEvent.enBehindControlEvalBehindDataBlockFill, True)

        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contains the ICustomFormControl ControlName property that identifies the 
    ''' control within the custom form that owns it
    ''' </summary>
    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property ControlName() As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(Value As String)
            Extension.Name = Value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "CustomForm"
        End Get
    End Property

    Private moExtension As New clCustomFormControlExtension(Me)

    Public Overloads Property CustomForm As String
        Get
            Return _CustomForm
        End Get
        Set(value As String)
            _CustomForm = value
        End Set
    End Property

    Private _CustomForm As String

    ''' <summary>
    ''' Designer serialization convention: CustomForm is written only when it is non-empty.
    ''' </summary>
    Private Function ShouldSerializeCustomForm() As Boolean
        Return Not String.IsNullOrEmpty(CustomForm)
    End Function

    Public Property TableID As String
        Get
            Return _TableID
        End Get
        Set(value As String)
            _TableID = value
        End Set
    End Property
    Private _TableID As String

    ''' <summary>
    ''' Designer serialization convention: TableID is written only when it is non-empty.
    ''' </summary>
    Private Function ShouldSerializeTableID() As Boolean
        Return Not String.IsNullOrEmpty(TableID)
    End Function

    ''' <summary>
    ''' DefaultValue(True) matches the field initializer, so the designer omits Serialize unless it
    ''' is set to False.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)>
    Public Property Serialize As Boolean
        Get
            Return _Serialize
        End Get
        Set(value As Boolean)
            _Serialize = value
        End Set
    End Property
    Private _Serialize As Boolean = True

End Class
