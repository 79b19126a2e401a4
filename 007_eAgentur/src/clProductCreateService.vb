' Creates a new product row and its related data, and checks the inputs used to create it.
' AddProduct picks one of four paths by enProductCreateMode. The copy path clones the source
' product, its owned table rows, its address and its mandator inside one transaction. The blank,
' predefined and template paths all end in AddProductFromTemplate, which saves the product, a new
' address and the checked default elements. Every path passes through
' CreateAccountingMandatorAndRemoveObsoleteFields, which moves mapped product fields into the
' mandator. AddOnWebserver may then run to register the product remotely or set its sync flag.
Imports eAgentur.mdEService
Imports mimevel.common.Exceptions

Public Class clProductCreateService
    Inherits clAccountingCreateService

#Region "DataTypes"
    ''' <summary>
    ''' AddProduct branches on these values. enBlank and enTemplate clear DefaultElements before
    ''' building the product, enNewFromPredefined keeps them, and enCopy ignores the template path
    ''' entirely.
    ''' </summary>
    Public Enum enProductCreateMode
        enNewFromPredefined
        enCopy
        enBlank
        enTemplate
    End Enum

    Public Class clProductCreateParameters
        Inherits clAccountingCreateParameters

        ''' <remarks>Use <see cref="CopyElement"/> instead.</remarks>
        <Obsolete("Use clAccountingCreateParameters.CopyElement instead")>
        Public Property CopyProduct As String
            Get
                Return Me.CopyElement
            End Get
            Set(value As String)
                Me.CopyElement = value
            End Set
        End Property

        ''' <remarks>Use <see cref="AccountingOwner"/> instead.</remarks>
        <Obsolete("Use clAccountingCreateParameters.AccountingOwner instead")>
        Public Property Owner As String
            Get
                Return Me.AccountingOwner
            End Get
            Set(value As String)
                Me.AccountingOwner = value
            End Set
        End Property

        Public Name As String
        Public Mode As enProductCreateMode
        Public Issuer As String
        Public Template As String
        ''' <summary>
        ''' Nothing asks the user whether to create the product on the webserver, True creates it
        ''' without asking, and False skips the webserver step.
        ''' </summary>
        Public AddProductOnWebserver As Boolean?
    End Class
#End Region


#Region "Constructor"
#End Region


#Region "Properties"
#End Region


#Region "Methods"
    ''' <summary>
    ''' Checks the owner first and then the issuer, and returns the first result that is not enOK. A
    ''' warning, such as an empty owner, also stops the check.
    ''' </summary>
    Public Shared Function CheckParams(ByVal Datablock As clDataBlock, ByVal oParam As clProductCreateParameters) As clControlValidatorResult
        Dim rv As clControlValidatorResult

        rv = ValidateOwner(Datablock, oParam.AccountingOwner)
        If rv.Result <> clControlValidatorResult.enValidationResult.enOK Then Return rv

        rv = ValidateIssuer(Datablock, oParam.Issuer)
        If rv.Result <> clControlValidatorResult.enValidationResult.enOK Then Return rv

        Return New clControlValidatorResult With {.Result = clControlValidatorResult.enValidationResult.enOK}
    End Function

    ''' <summary>
    ''' Anlegen eines Produkts aus einer Produkt oder Mandantenvorlage (xTbU-Tabelle)
    ''' </summary>
    ''' <param name="Datablock"></param>
    ''' <param name="oParam"></param>
    ''' <returns></returns>
    Public Shared Function AddProduct(ByVal parent As mdGlobals.clFormWrapper, ByVal DataBlock As clDataBlock, ByVal oParam As clProductCreateParameters) As clRowIdentifier
        ' kopieren wird als lokales Kopieren behandelt aber am Webserver muss es angelegt werden
        Dim oPRRow As New clRowData(New clRowIdentifier(oParam.AccountingOwner, oParam.AccountingOwner, xtbl.PR.Table))
        ' Key and owner are both AccountingOwner. The other paths fill this same object in place,
        ' and its Identifier is what AddProduct returns.
        oPRRow.Status = clRowData.enRowStatus.enPreparedForAdding

        ' A wrong prefix shows an error and returns Nothing before any data is written.
        If CheckProductPrefix(parent, oParam.AccountingOwner) = False Then Return Nothing

        Try
            If oParam.Mode = enProductCreateMode.enCopy Then
                ' Declared outside the inner Try so that the Catch can roll back whatever
                ' transaction was started.
                Dim oTA As clExecLayer.clSqlTransaction = Nothing

                Try
                    oTA = DataBlock.ExecLayer.TryBeginTrans()

                    Dim oSourceRow = DataBlock.QueryRow(New clRowIdentifier(oParam.CopyElement, oParam.CopyElement, xtbl.PR.Table), False)

                    ' The clone takes the new key but keeps the source field values. The next
                    ' lines overwrite owner and name, and clear field 21912.
                    oPRRow = oSourceRow.CloneForAddNew(oPRRow.Key)
                    oPRRow.Owner = oParam.AccountingOwner

                    oPRRow.SetFieldData("21000", oParam.AccountingOwner, False)
                    oPRRow.SetFieldData("21001", oParam.Name, False)
                    oPRRow.SetFieldData("21912", Nothing, False)

                    Dim oProv = oPRRow.FieldData("21724", Nothing)
                    ' Field 21724 is set to Settings.UID only when the source left it empty, so a
                    ' copied value is kept.
                    If oProv.Empty Then
                        oPRRow.SetFieldData("21724", Settings.UID, False)
                    End If


                    ' ermitteln welche Tabellen zu kopieren sind
                    Dim elements As New List(Of TableMap.Entry)

                    ' The tables to copy are the distinct tables of all default element rows, plus
                    ' the fixed tables added below. Contains keeps each table in the list only
                    ' once.
                    For Each DefaultElement In oParam.DefaultElements
                        For Each oRow In DefaultElement.Rows
                            If elements.Contains(oRow.Table) = False Then elements.Add(oRow.Table)
                        Next
                    Next

                    If elements.Contains(xtbl.WA.Table) = False Then elements.Add(xtbl.WA.Table)
                    If elements.Contains(xtbl.VV.Table) = False Then elements.Add(xtbl.VV.Table)
                    If elements.Contains(xtbl.PI.Table) = False Then elements.Add(xtbl.PI.Table)
                    If elements.Contains(xtbl.PI.Table) = False Then elements.Add(xtbl.PI.Table)
                    If elements.Contains(xtbl.ZP.Table) = False Then elements.Add(xtbl.ZP.Table)
                    If elements.Contains(xtbl.ZI.Table) = False Then elements.Add(xtbl.ZI.Table)

                    ' The total is one step per table plus one for the address and mandator step
                    ' that follows the loop.
                    Using prgCB = New clProgressCallback(elements.Count + 1, parent)
                        For Each element In elements
                            prgCB.Increment(1, mdGlobals._TF("Kopiere {0}", mdGlobals._T(element.FriendlyName, Nothing)))

                            ' The product table is skipped here because its row is saved
                            ' separately, after the address and mandator.
                            If element Is xtbl.PR.Table = False Then
                                'rows zu kopierenden Zeilen ermitteln
                                Dim sSQL = "SELECT * FROM " & element.SQLTableName & " WHERE " & element.OwnerField.GetSQL() & " = '" & If(oSourceRow.Owner, String.Empty).Replace("'", "''") & "'"

                                'bei Mutationsposten Stornos nicht kopieren
                                If element.TableID = "6Q" Then
                                    ' For table 6Q, only rows whose field 6Q620 is null or empty
                                    ' are copied.
                                    sSQL &= vbNewLine & " AND IsNull(" & FieldMap("6Q620").GetSQL() & ", '') = ''"
                                End If

                                Dim rows As IEnumerable(Of clRowData)

                                Using reader = DataBlock.GetDataEngine().GetDataReaderFromQuery(sSQL, True, Nothing, True, True, -1)
                                    rows = clRowData.RowListFromDataReader(element, reader)
                                End Using

                                Dim bulk As New clRowObjectsBulk()

                                ' Each copied row is marked as a new, changed row without a
                                ' replication date, and it is re-owned to the new product before
                                ' it is bulk-saved.
                                For Each oRow In rows
                                    oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                                    oRow.ReplicationDate = Nothing
                                    oRow.Changed = True
                                    'stellen sicher dass ID konflikte gelöst werden
                                    oRow.Owner = oPRRow.Owner

                                    oRow.SaveBulk(bulk)
                                Next

                                bulk.Save(DataBlock, Nothing, Nothing, True, Nothing)

                                ' A cancel is checked once per copied table. It rolls back
                                ' everything written so far and returns Nothing.
                                If prgCB.UserTerminated() Then
                                    DataBlock.ExecLayer.RollbackTrans(oTA)
                                    Return Nothing
                                End If
                            End If
                        Next

                        'Adressdaten
                        prgCB.Increment(1, mdGlobals._T("Kopiere Adress- und Mandantendaten", Nothing))

                        Dim oAD As clRowData

                        ' The source address is cloned under a fresh counter key only when field
                        ' 216B0 holds an ID that exists in the address table. Otherwise a new
                        ' empty address row is created. Either way, the new key is written back to
                        ' 216B0.
                        If mdTools.IsNotEmpty(oPRRow.FieldData("216B0", Nothing).ValueString) AndAlso
                            DataBlock.GetDataEngine().CheckIDExists(
                            New clRowIdentifier(oPRRow.FieldData("216B0", Nothing).ValueString, xtbl.AD.Table)) Then

                            oAD = DataBlock.QueryRow(New clRowIdentifier(oPRRow.FieldData("216B0", Nothing).ValueString, xtbl.AD.Table), False).CloneForAddNew(xtbl.AD.Table.GetCounterValue(DataBlock))
                            oAD.Save(DataBlock, Nothing, Nothing)

                            oPRRow.SetFieldData("216B0", oAD.Key, False)
                        Else
                            oAD = GetNewAccountingAddressRow(DataBlock)
                            oAD.Save(DataBlock, Nothing, Nothing)

                            oPRRow.SetFieldData("216B0", oAD.Key, False)
                        End If

                        ' The mandator is cloned and saved first. The next call therefore finds an
                        ' existing mandator, and only its empty fields are filled from the product
                        ' row.
                        CloneAccountingMandator(DataBlock, oParam.CopyElement, oPRRow.Key).Save(DataBlock)
                        CreateAccountingMandatorAndRemoveObsoleteFields(DataBlock, oPRRow, oParam.AdditionalFields)
                        oPRRow.Save(DataBlock, Nothing, Nothing)

                        If prgCB.UserTerminated() Then
                            DataBlock.ExecLayer.RollbackTrans(oTA)
                            Return Nothing
                        End If

                        DataBlock.ExecLayer.CommitTrans(oTA)

                        prgCB.Done(True)
                    End Using
                Catch ex As Exception
                    ' Rolls back and rethrows. The outer Catch then shows the error and returns
                    ' Nothing.
                    DataBlock.ExecLayer.RollbackTrans(oTA)
                    Throw
                End Try

            ElseIf oParam.Mode = enProductCreateMode.enBlank Then
                ' Blank mode clears the preselected defaults, so only the product, its address and
                ' its mandator are created.
                oParam.DefaultElements.Clear()
                AddProductFromTemplate(parent, DataBlock, oParam, oPRRow)
            ElseIf oParam.Mode = enProductCreateMode.enNewFromPredefined Then
                AddProductFromTemplate(parent, DataBlock, oParam, oPRRow)
            ElseIf oParam.Mode = enProductCreateMode.enTemplate Then
                oParam.DefaultElements.Clear()

                'Template einlesen -> auswählt wurde en manueller Template den die CSV Importiert werden
                Dim t21 = GetTemplate(oParam.Template).ToList

                If oParam.AdditionalFields IsNot Nothing Then
                    For Each rd In t21
                        ' Additional fields are applied to each template row whose table ID begins
                        ' the field key. For example, a key starting with "21" goes to a row of
                        ' table 21.
                        For Each kvp In oParam.AdditionalFields.Where(Function(i) i.Key.StartsWith(rd.TableID))
                            rd.SetFieldData(kvp.Key, mdTools.ConvertJsonValueToStdType(kvp.Value), False)
                        Next
                    Next
                End If
                ' The first row of table 21 holds the product data. Without one the template is
                ' rejected.
                Dim dataA41 As clRowData = t21.FirstOrDefault(Function(rd) rd.TableID = "21") 'CSV Template A41-Kosteninfo werden nicht importiert

                If dataA41 Is Nothing Then
                    Throw New MimevelException("Template enthält keine Produktdaten")
                End If

                ' The product row is taken out of the list so that only the related rows become
                ' default elements below.
                t21.Remove(dataA41)

                For Each fld In dataA41.Fields
                    Dim fldData = dataA41.FieldData(fld, Nothing)

                    ' Only non-empty template values are copied onto the new product. The key and
                    ' owner fields are excluded, so the template cannot replace the identity set
                    ' at the start.
                    If fldData.Empty = False AndAlso fld IsNot dataA41.Table.KeyField AndAlso fld IsNot dataA41.Table.OwnerField Then
                        oPRRow.SetFieldData(dataA41.FieldData(fld, Nothing))
                    End If
                Next

                For Each rd In t21
                    ' Rows are grouped into one checked default element per table ID, using the
                    ' table ID as the Description. AddProductFromTemplate saves these elements.
                    Dim oDG = oParam.DefaultElements.FirstOrDefault(Function(de) de.Description = rd.TableID)

                    If oDG Is Nothing Then
                        oDG = New clDefaultEntries.clDefaultElement With {.Checked = True, .Description = rd.TableID}
                        oParam.DefaultElements.Add(oDG)
                    End If
                    oDG.Rows.Add(rd)
                Next
                AddProductFromTemplate(parent, DataBlock, oParam, oPRRow)
            Else
                Throw New MimevelException("Ungültige Options-Auswahl bei Produktanlage")
            End If

            ' The webserver step runs after every successful path unless AddProductOnWebserver is
            ' False. The same value decides whether the user is asked.
            If Not oParam.AddProductOnWebserver.HasValue OrElse oParam.AddProductOnWebserver.Value Then AddOnWebserver(DataBlock, parent, oParam.AccountingOwner, oParam.AddProductOnWebserver)

            Return oPRRow.Identifier
        Catch ex As Exception
            ' Any failure on any path is shown to the user and turns into a Nothing result, so
            ' callers must check for Nothing rather than catch.
            mdTools.ShowError(ex, Nothing, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clientseitiges Anlegen des Produkts aus einem Template (xTbU-Tabelle)
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="oParam"></param>
    ''' <param name="oRow"></param>
    ''' <returns></returns>
    Private Shared Function AddProductFromTemplate(ByVal parent As mdGlobals.clFormWrapper, ByVal DataBlock As clDataBlock, ByVal oParam As clProductCreateParameters, oRow As clRowData) As clRowData
        ' Owner, name, Settings.UID and issuer are always overwritten, so template values for
        ' fields 21000, 21001, 21724 and 2162A do not survive.
        oRow.SetFieldData("21000", oParam.AccountingOwner, False)
        oRow.SetFieldData("21001", oParam.Name, False)
        oRow.SetFieldData("21724", Settings.UID, False)
        oRow.SetFieldData("2162A", oParam.Issuer, False)

        'Adressdaten
        Dim oADRow = GetNewAccountingAddressRow(DataBlock)

        oRow.SetFieldData("216B0", oADRow.Key, False)

        'Adressdaten
        oRow.Changed = False
        ' Each mapping pairs an address field (Key) with a product field (Value). A product field
        ' that is present has its value moved to the address row and is removed from the product
        ' row.
        For Each kvp In ProductAddressFieldMapping
            If FieldMap.ContainsKey(kvp.Value) AndAlso oRow.ContainsField(kvp.Value) Then
                oADRow.SetFieldData(kvp.Key, oRow.FieldData(kvp.Value, Nothing), False)

                oRow.RemoveField(FieldMap(kvp.Value))
            End If
        Next

        ' The mandator must be built before the insert, because this call strips the mapped
        ' accounting fields from the product row.
        CreateAccountingMandatorAndRemoveObsoleteFields(DataBlock, oRow, oParam.AdditionalFields)
        clDataEngine.AddNewData_NoChangedFlag(DataBlock, oRow, mdGlobals.User.UserID)

        ' Address-table additional fields are applied after the product insert, and the address
        ' row is saved afterwards.
        If oParam.AdditionalFields IsNot Nothing Then
            For Each kvp In oParam.AdditionalFields.Where(Function(i) i.Key.StartsWith(oADRow.TableID))
                oADRow.SetFieldData(kvp.Key, mdTools.ConvertJsonValueToStdType(kvp.Value), False)
            Next
        End If

        oADRow.Save(DataBlock, Nothing, Nothing)

        ' Five steps cover the work already done. After that there is one step per default
        ' element, and only checked elements are saved, under the new product's owner.
        Using prgCB = New clProgressCallback(oParam.DefaultElements.Count + 5, parent)
            prgCB.Increment(5, Nothing)

            For Each oElement In oParam.DefaultElements
                prgCB.IncrementQuick(1)

                If oElement.Checked = True Then
                    oElement.Save(DataBlock, oRow.Owner)
                End If
            Next
        End Using

        Return oRow
    End Function

    ''' <summary>
    ''' Moves the accounting fields from the product row onto its mandator and saves the mandator.
    ''' Values already present on the mandator are kept.
    ''' </summary>
    Private Shared Function CreateAccountingMandatorAndRemoveObsoleteFields(ByVal oDataBlock As clDataBlock, ByVal oPRRow As clRowData,
                                                                            ByVal oAdditionalFields As Dictionary(Of String, Object)) As clAccountingMandator
        Dim oIDMN = New clRowIdentifier(oPRRow.Key, xtbl.MN.Table)
        Dim oMN As clAccountingMandator
        ' A unique ID means no mandator with the product key exists yet, so a new row is prepared.
        ' Otherwise the existing row is loaded and updated.
        If oDataBlock.GetDataEngine().CheckUniqueID(oIDMN) Then
            oMN = New clAccountingMandator(oDataBlock, New clRowData(oIDMN) With {.Status = clRowData.enRowStatus.enPreparedForAdding})
        Else
            oMN = New clAccountingMandator(oDataBlock, oDataBlock.QueryRow(oIDMN, False))
        End If

        For Each kvp In ProductAccountingFieldMapping
            ' A mapped product field is removed from the product row whenever it is present, even
            ' when the mandator already had its own value.
            If FieldMap.ContainsKey(kvp.Value) AndAlso oPRRow.ContainsField(kvp.Value) Then

                If Not oMN.GetFieldData(kvp.Key, Nothing).Empty Then
                    'nichts - wenn Daten vorhanden sind bleiben sie
                Else
                    oMN.SetField(New clRowData.clFieldData(kvp.Key, oPRRow.FieldData(kvp.Value, Nothing)))
                End If

                oPRRow.RemoveField(FieldMap(kvp.Value))
            End If
        Next

        If oAdditionalFields?.Count > 0 Then
            ' Only additional fields whose key starts with "24" and that exist in FieldMap fill
            ' empty mandator fields.
            For Each field In oAdditionalFields.Where(Function(fieldEntry) fieldEntry.Key.StartsWith("24") AndAlso FieldMap.ContainsKey(fieldEntry.Key))
                If Not oMN.GetFieldData(field.Key, Nothing).Empty Then
                    'nichts - wenn Daten vorhanden sind bleiben sie
                Else
                    oMN.SetField(New clRowData.clFieldData(field.Key, field.Value))
                End If
            Next
        End If

        oMN.Save(oDataBlock)

        Return oMN
    End Function

    ''' <summary>
    ''' Checks, in this order: presence, uniqueness, allowed characters, length and prefix. The
    ''' first failing check decides the result.
    ''' </summary>
    Public Shared Function ValidateOwner(ByVal oDatablock As clDataBlock, ByVal strOwner As String) As clControlValidatorResult
        Dim rv As New clControlValidatorResult

        If String.IsNullOrEmpty(strOwner) Then
            rv.Result = clControlValidatorResult.enValidationResult.enWarn
            rv.Message = mdGlobals._T("Bitte Kürzel eingeben.", Nothing)
        ElseIf Not CheckUniqueName(oDatablock, strOwner) Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._T("Das Kürzel wurde schon vergeben.", Nothing)
        ElseIf Not clCounter.ValidateKey(strOwner, "21") Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._T("Bitte verwenden Sie nur folgende Zeichen: Buchstaben (ohne Umlaute), Zahlen und ""_"" oder ""-""", Nothing)
        ElseIf strOwner.Length - Settings.DBProps.ProductNamePrefix.Value.Length > 50 Then
            rv.Result = clControlValidatorResult.enValidationResult.enWarn
            rv.Message = mdGlobals._T("Bitte verwenden Sie eine kürzere Bezeichnung.", Nothing)
        ElseIf Not strOwner.StartsWith(Settings.DBProps.ProductNamePrefix.Value) Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._TF("Das Produktkürzel muss mit {0} beginnen", Settings.DBProps.ProductNamePrefix.Value)
        Else
            rv.Result = clControlValidatorResult.enValidationResult.enOK
            rv.Message = String.Empty
        End If
        Return rv
    End Function

    ''' <summary>
    ''' Fails when no companies exist at all, when the issuer is empty, or when the issuer ID is
    ''' missing from the company table.
    ''' </summary>
    Public Shared Function ValidateIssuer(ByVal oDataBlock As clDataBlock, ByVal strIssuer As String) As clControlValidatorResult
        Dim rv As New clControlValidatorResult

        If mdTypes.MakeInt(oDataBlock.GetDom("2A000", enDOMFunction.DOMCount)) = 0 Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._T("Es existiert keine Gesellschaft.", Nothing)
        ElseIf String.IsNullOrEmpty(strIssuer) Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._T("Das Kürzel der Gesellschaft ist leer.", Nothing)
        ElseIf Not oDataBlock.DataEngine.CheckIDExists(New clRowIdentifier(strIssuer, xtbl.GS.Table)) Then
            rv.Result = clControlValidatorResult.enValidationResult.enError
            rv.Message = mdGlobals._TF("Die Gesellschaft mit dem Kürzel {0} existiert nicht.", strIssuer)
        Else
            rv.Result = clControlValidatorResult.enValidationResult.enOK
            rv.Message = String.Empty
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Either creates the product on the webserver or records on the product row whether it should
    ''' be synchronised.
    ''' </summary>
    Friend Shared Sub AddOnWebserver(oDataBlock As clDataBlock, frmParent As mdGlobals.clFormWrapper, strProductOwner As String, bSkipQuestion As Boolean?)
        If mdTools.IsNotEmpty(Settings.DBProps.SyncUsername.StringValue) Then Return
        If String.IsNullOrEmpty(Settings.DBProps.PWD.StringValue) Then Return

        If CheckProductPrefix(frmParent, strProductOwner) = False Then Return
        ' Without a valid Java stack, the product gets field 21848 set to True and nothing else
        ' happens.
        If clSyncSystem.HasValidJavaStack() = False Then
            'Syncsystem nicht vorhanden
            SetNoSynchronisationForProduct(oDataBlock, strProductOwner, True)
            Return
        End If

        Dim i As Integer

        ' A True skip flag forces the value 1000, so the product is created on the webserver
        ' without showing the dialog.
        If bSkipQuestion.HasValue AndAlso bSkipQuestion.Value Then
            i = 1000
        Else
            i = mdTools.ShowInfo(frmParent, mdGlobals._T("Produkt auch am Webserver anlegen?", Nothing), mdGlobals._TF("Soll das Produkt {0} auch am Webserver angelegt werden", strProductOwner),
                                 Nothing, Nothing, New String() {mdGlobals._T("Ja, auch am Webserver anlegen", Nothing), mdGlobals._T("Nein, nur lokal anlegen - trotzdem synchronisieren (Bei zweitem Standort)", Nothing), mdGlobals._T("Nein, nur lokal anlegen - es ist keine Synchronisierung des Produkts nötig", Nothing)},
                                 garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
        End If

        ' The value 1000 creates the product remotely and then sets field 21848 to False. The
        ' value 2000 only sets it to False, 3000 sets it to True, and any other value changes
        ' nothing.
        If i = 1000 Then
            CreateProductOnWebserver(oDataBlock, strProductOwner)
            SetNoSynchronisationForProduct(oDataBlock, strProductOwner, False)
        ElseIf i = 2000 Then
            'alles klar kann bleiben wie es ist
            SetNoSynchronisationForProduct(oDataBlock, strProductOwner, False)
        ElseIf i = 3000 Then
            SetNoSynchronisationForProduct(oDataBlock, strProductOwner, True)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the product row, writes bSync into field 21848 and saves it.
    ''' </summary>
    Private Shared Sub SetNoSynchronisationForProduct(oDataBlock As clDataBlock, strProductOwner As String, bSync As Boolean)
        Dim oPRRow = oDataBlock.QueryRow(New clRowIdentifier(strProductOwner, strProductOwner, xtbl.PR.Table), False)
        oPRRow.SetFieldData("21848", bSync, False)
        oPRRow.Save(oDataBlock, Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Defaultwerte für neue Produkte
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDefaults() As clBindingListView(Of clDefaultEntries.clDefaultElement)
        ' Builds the default element list from the product defaults, then appends clones of the
        ' mandator defaults that belong to the product or to no group.
        Dim Defaults = clDefaultEntries.LoadDefaults(enOwnerType.enOwnerProdukt, False)

        'keine Ereignisse für den Mandanten festlegen - nur zentral
        If Settings.DBProps.UseCentralEvents.Value = True Then
            ' With central events enabled, the contract event types element is removed from the
            ' product defaults.
            Defaults.Remove(Function(oElement) oElement.Description.EqualsCI("Ereignistypen für Verträge"))
        End If

        Dim oMandatorDefaults As New clBindingListView(Of clDefaultEntries.clDefaultElement)

        For Each oElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerMandant, False)
            'Elemente die nicht als Mandant angelegt wurden setzen sich für Produkt und Mandant
            If mdTools.IsEmpty(oElement.Group) OrElse xtbl.PR.Table.Entity.Equals(oElement.Group) Then
                oMandatorDefaults.Add(oElement.Clone)
            End If
        Next

        'Ereignistyp für Mandant nicht anlegen
        oMandatorDefaults.Remove(Function(oElement) mdTools.IsNotEmpty(oElement.Group) AndAlso Not xtbl.PR.Table.Entity.Equals(oElement.Group))

        ' Mandator defaults grouped under the product entity lose their group and are checked.
        ' Elements with no group keep their Checked state.
        For Each oElement In oMandatorDefaults
            If mdTypes.MakeText(oElement.Group).Equals(xtbl.PR.Table.Entity) Then
                oElement.Group = String.Empty
                oElement.Checked = True
            End If
        Next

        Defaults.AddRange(oMandatorDefaults)

        Return Defaults
    End Function

    ''' <summary>
    ''' Returns True only when no table 21 row has field 21000 equal to the given name.
    ''' </summary>
    Private Shared Function CheckUniqueName(ByVal Datablock As clDataBlock, ByVal strName As String) As Boolean
        Dim oQuery As New clSQLQueryNew(enSqlFlags.None)

        oQuery.From.Table = Datablock.TableMap("21")

        oQuery.Fields.Add(Datablock.FieldMap("21000"))

        oQuery.Where.AddSimplePart(New clRowData.clFieldData("21000", strName))

        Return Datablock.GetDataEngine().GetListNew(oQuery, -1, 0).Rows.Count = 0
    End Function

    ''' <summary>
    ''' Shows an error on the parent form and returns False when the owner lacks the configured
    ''' product prefix.
    ''' </summary>
    Private Shared Function CheckProductPrefix(ByVal frmParent As mdGlobals.clFormWrapper, ByVal strProductOwner As String) As Boolean
        Dim rv = True

        If strProductOwner.StartsWith(Settings.DBProps.ProductNamePrefix.Value) = False Then
            mdTools.ShowError(frmParent, mdGlobals._TF("Das Produktkürzel muss mit '{0}' beginnen", Settings.DBProps.ProductNamePrefix.Value))
            rv = False
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Lists template names from the resources of the executing assembly. For example, a resource
    ''' named "A.t21_Std.xml" yields "Std", because the second dot-separated part is taken and
    ''' "t21_" is removed.
    ''' </summary>
    Public Shared Function GetTemplates() As List(Of String)
        Dim lstTemplates As New List(Of String)

        Dim assemblies = {System.Reflection.Assembly.GetExecutingAssembly()}

        For Each asm In assemblies
            For Each sRes In asm.GetManifestResourceNames

                If sRes.Contains(".t21") Then
                    lstTemplates.Add(sRes.Split(".")(1).Replace("t21_", ""))
                End If
            Next
        Next

        Return lstTemplates


    End Function

    ''' <summary>
    ''' Loads the first resource whose name ends in ".t21_" plus the name plus ".xml". Every row it
    ''' returns is marked for adding, and an unmatched name returns Nothing.
    ''' </summary>
    Private Shared Function GetTemplate(strName As String) As IEnumerable(Of clRowData)
        Dim assemblies = {System.Reflection.Assembly.GetExecutingAssembly()}

        For Each asm In assemblies
            For Each theResource In asm.GetManifestResourceNames

                If theResource.EndsWith(".t21_" & strName & ".xml") Then
                    Dim lstTABs = clRowData.RowListFromValidXML(asm.GetManifestResourceStream(theResource))

                    For Each rd In lstTABs
                        rd.Status = clRowData.enRowStatus.enPreparedForAdding
                    Next

                    Return lstTABs
                End If
            Next
        Next

        Return Nothing
    End Function
#End Region


End Class
