' Dialog that creates a new timeseries row in table I0, either empty or copied from an existing
' timeseries. The constructor builds a base filter for the source combo. ShowInputBox fills the
' controls from the block's I0 row and shows the dialog, and AddTimeseries then builds, saves and
' reloads the row. Changing the source mandator appends a mandator filter to the base filter and
' reloads the source list.
Imports System.ComponentModel

Public Class frmNewTimeseries
    Inherits frmManagedForm
    ''' <summary>
    ''' Keeps the tag as built in the constructor, so each mandator change replaces the earlier
    ''' mandator filter instead of stacking on it.
    ''' </summary>
    Private mstrTimeSeriesBaseFilter As String = ""
    Public Sub New(oDatablock As clDataBlock, oDefaultValues As clRowData)
        MyBase.New(oDatablock, False)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.


        If mdForm.GetRunningMainForm() IsNot Nothing AndAlso TypeOf mdForm.GetRunningMainForm() Is frmFramePlan Then
            cboTimeSeries.Tag = mdTypes.MakeText(cboTimeSeries.Tag)
        Else
            ' Outside frmFramePlan the sources are limited to the default row's I0801 value, which
            ' needs a non-null oDefaultValues.
            cboTimeSeries.Tag = eAgentur.mdTypes.MakeText(cboTimeSeries.Tag) & "+I0801," & oDefaultValues.FieldData("I0801", Nothing).ValueString
        End If

        mstrTimeSeriesBaseFilter = mdTypes.MakeText(cboTimeSeries.Tag)

        ' Set only after the base filter exists, so the mandator change handler does nothing
        ' during construction.
        Initialized = True

        TimeSeries.Image = mdGlobals.IconStore.GetImage("plan", 48, clIconStore.enIconState.NormalIcon)

    End Sub
    Public Function ShowInputBox() As DialogResult

        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("I0", False))

        cboTimeSeries.SelectedKey = DataBlock.GetUniqueID("I0")

        ' Runs after FillControls so both mandator combos end on the block's MO row key.
        LoadDefaults()

        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)

        SetTitle(mdGlobals._T("", Nothing))

        TimeSeries.Image = mdGlobals.IconStore.GetImage("planung", 48, clIconStore.enIconState.NormalIcon)
    End Sub

    Public Function AddTimeseries(oDefaultValues As clRowData) As clRowIdentifier

        ' A passed I0 row is reused, getting a counter key if its key is empty; anything else,
        ' including Nothing, is replaced by a fresh row prepared for adding.
        If oDefaultValues IsNot Nothing AndAlso oDefaultValues.TableID = "I0" Then
            If mdTools.IsEmpty(oDefaultValues.Key) Then
                oDefaultValues.Key = eAgentur.xtbl.TE.Table.GetCounterValue(DataBlock)
            End If
            oDefaultValues.Owner = cboMandator.SelectedKey
        Else
            oDefaultValues = New clRowData(New clRowIdentifier(eAgentur.xtbl.TE.Table.GetCounterValue(Me.DataBlock), cboMandator.SelectedKey, eAgentur.xtbl.TE.Table))
            oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
        End If

        Try

            oDefaultValues.SetFieldData("I0800", eAgentur.mdTypes.MakeText(txtName.Text).Trim, False)

            ' Without an I0801 field the user must pick a type; an empty answer shows an error and
            ' returns Nothing before anything is saved.
            If oDefaultValues Is Nothing OrElse Not oDefaultValues.Fields.Contains(mdGlobals.FieldMap("I0801")) Then

                Dim sTimeseriesType As String = frmComboBoxBox.AskEx(DataBlock, mdGlobals._T("", Nothing), mdGlobals._T("", Nothing), "lookup,TimeseriesType", "", Me, frmComboBoxBox.enStyle.enCombo, "")

                If mdTools.IsEmpty(sTimeseriesType) Then

                    mdTools.ShowError(mdGlobals._T("", Nothing))

                    Return Nothing

                Else

                    oDefaultValues.SetFieldData("I0801", sTimeseriesType, False)
                End If
            Else
                oDefaultValues.SetFieldData("I0801", oDefaultValues.FieldData("I0801", Nothing).Value, False)
            End If

            ' Copying happens only when the copy tab is selected.
            If tcOptions.SelectedTab Is tpCopy Then
                Dim oSource As clRowData = cboTimeSeries.SelectedRow
                Dim oSelectedSource As clRowData = Me.DataBlock.QueryRow(oSource, False)
                clTimeSeries.CopyTimeseries(Me.DataBlock, oSelectedSource, oDefaultValues, Me.chkNewAccounts.Value)
            End If

            oDefaultValues.Save(Me.DataBlock, Nothing, Nothing)

            ' Reloaded from the block so the I0811 check below sees the stored data.
            oDefaultValues = Me.DataBlock.GetRow(oDefaultValues.Identifier, True, False)

            ' Only a row with a non-empty I0811 is passed, as a one-element list, to
            ' clPlan.UpdateTimeseriesList.
            If oDefaultValues.ContainsField("I0811") Then
                If mdTools.IsNotEmpty(oDefaultValues.FieldData("I0811", Nothing).ValueString) Then
                    Dim list As New List(Of clRowData) From {oDefaultValues}
                    clPlan.UpdateTimeseriesList(DataBlock, list)
                End If
            End If

            Return oDefaultValues.Identifier

        Catch ex As Exception
            ' Any failure is shown here and yields Nothing, the same result as a cancelled type
            ' choice.
            mdTools.ShowError(ex, Nothing, True)
            Return Nothing
        End Try

    End Function

    Private Sub LoadDefaults()
        If DataBlock.Rows.ContainsKey(eAgentur.xtbl.MO.Table) Then
            cboMandator.SelectedKey = DataBlock.Rows(eAgentur.xtbl.MO.Table).Key
            cboTimeseriesMandator.SelectedKey = DataBlock.Rows(eAgentur.xtbl.MO.Table).Key
        End If
    End Sub

    Private Sub cboTimeseriesMandator_Change() Handles cboTimeseriesMandator.Change

        If Initialized Then
            ' For example, base filter "X" and mandator key "M1" give "X+I0999,M1".
            cboTimeSeries.Tag = mstrTimeSeriesBaseFilter & "+I0999," & cboTimeseriesMandator.SelectedKey
            CType(cboTimeSeries, ICustomFormControl).Extension.SetProperties(New Dictionary(Of String, String) From {{"tag", mdTypes.MakeText(cboTimeSeries.Tag)}})
            DataBlock.FillControlList(cboTimeSeries, Nothing)
            ' Cleared because the previous source may not be in the new list.
            cboTimeSeries.SelectedKey = Nothing
        End If

    End Sub

    Private Sub frmNewTimeseries_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not clTheme.IsSystemTheme Then
            Panel1.BackColor = SystemColors.Window
            tpCopy.BackColor = SystemColors.Window
            tpEmptyReport.BackColor = SystemColors.Window
        End If
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        ' Draws a light gray separator along the bottom pixel row; Height - 1 keeps it inside the
        ' panel.
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub
End Class
