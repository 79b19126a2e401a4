''' <summary>
''' Sets up a new owner. The owner key goes into the settings, an MN row is added for it when
''' needed, and the selected default entries are saved under it. A GS row linked to a new AD row is
''' then created. SaveOwnerAndAllDefaults only builds the entry list and passes it to
''' SaveOwnerAndPredefinedDefaults, which returns the table IDs of checked public-data entries
''' instead of saving them.
''' </summary>
Public Class clNewDatabase

    Public Const PublicDataGroup = "öffentliche Daten"

    Public Shared Function SaveOwnerAndAllDefaults(oProgress As clProgressCallback, DataBlock As clDataBlock, strOwner As String) As String()

        ' Loads the defaults for owner type enOwnerVertrieb and appends the public-data entries,
        ' so the PublicDataGroup branch below can pick them out.
        Dim oDefaultElements = clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False)
        oDefaultElements.AddRange(clDefaultEntries.GetPublicDataEntries)
        Return SaveOwnerAndPredefinedDefaults(oProgress, DataBlock, strOwner, oDefaultElements)

    End Function


    Public Shared Function SaveOwnerAndPredefinedDefaults(StartupProgress As clProgressCallback, DataBlock As clDataBlock, strOwner As String, oDefaultElements As clBindingListView(Of clDefaultEntries.clDefaultElement)) As String()


        StartupProgress.SetProgress(57, _T("", Nothing))
        Settings.DBProps.UID.SetValue(strOwner)
        ' Keeps Settings.UID equal to the stored UID value, assigning it only when the two differ.
        If Settings.UID <> Settings.DBProps.UID.Value Then
            Settings.UID = Settings.DBProps.UID.Value
        End If

        If DataBlock.DataEngine.CheckUniqueID(New clRowIdentifier(strOwner, xtbl.MN.Table)) Then
            Dim oRow As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.MN.Table, Nothing)
            oRow.Key = strOwner
            oRow.Save(DataBlock, Nothing, Nothing)
        End If


        Dim lstPublicTableIDs As New List(Of String)
        For Each oEntry In oDefaultElements
            If oEntry.Checked Then
                ' A checked public-data entry with at least one row is not saved here; only the
                ' TableID of its first row is collected for the caller. A public-data entry with
                ' no rows falls through and is saved like any other entry.
                If oEntry.Group IsNot Nothing AndAlso oEntry.Group.Equals(PublicDataGroup) AndAlso oEntry.Rowcount > 0 Then
                    lstPublicTableIDs.Add(oEntry.Rows(0).TableID)
                Else
                    ' When the result of Save contains "B1", the address-template UDFs are
                    ' updated; a failure there is logged and the loop goes on with the next entry.
                    If oEntry.Save(DataBlock, strOwner).Contains("B1") Then
                        Try
                            clAddressTemplates.UpdateUDF(DataBlock, GetMainForm())
                        Catch ex As Exception
                            LogException("clAddressTemplates.UpdateUDF", ex)
                        End Try
                    End If
                End If
            Else
                ' Unchecked entries are skipped, except the one whose description equals this
                ' exact text: its rows for tables 99 and 98 are saved anyway.
                If oEntry.Description = "Standardeinträge (Basisrechte, Währung, Abrechnungsarten ...)" Then
                    For Each oDefRow In oEntry.Rows
                        If oDefRow.TableID.IsAnyOf("99", "98") Then
                            clDefaultEntries.Save(DataBlock, oDefRow, strOwner)
                        End If
                    Next
                End If
            End If
        Next
        If DataBlock.DataEngine.CheckUniqueID(New clRowIdentifier(strOwner, xtbl.GS.Table)) Then
            Dim oADRow = DataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
            oADRow.SetFieldData("B0891", 1, False)
            oADRow.SetFieldData("B0892", 63, False)
            oADRow.SetFieldData("B0870", String.Concat("Standard-Gesellschaft ", strOwner), False)
            ' Copies B0870 into B0890, so for owner X both fields hold "Standard-Gesellschaft X".
            oADRow.SetFieldData("B0890", oADRow.FieldData("B0870", Nothing).ValueString, False)
            oADRow.Save(DataBlock, Nothing, Nothing)

            Dim oRow As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.GS.Table, Nothing)
            oRow.Key = strOwner
            ' The AD row is saved first so that its key exists before the GS row refers to it
            ' through 2A6B0.
            oRow.SetFieldData("2A6B0", oADRow.Key, False)
            oRow.Save(DataBlock, Nothing, Nothing)
        End If
        ' The array is empty when no checked public-data entry had rows.
        Return lstPublicTableIDs.ToArray
    End Function

End Class
