' Exercises the custom form dialog, its XML loading and serializing, the field validators and the
' SQL query designer against the test database. Helpers create a person row, open the person form
' XML for that row, read a column straight from SQL and find controls by name or by type anywhere
' in the control tree. PersonQueryRight switches the person query right for the span of a Using
' block and then restores the earlier state; the query tests wrap SQL building or running in it.
' Tests that show a window pump messages with Application.DoEvents before they read its controls.
Imports System.Drawing
Imports System.Windows.Forms
Imports Npgsql

Public Class CustomFormAndQueryTests
    ''' <summary>
    ''' xUnit constructs the class once per test, so every test gets the data block from its own
    ''' TestDatabase.Open call.
    ''' </summary>
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ' A person form: labelled last name, e-mail checked by the e-mail validator (whose error prevents
    ' saving) and birthday.
    Private Const PersonFormXml As String =
        "<xml DesignWidth=""6000"" DesignHeight=""2000"">" &
        "<item Type=""Label"" Name=""lblName"" Left=""100"" Top=""100"" Width=""1400"" Height=""330""><tag Type=""desc"" Value=""B0805""/></item>" &
        "<item Type=""TextBox"" Name=""txtName"" Left=""1600"" Top=""100"" Width=""3000"" Height=""330""><tag Type=""get"" Value=""B0805""/><tag Type=""set"" Value=""B0805""/></item>" &
        "<item Type=""TextBox"" Name=""txtMail"" Left=""1600"" Top=""600"" Width=""3000"" Height=""330"" ValidatorType=""2"" ValidationErrorPreventsSave=""1""><tag Type=""get"" Value=""B0822""/><tag Type=""set"" Value=""B0822""/></item>" &
        "<item Type=""DateField"" Name=""datBirth"" Left=""1600"" Top=""1100"" Width=""3000"" Height=""330""><tag Type=""get"" Value=""B0833""/><tag Type=""set"" Value=""B0833""/></item>" &
        "</xml>"

    ''' <summary>
    ''' Adds one row to table B0 with the given name and e-mail and a fixed birthday, which
    ''' CustomFormFromXmlShowsTheRecord compares against. The identifier is read after AddNewData,
    ''' so it carries the key that the autocounter assigned.
    ''' </summary>
    Private Function NewPerson(strName As String, strMail As String) As clRowIdentifier
        Dim oRow = moDataBlock.GetNewRowWithAutocounter(TableMap("B0"))
        oRow.SetFieldDataFromUser(FieldMap("B0805"), strName)
        oRow.SetFieldDataFromUser(FieldMap("B0822"), strMail)
        oRow.SetFieldDataFromUser(FieldMap("B0833"), New Date(1980, 5, 17))
        clDataEngine.AddNewData(moDataBlock, oRow)
        Return oRow.Identifier
    End Function

    ''' <summary>
    ''' bShowSaveButton is set so that Save can be called on the dialog. DoEvents lets the messages
    ''' queued by showing and filling be handled before a test reads any control.
    ''' </summary>
    Private Function ShowPersonForm(oPerson As clRowIdentifier) As frmCustomFormDialog
        Dim frm As New frmCustomFormDialog(moDataBlock, PersonFormXml, "Person", bShowSaveButton:=True)
        frm.ShowAndFill(oPerson)
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>
    ''' Reads the column through the exec layer rather than the data block, so the test sees what is
    ''' stored in the table. The table and column names come from the maps and are placed in the
    ''' text. Only the key goes in as a parameter, matched against the column of field B0000.
    ''' </summary>
    Private Function ReadPersonField(oPerson As clRowIdentifier, strFieldID As String) As Object
        Return moDataBlock.GetDataEngine().ExecLayer.ExecuteScalar(
            $"SELECT {FieldMap(strFieldID).RealFieldName} FROM {TableMap("B0").SQLTableName} WHERE {FieldMap("B0000").RealFieldName} = @id",
            {New NpgsqlParameter("id", oPerson.Key)})
    End Function

    ''' <summary>
    ''' With True, Find searches all nested controls. Single throws if no control or more than one
    ''' control has the name, and DirectCast throws if the control is not a ucCustomFormTextBox.
    ''' </summary>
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
            Assert.Equal(New Date(1980, 5, 17), CDate(frm.GetFieldData("datBirth")))
            ' The label's desc tag names field B0805, so its text must be the translated friendly
            ' name of that field.
            Assert.Equal(_T(FieldMap("B0805").FriendlyName), frm.Controls.Find("lblName", True).Single().Text)
        End Using
    End Sub

    <Fact>
    Public Sub FieldValidationRefusesABadValue()
        Dim oPerson = NewPerson("Schmidt", "anna@example.org")
        Using frm = ShowPersonForm(oPerson)
            Dim txtMail = FindTextBox(frm, "txtMail")
            ' No error is expected for the stored address, which gives a baseline before the bad
            ' value is typed.
            Assert.Null(txtMail.GetValidationError())
            txtMail.Text = "no mail address"
            ' The message is compared through _T, so the check holds in whatever language the
            ' translation gives.
            Assert.Contains(_T("E-Mail-Adresse nicht korrekt"), txtMail.GetValidationError())
            ' The close is refused: in batch mode the dialog's error is thrown instead of shown.
            Assert.Throws(Of ControlValidationException)(Sub() frm.Close())
            ' A refused close leaves the dialog shown.
            Assert.True(frm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub EditedCustomFormIsSaved()
        Dim oPerson = NewPerson("Meier", "meier@example.org")
        Using frm = ShowPersonForm(oPerson)
            FindTextBox(frm, "txtName").Text = "Meier-Lüdenscheidt"
            ' Save runs while the dialog is still open; the value is checked from the database
            ' only after Using has disposed the form.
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
        ' Using disposes in reverse order, so the designer window goes before the right is set
        ' back, and the right stays granted for the whole run.
        Using oRight As New PersonQueryRight(clRightsManagement.enRightsState.enAllow), frm As New frmSqlDesigner(moDataBlock, False, oDesigner.GetAsXml())
            frm.Show()
            Application.DoEvents()
            ' A double click on the e-mail tile selects that field too.
            FindControls(Of ucTableField)(frm).Single(Function(t) t.moField.FieldID = "B0822").SelectMeSelectPanel(Point.Empty)
            frm.btnContinue.PerformClick()
            Dim oAnalyser = FindControls(Of ucQueryAnalyzer)(frm).Single()
            Dim oWatch = Stopwatch.StartNew()
            ' The result table is not there right after Continue, so the loop pumps messages and
            ' sleeps 50 ms per turn for at most 20 seconds. If it never arrives, oResult is
            ' Nothing and the Rows access below throws.
            While oAnalyser.GetDataTable() Is Nothing AndAlso oWatch.ElapsedMilliseconds < 20000
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Dim oResult = oAnalyser.GetDataTable()
            ' One row is expected because the condition keeps only the single person added with
            ' that name in this test.
            Assert.Equal(1, oResult.Rows.Count)
            Assert.Equal("abfrage@example.org", oResult.Rows(0)(FieldMap("B0822").RealFieldName))
        End Using
    End Sub

    <Fact>
    Public Sub FormMissingInTheDatabaseIsRegisteredFromTheDefaultThenReadFromThere()
        ' A random eight-character suffix gives a form name that no earlier run can have
        ' registered.
        Dim strName As String = "Test_Maske_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Reading an unknown form returns the XML of the form named Default. The UPDATE below
        ' relies on the row that this read registers.
        Assert.Equal(GetDefaultForm("Default"), GetCustomForm(moDataBlock, strName).XML)
        Dim oExec = moDataBlock.GetDataEngine().ExecLayer
        Dim strSet As String = $"UPDATE {TableMap("91").SQLTableName} SET {FieldMap("91001").RealFieldName} = @xml WHERE {FieldMap("91000").RealFieldName} = @name"
        Assert.True(oExec.ExecuteWithParameters(strSet, {New NpgsqlParameter("xml", PersonFormXml), New NpgsqlParameter("name", strName)}).IsOk)
        ' The cache for table 91 is emptied so the dialog's read of the form reaches the changed
        ' row.
        moDataBlock.GetDataEngine().EmptyCache("91")
        Using frm As New frmCustomFormDialog(moDataBlock, strName, "Person")
            Assert.Equal(strName, frm.CustomForm)
            ' Only the person form XML has txtMail, so finding it proves that the dialog loaded
            ' the updated text from table 91.
            Assert.NotNull(FindTextBox(frm, "txtMail"))
        End Using
    End Sub

    <Fact>
    Public Sub BadFormXmlAndUnknownControlTypesAreRefused()
        Using oForm As New ucCustomForm(moDataBlock)
            ' The XML is cut off after the item tag, so parsing fails and LoadXML reports the
            ' fixed message.
            Dim exXml = Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Function() oForm.LoadXML("<xml><item", "Kaputt"))
            Assert.Equal("Die XML-Beschreibung ist nicht gültig", exXml.Message)
            Dim exType = Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Function() oForm.LoadXML("<xml><item Type=""Zauberstab""/></xml>", "Unbekannt"))
            ' For an unknown control type, the message names the type that was found.
            Assert.Contains("Zauberstab", exType.Message)
        End Using
    End Sub

    <Fact>
    Public Sub FormSavedByTheSerializerLoadsBackTheSameControls()
        Using oForm As New ucCustomForm(moDataBlock), oCopy As New ucCustomForm(moDataBlock)
            oForm.LoadXML(PersonFormXml, "Person")
            ' The copy is loaded only from the serializer's XML, so every property compared below
            ' must survive writing and reading back.
            oCopy.LoadXML(New clCustomFormSerializer(oForm).XML, "Person")
            For Each strName In {"txtName", "txtMail"}
                Dim oOld = oForm.GetControl(Of ucCustomFormTextBox)(strName), oNew = oCopy.GetControl(Of ucCustomFormTextBox)(strName)
                Assert.Equal(oOld.Bounds, oNew.Bounds)
                Assert.Equal(oOld.Extension.TagHandler.Tag, oNew.Extension.TagHandler.Tag)
                Assert.Equal(oOld.ValidatorType, oNew.ValidatorType)
            Next
            ' The loop alone would also pass if both forms lost the validator. This line pins the
            ' value to the e-mail validator that ValidatorType "2" in the source XML selects.
            Assert.Equal(clControlValidatorType.enEMail, oCopy.GetControl(Of ucCustomFormTextBox)("txtMail").ValidatorType)
        End Using
    End Sub

    <Fact>
    Public Sub ValidationErrorThatDoesNotPreventSavingLetsTheDialogClose()
        Dim oPerson = NewPerson("Schulz", "schulz@example.org")
        ' The replacement turns the save-blocking flag to -1. If the exact attribute text changed
        ' in PersonFormXml, Replace would change nothing and the close below would be refused.
        Using frm As New frmCustomFormDialog(moDataBlock, PersonFormXml.Replace("ValidationErrorPreventsSave=""1""", "ValidationErrorPreventsSave=""-1"""), "Person")
            frm.ShowAndFill(oPerson)
            Application.DoEvents()
            FindTextBox(frm, "txtMail").Text = "kaputt"
            frm.Close()
            Assert.False(frm.Visible)
            ' The typed value can still be read from the form after it was closed.
            Assert.Equal("kaputt", frm.GetControlData()("txtMail"))
        End Using
    End Sub

    <Fact>
    Public Sub ValidatorRules()
        ' A single result object is reused, and each call overwrites Result (and Message where one
        ' is given).
        Dim oResult As New clControlValidatorResult
        ' "AB-12" fails because after the two letters comes a hyphen, not a digit, so the error
        ' carries the caller's message.
        clControlValidator.ValidateValue("AB-12", clControlValidatorType.enRegExp, "^[A-Z]{2}\d+$", "Nur Buchstaben und Ziffern", oResult)
        Assert.Equal(clControlValidatorResult.enValidationResult.enError, oResult.Result)
        Assert.Equal("Nur Buchstaben und Ziffern", oResult.Message)
        ' An empty value under enNotEmpty gives a warning, not an error.
        clControlValidator.ValidateValue("", clControlValidatorType.enNotEmpty, Nothing, Nothing, oResult)
        Assert.Equal(clControlValidatorResult.enValidationResult.enWarn, oResult.Result)
        clControlValidator.ValidateValue("DE89 3704 0044 0532 0130 00", clControlValidatorType.enIBAN, Nothing, Nothing, oResult)
        Assert.Equal(clControlValidatorResult.enValidationResult.enOK, oResult.Result)
        ' Changing only the last digit of the accepted IBAN turns the result from OK into a
        ' warning.
        clControlValidator.ValidateValue("DE89 3704 0044 0532 0130 01", clControlValidatorType.enIBAN, Nothing, Nothing, oResult)
        Assert.Equal(clControlValidatorResult.enValidationResult.enWarn, oResult.Result)
        ' Validating with enNone throws rather than returning a result.
        Assert.Throws(Of mimevel.common.Exceptions.MimevelException)(Sub() clControlValidator.ValidateValue("x", clControlValidatorType.enNone, Nothing, Nothing, oResult))
    End Sub

    <Fact>
    Public Sub QueryDesignerRefusesTablesTheUserMayNotQuery()
        Dim oDesigner As New clSqlDesigner(moDataBlock)
        oDesigner.AddSelectedTable(New clSqlDesignerSelectedTable(moDataBlock, TableMap("B0")))
        Using New PersonQueryRight(clRightsManagement.enRightsState.enDefault)
            ' With the right at enDefault, building the SQL throws, so enAllow is what the other
            ' query tests depend on.
            Assert.Throws(Of clSqlDesignerRightsException)(Sub() oDesigner.GetAsSql())
        End Using
    End Sub

    <Fact>
    Public Sub QueryConditionsAreCombinedInTheirBrackets()
        NewPerson("Klammer1", "k1@example.org")
        NewPerson("Klammer2", "k2@example.org")
        Dim oDesigner As New clSqlDesigner(moDataBlock)
        Dim oTable As New clSqlDesignerSelectedTable(moDataBlock, TableMap("B0"))
        oDesigner.AddSelectedTable(oTable)
        oDesigner.AddSelectedField(New clSqlDesignerSelectedField(FieldMap("B0805"), oTable))
        ' (name = Klammer1 OR name = Klammer2) AND e-mail = k2@example.org
        oDesigner.AddCondition("B0805", "Klammer1")
        oDesigner.AddCondition("B0805", "Klammer2")
        oDesigner.AddCondition("B0822", "k2@example.org")
        Dim colConditions = oDesigner.GetSelectedConditionList()
        ' Conditions 0 and 1 go inside one bracket pair joined by OR. Condition 2 stays outside
        ' and is joined by AND, as the comment above shows.
        colConditions(0).SetBracketLevel(1)
        colConditions(0).SetCombinationOperator(clSqlDesignerSelectedConditionBase.CombinationOperator.OR)
        colConditions(1).SetBracketLevel(1)
        Dim oTable2 As DataTable
        Using New PersonQueryRight(clRightsManagement.enRightsState.enAllow)
            oTable2 = moDataBlock.GetDataEngine().ExecLayer.ExecuteDataTable(oDesigner.GetAsSql())
        End Using
        ' Without the brackets, AND binds tighter, which would give name = Klammer1 OR (name =
        ' Klammer2 AND e-mail = k2) and also return Klammer1, whose e-mail is k1. Only Klammer2
        ' therefore proves the bracketing. r(0) is the name, the one selected field.
        Assert.Equal({"Klammer2"}, oTable2.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>Gives the session the right to query persons (DataHideB0) until disposed.</summary>
    Private Class PersonQueryRight
        Implements IDisposable
        ''' <summary>
        ''' The state found before the change, put back on Dispose.
        ''' </summary>
        Private ReadOnly mnOld As clRightsManagement.enRightsState
        Public Sub New(nState As clRightsManagement.enRightsState)
            ' Called before the current state is read and replaced.
            RightsManager.ChechRightDataHide("B0")
            mnOld = RightsManager.GetRight("DataHideB0")
            RightsManager.SetRightState("DataHideB0", nState)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Restoring the earlier state keeps the changed right from reaching tests that run
            ' later.
            RightsManager.SetRightState("DataHideB0", mnOld)
        End Sub
    End Class

    ''' <summary>
    ''' Walks the tree depth first and lazily, yielding each matching control before searching its
    ''' children, so matches at any depth are found.
    ''' </summary>
    Private Shared Iterator Function FindControls(Of T As Control)(oParent As Control) As IEnumerable(Of T)
        For Each oControl As Control In oParent.Controls
            If TypeOf oControl Is T Then Yield DirectCast(oControl, T)
            For Each oChild In FindControls(Of T)(oControl)
                Yield oChild
            Next
        Next
    End Function
End Class
