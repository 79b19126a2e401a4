' User control for a sub-select field. Its settings button opens a nested designer form built from
' the field's designer XML, and the Create button loads the resulting XML back into the field and
' refreshes the displayed name. The group-by button starts enabled only for a group-by field, and
' the aggregate button always starts disabled.
Imports System.Xml.Linq
Public Class ucSelectedSubSelect
    Inherits ucSelectedExtendedField

    Private DataBlock As clDataBlock

    Public Sub New(DataBlock As clDataBlock, field As clSqlDesignerSelectedSubSelectField)

        MyBase.New(field)
        Me.DataBlock = DataBlock

        If field.IsGroupBy() Then
            btnGroupBy.Enabled = True
        Else
            btnGroupBy.Enabled = False
        End If
        btnAggregate.Enabled = False

    End Sub

    Protected Overrides Sub OnButtonSettingsClicked()

        Dim xdocSelf As XDocument = GetFieldCastedToSubSelect().GetXmlDesigner()
        Dim frmSQLDesignerSubSelect = New frmSQLDesignerSubSelect(DataBlock, xdocSelf, 0)   '0 = Sub-Select-Feld
        AddHandler frmSQLDesignerSubSelect.btnCreate.Click, Sub(sender As Object, e As EventArgs)
                                                                Dim xml As XDocument = frmSQLDesignerSubSelect.GetAsXDocument()
                                                                GetFieldCastedToSubSelect().LoadDesigner(xml)
                                                                frmSQLDesignerSubSelect.Close()
                                                                UpdateDisplayedName()
                                                            End Sub
        ' Show is non-modal, so this method returns at once and the field changes only inside the
        ' btnCreate handler.
        frmSQLDesignerSubSelect.Show()

    End Sub

    Private Sub btnGroupBy_Click(sender As Object, e As EventArgs) Handles btnGroupBy.Click
        ' Clicking only disables the button; it has no other effect in this class.
        btnGroupBy.Enabled = False
    End Sub

    Private Function GetFieldCastedToSubSelect() As clSqlDesignerSelectedSubSelectField
        Return CType(Me.moSelectedExtendedField, clSqlDesignerSelectedSubSelectField)
    End Function

End Class
