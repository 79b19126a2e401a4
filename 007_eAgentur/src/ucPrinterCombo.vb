''' <summary>
''' Offers the printers listed by clPrintJob as a selectable form control and also fills toolbar
''' combos with them. Instances load the printer data directly, while the shared FillCombo overloads
''' fill a given ToolStripComboBox or clAction and keep the last one filled in shared fields. Data
''' reads and writes the selected key.
''' </summary>
Public Class ucPrinterCombo
    Inherits ucSftCombo
    Implements ICustomFormControl

    Private moExtension As New clCustomFormControlExtension(Me)

    Public Shared gmoPrinterToolstripCombo As ToolStripComboBox
    ''' <summary>
    ''' These fields are shared by all instances, so each FillCombo call replaces the combo stored
    ''' before.
    ''' </summary>
    Public Shared gmoPrinterCombo As clAction

    Public Sub LoadCombo(oDataBlock As clDataBlock)
        LoadWithArray(clPrintJob.GetPrintersData)
    End Sub


    Public Shared Sub FillCombo(oDataBlock As clDataBlock, oCombo As ToolStripComboBox)
        mdTracer.TraceInfo("ucPrinterCombo.LoadCombo() begin")

        gmoPrinterToolstripCombo = oCombo

        Dim oRow As clRowData
        For Each oRow In clPrintJob.GetPrintersData().Rows
            ' Only each row's key is added, after any items the combo already holds.
            oCombo.Items.Add(oRow.Key)
        Next

        mdTracer.TraceInfo("ucPrinterCombo.LoadCombo() finished")
    End Sub

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return SelectedKey
        End Get
        Set(value As Object)
            ' Any value is turned into text first so it can match a printer key.
            SelectedKey = mdTypes.MakeText(value)
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "PrinterCombo"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Shared Sub FillCombo(oCombo As clAction)
        gmoPrinterCombo = oCombo

        ' Unlike LoadCombo, this passes the Rows collection rather than the data object itself.
        oCombo.LoadWithArray(clPrintJob.GetPrintersData.Rows)
    End Sub

    Public Shared Function GetDefaultPrinter() As String
        Return clPrintJob.GetDefaultPrinter
    End Function

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Focus()
    End Sub
End Class
