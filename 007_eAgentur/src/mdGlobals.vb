' Exposes the current session, DefaultSessionInfo, through module-level properties, so callers can
' read or change the user, rights manager, MRU, favourite, observer and notification lists,
' transaction counters, dates, printer and case list without holding a session object. Most
' accessors dereference SessionInfo directly and throw NullReferenceException until a session is
' assigned, while User, UserWeb and RightsManager return Nothing and CurrentCalcTerm returns a new
' object. APIClients is not tied to the session; it fills the shared API client registry on first
' use.
Imports mimevel.common.Exceptions
Imports mimevel.interfaces

Partial Public Module mdGlobals

    Public ReadOnly Property SessionInfo() As clSessionInfo
        Get
            Return DefaultSessionInfo
        End Get
    End Property

    Public ReadOnly Property UserWeb() As clUserWeb
        Get
            ' UserWeb is Nothing both when there is no session and when the session's user is not
            ' a clUserWeb.
            Return TryCast(SessionInfo?.User, clUserWeb)
        End Get
    End Property

    Public ReadOnly Property User() As clUser
        Get
            Return SessionInfo?.User
        End Get
    End Property

    Public ReadOnly Property RightsManager() As clRightsManagement
        Get
            Return SessionInfo?.RightsManager
        End Get
    End Property

#Disable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "name" vom Element "Property MRUList" benennt.
    <Obsolete("Use MRUList with strKey argument instead")>
    Public ReadOnly Property MRUList() As clMRUList
#Enable Warning BC42304 ' Das XML-Element "param" enthält keinen Parameter, der das Parameter "name" vom Element "Property MRUList" benennt.
        Get
            ' Reads the entry named MRUList through SessionInfo's default indexer; the keyed
            ' overload reads any other name, so each key holds its own list. Both throw when no
            ' session exists.
            Return SessionInfo("MRUList")
        End Get
    End Property
    Public ReadOnly Property MRUList(strKey As String) As clMRUList
        Get
            Return SessionInfo(strKey)
        End Get
    End Property

    Public ReadOnly Property FAVList() As List(Of clLink)
        Get
            Return SessionInfo.FAVList
        End Get
    End Property
    Public ReadOnly Property NotificationList() As clNotificationlist
        Get
            Return SessionInfo.NotificationList
        End Get
    End Property

    Public ReadOnly Property ObserverList() As List(Of clLink)
        Get
            Return SessionInfo.ObserverList
        End Get
    End Property


    Public Property CurrentTransaction() As Integer
        Get
            ' These setters write straight into the session, so every reader of the same session
            ' sees the new value.
            Return SessionInfo.CurrentTransaction
        End Get
        Set(ByVal Value As Integer)
            SessionInfo.CurrentTransaction = Value
        End Set
    End Property

    Public Property CurrentSollTransaction() As Integer
        Get
            Return SessionInfo.CurrentSollTransaction
        End Get
        Set(ByVal Value As Integer)
            SessionInfo.CurrentSollTransaction = Value
        End Set
    End Property

    Public Property CurrentToDos() As String()
        Get
            Return SessionInfo.CurrentToDos
        End Get
        Set(ByVal Value As String())
            SessionInfo.CurrentToDos = Value
        End Set
    End Property

    Public ReadOnly Property CurrentCalcTerm() As clCalcTerms
        Get
            ' Without a session, a new clCalcTerms is returned on every read, so changes made
            ' through it are not kept.
            If SessionInfo Is Nothing Then Return New clCalcTerms Else Return SessionInfo.CurrentCalcTerm
        End Get
    End Property

    Public Property CurrentDate() As Date
        Get
            Return SessionInfo.CurrentDate
        End Get
        Set(ByVal Value As Date)
            SessionInfo.CurrentDate = Value
        End Set
    End Property

    Public Property CurrentPrinter() As String
        Get
            Return SessionInfo.CurrentPrinter
        End Get
        Set(ByVal Value As String)
            SessionInfo.CurrentPrinter = Value
        End Set
    End Property

    Public Property CurrentArchiveReport() As Boolean
        Get
            Return SessionInfo.CurrentArchiveReport
        End Get
        Set(ByVal Value As Boolean)
            SessionInfo.CurrentArchiveReport = Value
        End Set
    End Property


    Public ReadOnly Property CurrentCases() As clCaseList
        Get
            Return SessionInfo.CurrentCases
        End Get
    End Property

    Public ReadOnly Property APIClients() As Dictionary(Of String, System.Type)
        Get
            ' Registers the default API clients on the first read that finds the registry empty.
            If mColAPIClients.Count = 0 Then InitAPISpoolerClients()
            Return mColAPIClients
        End Get
    End Property

End Module
