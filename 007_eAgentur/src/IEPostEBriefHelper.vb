''' <summary>
''' E-POST-Helfer eines Kontos: zusätzlich zu den allgemeinen E-Brief-Funktionen die Briefe eines
''' Auftrags.
''' </summary>
Public Interface IEPostEBriefHelper
    Inherits clEBriefCommonBase.IEBriefCommonHelper

    Function ListFolder(batchId As String, onlyOlderThan As Date?) As List(Of mimevel.ePostApi.ePostApi.LetterInfo)
End Interface
