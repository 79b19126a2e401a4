' Lets a derived class receive the API client's log calls. IAPIClientLogger is implemented only by
' declaring each member MustOverride, so the derived class must supply every member and decides
' where requests and traces are written.
Imports Microsoft.Extensions.Logging
Imports mimevel.apiclient
Imports mimevel.interfaces

''' <summary>
''' Basis eigener Protokollierer für API-Aufrufe (z.B. zum Sammeln der Aufrufe eines
''' Verbindungstests); die Ableitung bestimmt, wohin Aufrufe und Traces geschrieben werden.
''' </summary>
Public MustInherit Class clILogProvider
    Implements IAPIClientLogger

    ''' <summary>
    ''' Receives the relation and the caller in addition to what TraceRequest gets; headers, spooler
    ''' ID, request time and response headers are optional.
    ''' </summary>
    Public MustOverride Sub LogRequest(oTraceLevel As LogLevel, oRelation As Object, strRequestURL As String, strPayload As String, nResponseCode As Integer?, strResponse As String, strCaller As String, strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional strSpoolerID As String = Nothing, Optional nRequestTime As Double = 0, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing) Implements IAPIClientLogger.LogRequest

    Public MustOverride Sub TraceRequest(oTraceLevel As LogLevel, strRequestURL As String, strPayload As String, nResponseCode As Integer?, strResponse As String, strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional nRequestTime As Double = 0, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing) Implements IAPIClientLogger.TraceRequest

    ''' <summary>
    ''' T is constrained to IInterfaceRelation but does not appear among the parameters, so each
    ''' implementation decides how it shapes the returned relation.
    ''' </summary>
    Public MustOverride Function GetDummyRelationForLogging(Of T As IInterfaceRelation)(oAPIClient As IAPIClient) As IInterfaceRelation Implements IAPIClientLogger.GetDummyRelationForLogging
End Class
