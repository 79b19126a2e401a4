' Creates a new row in the xtbl.GS table in one of two ways: by copying an existing one together
' with the data it owns, or by building it from predefined default elements. It also validates
' keys and supplies the default element list. In copy mode AddIssuer works inside one transaction.
' It clones the source row, re-saves the source's owned rows under the new key, copies or creates
' the address, clones the accounting mandator, and finally saves the row and commits. Predefined
' mode creates a fresh address, moves mapped fields onto it, saves the checked default elements
' and creates the mandator.
#If NET Then
Imports System.Windows.Forms
#Else
Imports System.Windows.Forms
#End If
Imports System.Data.Common

Public Class clIssuerCreateService
  Inherits clAccountingCreateService

  ''' <summary>
  ''' In both modes Firm is written into the new address row's B0870 field; Mode chooses the branch
  ''' AddIssuer takes.
  ''' </summary>
  Public Class clIssuerCreateParameters
    Inherits clAccountingCreateParameters
    Public Firm As String
    Public Mode As enIssuerCreateMode
  End Class

  ''' <summary>
  ''' AddIssuer throws on any other value, and its own catch reports that error and returns Nothing.
  ''' </summary>
  Public Enum enIssuerCreateMode
    enNewFromPredefined = 0
    enCopy = 1
  End Enum


  Public Shared Function AddIssuer(parent As mdGlobals.clFormWrapper, DataBlock As clDataBlock, oParam As clIssuerCreateParameters) As clRowIdentifier
    ' The new row is keyed by oParam.AccountingOwner and marked for adding; in copy mode it is
    ' replaced by a clone that keeps this key.
    Dim AccRow As New clRowData(New clRowIdentifier(oParam.AccountingOwner, xtbl.GS.Table))
    AccRow.Status = clRowData.enRowStatus.enPreparedForAdding
    Try
      If oParam.Mode = enIssuerCreateMode.enCopy Then
        ' Need transaction
        Dim LocalTransaction As clExecLayer.clSqlTransaction = Nothing
        Try
          ' The same transaction object is passed to every rollback, whether on cancellation or on
          ' an exception, and to the final commit.
          LocalTransaction = DataBlock.ExecLayer.TryBeginTrans()

          ' Kopieren...
          Dim sourceRowData As clRowData = DataBlock.QueryRow(New clRowIdentifier(oParam.CopyElement, xtbl.GS.Table), False)
          AccRow = sourceRowData.CloneForAddNew(AccRow.Key)

          ' Jetzt die Datensätze einfach kopieren
          ' Den Owner tauschen, das Replikations-Datum auf Null setzen und TimeStamp auf changed
          ' Alle relevanten Tabellen durchlaufen

          Dim moveTables As New List(Of mdFieldmap.TableMap.Entry)

          ' Alle Default-Elemente analysieren

          For Each oElement In oParam.DefaultElements
            ' Each table is collected once, in the order first seen, from the rows of every
            ' default element, whether or not the element is checked.
            For Each oRow In oElement.Rows
              If Not moveTables.Contains(oRow.Table) Then
                moveTables.Add(oRow.Table)
              End If
            Next
          Next

          ' Die Stammdaten müssen übertragen werden
          If Not moveTables.Contains(xtbl.VV.Table) Then
            moveTables.Add(xtbl.VV.Table)
          End If

          ' The progress bar has one step per collected table plus one for the address, mandator
          ' and row phase.
          Using progress As New clProgressCallback(moveTables.Count + 1, parent)
            For Each oTable In moveTables
              progress.Increment(1, mdGlobals._TF("Kopiere {0}", mdGlobals._T(oTable.FriendlyName)))

              'Datensätze für neuen Owner auslesen 

              Dim rows As IEnumerable(Of clRowData)
              ' The GS table is skipped in this loop; its new row is the clone that is saved at
              ' the end.
              If oTable IsNot xtbl.GS.Table Then
                ' Rows are selected where the table's owner field equals the source key, with
                ' single quotes doubled inside the literal.
                Using reader As DbDataReader = DataBlock.GetDataEngine().GetDataReaderFromQuery("SELECT * FROM " & oTable.SQLTableName & " WHERE " & oTable.OwnerField.GetSQL() & " = '" & Replace(sourceRowData.Key, "'", "''") & "'")
                  rows = clRowData.RowListFromDataReader(oTable, reader)
                End Using

                ' Wieder in einen Bulk speichern
                Dim oBulk As New clRowObjectsBulk
                For Each oRow In rows
                  oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                  oRow.ReplicationDate = Date.MinValue
                  oRow.Changed = True
                  oRow.Owner = AccRow.Key

                  oRow.SaveBulk(oBulk)

                Next
                ' A table's rows are written in one bulk save before the cancellation check, so
                ' cancelling after that table still undoes them through the rollback.
                oBulk.Save(DataBlock)
              End If
              If progress.UserTerminated Then
                DataBlock.ExecLayer.RollbackTrans(LocalTransaction)
                Return Nothing
              End If
            Next oTable

            '----------------------
            ' MANDANTENSTAMMDATEN 
            '----------------------
            progress.Increment(1, mdGlobals._T(""))

            ' ADRESSE
            Dim adrKey = CStr(AccRow.FieldData("2A6B0").ValueString)
            ' The cloned row's 2A6B0 value decides the case. An existing address is cloned under a
            ' new counter value; a missing or empty one gets a new address carrying the firm name.
            ' Either way the row then points at the new key.
            If mdTools.IsNotEmpty(adrKey) AndAlso DataBlock.GetDataEngine().CheckIDExists(New clRowIdentifier(adrKey, xtbl.AD.Table)) Then
              ' Adressen immer kopieren, im Gegensatz zu Empfängern und Sendern
              Dim newAddressRow = DataBlock.QueryRow(New clRowIdentifier(AccRow.FieldData("2A6B0").ValueString, xtbl.AD.Table), False).CloneForAddNew(xtbl.AD.Table.GetCounterValue(DataBlock))
              ' Neue Adresse speichern
              newAddressRow.Save(DataBlock)
              ' Keys auf neue Adresse tauschen
              AccRow.SetFieldData("2A6B0", newAddressRow.Key)
            Else
              Dim newAddress = GetNewAccountingAddressRow(DataBlock)
              newAddress.SetFieldData("B0870", oParam.Firm)  ' Screen-Name
              newAddress.Save(DataBlock)
              AccRow.SetFieldData("2A6B0", newAddress.Key)
            End If

            ' Buchhalter-Daten
            Dim newBuchhalter = clAccountingCreateService.CloneAccountingMandator(DataBlock, oParam.CopyElement, AccRow.Key)
            newBuchhalter.Save(DataBlock)

            If progress.UserTerminated Then
              DataBlock.ExecLayer.RollbackTrans(LocalTransaction)
              Return Nothing
            End If


            ' The row is saved only after its address key is set, and the commit follows it;
            ' progress.Done runs only on this success path.
            AccRow.Save(DataBlock)

            DataBlock.ExecLayer.CommitTrans(LocalTransaction)

            progress.Done()
          End Using


        Catch ex As Exception
          DataBlock.ExecLayer.RollbackTrans(LocalTransaction)
          Throw
        End Try
      ElseIf oParam.Mode = enIssuerCreateMode.enNewFromPredefined Then

        ' Neues Konto anlegen

        Dim newAddress = GetNewAccountingAddressRow(DataBlock)
        ' This branch passes False to SetFieldData and, unlike the copy branch, opens no
        ' transaction around its saves.
        AccRow.SetFieldData("2A6B0", newAddress.Key, False)
        newAddress.SetFieldData("B0870", oParam.Firm, False)   ' Screen-Name

        For Each kvp In mdFieldmap.IssuerAddressFieldMapping
          ' A mapped field is moved only when FieldMap knows it and the row holds it: its value is
          ' set on the address under kvp.Key, and the field is removed from the row.
          If mdGlobals.FieldMap.ContainsKey(kvp.Value) AndAlso AccRow.ContainsField(kvp.Value) Then
            newAddress.SetFieldData(kvp.Key, AccRow.FieldData(kvp.Value), False)
            AccRow.RemoveField(mdGlobals.FieldMap(kvp.Value))
          End If
        Next
        If oParam.AdditionalFields IsNot Nothing Then
          ' copy them over, by converting from Json values to std types
          For Each kvp In oParam.AdditionalFields.Where(Function(i) i.Key.StartsWith(newAddress.TableID))
            newAddress.SetFieldData(kvp.Key, mdTools.ConvertJsonValueToStdType(kvp.Value), False)
          Next
        End If

        ' Five steps are consumed up front, then one per element; only checked elements are saved,
        ' under the new row's key.
        Using progress As New clProgressCallback(oParam.DefaultElements.Count + 5, parent)
          progress.Increment(5)
          For Each oElement In oParam.DefaultElements
            progress.IncrementQuick(1)
            If oElement.Checked Then
              oElement.Save(DataBlock, AccRow.Key)
            End If
          Next
        End Using

        ' Neue Adresse speichern
        newAddress.Save(DataBlock)

        ' Buchhalter-Daten eintragen
        Dim accMan = GetOrCreateAccountingMandator(DataBlock, AccRow.Key)
        accMan.Save(DataBlock)

        ' The row is saved last, after the elements, the address and the mandator have been stored
        ' under its key.
        AccRow.Save(DataBlock)
      Else
        Throw New mimevel.common.Exceptions.MimevelException("Ungültige Options-Auswahl bei Produkt-Anlage")
      End If

      Return AccRow.Identifier
    Catch ex As Exception
      mdTools.ShowError(ex)
      Return Nothing
    End Try
  End Function

#Region " Validation "

  ''' <summary>
  ''' Checks run in order and the first failure wins. An empty key warns, a key rejected by
  ''' CheckUniqueID is an error, a key failing clCounter.ValidateKey with "2A" is an error, and a
  ''' key over 50 characters only warns. For example, a unique, valid 60-character key yields
  ''' enWarn.
  ''' </summary>
  Public Shared Function ValidateKey(oDatablock As clDataBlock, strKey As String) As clControlValidatorResult
    Dim oResult As New clControlValidatorResult
    If String.IsNullOrEmpty(strKey) Then
      oResult.Result = clControlValidatorResult.enValidationResult.enWarn
      oResult.Message = mdGlobals._T("HR060006", Nothing)
    ElseIf Not oDatablock.GetDataEngine().CheckUniqueID(New clRowIdentifier(strKey, xtbl.GS.Table)) Then
      oResult.Result = clControlValidatorResult.enValidationResult.enError
      oResult.Message = mdGlobals._T("HR060007", Nothing)
    ElseIf clCounter.ValidateKey(strKey, "2A") = False Then
      oResult.Result = clControlValidatorResult.enValidationResult.enError
      oResult.Message = mdGlobals._T("HR060008", Nothing)
    ElseIf strKey.Length > 50 Then
      oResult.Result = clControlValidatorResult.enValidationResult.enWarn
      oResult.Message = mdGlobals._T("HR060009", Nothing)
    Else
      oResult.Result = clControlValidatorResult.enValidationResult.enOK
      oResult.Message = String.Empty
    End If
    Return oResult
  End Function

#End Region

#Region " Defaults "

  Friend Shared Function GetDefaults() As clBindingListView(Of clDefaultEntries.clDefaultElement)
    Dim result As New clBindingListView(Of clDefaultEntries.clDefaultElement)

    For Each oElement In clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerMandant, False)
      ' Only elements with no group, or grouped under the GS entity, are kept, and each is added
      ' as a clone.
      If mdTools.IsEmpty(oElement.Group) OrElse xtbl.GS.Table.Entity.Equals(oElement.Group) Then
        result.Add(oElement.Clone)
      End If
    Next

    ' Die ersten sind immer DIE MANDANTENSTAMMDATEN

    For Each oElement In result
      ' Elements grouped under the GS entity are ungrouped and pre-checked, so predefined mode
      ' saves them unless they are unchecked later.
      If mdTypes.MakeText(oElement.Group).Equals(xtbl.GS.Table.Entity) Then
        oElement.Group = String.Empty
        oElement.Checked = True
      End If
    Next

    Return result
  End Function


#End Region

End Class
