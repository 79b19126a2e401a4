Imports System.Windows.Forms

Public Class StartupTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>The main window as cleAgentur.LoadMainForm builds it, shown without its message loop.</summary>
    <Fact>
    Public Sub MainWindowOpensWithToolbarsTreeAndStatusBar()
        Dim frm = frmMain.GetInstance(moDataBlock)
        Try
            frm.Show()
            Application.DoEvents()
            Assert.True(frm.Visible)
            Assert.NotEmpty(AllControls(frm).OfType(Of ucToolStrip)().SelectMany(Function(t) t.Items.Cast(Of ToolStripItem)()))
            Assert.NotEmpty(AllControls(frm.DataExplorer).OfType(Of ucFilterTree)())
            Assert.NotEmpty(AllControls(frm).OfType(Of mimevelStatusStrip)().Single().Items(0).Text)
        Finally
            frm.Close()
            frm.Dispose()
        End Try
    End Sub

    Private Shared Iterator Function AllControls(oParent As Control) As IEnumerable(Of Control)
        For Each oChild As Control In oParent.Controls
            Yield oChild
            For Each oGrandChild In AllControls(oChild)
                Yield oGrandChild
            Next
        Next
    End Function
End Class
