' Fill accepts only a row identifier for table PZ with a non-empty key, builds a clProcess from it
' and passes it to LoadDiagram. LoadDiagram builds a fresh model in moProcess. Each A1 row whose
' A16A0 equals the process type becomes a ProcessState, and each PA row whose A26A1 equals that
' step's key becomes a Connection. ShowDiagram then hands the model to the designer control.
' SelectProcessItem reads the same moProcess, so it can only name items once a Fill has loaded a
' process.
Imports Mimevel.WinForms.DiagramDesigner

''' <summary>
''' Seite "Designer" der Prozessverwaltung: zeigt den gewählten Prozess (A0) mit seinen Zuständen
''' (A1) und Aktionen (A2) im Prozessdesigner aus Teil 016. Der Designer (WPF) wird erst beim
''' ersten Füllen angelegt.
''' </summary>
Public Class frmProcessDesigner

    ''' <summary>
    ''' Created on the first ShowDiagram and reused for every later process.
    ''' </summary>
    Private mctrDesigner As ixbeRencessDesignerWinFormsUserControl
    ''' <summary>
    ''' Nothing until the first successful Fill, then replaced as a whole on each load.
    ''' </summary>
    Private moProcess As Process

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Initialized = True
    End Sub

    Public Overrides Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier)
        ' A missing or empty key, or a row from any other table, is ignored, so the current
        ' diagram and label stay as they are.
        If oIdentifier Is Nothing OrElse IsEmpty(oIdentifier.Key) OrElse oIdentifier.TableID <> xtbl.PZ.TableID Then Exit Sub
        ' Cleared so a selection text from the previously shown process does not remain.
        lblSelection.Text = ""
        LoadDiagram(New clProcess(DataBlock, oIdentifier))
    End Sub

    Private Sub LoadDiagram(oDefinition As clProcess)
        ' A new model on every call, so states and connections of the previous process never mix
        ' with the new ones.
        moProcess = New Process With {.DesignerHints = oDefinition.DesignerInfos}
        ' Steps are matched by the process type ID, not by the key of the process row itself.
        Dim colSteps = GetRows("A1", "A16A0", oDefinition.ProcessTypeID).ConvertAll(Function(oRow) New clProcessStep(DataBlock, oRow))
        For Each oStep In colSteps
            moProcess.ProcessStates.Add(New ProcessState With {.Key = oStep.Key, .Text = oStep.Name, .IsStartNode = oStep.IsStarter,
                                                               .UserName = oStep.UserName, .SpecialForm = oStep.SpecialForm,
                                                               .DesignerHints = oStep.DesignerInfos, .eAgenturObject = oStep})
            For Each oRow In GetRows(xtbl.PA.TableID, "A26A1", oStep.Key)
                Dim oAction As New clProcessAction(DataBlock, oRow)
                ' Key holds the source state's key and ID holds the action's key;
                ' SelectProcessItem depends on this pairing. An empty target step ID is passed on
                ' as Nothing.
                Dim oConnection As New Connection With {.Key = oStep.Key, .ID = oAction.Key, .Name = oAction.Name,
                                                        .TargetStateID = If(IsEmpty(oAction.TargetProcessStepID), Nothing, oAction.TargetProcessStepID),
                                                        .RecipientClass = oAction.RecipientClassName, .Type = oAction.ActionTypeName,
                                                        .Value = oAction.Value, .Parameter = oAction.Parameter,
                                                        .AllowedAttributes = oAction.AllowedAttributes, .DesignerHints = oAction.DesignerInfos,
                                                        .eAgenturObject = oAction}
                ' These nine fields are copied unchanged into AdditionalFields, each under its own
                ' field name.
                For Each strField In {"A2807", "A2808", "A2809", "A2810", "A2811", "A2812", "A2813", "A2815", "A2816"}
                    oConnection.AdditionalFields(strField) = oRow.FieldData(strField, Nothing).Value
                Next
                moProcess.Connections.Add(oConnection)
            Next
        Next
        ShowDiagram(oDefinition.PossibleAttributes)
    End Sub

    ''' <summary>Legt den Designer beim ersten Aufruf an; eine eigene Methode, damit der WPF-Teil erst hier geladen wird.</summary>
    Private Sub ShowDiagram(strPossibleAttributes As String)
        If mctrDesigner Is Nothing Then
            mctrDesigner = New ixbeRencessDesignerWinFormsUserControl With {.Dock = DockStyle.Fill}
            pnlDesigner.Controls.Add(mctrDesigner)
        End If
        ' Runs on every load, so the single control instance is refilled with the new model and
        ' list provider.
        mctrDesigner.LoadProcessDiagram(moProcess, New clProcessDesignerUIListProvider(DataBlock, strPossibleAttributes))
    End Sub

    ''' <summary>
    ''' Returns the rows of the mapped table whose parent field equals the given key, as a single
    ''' equality condition.
    ''' </summary>
    Private Function GetRows(strTableID As String, strParentField As String, strParentKey As String) As List(Of clRowData)
        Dim oQuery As New clSQLQueryNew(TableMap(strTableID))
        oQuery.Where.AddSimplePart(strParentField, strParentKey)
        Return oQuery.GetRowDataList(DataBlock)
    End Function

    ''' <summary>
    ''' Sucht den Zustand (A1) oder die Aktion (A2) mit der ID strKey im geladenen Prozess und nennt
    ''' ihn über dem Diagramm.
    ''' </summary>
    Public Sub SelectProcessItem(strObjectType As String, strKey As String)
        ' Before the first load there is nothing to search.
        If moProcess Is Nothing Then Exit Sub
        ' Only the PA table ID is treated as an action; any other object type is looked up as a
        ' state key.
        If strObjectType = xtbl.PA.TableID Then
            Dim oConnection = moProcess.Connections.Find(Function(c) c.ID = strKey)
            If oConnection IsNot Nothing Then
                ' If the source state is not found, oSource is Nothing and its text is passed to
                ' the format as Nothing.
                Dim oSource = moProcess.ProcessStates.Find(Function(s) s.Key = oConnection.Key)
                lblSelection.Text = _TF("Aktion ""{0}"" im Zustand ""{1}""", oConnection.Name, oSource?.Text)
            End If
        Else
            Dim oState = moProcess.ProcessStates.Find(Function(s) s.Key = strKey)
            ' An unknown key leaves the label unchanged.
            If oState IsNot Nothing Then lblSelection.Text = _TF("Zustand ""{0}""", oState.Text)
        End If
    End Sub

End Class
