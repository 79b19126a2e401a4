' Builds AIFMD regulatory report XML for a manager (AIFM) or its funds (AIF), validates it against
' embedded XSD schemas and wraps it in a file transmission record. The constructor turns the raw
' rows into corporation and report objects, which the filename and XML builders then read. GetXML
' picks a document builder, removes placeholder and optional elements, serializes the result,
' creates the transmission and runs CheckContent. On validation errors it writes an error text
' file to storage and adds the text to the caller's dictionary. GetFilename names both the report
' and the error file, so its output depends on Meldung.Empfaenger and the corporations' BaFin IDs.
Imports Newtonsoft.Json
Imports System.Xml.Linq
Imports Microsoft.Data.SqlClient
Imports System.IO
Imports System.Xml

Partial Public Class clReportingAIFMD
    Public Gesellschaft As clCorporation
    Public Konzern As clCorporation
    Public Meldung As clAIFMD_AIFM
    Public MeldungsTeile As clAIFMD_AIF()
    Public MeldungsTeilAIFM As clAIFMD_AIFM
    Public Fonds As String()
    Public DataBlock As clDataBlock

    ''' <summary>
    ''' The group row is optional and leaves Konzern as Nothing when absent. Meldung and
    ''' MeldungsTeilAIFM are two separate objects built from the same header row.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, arrMeldungen As clRowData())
        DataBlock = oDataBlock
        If oKonzern IsNot Nothing Then Konzern = New clCorporation(oDataBlock, oKonzern)
        Gesellschaft = New clCorporation(oDataBlock, oGS)
        Meldung = New clAIFMD_AIFM(oDataBlock, oMeldungsKopf)
        MeldungsTeile = arrMeldungen.Select(Function(d) New clAIFMD_AIF(oDataBlock, d)).ToArray
        ' Several parts can share one product, so Distinct keeps each product once.
        Fonds = MeldungsTeile.Select(Function(m) m.Produkt).Distinct.ToArray
        MeldungsTeilAIFM = New clAIFMD_AIFM(oDataBlock, oMeldungsKopf)
    End Sub

    Public Function GetFilename(strType As String, oFile As clFileTransmission, Optional strProductname As String = "", Optional strExtension As String = "xml") As String
        Dim strResult = ""
        Dim initiatorkey = "S"
        Dim bafinID = Gesellschaft.BaFinID
        ' With no group, or a group that is the company itself, the name uses "S" and the
        ' company's ID; otherwise it uses "I" and the group's ID. The company's own ID is still
        ' placed after "-A" in the ESMA_LU names.
        If Konzern IsNot Nothing AndAlso Konzern.Key <> Gesellschaft.Key Then
            initiatorkey = "I"
            bafinID = Konzern.BaFinID
        End If

        Select Case strType
            Case "AIFM"
                Select Case Meldung.Empfaenger
                    Case "ESMA_LU"
                        strResult = "AIFREP-" & initiatorkey & bafinID & "-A" & (Gesellschaft.BaFinID & "-F00000000-00000000-MAN-") & DateTime.Now.ToString("yyyyMMddHHmmss")
                    Case Else
                        strResult = $"AIFM_{Gesellschaft.Key}_{Meldung.LieferungPeriode}_{Meldung.ReportingMemberState}_{mdToolsPrivate.Left(oFile.DMSBarcodeKey().ToUpper, 14)}"
                End Select
            Case "AIF"
                Select Case Meldung.Empfaenger
                    Case "ESMA_LU"
                        ' For ESMA_LU the AIF name inserts field 21859 of the product's row after
                        ' "-V", looking the row up with the product name as both identifier parts.
                        strResult = "AIFREP-" & initiatorkey & bafinID & "-A" & (Gesellschaft.BaFinID & "-V" & DataBlock.QueryRow(New clRowIdentifier(strProductname, strProductname, "21"), False).FieldData("21859", Nothing).ValueString & "-00000000-AIF-") & DateTime.Now.ToString("yyyyMMddHHmmss")
                    Case "ESMA_LI"
                        strResult = $"AIF_{strProductname}_{Meldung.LieferungPeriode}_{Meldung.ReportingMemberState}_{mdToolsPrivate.Left(oFile.DMSBarcodeKey().ToUpper, 14)}"
                    Case Else
                        strResult = $"AIF_{Gesellschaft.Key}_{Meldung.LieferungPeriode}_{Meldung.ReportingMemberState}_{mdToolsPrivate.Left(oFile.DMSBarcodeKey().ToUpper, 14)}"
                End Select
        End Select

        strResult = clStrUtil.StripChar(strResult, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-", True).Replace(" ", "_")

        ' The base name is capped at 96 characters before the extension, so a 110-character name
        ' becomes its first 96 characters plus ".xml", 100 in total.
        If strResult.Length > 96 Then strResult = strResult.Substring(0, 96)

        ' An empty extension returns the bare name with no dot; GetXML relies on this for the
        ' error file's designation.
        If mdTools.IsEmpty(strExtension) Then
            Return strResult
        End If

        Return strResult & "." & strExtension
    End Function

    ''' <summary>
    ''' Searches the executing assembly first, then the assembly holding clReportingInvV1039x, for
    ''' an embedded resource whose name ends in "." plus the file name, ignoring case. The first
    ''' match wins, and Nothing is returned if none is found.
    ''' </summary>
    Public Function GetReader(strFilename As String) As System.IO.StreamReader
        For Each oAssembly In {Reflection.Assembly.GetExecutingAssembly, GetType(clReportingInvV1039x).Assembly}
            For Each strName In oAssembly.GetManifestResourceNames()
                If strName.ToLower.EndsWith("." & strFilename.ToLower) Then
                    Dim oStream = oAssembly.GetManifestResourceStream(strName)
                    Return New StreamReader(oStream)
                End If
            Next
        Next
        Return Nothing
    End Function

    Public Function CheckContent(strContent As String) As clXMLValidator
        Dim oResult As New clXMLValidator
        Try
            ' The schema pair is chosen by substring tests on the content. The fallback covers the
            ' V1.2 manager document from GetXMLAIFM, whose root names AIFMD_DATMAN_V1.2.xsd. The
            ' UK variants register their schemas under the namespace the ESMA_GB root declares.
            If strContent.Contains("AIFMD_DATAIF_V1.2") Then
                oResult.AddSchema("", GetReader("AIFMD_DATAIF_V1.2.xsd"))
                oResult.AddSchema("", GetReader("AIFMD_REPORTING_DataTypes_V1.2.xsd"))
            ElseIf strContent.Contains("urn:fsa-gov-uk:MER:AIF002:2") Then

                oResult.AddSchema("urn:fsa-gov-uk:MER:AIF002:2", GetReader("AIFMD_DATAIF_V2.xsd"))
                oResult.AddSchema("urn:fsa-gov-uk:MER:AIF002:2", GetReader("AIFMD_REPORTING_DataTypes_V2.xsd"))
            ElseIf strContent.Contains("urn:fsa-gov-uk:MER:AIF001:2") Then

                oResult.AddSchema("urn:fsa-gov-uk:MER:AIF001:2", GetReader("AIFMD_DATMAN_V2.xsd"))
                oResult.AddSchema("urn:fsa-gov-uk:MER:AIF001:2", GetReader("AIFMD_REPORTING_DataTypes_V2.xsd"))
            Else
                oResult.AddSchema("", GetReader("AIFMD_DATMAN_V1.2.xsd"))
                oResult.AddSchema("", GetReader("AIFMD_REPORTING_DataTypes_V1.2.xsd"))
            End If

            oResult.Validate(strContent)
        Catch ex As Exception
            ' Exceptions are only shown to the user, and the validator is returned either way, so
            ' the caller still reads its NoErrors and Errors.
            mdTools.ShowError(_TF("A bug occured while validating the XML-file" & vbCrLf & "Exception: {0}", ex.ToString))
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Works bottom-up, so an optional parent's descendant count already excludes optional children
    ''' removed below it. An element marked Optional="true" is dropped when it has fewer descendant
    ''' elements than MinNodes, which defaults to 1. Otherwise all its attributes are cleared,
    ''' including the markers. Example: MinNodes="3" with two descendants removes the element, while
    ''' no MinNodes and one child keeps it.
    ''' </summary>
    Private Sub StripOptionals(element As System.Xml.Linq.XElement)
        ' ToList takes a snapshot because the recursion may remove children while the loop runs.
        For Each child In element.Elements.ToList
            StripOptionals(child)
        Next
        If element.@Optional = "true" Then
            If element.Descendants.Count < mdTypes.MakeInt(mdTools.Coalesce(element.@MinNodes, "1")) Then
                element.Remove()
            Else
                element.RemoveAttributes()
            End If
        End If
    End Sub

    Public Function GetXML(strType As String, strErrorFilePath As String, ByRef colErrors As Dictionary(Of String, String), Optional strProductName As String = "") As clFileTransmission
        Dim strNS As String
        Dim oDoc As XDocument
        Dim oTransmission As clFileTransmission
        Dim strContent As String
        Dim strErrors As String

        ' The error key is the type plus the dictionary's current size, for example "AIF2" when
        ' two entries already exist.
        strNS = strType & colErrors.Count
        If strType = "AIFM" Then
            oDoc = GetXMLAIFM()
        Else
            ' Any type other than "AIFM" builds the AIF document.
            oDoc = GetXMLAIF()
        End If

        If oDoc Is Nothing Then Return Nothing

        ' NotImplemented placeholders are removed before StripOptionals so they do not count
        ' toward an optional element's descendants.
        For Each child In oDoc.Descendants("NotImplemented").ToList
            child.Remove()
        Next
        StripOptionals(oDoc.Root)

        ' XDocument.ToString omits the declaration, so it is prepended here. The empty xmlns
        ' attributes that LINQ to XML writes on no-namespace children of a namespaced root are
        ' then removed.
        strContent = (oDoc.Declaration.ToString & vbCrLf & oDoc.ToString()).Replace(" xmlns=""""", "")

        oTransmission = New clFileTransmission(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.DU.Table, Nothing))
        oTransmission.Type = clFileTransmission.enTransmissionType.enAIFMD
        oTransmission.DocumentData = strContent
        oTransmission.MeldungsKopfID = Meldung.ID
        oTransmission.SubmissionType = clReporting.GetSubMissionType(Meldung.Row, Nothing)
        oTransmission.File.DMSType = "Reporting_AIFMD"

        With CheckContent(strContent)
            ' Only an error-free AIFM document returns at once. AIF documents always pass through
            ' the error branch, which writes an error file only when the joined error text is
            ' non-empty.
            If strType <> "AIF" AndAlso .NoErrors Then
                Return oTransmission
            Else
                strErrors = String.Join(vbCrLf & vbCrLf, .Errors.ToArray)
                If Not mdTools.IsEmpty(strErrors) Then
                    Dim oFile = New clFile(DataBlock, New clRowIdentifier(xtbl.FI.Table.GetCounterValue(DataBlock), xtbl.FI.Table))
                    Dim strPath As String
                    ' On a real filesystem the error file goes into the directory of
                    ' strErrorFilePath as "Error_" plus the generated .txt name. Otherwise the
                    ' path is derived from the new file's identifier in the archive.
                    If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        strPath = IO.Path.GetDirectoryName(mdTools.FixPath(strErrorFilePath))
                        strPath &= $"{(If(strPath.EndsWith("\"c), "", "\"))}Error_{GetFilename(strType, oTransmission, strProductName, "txt")}"
                    Else
                        strPath = mdTools.MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, "", "txt"))
                    End If
                    ' Passing an empty extension keeps ".txt" out of the designation; FileType
                    ' carries it instead.
                    oFile.Designation = $"Error_{GetFilename(strType, oTransmission, strProductName, String.Empty)}"
                    oFile.FileType = "txt"
                    oFile.DMSType = "Reporting_AIFMD_Error"
                    oFile.File = clArchiveStorage.WriteAllBytes(strPath, Text.Encoding.UTF8.GetBytes(strErrors))
                    oFile.Save(DataBlock)

                    oTransmission.Errortext = strErrors
                    colErrors.Add(strNS, strErrors)
                End If
                Trace(strContent, "", "")
                Trace(strErrors, "", "")

                Return oTransmission
            End If
        End With
    End Function

    ''' <summary>
    ''' The ESMA_GB recipient gets the UK namespace with Version 2.0. Every other recipient gets the
    ''' no-namespace V1.2 form with a schema location, and CheckContent relies on these markers to
    ''' pick schemas. In both forms the body comes from the GetXMLAIFM overload that takes
    ''' MeldungsTeilAIFM.
    ''' </summary>
    Public Function GetXMLAIFM() As XDocument
        Dim oDoc As XDocument

        Select Case Meldung.Empfaenger
            Case "ESMA_GB"
                oDoc = <?xml version="1.0" encoding="utf-8"?>
                           <!-- AIFM Header Section -->
                           <AIFMReportingInfo xmlns="urn:fsa-gov-uk:MER:AIF001:2"
                               CreationDateAndTime=<%= DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.sssZ") %>
                               ReportingMemberState=<%= Meldung.ReportingMemberState %>
                               Version="2.0">
                               <%= GetXMLAIFM(MeldungsTeilAIFM) %>
                           </AIFMReportingInfo>

            Case Else
                oDoc = <?xml version="1.0" encoding="utf-8"?>
                           <!-- AIFM Header Section -->
                           <AIFMReportingInfo xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"
                               ReportingMemberState=<%= Meldung.ReportingMemberState %>
                               Version="1.2"
                               CreationDateAndTime=<%= DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") %>
                               xsi:noNamespaceSchemaLocation="AIFMD_DATMAN_V1.2.xsd">
                               <%= GetXMLAIFM(MeldungsTeilAIFM) %>
                           </AIFMReportingInfo>

        End Select
        Return oDoc
    End Function


End Class
