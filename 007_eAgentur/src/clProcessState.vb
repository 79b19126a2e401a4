''' <summary>
''' Statusrow für Workdoviews,
''' => Print-Engine: s. clprintEngine.CreateDataMap(ByVal Workview As clWorkview)
''' </summary>
Public Class clProcessState
    Inherits clRowObjectsBase

    Public mstrProcessMessage As String = Nothing
    Public Property Message() As String
        Get
            Return Me.mstrProcessMessage
        End Get
        Set(ByVal value As String)
            Me.mstrProcessMessage = value
        End Set
    End Property

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Table "78" is the table all FieldIDs of this class belong to (prefix 78).
            Return "78"
        End Get
    End Property
    Public Sub New()
        'required by Generics
    End Sub
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        ' New rows get the default owner of table 78.
        Me.Owner = mdGlobals.TableMap("78").DefaultOwner
    End Sub
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strID As String)
        ' Loads the existing row with this ID under the default owner of table 78.
        MyBase.New(DataBlock, DataBlock.GetRow(New clRowIdentifier(strID, mdGlobals.TableMap("78").DefaultOwner, mdGlobals.TableMap("78")), True))
    End Sub
    Public Overrides Sub SetDefaults()
        Me.Creator = mdGlobals.User.UserID
        Me.CreatedDate = Now
        ' New states start at priority 5.
        Me.Priority = 5
        Me.AdditionalTargets = New List(Of clRowIdentifier)
    End Sub

    <FieldID("78801")> Public Property TargetKey As String
    <FieldID("78802")> Public Property TargetOwner As String
    <FieldID("78800")> Public Property TargetTableID As String
    Public Property Target() As clRowIdentifier
        Get
            ' This builds a new identifier on each read, so changing the returned object leaves
            ' the state unchanged. Assign Target to change it.
            Return New clRowIdentifier(Me.TargetKey, Me.TargetOwner, mdGlobals.TableMap(Me.TargetTableID))
        End Get
        Set(ByVal value As clRowIdentifier)
            If value Is Nothing Then
                Me.TargetKey = Nothing
                Me.TargetOwner = Nothing
                Me.TargetTableID = Nothing
            Else
                Me.TargetKey = value.Key
                Me.TargetOwner = value.Owner
                Me.TargetTableID = value.Table.TableID
            End If
        End Set
    End Property

    ''' <summary>
    ''' ID des Mitarbeiters, der das ProcessState angelegt hat, nicht der Absender
    ''' </summary>
    <FieldID("78803")> Public Property Creator As String
    <FieldID("78813")> Public Property CreatedDate As Date?


    <FieldID("78804")> Public Property Recipient As String


    <FieldID("78805")> Public Property ScheduleDate As Date?
    <FieldID("78806")> Public Property AlarmDate As Date?

    <FieldID("78807")> Public Property Reason As String

    <FieldID("78808")> Public Property Description As String


    ''' <summary>
    ''' OBSOLETE: see Closed
    ''' </summary>
    <Obsolete("Bitte Closed statt Status benutzen")> <FieldID("78809")> Public Property Status As Integer

    ''' <summary>
    ''' Regel-ID, die dieses ProcessState angelegt hat
    ''' </summary>
    <FieldID("78677")> Public Property RuleID As String


    ''' <summary>
    ''' Step, in dem dieses ProcessState erstellt wurde
    ''' </summary>
    <FieldID("786A1")> Public Property StepID As String

    ''' <summary>
    ''' Action, in dem dieses ProcessState erstellt wurde
    ''' </summary>
    <FieldID("786A2")> Public Property ActionID As String


    Private _SequenceID As String
    <FieldID("78810")> Public Property SequenceID As String
        Get
            ' Reading SequenceID on a row that has none draws a new counter value and keeps it, so
            ' even a read (Clone, the attribute methods) uses up a number.
            If String.IsNullOrEmpty(_SequenceID) Then
                _SequenceID = Me.DataBlock.GetDataEngine().CounterValue(Me.DataBlock, "78810")
            End If
            Return _SequenceID
        End Get
        Set(ByVal value As String)
            _SequenceID = value
        End Set
    End Property

    <FieldID("78811")> Public Property ClosedDate As Date?

    ''' <summary>
    ''' Wer das ProcessState abgeschlossen hat
    ''' </summary>
    <FieldID("78698")> Public Property ClosedUser As String

    ''' <summary>
    ''' Aktion, die zum Abschluss geführt hat
    ''' </summary>
    <FieldID("78817")> Public Property ClosedAction As String

    Public ReadOnly Property Closed As Boolean
        Get
            ' A ClosedDate equal to Date.MinValue counts as open, just like no date at all.
            Return Me.ClosedDate.HasValue AndAlso Me.ClosedDate.Value > Date.MinValue
        End Get
    End Property



    <FieldID("78814")> Public Property Priority As Integer

    <FieldID("78815")> Public Property moAdditionalTargets As String
        Get
            Return Me.GetAdditionalTargets(Me.AdditionalTargets)
        End Get
        Set(ByVal value As String)
            ' The list is rebuilt from the stored text. An empty or Nothing value leaves it empty,
            ' and AdditionalTargets must already exist, as SetDefaults creates it.
            Me.AdditionalTargets.Clear()
            Array.ForEach(mdTypes.MakeText(value).Split({","c}, StringSplitOptions.RemoveEmptyEntries), _
             Sub(o As String)
                 Me.AdditionalTargets.Add(clRowIdentifier.DeSerialize(o))
             End Sub)
        End Set
    End Property
    Public Property AdditionalTargets As List(Of clRowIdentifier)

    ''' <summary>
    ''' Gets the row identifier list as a string.
    ''' </summary>
    ''' <param name="colRiLlist">The collection to convert to a string.</param>
    ''' <returns>String that has to be saved to database.</returns>
    Public Shared Function GetAdditionalTargets(colRiLlist As IEnumerable(Of clRowIdentifier)) As String
        Dim strRet As String
        strRet = String.Empty
        If colRiLlist IsNot Nothing Then
            For Each ri In colRiLlist
                ' The commas go only between entries, giving "a,b,c". An empty or Nothing
                ' collection yields an empty string.
                strRet &= If(mdTools.IsEmpty(strRet), "", ",") & ri.Serialize()
            Next
        End If
        Return strRet
    End Function

    ''' <summary>
    ''' Liste aller Parameter (AdditionalTargetKey + AdditionalTargetOwner) mit Tabelle=strTableIdOrAlias
    ''' </summary>
    Public Function GetAdditionalTargetsForTable(strTableIdOrAlias As String) As List(Of clRowIdentifierWithAlias)
        Dim mdRet As List(Of clRowIdentifierWithAlias) = New List(Of clRowIdentifierWithAlias)()
        Me.AdditionalTargets?.ForEach(Sub(x)
                                          Dim tableOrAlias As String = clRowIdentifierWithAlias.GetAliasOrTableId(x)
                                          ' Only the first target per alias is returned, so a
                                          ' later target with the same alias is dropped from the
                                          ' result.
                                          If tableOrAlias.Equals(strTableIdOrAlias) AndAlso Not mdRet?.Any(Function(y) clRowIdentifierWithAlias.GetAlias(y).Equals(clRowIdentifierWithAlias.GetAliasOrTableId(x))) Then
                                              mdRet.Add(New clRowIdentifierWithAlias(x, tableOrAlias))
                                          End If
                                      End Sub)
        Return mdRet
    End Function

    ''' <summary>
    ''' Add additional targets
    ''' </summary>
    Public Sub AddAdditionalTarget(ri As clRowIdentifier)
        ' Duplicates are judged by alias or table id, not by key. Of two rows from the same table,
        ' only the first is kept.
        If ri IsNot Nothing AndAlso Me.AdditionalTargets.Find(Function(x) clRowIdentifierWithAlias.GetAliasOrTableId(x).Equals(clRowIdentifierWithAlias.GetAliasOrTableId(ri))) Is Nothing Then
            Me.AdditionalTargets.Add(ri)
        End If
    End Sub

    ''' <summary>
    ''' Add additional targets
    ''' </summary>
    Public Sub AddAdditionalTargets(colRiLlist As IEnumerable(Of clRowIdentifier))
        If colRiLlist IsNot Nothing Then
            For Each ri In colRiLlist
                Me.AddAdditionalTarget(ri)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Remove the row identifier from the list of additional targets.
    ''' </summary>
    ''' <param name="ri">The row identifier to remove.</param>
    Public Sub RemoveAdditionalTarget(ri As clRowIdentifier)
        If ri IsNot Nothing Then
            ' This removes every target sharing the alias or table id of ri, not only the one with
            ' the same key.
            Me.AdditionalTargets.RemoveAll(Function(x) clRowIdentifierWithAlias.GetAliasOrTableId(x).Equals(clRowIdentifierWithAlias.GetAliasOrTableId(ri)))
        End If
    End Sub

    ''' <summary>
    ''' Remove the row identifiers from the list of additional targets.
    ''' </summary>
    ''' <param name="colRiLlist">The row identifiers to remove.</param>
    Public Sub RemoveAdditionalTargets(colRiLlist As IEnumerable(Of clRowIdentifier))
        If colRiLlist IsNot Nothing Then
            For Each ri In colRiLlist
                Me.RemoveAdditionalTarget(ri)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Freies vom System nicht interpretiertes Feld.
    ''' </summary>
    <FieldID("78816")> Public Property Attributes As String

    ''' <summary>
    ''' Zusätliche Daten, die nicht in der Standard-Tabelle erfasst werden sollen als json.
    ''' Für Dynamische Actions
    ''' => siehe Serialize
    ''' </summary>
    <FieldID("78818")> Public Property AdditionalData As String

    ''' <summary>
    ''' Welcher Step das erstellt hat
    ''' </summary>
    <FieldID("78678")> Public Property SourceID As String

    ''' <summary>
    ''' Zusätliche Daten, die nicht in der DB gespeichert werden.
    ''' </summary>
    <FieldID("78819")> Public Property ActionData As String

    ''' <summary>
    ''' Aktion, die bei Übertragung des ProcessStates Übertragen wird. Quasi eine Verlängerung von Teilen der ProcessAction
    ''' Soll signier sein können (klar signiert)
    ''' </summary>
    <FieldID("78820")> Public Property ActionDataSignature As String

    ''' <summary>
    ''' Attribute löschen
    ''' </summary>
    Public Sub DeleteAttributes(strDel2 As String)
        Dim o As New List(Of String)(clProcessAction.AttributeSplit(Me.Attributes))
        ' The removal is logged against the sequence only when it takes part in the running
        ' process-action transaction. The requested names are logged even if they were not
        ' present.
        If TypeOf Me.DataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
            Dim ti As clDataEngine.clProcessActionTransactionInfo = CType(Me.DataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
            If ti.Sequences.Contains(Me.SequenceID) Then
                ti.AddDeletedAttributes(Me.SequenceID, clProcessAction.AttributeSplit(strDel2))
            End If
        End If
        For Each m As String In clProcessAction.AttributeSplit(strDel2)
            ' Every occurrence of the name is removed, including duplicates already stored.
            o.RemoveAll(Function(s As String) s.Equals(m))
        Next
        ' An empty result leaves Attributes as an empty string, not Nothing.
        Me.Attributes = String.Join(",", o.ToArray)
    End Sub

    ''' <summary>
    ''' Attribute hinzufügen
    ''' </summary>
    Public Sub AddAttributes(strAdd2 As String)
        Dim o As New List(Of String)(clProcessAction.AttributeSplit(Me.Attributes))
        If TypeOf Me.DataBlock.CurrentTransactionInfo Is clDataEngine.clProcessActionTransactionInfo Then
            Dim ti As clDataEngine.clProcessActionTransactionInfo = CType(Me.DataBlock.CurrentTransactionInfo, clDataEngine.clProcessActionTransactionInfo)
            If ti.Sequences.Contains(Me.SequenceID) Then
                ti.AddAddedAttributes(Me.SequenceID, clProcessAction.AttributeSplit(strAdd2))
            End If
        End If
        For Each m As String In clProcessAction.AttributeSplit(strAdd2)
            ' New names are added only once. Duplicates already in Attributes stay as they are.
            If Not o.Contains(m) Then o.Add(m)
        Next
        Me.Attributes = String.Join(",", o.ToArray)
    End Sub

    ''' <summary>
    ''' Clone the object, but not save it
    ''' </summary>
    Public Function Clone() As clProcessState
        ' ClosedDate, ClosedUser, ClosedAction, ActionID, ActionData and Creator are not copied,
        ' so the copy starts open.
        Dim ret As clProcessState
        ret = New clProcessState(Me.DataBlock)
        ' Clearing the key makes a later save write a new row instead of overwriting the source
        ' row.
        ret.Row.Key = Nothing
        ret.Target = Me.Target.Clone()
        ret.Recipient = Me.Recipient
        ret.ScheduleDate = Me.ScheduleDate
        ret.AlarmDate = Me.AlarmDate
        ret.Reason = Me.Reason
        ret.Description = Me.Description
        ret.RuleID = Me.RuleID
        ret.StepID = Me.StepID
        ' The copy keeps the same SequenceID, so transaction tracking of attribute changes treats
        ' both as the same sequence.
        ret.SequenceID = Me.SequenceID
        ret.Priority = Me.Priority
        ret.AdditionalTargets.AddRange(Me.AdditionalTargets)
        ret.Attributes = Me.Attributes
        ret.AdditionalData = Me.AdditionalData
        ret.ActionDataSignature = Me.ActionDataSignature
        ret.SourceID = Me.SourceID
        Return ret
    End Function

    Public ReadOnly Property ID As String
        Get
            Return Me.Key
        End Get
    End Property

    ''' <summary>
    ''' Mark state as done
    ''' </summary>
    Public Sub Done(Optional strActionID As String = "")
        ' Status is written through reflection so the Obsolete warning stays out of the build
        ' while the legacy field still reads 1 for older consumers of a closed state.
        Me.GetType().GetProperty("Status").SetValue(Me, 1, Nothing)
        Me.ClosedDate = Now
        Me.ClosedUser = mdGlobals.User.UserID
        Me.ClosedAction = strActionID
    End Sub

    ''' <summary>
    ''' WorkView-Step, die dieses Processstate erstellt hat
    ''' </summary>
    Public Function GetStep() As clProcessStep
        Dim ps As New clProcessStep(Me.DataBlock, Me.StepID)
        ' The step is linked back to this instance, so it sees unsaved changes.
        ps.State = Me
        Return ps
    End Function

    ''' <summary>
    ''' WorkView-Step, die dieses Processstate erstellt hat
    ''' </summary>
    Public Shared Function GetStep(DataBlock As clDataBlock, strWVID As String) As clProcessStep
        ' The state is loaded first because the step is found through its StepID.
        Dim st As New clProcessState(DataBlock, strWVID)
        Dim ps As New clProcessStep(DataBlock, st.StepID)
        ps.State = st
        Return ps
    End Function

    Public Function GetArchive() As clArchiveManager
        Return New clArchiveManager(Me.DataBlock, Me.Target)
    End Function

    ''' <summary>
    ''' Serialisierung. Quasi erweiterte properT für AdditionalData.
    ''' </summary>
    ''' <param name="dictAdditionalData">Objekt</param>
    ''' <returns>AdditionalData</returns>
    Public Shared Function SerializeAdditionalData(ByVal dictAdditionalData As Dictionary(Of String, Object)) As String
        ' Nothing in gives Nothing out, not an empty JSON object.
        If dictAdditionalData IsNot Nothing Then
            Return clSerializer.SerializeJson(dictAdditionalData)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Deserialisierung. Quasi erweiterte properT für AdditionalData.
    ''' </summary>
    ''' <param name="strAdditionalData">Deserialistierter String</param>
    ''' <returns>Objekt</returns>
    Public Shared Function DeserializeAdditionalData(ByVal strAdditionalData As String) As Dictionary(Of String, Object)
        ' An empty or Nothing string gives Nothing, not an empty dictionary, so callers must check
        ' before use.
        If mdTools.IsNotEmpty(strAdditionalData) Then
            Return clSerializer.DeserializeJson(Of Dictionary(Of String, Object))(strAdditionalData)
        End If
        Return Nothing
    End Function
End Class
