''' <summary>
''' Mirrors row changes into table "10", translating field IDs through a dictionary built from
''' database settings. The constructor fills moTranslateFieldIDs once and picks the bank and address
''' mappings by the UseNewBankAccounts and UseNewAddresses flags. Depending on CoreFlags of the
''' event, Run adds a new table "10" row carrying the translated fields of the new row, sends the
''' translated diff fields as an update, or deletes the matching table "10" row recursively.
''' </summary>
Public Class clDataChangeEvent_MLM
    Inherits clDataChangeEventMgr.clMessage

    Public Sub New()
        ' The settings are read only here, so an instance keeps the mapping that was valid when it
        ' was constructed. Dictionary.Add throws on a duplicate source ID; the keys added in both
        ' branches and at the end are all distinct.
        If Not Settings.DBProps.UseNewBankAccounts.Value Then
            'Translate Bankfields 50014..50017 to 10017..10020
            moTranslateFieldIDs.Add("50014", "10017")
            moTranslateFieldIDs.Add("50015", "10018")
            moTranslateFieldIDs.Add("50016", "10019")
            moTranslateFieldIDs.Add("50017", "10020")
        End If

        If Settings.DBProps.UseNewAddresses.Value Then
            moTranslateFieldIDs.Add("506B0", "106B0")      ' ADS_Email

        Else
            'Translate "Firmenadresse" -> "Kunden-Geschäftsadresse" (alte Version)
            moTranslateFieldIDs.Add("50001", "10003")      ' ADS_Telephone1
            moTranslateFieldIDs.Add("50004", "10007")      ' ADS_DoorplateName
            moTranslateFieldIDs.Add("50005", "10008")      ' ADS_Street
            moTranslateFieldIDs.Add("50006", "10009")      ' ADS_HouseNumber
            moTranslateFieldIDs.Add("50007", "10010")      ' ADS_PostalCode
            moTranslateFieldIDs.Add("50008", "10011")      ' ADS_City
            moTranslateFieldIDs.Add("50010", "10013")      ' ADS_Email
            moTranslateFieldIDs.Add("50011", "10014")      ' ADS_WebSite
            moTranslateFieldIDs.Add("50021", "10006")      ' ADS_Telephone2
            moTranslateFieldIDs.Add("50023", "10036")      ' ADS_Fax
            moTranslateFieldIDs.Add("50033", "10035")      ' ADS_TelephoneMobil
            moTranslateFieldIDs.Add("50658", "10618")      ' ADS_CorrName1
            moTranslateFieldIDs.Add("50800", "10801")      ' ADS_Salutation1
            moTranslateFieldIDs.Add("50801", "10800")      ' ADS_Salutation

            'ADS_CorrOrt
            moTranslateFieldIDs.Add("50870", "10870")
            'ADS_CorrIntl
            moTranslateFieldIDs.Add("50871", "10871")

            'ADS_CorrLand
            moTranslateFieldIDs.Add("50872", "10872")
            'ADS_FinOrt
            moTranslateFieldIDs.Add("50873", "10873")
            'ADS_FinIntl
            moTranslateFieldIDs.Add("50874", "10874")

            'ADS_FinLand
            moTranslateFieldIDs.Add("50875", "10875")
        End If

        ' These two mappings apply regardless of either setting.
        moTranslateFieldIDs.Add("50802", "10802")  ' ADS_Salutation2
        moTranslateFieldIDs.Add("50809", "10809")  ' ADS_MLMST_STTX

    End Sub


    ''' <summary>
    ''' Always returns Nothing; event types whose CoreFlags value matches none of the three cases
    ''' change nothing.
    ''' </summary>
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        Dim oTable = DataBlock.TableMap("10")

        Select Case CoreFlags(lType)
            Case CType(9, clDataChangeEventMgr.enChangeEventMessageType)
                Dim oRowNewMLM = New clRowData(New clRowIdentifier(oRowNew.Key, oRowNew.Owner, oTable))

                ' Only fields that have a translation and are not special fields are copied, so an
                ' event without translatable fields still adds a row holding just the key and
                ' owner.
                For Each oField As mdFieldmap.FieldMap.Entry In oRowNew.Fields
                    If moTranslateFieldIDs.ContainsKey(oField.FieldID) AndAlso Not oField.IsSpecialField Then
                        oRowNewMLM.SetFieldData(DataBlock.FieldMap(moTranslateFieldIDs.Item(oField.FieldID)), oRowNew.FieldData(oField, Nothing).Value)
                    End If
                Next

                ' The row is marked for adding before AddNewData receives it.
                oRowNewMLM.Status = clRowData.enRowStatus.enPreparedForAdding
                clDataEngine.AddNewData(DataBlock, oRowNewMLM, Nothing, Nothing)

            Case CType(5, clDataChangeEventMgr.enChangeEventMessageType)
                Dim oDiffRowMLM = New clRowData(New clRowIdentifier(oDiffRow.Key, oDiffRow.Owner, oTable))

                For Each oField As mdFieldmap.FieldMap.Entry In oDiffRow.Fields
                    If moTranslateFieldIDs.ContainsKey(oField.FieldID) AndAlso Not oField.IsSpecialField Then
                        oDiffRowMLM.SetFieldData(DataBlock.FieldMap(moTranslateFieldIDs.Item(oField.FieldID)), oDiffRow.FieldData(oField, Nothing).Value)
                    End If
                Next

                ' The mirrored row is sent with the Ready status and carries only the translated
                ' fields of the diff.
                oDiffRowMLM.Status = clRowData.enRowStatus.enReady
                clDataEngine.UpdateData(DataBlock, oDiffRowMLM, Nothing, Nothing)

            Case CType(17, clDataChangeEventMgr.enChangeEventMessageType)
                ' The mirrored row is looked up by the old row's key and owner in table "10" and
                ' then passed to DeleteDataRecursive.
                Dim oOldRowMLM = DataBlock.GetRow(New clRowIdentifier(oRowOld.Key, oRowOld.Owner, oTable), True, False)
                clDataEngine.DeleteDataRecursive(DataBlock, oOldRowMLM, True, Nothing)
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Maps source field IDs to table "10" field IDs. Although it is declared last, the field
    ''' initializer runs before the constructor body, so New can fill it.
    ''' </summary>
    Private moTranslateFieldIDs As New Dictionary(Of String, String)    '# (von alt auf neu)
End Class
