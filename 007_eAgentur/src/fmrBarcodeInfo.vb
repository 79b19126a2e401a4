' A form for entering a barcode by hand, looking it up and showing the matched record's type,
' subject, date and owner. Typing triggers validation once the text is 6, 12 or 15 characters
' long. The validator asks the scan queue for the matching row. On a hit it stores a barcode
' result, fills the display fields and enables OK; on a miss it clears them. Callers read Result
' after the form closes.
Imports System.Windows.Forms
Imports mimevel

Public Class fmrBarcodeInfo
    Inherits eAgentur.frmManagedForm

    ''' <summary>
    ''' Holds the last successful lookup. It stays Nothing until a barcode validates and is reset by
    ''' ClearResult, so Result returns Nothing when no code matched.
    ''' </summary>
    Private moResult As garveLin.DMS.clBarCodeReader.clBarCodeResult = Nothing

    Public Sub New(ByVal oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Me.Initialized = True
        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        Me.Text = _T("Barcode manuell erfassen")
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel

        ' OK stays disabled until the validator accepts a barcode.
        btnOK.Enabled = False
    End Sub

    Private Sub txtBarcode_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBarCode.TextChanged
        ' Bei Änderung validieren wenn gültige Barcode Länge
        If Me.txtBarCode IsNot Nothing AndAlso IsOneOf(txtBarCode.TextLength, 6, 12, 15) Then
            txtBarCode.Validate()
        End If
    End Sub

    Private Sub txtBarcode_ValidateControlData(ByVal sender As System.Object, ByRef result As clControlValidatorResult) Handles txtBarCode.ValidateControlData
        Dim sBarCode As String = txtBarCode.Text
        ' This lookup alone decides success: a Nothing row means the code is unknown.
        Dim oFoundRow As clRowIdentifier = clDMSTools.clScanQueue.CheckBarcode(DataBlock, txtBarCode.Text)

        If oFoundRow IsNot Nothing Then
            moResult = New garveLin.DMS.clBarCodeReader.clBarCodeResult
            moResult.TargetID = oFoundRow

            ' A 12-character code gets up to three leading owner characters appended in upper
            ' case. For example, owner "abcd" turns "123456789012" into "123456789012ABC"; an
            ' owner shorter than three characters is appended whole.
            If sBarCode.Length = 12 Then
                sBarCode &= oFoundRow.Owner.Substring(0, System.Math.Min(3, oFoundRow.Owner.Length)).ToUpper()
            End If

            moResult.AddResult(sBarCode, "Textbox")
            txtTyp.Text = TableMap(oFoundRow.TableID).FriendlyName

            Dim oAttachedTo As clRowIdentifier = Nothing
            Dim oRowData As clRowData
            Dim oFieldData As clRowData.clFieldData

            ' For these tables the subject and date come from fields 005 and 002 under the row's
            ' own table prefix. The Select below then picks the row the record is attached to.
            If IsOneOf(oFoundRow.TableID, "71", "70", "72", "7A") Then

                oRowData = DataBlock.QueryRow(oFoundRow)
                txtSubject.Text = oRowData.FieldData(oRowData.TableID & "005").ValueString
                dDate.DateValue = oRowData.FieldData(oRowData.TableID & "002").ValueDateNullable


                Select Case oRowData.TableID

                    Case "71"

                        oFieldData = oRowData.FieldData("71650")
                        oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.Owner, "50")

                    Case "70"
                        ' Korrespondenz

                        'Suche in den Linktabellen nach dieser Row...

                        oFieldData = oRowData.FieldData("70620")

                        ' Table 70 prefers the link in 70620, which points to table 20. Only when
                        ' that field is empty does it fall back to 70610 as a table 10 row, with
                        ' the owner taken from 70710.
                        If oFieldData.Empty Then
                            oFieldData = oRowData.FieldData("70610")
                            oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.FieldData("70710").ValueString, "10")
                        Else
                            oFieldData = oRowData.FieldData("70620")
                            oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.Owner, "20")
                        End If


                    Case "72"

                        oFieldData = oRowData.FieldData("72610")

                        ' Table 72 prefers 72610 as a table 10 row and falls back to 726B0 as a
                        ' table B0 row.
                        If oFieldData.Empty Then
                            oFieldData = oRowData.FieldData("726B0")
                            oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.Owner, "B0")
                        Else
                            oFieldData = oRowData.FieldData("72610")
                            oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.Owner, "10")
                        End If

                    Case "7A"

                        oFieldData = oRowData.FieldData("7A613")

                        oAttachedTo = New clRowIdentifier(oFieldData.ValueString, oRowData.Owner, "7A")

                End Select

            ElseIf IsOneOf(oFoundRow.TableID, "10", "80", "20", "50", "13", "B0") Then

                ' These tables are already the owning record, so the found row is used directly.
                oAttachedTo = oFoundRow

            ElseIf oFoundRow.TableID = "7Q" Then
                ' für Versicherungsvorgänge (7Q) Policenvorgang herausfinden
                Dim oFile As New clFile(DataBlock, oFoundRow)

                ' Without an event id, a 7Q row shows no subject, date or owner but is still
                ' accepted.
                If IsNotEmpty(oFile.EventID) Then

                    txtSubject.Text = DataBlock.GetRow(New clRowIdentifier(oFile.EventID, xtbl.EE.Table), False).FieldData("7K804").ValueString
                    dDate.DateValue = DataBlock.GetRow(New clRowIdentifier(oFile.EventID, xtbl.EE.Table), False).FieldData("7K806").ValueDate

                    'Mit 7A konsistent bleiben (Suche nach 7Q sucht in 7A nach der TableOwner)

                    Dim oQuery As New clSQLQueryNew(xtbl.ER.Table)
                    oQuery.Where.AddSimplePart("7L67K", oFile.EventID)
                    ' Only link rows with all three target fields filled qualify, so the
                    ' identifier built below is complete. The sort on 7L903 and the one-record
                    ' limit pick a single row.
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7L801"))
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7L800"))
                    oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7L802"))
                    oQuery.MaxRecords = 1
                    oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7L903", True))

                    Dim oEventRow As clRowData = oQuery.GetFirstRowData(DataBlock)

                    If oEventRow IsNot Nothing Then
                        oAttachedTo = New clRowIdentifier(oEventRow.FieldData("7L801").ValueString, oEventRow.FieldData("7L802").ValueString, oEventRow.FieldData("7L800").ValueString)
                    End If

                End If
            ElseIf oFoundRow.TableID = "C4" Then
                Dim oCoupon As New clLink(Me.DataBlock, oFoundRow)
                ' Types 1 and 5 produce the same subject; other coupon types leave it unchanged.
                ' No owner is resolved for coupons.
                If oCoupon.Typ = 1 Then
                    txtSubject.Text = _TF("Coupon für Marketingaktion {0}", oCoupon.TargetZusatzID)
                ElseIf oCoupon.Typ = 5 Then
                    txtSubject.Text = _TF("Coupon für Marketingaktion {0}", oCoupon.TargetZusatzID)
                End If
            End If

            If oAttachedTo IsNot Nothing Then
                ' The owner name is field 930 of the attached row, prefixed by that row's table
                ' id.
                txtOwner.Text = DataBlock.QueryRow(oAttachedTo, True).FieldData(oAttachedTo.TableID & "930").ValueString
            End If

            ' Any found row is accepted, even when no subject or owner could be resolved.
            result.Result = clControlValidatorResult.enValidationResult.enOK
            result.Message = ""
            btnOK.Enabled = True

        Else
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Der angegebene Barcode konnte nicht zugeordnet werden")
            Me.ClearResult()
        End If
    End Sub

    Public ReadOnly Property Result() As garveLin.DMS.clBarCodeReader.clBarCodeResult
        Get
            Return moResult
        End Get
    End Property

    Private Sub ClearResult()
        ' The fields are reset only when a result existed.
        If moResult IsNot Nothing Then
            moResult = Nothing
            btnOK.Enabled = False
            txtTyp.Text = ""
            txtSubject.Text = ""
            dDate.DateValue = Nothing
            txtOwner.Text = ""
        End If
    End Sub

End Class
