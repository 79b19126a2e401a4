Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Npgsql

Public Class CustomFormAndQueryTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ' A person form: last name, and e-mail checked by the e-mail validator, whose error prevents saving.
    Private Const PersonFormXml As String =
        "<xml DesignWidth=""6000"" DesignHeight=""1500"">" &
        "<item Type=""TextBox"" Name=""txtName"" Left=""100"" Top=""100"" Width=""3000"" Height=""330""><tag Type=""get"" Value=""B0805""/><tag Type=""set"" Value=""B0805""/></item>" &
        "<item Type=""TextBox"" Name=""txtMail"" Left=""100"" Top=""600"" Width=""3000"" Height=""330"" ValidatorType=""2"" ValidationErrorPreventsSave=""1""><tag Type=""get"" Value=""B0822""/><tag Type=""set"" Value=""B0822""/></item>" &
        "</xml>"

    Private Function NewPerson(strName As String, strMail As String) As clRowIdentifier
        Dim oRow = moDataBlock.GetNewRowWithAutocounter(TableMap("B0"))
        oRow.SetFieldDataFromUser(FieldMap("B0805"), strName)
        oRow.SetFieldDataFromUser(FieldMap("B0822"), strMail)
        clDataEngine.AddNewData(moDataBlock, oRow)
        Return oRow.Identifier
    End Function

    Private Function ShowPersonForm(oPerson As clRowIdentifier) As frmCustomFormDialog
        Dim frm As New frmCustomFormDialog(moDataBlock, PersonFormXml, "Person", bShowSaveButton:=True)
        frm.ShowAndFill(oPerson)
        Application.DoEvents()
        Return frm
    End Function

    Private Function ReadPersonField(oPerson As clRowIdentifier, strFieldID As String) As Object
        Return moDataBlock.GetDataEngine().ExecLayer.ExecuteScalar(
            $"SELECT {FieldMap(strFieldID).RealFieldName} FROM {TableMap("B0").SQLTableName} WHERE {FieldMap("B0000").RealFieldName} = @id",
            {New NpgsqlParameter("id", oPerson.Key)})
    End Function

    Private Shared Function FindTextBox(frm As Control, strName As String) As ucCustomFormTextBox
        Return DirectCast(frm.Controls.Find(strName, True).Single(), ucCustomFormTextBox)
    End Function

    <Fact>
    Public Sub CustomFormFromXmlShowsTheRecord()
        Dim oPerson = NewPerson("Mustermann", "max@example.org")
        Using frm = ShowPersonForm(oPerson)
            Assert.True(frm.Visible)
            Assert.Equal("Mustermann", FindTextBox(frm, "txtName").Text)
            Assert.Equal("max@example.org", FindTextBox(frm, "txtMail").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FieldValidationRefusesABadValue()
        Dim oPerson = NewPerson("Schmidt", "anna@example.org")
        Using frm = ShowPersonForm(oPerson)
            Dim txtMail = FindTextBox(frm, "txtMail")
            Assert.Null(txtMail.GetValidationError())
            txtMail.Text = "no mail address"
            Assert.Contains(_T("E-Mail-Adresse nicht korrekt"), txtMail.GetValidationError())
            ' The close is refused: in batch mode the dialog's error is thrown instead of shown.
            Assert.Throws(Of ControlValidationException)(Sub() frm.Close())
            Assert.True(frm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EditedCustomFormIsSaved()
        Dim oPerson = NewPerson("Meier", "meier@example.org")
        Using frm = ShowPersonForm(oPerson)
            FindTextBox(frm, "txtName").Text = "Meier-Lüdenscheidt"
            frm.Save()
        End Using
        Assert.Equal("Meier-Lüdenscheidt", ReadPersonField(oPerson, "B0805"))
    End Sub

    <Fact>
    Public Sub QueryBuiltInTheDesignerRunsInTheAnalyser()
        NewPerson("Abfragetest", "abfrage@example.org")
        ' The model as the program builds it (mdProvision): base table, selected fields, a condition.
        Dim oDesigner As New clSqlDesigner(moDataBlock)
        Dim oTable As New clSqlDesignerSelectedTable(moDataBlock, TableMap("B0"))
        oDesigner.AddSelectedTable(oTable)
        oDesigner.AddSelectedField(New clSqlDesignerSelectedField(FieldMap("B0805"), oTable))
        oDesigner.AddCondition("B0805", "Abfragetest")
        Using oRight As New PersonQueryRight(clRightsManagement.enRightsState.enAllow), frm As New frmSqlDesigner(moDataBlock, False, oDesigner.GetAsXml())
            frm.Show()
            Application.DoEvents()
            ' A double click on the e-mail tile selects that field too.
            FindControls(Of ucTableField)(frm).Single(Function(t) t.moField.FieldID = "B0822").SelectMeSelectPanel(Point.Empty)
            frm.btnContinue.PerformClick()
            Dim oAnalyser = FindControls(Of ucQueryAnalyzer)(frm).Single()
            Dim oWatch = Stopwatch.StartNew()
            While oAnalyser.GetDataTable() Is Nothing AndAlso oWatch.ElapsedMilliseconds < 20000
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Dim oResult = oAnalyser.GetDataTable()
            Assert.Equal(1, oResult.Rows.Count)
            Assert.Equal("abfrage@example.org", oResult.Rows(0)(FieldMap("B0822").RealFieldName))
        End Using
    End Sub

    ''' <summary>Gives the session the right to query persons (DataHideB0) until disposed.</summary>
    Private Class PersonQueryRight
        Implements IDisposable
        Private ReadOnly mnOld As clRightsManagement.enRightsState
        Public Sub New(nState As clRightsManagement.enRightsState)
            RightsManager.ChechRightDataHide("B0")
            mnOld = RightsManager.GetRight("DataHideB0")
            RightsManager.SetRightState("DataHideB0", nState)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            RightsManager.SetRightState("DataHideB0", mnOld)
        End Sub
    End Class

    Private Shared Iterator Function FindControls(Of T As Control)(oParent As Control) As IEnumerable(Of T)
        For Each oControl As Control In oParent.Controls
            If TypeOf oControl Is T Then Yield DirectCast(oControl, T)
            For Each oChild In FindControls(Of T)(oControl)
                Yield oChild
            Next
        Next
    End Function
End Class
