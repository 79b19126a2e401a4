' Lets the user pick a script template from a zip archive downloaded over HTTP and choose a class
' name for it. ShowInputBox fills the name box, downloads the archive, turns each script entry of
' its index.xml into a grid row, then shows the dialog. Clicking a row keeps that template's bytes
' and puts a name from it into the text box. GetCode then reads those bytes as text and renames
' the first public class.
Option Explicit On
Imports System.Drawing
Imports System.IO
Imports System.Xml


Public Class frmNewCodeSnippet
    Inherits frmManagedForm

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Initialized = True
    End Sub

    ''' <summary>
    ''' Bound to the grid in OnLoad, so each template added here shows up as a row.
    ''' </summary>
    Private colCodeTemplates As New clBindingListView(Of clCodeTemplate)()
    Private mstrBaseScriptsURL As String = "code/index.zip"

    ''' <summary>
    ''' Bytes of the last clicked template; while Nothing, GetCode returns an empty string.
    ''' </summary>
    Private moDownloadedRow As Byte() = Nothing

    ''' <summary>
    ''' Keyed by file name; Dictionary.Add throws on a repeated key.
    ''' </summary>
    Private moRowCache As Dictionary(Of String, Byte()) = New Dictionary(Of String, Byte())

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        gridScripts.SearchTextBoxControl = ucGridSearchTextbox
        gridScripts.DataSource = colCodeTemplates

        mdLocalizer.TranslateControl(Me)

        SetTitle(mdGlobals._T("Scriptvorlagen", Nothing))
    End Sub
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub

    ''' <summary>
    ''' The list loads before ValidateName runs, because selecting the first row may overwrite the
    ''' name the caller passed in.
    ''' </summary>
    Public Function ShowInputBox(ByVal strClassName As String) As DialogResult
        txtName.Text = strClassName
        DownloadList()
        ValidateName()

        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Private Sub txtName_LostFocus(sender As Object, e As EventArgs) Handles txtName.LostFocus
        ValidateName()
    End Sub

    Private Sub ValidateName()
        If String.IsNullOrEmpty(txtName.Text) Then
            txtName.Text = "Script_New"
        End If
    End Sub

    Private Sub DownloadList()
        Try
            gridScripts.Rows.Clear()

            ' Any failure in the download, unzip or XML parsing falls through to the Catch, which
            ' reports it instead of aborting the dialog.
            Dim mdZip As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(New MemoryStream(mdEService.CreateWebClient.DownloadData("https://updates.example/update/" & mstrBaseScriptsURL)), Nothing)

            Dim doScripts As New XmlDocument
            doScripts.Load(New MemoryStream(mdZip("index.xml")))
            Dim eParentNode As XmlElement
            ' Only script children become rows. Their file, table and description attributes must
            ' exist, and file must name an entry in the zip, or an exception reaches the Catch.
            For Each eParentNode In doScripts.DocumentElement.ChildNodes
                Select Case eParentNode.Name
                    Case "script"
                        AddScriptRow(mdZip(eParentNode.Attributes("file").Value), eParentNode.Attributes("file").Value, eParentNode.Attributes("table").Value, eParentNode.Attributes("description").Value)

                End Select
            Next

            If gridScripts.Rows.Count > 0 Then
                ' Simulates a click on the first row so a template is preselected and GetCode has
                ' data even if the user clicks nothing.
                gridScripts_CellClick(gridScripts, New DataGridViewCellEventArgs(1, 0))
            End If
        Catch xcpt As Exception
            ShowError(xcpt, Nothing, True)
        End Try
    End Sub
    Public Sub AddScriptRow(data As Byte(), strFile As String, strForTables As String, strDescription As String)
        Dim oTemplate As New frmNewCodeSnippet.clCodeTemplate(mimevel.res.Icons.script_16, strForTables, strFile, strDescription, data)
        colCodeTemplates.Add(oTemplate)

        ' A second script with the same file name throws here, which stops the loop in
        ' DownloadList.
        moRowCache.Add(strFile, data)
    End Sub

    Private Sub gridScripts_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridScripts.CellClick
        If e.RowIndex >= 0 AndAlso e.RowIndex < gridScripts.Rows.Count Then
            Dim oRow As DataGridViewRow = gridScripts.Rows(e.RowIndex)

            moDownloadedRow = CType(oRow.DataBoundItem, clCodeTemplate).Data
            ' For example, a Description of "Export.vb" gives the name "Export".
            txtName.Text = CType(oRow.DataBoundItem, clCodeTemplate).Description.Replace(".vb", "")
            ValidateName()
        End If
    End Sub

    Public Function GetCode() As String
        If moDownloadedRow Is Nothing Then
            Return String.Empty
        Else

            Using oReader As New StreamReader(New MemoryStream(moDownloadedRow), System.Text.Encoding.Default)

                Dim strCode As String = oReader.ReadToEnd
                ' The pattern stops at the line end and the count limits it to one match. For
                ' example, "Public Class Template1" becomes "Public Class " plus the beautified
                ' name.
                strCode = New System.Text.RegularExpressions.Regex("Public Class .+", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(strCode, "Public Class " & BeautifyName(txtName.Text, True), 1)
                Return strCode
            End Using
        End If
    End Function

    ''' <summary>
    ''' One grid row; the column attributes set the header and width, and NoColumn keeps File and
    ''' Data out of the grid.
    ''' </summary>
    Friend Class clCodeTemplate
        Friend Sub New(oIcon As Image, strForTables As String, strDescription As String, strFile As String, arrData As Byte())
            Icon = oIcon
            Category = strForTables
            Name = strFile
            Description = strDescription
            File = strFile
            Data = arrData
        End Sub

        <ColumnStyleAttribute("", "", 30, "", Frozen:=True)>
        Public Property Icon As Image

        <ColumnStyleAttribute("Gruppe", "", 67, "", Frozen:=True)>
        Public Property Category As String

        <ColumnStyleAttribute("Name", "", 60, "", Frozen:=True)>
        Public Property Name As String

        <ColumnStyleAttribute("Beschreibung", "", 250, "")>
        Public Property Description As String

        <NoColumn>
        Public Property File As String

        <NoColumn>
        Public Property Data As Byte()
    End Class
End Class
