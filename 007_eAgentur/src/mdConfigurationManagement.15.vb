' Gathers select options from the XForm template configuration rows and merges them into one map
' keyed by the option-list name. Each template's XML is parsed separately, and the values for a
' key are combined across templates without repeating values already present. clConfigCheck
' collects clConfigError records, each holding an error type, a message and optional row
' identifiers. The short async overload calls the full save routine with freshly created default
' arguments.
Partial Module mdConfigurationManagement
    Public Function GetSelectOptionsFromXForms(oDataBlock As clDataBlock) As Dictionary(Of String, List(Of String))
        Dim oResult As New Dictionary(Of String, List(Of String))

        Dim oSQL As New clSQLQueryNew(xtbl.CF.Table)
        ' Reads only configuration rows whose type is either the ERIC or the BFS XForm template.
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.CF.Type, stcCollection.Create(enConfigurationType.ERIC_TemplateXForm, enConfigurationType.BFS_TemplateXForm)))

        For Each oRowData As clRowData In oSQL.GetRowDataList(oDataBlock)
            For Each oKeyValuePair As KeyValuePair(Of String, List(Of String)) In mdCustomForm.GetSelectOptionsFromXML(oRowData.FieldData(xtbl.CF.XML).ValueString)
                ' The first template that yields a key supplies its list directly. Later templates
                ' append only values not yet in that list, so first-seen order is kept. For
                ' example, "a"=[x,y] and then "a"=[y,z] gives [x,y,z].
                If Not oResult.ContainsKey(oKeyValuePair.Key) Then
                    oResult.Add(oKeyValuePair.Key, oKeyValuePair.Value)
                Else
                    oResult(oKeyValuePair.Key).AddRange(oKeyValuePair.Value.Except(oResult(oKeyValuePair.Key)))
                End If
            Next
        Next

        Return oResult
    End Function

    Public Class clConfigCheck
        ''' <summary>
        ''' Errors are kept in the order they were added.
        ''' </summary>
        Dim colErrorData As New List(Of clConfigError)

        Public Property CompileNetScripts As Boolean
        Public Property CompileJavaScripts As Boolean

        Public Sub AddErrorDataRecord(oError As clConfigError)
            colErrorData.Add(oError)
        End Sub

        Public ReadOnly Property Errors As clConfigError()
            Get
                ' Returns a new array, so callers cannot change the internal list through it.
                Return colErrorData.ToArray

            End Get
        End Property

    End Class

    Public Class clConfigError
        Private mRiSource As clRowIdentifier
        Private mErrorType As enConfigError
        Private mRiMissingIdentifier As clRowIdentifier
        Private mstrErrorMessage As String

        Public Sub New(oErrorType As enConfigError, strErrorMessage As String)
            Me.mErrorType = oErrorType
            Me.mstrErrorMessage = strErrorMessage
        End Sub

        Public Sub New(oErrorType As enConfigError, strErrorMessage As String, riSource As clRowIdentifier)
            Me.mErrorType = oErrorType
            Me.mstrErrorMessage = strErrorMessage
            Me.mRiSource = riSource
        End Sub

        Public Sub New(oErrorType As enConfigError, strErrorMessage As String, riSource As clRowIdentifier, riMissingIdentifier As clRowIdentifier)
            Me.mErrorType = oErrorType
            Me.mstrErrorMessage = strErrorMessage
            Me.mRiSource = riSource
            Me.mRiMissingIdentifier = riMissingIdentifier
        End Sub

        Public ReadOnly Property ConfigErrorType As enConfigError
            Get
                Return mErrorType
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return Me.mstrErrorMessage
            End Get
        End Property

        Public ReadOnly Property SourceID As String
            Get
                ' Returns Nothing when the error was built without a source row identifier.
                Return mRiSource?.Key
            End Get
        End Property

    End Class

    Friend Async Function SaveConfigXMLToDataBaseAsync(oDataBlock As clDataBlock, oGit As clGitlabApi, strServer As String, oBulkSave As clRowObjectsBulk, change As clConfigurationElement, oProgress As clProgressCallback) As Task
        ' The extra results collected by the full overload go into new objects that are never
        ' returned, so this caller cannot see them.
        Await SaveConfigXMLToDataBaseAsync(oDataBlock, oGit, strServer, oBulkSave, change, New mimevel.common.clTristateBoolean, New clConfigurationManagementApplyResult, New List(Of String), New Dictionary(Of String, List(Of String)), New List(Of String), oProgress)
    End Function

End Module
