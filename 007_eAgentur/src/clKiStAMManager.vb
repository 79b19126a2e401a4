' Queues KiStAM queries for the persons behind a contract as spool entries, turns pending entries
' into ELMA request documents or files for submission, and imports response files back into spool
' statuses and KiSt tax-attribute records. A contract request is expanded into persons by
' GetKiStAVsFromCustomer; each person is checked by a dry run against a dummy ELMA object, saved
' with status 100 and kept in the requests list until Commit or ProcessAddedEntries builds a
' document. Submission moves entries to status 200 under a batch whose ID is the ELMA request ID.
' ProcessResponses matches each result by the spool ID at the start of its Ordnungsbegriff, sets
' status 515, 900 or 500, and closes the batch once no entry is left in the 200–299 range.
' Settings come from clElmaAccountConfiguration, which is parsed from a database property on every
' GetConfiguration call, and requesting-company lookups go through two shared object caches.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports eAgentur.Meldewesen
Imports eAgentur.Meldewesen.clELMA
Imports eAgentur.Net.Tools
Imports mimevel.common


''' <summary>
''' Manager for the KiSta procedure on top of clElmaManager; instances hold per-session queue state,
''' while configuration parsing, company lookup and caches are shared.
''' </summary>
Public Class clKiStAMManager
    Inherits clElmaManager

    Public Sub New(oDataBlock As clDataBlock, strRequestingCompanyAccountId As String)
        MyBase.New(oDataBlock, strRequestingCompanyAccountId)
    End Sub

    Public Shared Sub ShowConfiguration()
        Dim frm = New frmKistamKonfigurationDialog
        frm.ShowDialog()
    End Sub


    ''' <summary>
    ''' Parses the Socks5Proxy setting as "user@host:port" or "host:port" and returns Nothing when
    ''' the setting is empty or has no port. For "user@host:1080", strLogin becomes "user", the host
    ''' becomes "host" and the port becomes 1080. The password is never part of the setting string;
    ''' it is read from Socks5ProxyPassword.
    ''' </summary>
    Public Shared Function GetSock5Config() As clSocks5Config
        If mdTools.IsEmpty(mdGlobals.Settings.DBProps.Socks5Proxy.Value) Then Return Nothing
        Dim strParts = mdGlobals.Settings.DBProps.Socks5Proxy.Value.Split("@"c)
        Dim strLogin As String = Nothing, strPassword As String = Nothing, strHost As String
        ' A setting without "@" has a single part, so there is no login and no password.
        If strParts.Length < 2 Then
            strHost = strParts(0)
        Else
            strLogin = strParts(0)
            strPassword = mdGlobals.Settings.DBProps.Socks5ProxyPassword.Value
            strHost = strParts(1)
        End If
        ' The host part must contain a colon. Anything after a second colon is ignored because
        ' only index 1 is used for the port.
        Dim strHostParts = strHost.Split(":"c)
        If strHostParts.Length < 2 Then
            mdTools.ShowError(_TF("Die Socks5 Host:Port-Angabe hat nicht das korrekte Format (user@host:port oder host:port): {0}", strParts))
            Return Nothing
        Else
            ' Integer.Parse throws a FormatException when the port text is not numeric; no error
            ' dialog is shown in that case.
            Return New clSocks5Config With {.Hostname = strHostParts(0), .Port = Integer.Parse(strHostParts(1)), .Username = strLogin, .Password = strPassword}
        End If


    End Function

    ''' <summary>
    ''' Spool entries that were created and saved by the private AddSingleRequestToQueue overload
    ''' during this manager's lifetime. ProcessAddedEntries, and with it Commit, reads them from
    ''' here.
    ''' </summary>
    Protected requests As New List(Of clKiStAMSpooler.clKiStAMSpoolEntry)
    ''' <summary>
    ''' Set by Begin and cleared by Commit; Commit uses it only to reject a call that has no
    ''' matching Begin.
    ''' </summary>
    Protected mbInsideTransaction As Boolean = False
    ''' <summary>
    ''' Reused as a scratch ELMA document to dry-run each new spool entry before it is saved. It is
    ''' replaced once it holds more than 5000 requests.
    ''' </summary>
    Private moDummyElmaObject As clElmaKiStAM = Nothing

    Public Sub Begin()
        mbInsideTransaction = True
    End Sub

    ''' <summary>
    ''' Ends the Begin bracket and builds an ELMA document from every queued entry, using all
    ''' requesting companies and a callback that does nothing. The returned document is discarded,
    ''' so the effect is that each entry is re-added and saved through the callback in
    ''' AddSpoolEntriesToDocument.
    ''' </summary>
    Public Sub Commit()
        If Not mbInsideTransaction Then
            Throw New mimevel.common.Exceptions.MimevelException("Commit without Begin()")
        End If
        mbInsideTransaction = False
        ProcessAddedEntries(Nothing, Sub(o, s, m)
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Nothing is undone here. Entries queued before this call have already been saved by
    ''' AddSingleRequestToQueue.
    ''' </summary>
    Public Sub Rollback()
        'nix zu tun:
    End Sub

    ''' <summary>
    ''' Entry point for one contract. The row identifier must point to the contract table and the
    ''' contract row must load with status ready; otherwise an exception is raised before anything
    ''' is queued. With UseNewAddresses set, one request is queued per person returned by
    ''' GetKiStAVsFromCustomer. Without it, one request is queued for the customer's own address
    ''' under the customer identifier. The contract's product name selects the requesting company in
    ''' the private overload.
    ''' </summary>
    Public Sub AddSingleRequestToQueue(oDataBlock As clDataBlock, enAnfrageArt As clElmaKiStAM.enAbfrageart, bAnlassanfrage As Boolean, ridContract As clRowIdentifier)
        If ridContract.Table IsNot xtbl.VT.Table Then
            Throw New mimevel.common.Exceptions.MimevelException($"Die Datensatz-ID {ridContract.FullID} ist kein Vertrag")
        End If
        'Load db row into object
        Dim oContract As New clContract(DataBlock, ridContract)
        If oContract.Row.Status <> clRowData.enRowStatus.enReady Then
            Throw New mimevel.common.Exceptions.MimevelException($"Vertrag '{ridContract.Key}/{ridContract.Owner}' wurde nicht gefunden")
        End If

        Dim oCustomer = oContract.GetCustomer()
        Dim oAddress As clAddress = oCustomer.Address
        If mdGlobals.Settings.DBProps.UseNewAddresses.Value Then
            Dim entriesToSearch = GetKiStAVsFromCustomer(DataBlock, oCustomer)
            For Each infoForPerson In entriesToSearch
                AddSingleRequestToQueue(oDataBlock, enAnfrageArt, bAnlassanfrage, oContract.ProduktName, infoForPerson.Address, infoForPerson.PersonRowIdentifier)
            Next
        Else
            'wir verwenden den Adressdatensatz in der Kundentabelle.
            AddSingleRequestToQueue(oDataBlock, enAnfrageArt, bAnlassanfrage, oContract.ProduktName, oAddress, oCustomer.Identifier)
        End If
    End Sub

    ''' <summary>
    ''' Builds the list of persons to query for a customer. With UseNewAddresses and a couple or
    ''' heritage address, the child addresses whose address type has the Teilhaber flag set are
    ''' used, with "Herr" first and then ordered by AD_ID. The first child that is accepted becomes
    ''' IsMainKiStAV. If no child qualifies, or the address is of another type, the customer's own
    ''' address is used as the only entry. Without UseNewAddresses, the customer row is returned
    ''' with SharesPercentage 100.
    ''' </summary>
    Friend Shared Function GetKiStAVsFromCustomer(DataBlock As clDataBlock, oCustomer As clCustomer) As List(Of clKiStAVPersonInfo)
        Dim entriesToSearch As New List(Of clKiStAVPersonInfo)()
        Dim oAddress As clAddress = oCustomer.Address
        If mdGlobals.Settings.DBProps.UseNewAddresses.Value Then

            If mdTools.IsOneOf(oAddress.Typ, clAddress.enAddressType.enCouple, clAddress.enAddressType.enHeritage) Then
                ' The parent key is embedded in the SQL text with single quotes doubled. The ORDER
                ' BY fixes which child is counted first and therefore becomes the main person.
                Dim strSQL = "SELECT AD_ID FROM Agentur_AD_Adressen INNER JOIN Agentur_TA_AdressTypen ON TA_ID = AD_Typ AND TA_Owner = AD_Owner WHERE AD_ParentID ='" & mdTypes.MakeText(oAddress.Identifier.Key).Replace("'", "''") & "' AND TA_Teilhaber != 0" & vbCrLf &
                             "ORDER BY (CASE WHEN AD_Anrede='Herr' THEN 0 ELSE 1 END), AD_ID"

                Dim lstChildren = New List(Of String)
                Using dr = DataBlock.GetDataEngine.GetDataReaderFromQuery(strSQL)
                    ' A null reader simply yields no children, which leads to the fallback to the
                    ' parent address below.
                    While dr IsNot Nothing AndAlso dr.Read
                        lstChildren.Add(dr.GetString(0))
                    End While
                End Using
                For Each children In lstChildren
                    Dim oSubaAddress = New clAddress(DataBlock, children)
                    'Die Adresse kann auch eine Verlinkung enthalten
                    Dim strRelatedAddressID = mdTypes.MakeText(oSubaAddress.GetField("B0895"))
                    'wir nehmen die Daten des verlinkten Datensatzes und ignorieren den auf dieser Adresse gespeicherten.
                    If Not String.IsNullOrEmpty(strRelatedAddressID) Then
                        ' When field B0895 holds a linked address ID, the linked record completely
                        ' replaces the child. All later checks and data therefore use the linked
                        ' address.
                        oSubaAddress = New clAddress(DataBlock, strRelatedAddressID)
                    End If
                    'Nur jene Adressen die eine Verwendung als Meldeadresse besitzen kommen ins Meldewesen:
                    If (oSubaAddress.Verwendung And 1) Then
                        ' Each child gets the parent address's AnteilProzent, not a share of its
                        ' own.
                        Dim newKiSTAV As New clKiStAVPersonInfo() With {
                                                            .IsMainKiStAV = entriesToSearch.Count = 0,
                                                            .PersonRowIdentifier = oSubaAddress.Identifier,
                                                            .Address = oSubaAddress,
                                                            .SharesPercentage = oAddress.AnteilProzent
                                                        }
                        entriesToSearch.Add(newKiSTAV)
                    Else
                        mdTracer.Trace("clKiStAM AddSingleRequestToQueue",
                                       $"Der Sub-Adressdatensatz {oSubaAddress.Key} wird ignoriert, weil er keine Verwendung als Meldeadresse besitzt")
                    End If
                Next
            End If
            ' This fallback also covers a couple or heritage address where every child was
            ' skipped, so the result always contains at least one entry.
            If entriesToSearch.Count = 0 Then
                Dim newKiSTAV As New clKiStAVPersonInfo() With {
                                    .IsMainKiStAV = True,
                                    .PersonRowIdentifier = oAddress.Identifier,
                                    .Address = oAddress,
                                    .SharesPercentage = oAddress.AnteilProzent()
                                }
                entriesToSearch.Add(newKiSTAV)
            End If
        Else
            'wir verwenden den Adressdatensatz in der Kundentabelle.
            Dim newKiSTAV As New clKiStAVPersonInfo() With {
                .IsMainKiStAV = True,
                .PersonRowIdentifier = oCustomer.Identifier,
                .Address = oCustomer.Address,
                .SharesPercentage = 100
            }
            entriesToSearch.Add(newKiSTAV)
        End If
        Return entriesToSearch
    End Function
    ''' <summary>
    ''' Extracts the request fields from the address. The tax ID comes from field B0832 with all
    ''' spaces removed, and the birth date is converted to a nullable date. Namenszusatz is always
    ''' passed as Nothing, and the street is passed untrimmed because the house number is split off
    ''' later by clKiStAMPersonRequest.
    ''' </summary>
    Private Sub AddSingleRequestToQueue(oDataBlock As clDataBlock, enAnfrageArt As clElmaKiStAM.enAbfrageart, bAnlassanfrage As Boolean, strProduktOwner As String, oAddress As clAddress, ridRecipientId As clRowIdentifier)
        'store the request on the spooler so we can track its status
        AddSingleRequestToQueue(oDataBlock, enAnfrageArt, bAnlassanfrage, strProduktOwner, oAddress, ridRecipientId.FullID,
                                           Trim(oAddress.GetFieldData("B0832").ValueString).Replace(" ", ""), MakedateNullable(oAddress.GebDat), Trim(oAddress.Titel), Nothing, Trim(oAddress.Vorname), Trim(oAddress.Nachname),
                                           oAddress.Strasse, Trim(oAddress.PLZ), Trim(oAddress.Wohnort), Trim(oAddress.Land))
    End Sub

    ''' <summary>
    ''' Processes the added entries, setting JobStatus of them to 100 - Noch nicht übertragen
    ''' </summary>
    ''' <param name="oRequestingCompanyAccount">nothing for all Products or passing a RequestingCompany for which the requests should be processed</param>
    Public Function ProcessAddedEntries(oRequestingCompanyAccount As clKiStAMManager.clKiStAMRequestingCompany, finishedCallback As Action(Of clKiStAMSpooler.clKiStAMSpoolEntry, Boolean, String)) As clElmaKiStAM
        ' Uses the entries queued in this instance and leaves their status at "100 - Noch nicht
        ' übertragen".
        Return AddSpoolEntriesToDocument(requests, "100 - Noch nicht übertragen", oRequestingCompanyAccount, finishedCallback)
    End Function

    ''' <summary>
    ''' Processes the passed Entries in a xml-Request, creating a new xml-Document. then setting JobStatus of them to 101 - Zu Xml hinzugefügt
    ''' </summary>
    Public Function ProcessSpoolerEntries(oEntriesToAdd As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), oRequestingCompanyAccount As clKiStAMManager.clKiStAMRequestingCompany, finishedCallback As Action(Of clKiStAMSpooler.clKiStAMSpoolEntry, Boolean, String)) As clElmaKiStAM
        ' Uses the entries the caller passes in and moves each entry that is added successfully to
        ' "101 - Zu Xml hinzugefügt", the status that CommitBatch looks for.
        Return AddSpoolEntriesToDocument(oEntriesToAdd, "101 - Zu Xml hinzugefügt", oRequestingCompanyAccount, finishedCallback)
    End Function

    ''' <summary>
    ''' Builds one ELMA document from the given entries with the default, non-issuer configuration.
    ''' Each entry gets its status set and is saved by the wrapping callback before the caller's
    ''' callback runs, whether or not it was added. Returns Nothing when no entry was added.
    ''' Otherwise the document is generated once with XSD validation; on failure the user may choose
    ''' to send anyway, which regenerates the document without validation, and any other choice
    ''' rethrows the error.
    ''' </summary>
    Public Function AddSpoolEntriesToDocument(oEntriesToAdd As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), newStatus As String, oRequestingCompanyAccount As clKiStAMManager.clKiStAMRequestingCompany,
                                              finishedCallback As Action(Of clKiStAMSpooler.clKiStAMSpoolEntry, Boolean, String)) As clElmaKiStAM

        Dim config = clElmaAccountConfiguration.GetConfiguration(Nothing)

        Dim oElmaKiStaM As clElmaKiStAM = CreateElmaKiSTAMObject(config, oRequestingCompanyAccount)
        ''''''''''''''''''''''''''''''''''''''''''
        ' Main processing: add the data from the
        ' spoolEntry into the real elma record
        ''''''''''''''''''''''''''''''''''''''''''
        For Each entry As clKiStAMSpooler.clKiStAMSpoolEntry In oEntriesToAdd
            ' The lambda uses the loop variable entry rather than its spoolEntry parameter. Both
            ' refer to the same object because AddSingleSpoolEntryToDocument passes the entry it
            ' was given.
            AddSingleSpoolEntryToDocument(oElmaKiStaM, entry, newStatus, oRequestingCompanyAccount, Sub(spoolEntry, bOK, strMessage)
                                                                                                        entry.Save()
                                                                                                        finishedCallback(entry, bOK, strMessage)
                                                                                                    End Sub)
        Next

        ' NumRequests counts only entries that reached AddKiStAMRequest or
        ' AddKiStAMRequestByPerson. Entries rejected for a missing birth date or an exception do
        ' not count, so if every entry fails the result is Nothing.
        If oElmaKiStaM.NumRequests = 0 Then
            mdTracer.Trace("NumRequests=0 => returning nothing as clElmaKiStAm-Objekt")
            Return Nothing
        Else
            Try
                'prüfung
                CType(oElmaKiStaM, clELMA).CreateRequestDocument(bFailOnValidationError:=True)
            Catch ex As Exception
                ' The button code 2000 belongs to "Trotzdem senden"; any other result, including
                ' the 1000 of "Abbrechen", leads to the rethrow.
                If mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung"), ex.Message, Nothing, {_T("Abbrechen") & "|1000", _T("Trotzdem senden") & "|2000"}, 65533) = 2000 Then
                    CType(oElmaKiStaM, clELMA).CreateRequestDocument(bFailOnValidationError:=False)
                Else
                    Throw
                End If
            End Try
        End If
        Return oElmaKiStaM
    End Function

    ''' <summary>
    ''' Adds one spool entry to the given ELMA document and reports the outcome through the
    ''' callback, so the same routine serves both the dry run at queue time and the real document
    ''' build. The query type is worked out here from the stored tax ID; it starts from KiStAm and
    ''' does not read RequestDetails.Abfrageart. A missing birth date gives status 300, and any
    ''' exception gives status 500 with the exception message.
    ''' </summary>
    Private Shared Sub AddSingleSpoolEntryToDocument(oElmaKiStaM As clElmaKiStAM, entry As clKiStAMSpooler.clKiStAMSpoolEntry, newStatus As String,
                                                     oRequestingCompanyAccount As clKiStAMRequestingCompany, finishedCallback As Action(Of clKiStAMSpooler.clKiStAMSpoolEntry, Boolean, String))
        Dim oData = entry.RequestDetails
        Dim enAbfrageart As clElmaKiStAM.enAbfrageart = clElmaKiStAM.enAbfrageart.KiStAm
        Dim enGrund As clElmaKiStAM.enGrund = clElmaKiStAM.enGrund.BegruendungGeschaeftsbeziehung

        Try

            Dim strSteuerID = Trim(oData.SteuerID).Replace(" ", "")
            ' Only an 11-digit tax ID counts. For "12345678901" the query stays KiStAm and goes by
            ' tax ID. For an empty or shorter value strSteuerID is cleared and the query becomes
            ' IdNr Or KiStAm, which sends it down the by-person branch below.
            If Not Regex.IsMatch(oData.SteuerID, "^\d{11}$") Then
                mdTracer.TraceWarn($"clKiStAM: lösche SteuerID {strSteuerID} weil sie nicht dem erwarteteten Format entspricht")
                strSteuerID = Nothing
                enAbfrageart = clElmaKiStAM.enAbfrageart.IdNr Or clElmaKiStAM.enAbfrageart.KiStAm
            End If


            ' The Ordnungsbegriff is the spool key, " / ", and the person key, cut to at most 40
            ' characters. For a QuellobjektID of "10_OWN_K123", Substring(3) gives "OWN_K123", the
            ' split after the first "_" gives "K123", and the result is "<key> / K123".
            ' ProcessResponses uses the text before " / " to find the spool entry again, so the
            ' key must fit within the 40 characters.
            Dim strOrdnungsbegriff As String = Left(entry.Identifier.Key & " / " & (entry.QuellobjektID.Substring(3)).Split("_"c, 2)(1), 40)

            If Not oData.GebDatum.HasValue Then
                entry.JobStatus = "300 - Fehler: Geburtsdatum Fehlt"
                finishedCallback(entry, False, entry.JobStatus)
            ElseIf enAbfrageart <> clElmaKiStAM.enAbfrageart.IdNr AndAlso Not String.IsNullOrEmpty(strSteuerID) Then
                oElmaKiStaM.AddKiStAMRequest(enAbfrageart, enGrund, oData.Anlassanfrage, strOrdnungsbegriff, oData.SteuerID, oData.GebDatum.GetValueOrDefault())
                entry.JobStatus = newStatus
                finishedCallback(entry, True, "OK")
            Else
                ' A person request with no tax ID at all also asks for the IdNr. A missing birth
                ' date cannot reach this point, because that case was handled above.
                If String.IsNullOrEmpty(oData.SteuerID) Then
                    enAbfrageart = enAbfrageart Or clElmaKiStAM.enAbfrageart.IdNr
                End If
                oElmaKiStaM.AddKiStAMRequestByPerson(enAbfrageart, enGrund, oData.Anlassanfrage, strOrdnungsbegriff, oData.Titel, oData.Vorname, oData.Nachname,
                                                     oData.Namenszusatz, oData.GebDatum.GetValueOrDefault(Date.MinValue), oData.Strasse, oData.Hausnummer, oData.HausnummerZusatz, oData.Plz, oData.Ort, oData.Land, Nothing)
                entry.JobStatus = newStatus
                finishedCallback(entry, True, "OK")
            End If
        Catch ex As Exception
            entry.JobStatus = "500 - Fehler: " & ex.Message
            finishedCallback(entry, False, entry.JobStatus)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the requesting company for a product. On a cache miss it reads fields 21883 and
    ''' 21884 of the product row as the approval number and the approval name. The private
    ''' AddSingleRequestToQueue overload rejects the result when the number is empty.
    ''' </summary>
    Friend Shared Function GetKiStAMRequestingCompanyForProduct(oDataBlock As clDataBlock, strProduct As String) As clKiStAMRequestingCompany
        Dim oCustomer = gmoProduktKistaAccountCache(strProduct)
        If oCustomer Is Nothing Then
            Dim oProduct = oDataBlock.QueryRow(New clRowIdentifier(strProduct, strProduct, xtbl.PR.Table), False)
            oCustomer = New clKiStAMRequestingCompany()
            oCustomer.KiStAZulassungsnummer = oProduct.FieldData("21883").ValueString
            oCustomer.KiStAZulassungsname = oProduct.FieldData("21884").ValueString
        End If
        Return oCustomer
    End Function

    ''' <summary>
    ''' Resolves an approval number to a company by finding any product whose field 21883 matches
    ''' the number and whose field 21884 is not empty. It throws when no product has a name for the
    ''' number. The result is stored in gmoKistaAccountCache under the number.
    ''' </summary>
    Public Shared Function GetKiStAMRequestingCompanyForKistamID(dataBlock As clDataBlock, strKiStamId As String) As clKiStAMRequestingCompany
        Dim oCompany = gmoKistaAccountCache(strKiStamId)
        If oCompany Is Nothing Then
            Dim sqlQueryForCompanyName = New clSQLQueryNew(enSqlFlags.None)
            sqlQueryForCompanyName.Fields.Add("21884")
            sqlQueryForCompanyName.Where.AddSimplePart("21883", strKiStamId)
            sqlQueryForCompanyName.Where.AddSimplePart("21884", "", mdPublicEnums.enClause_Operator.Clause_NotEqual)
            Dim strCompany As String = dataBlock.DataEngine.GetStrFromQuery(sqlQueryForCompanyName)
            If String.IsNullOrEmpty(strCompany) Then
                Throw New mimevel.common.Exceptions.MimevelException("Es ist bei keinem Produkt ein Zugangsname zur KiStAV-Zugangskennung " & strKiStamId & " hinterlegt.")
            End If
            oCompany = New clKiStAMRequestingCompany() With {.KiStAZulassungsnummer = strKiStamId, .KiStAZulassungsname = strCompany}
            gmoKistaAccountCache.Add(strKiStamId, oCompany)
        End If
        Return oCompany
    End Function

    ''' <summary>
    ''' creates a new clKiStAMRequest and adds it to the spooler
    ''' </summary>
    ''' <param name="strProdukt">Der Produkt, für den die Anfrage vorgenommen wurde</param>
    ''' <param name="oAddress">Die Adresse wenn Sie vom Vertrag aus angeworfen ist. Sie wird hier verwendet um ersetzte Daten zu berücksichtigen</param>
    ''' <param name="strPersonRowID">Die Ursprungsdatensatz-ID der anzufragenden Person</param>
    Private Sub AddSingleRequestToQueue(oDataBlock As clDataBlock, AnfrageArt As clElmaKiStAM.enAbfrageart, bAnlassanfrage As Boolean, strProdukt As String, oAddress As clAddress, strPersonRowID As String,
                                          SteuerID As String, GebDatum As Date?, Titel As String, Namenszusatz As String, Vorname As String, Nachname As String,
                                          Strasse As String, Plz As String, Ort As String, Land As String)

        ' The product decides which requesting company and approval number the request belongs to.
        ' An empty approval number stops the request before anything is stored.
        Dim oAccount = GetKiStAMRequestingCompanyForProduct(DataBlock, strProdukt)
        Dim strZulNr As String = oAccount?.KiStAZulassungsnummer
        If String.IsNullOrEmpty(strZulNr) Then Throw New mimevel.common.Exceptions.MimevelException(" für das Produkt " & strProdukt & " sind keine KiStA-Daten im Produktdatensatz hinterlegt.")

        If Not GebDatum.HasValue Then Throw New mimevel.common.Exceptions.MimevelException("Kein Geburtsdatum vorhanden. Die Anfrage ist nicht möglich")
        ' When SeparateRequestForEachCompany is set, the pending-entry search below is restricted
        ' to this approval number. When it is not set, no approval number is passed, so a pending
        ' entry for the same person under any company can be reused.
        Dim bSeparateRequestForEachCompany As Boolean = clElmaAccountConfiguration.GetConfiguration(Nothing).SeparateRequestForEachCompany

        ''''''''''''''''''''''''''''''''''''''''''
        ' First, we try to get a matching entry
        ' in the spooler that may fit the data
        ' we want to add (if Elma settings have
        ' "separate request for each company" set
        ' to true)
        ''''''''''''''''''''''''''''''''''''''''''

        Dim oSpoolEntry As clKiStAMSpooler.clKiStAMSpoolEntry = clKiStAMSpooler.GetSpoolerEntries(Of clKiStAMSpooler.clKiStAMSpoolEntry)(oDataBlock, {"C5000"},
            If(bSeparateRequestForEachCompany, strZulNr, Nothing), False,
                Sub(qry)
                    ' A pending entry matches by the person's row ID and by status 100. Entries
                    ' already added to an XML document or sent are never merged into.
                    qry.AddSimpleWhereClause("C5805", strPersonRowID)
                    qry.AddSimpleWhereClause("C5804", "100 - Noch nicht übertragen")
                End Sub, False).FirstOrDefault()

        If oSpoolEntry IsNot Nothing Then 'found the appropriate entry
            ' Merging only combines the query types with Or. The address and tax data of the
            ' existing entry are kept as they are.
            oSpoolEntry.RequestDetails.Abfrageart = oSpoolEntry.RequestDetails.Abfrageart Or AnfrageArt
            oSpoolEntry.RequestDetails = oSpoolEntry.RequestDetails 'RequestDetails-SET ist nötig um ins C-Feld Übertragen zu werden!
        Else
            oSpoolEntry = New clKiStAMSpooler.clKiStAMSpoolEntry(DataBlock)
            oSpoolEntry.QuellobjektID = strPersonRowID
            oSpoolEntry.AddressID = oAddress.Identifier.Key
            ' The description joins company, salutation, first and last name, street, postcode and
            ' town with spaces, and appends the requesting company's name in parentheses.
            oSpoolEntry.Personenbezeichnung = String.Join(" ", oAddress.Firma, oAddress.Anrede, oAddress.Vorname, oAddress.Nachname, oAddress.Strasse, oAddress.PLZ, oAddress.Wohnort) & " (" & oAccount.KiStAZulassungsname & ")"
            oSpoolEntry.JobStatus = "100 - Noch nicht übertragen"
            oSpoolEntry.Startdatum = Date.Now
            oSpoolEntry.JobID = Guid.NewGuid.ToString
            oSpoolEntry.BatchID = "Lokale Warteschlange"
            oSpoolEntry.ZusatzID = strZulNr
            ' The constructor of clKiStAMPersonRequest splits the house number off the street and
            ' throws when it finds none. That exception leaves this method before anything is
            ' saved.
            oSpoolEntry.RequestDetails = New clKiStAMPersonRequest(strZulNr, AnfrageArt, bAnlassanfrage, SteuerID, GebDatum, Titel, Namenszusatz, Vorname, Nachname, Strasse, Plz, Ort, Land)
        End If
        ' The dummy document is created for the company of this request's approval number. Once it
        ' holds more than 5000 dry-run requests it is replaced by a new one.
        If moDummyElmaObject Is Nothing OrElse moDummyElmaObject.NumRequests > 5000 Then moDummyElmaObject = CreateElmaKiSTAMObject(clElmaAccountConfiguration.GetConfiguration(Nothing), GetKiStAMRequestingCompanyForKistamID(DataBlock, strZulNr), "DUMMYREQUEST")
        ' Owner and counter key are set before the dry run, which reads entry.Identifier.Key to
        ' build the Ordnungsbegriff.
        oSpoolEntry.Row.Owner = xtbl.SP.Table.DefaultOwner
        oSpoolEntry.Row.SetAutoCounterKey(oSpoolEntry.Table, DataBlock)
        Dim bError As Boolean = False
        ' Passing the entry's current JobStatus as the new status means a successful dry run
        ' leaves the status unchanged. A failed dry run sets status 300 or 500 and flags bError.
        AddSingleSpoolEntryToDocument(moDummyElmaObject, oSpoolEntry, oSpoolEntry.JobStatus, oAccount, Sub(spoolEntry, bOK, strMessage) bError = Not bOK)
        ' The exception text is the failure status set by the dry run, and the entry is not saved.
        If bError Then Throw New mimevel.common.Exceptions.MimevelException(oSpoolEntry.JobStatus)
        oSpoolEntry.Save()
        requests.Add(oSpoolEntry)

    End Sub



    ''' <summary>
    ''' Each call produces a fresh GUID, so no two request IDs repeat.
    ''' </summary>
    Public Overrides Function CreateRequestId() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' The CSV contents come entirely from the ELMA object the entries were already added to.
    ''' </summary>
    Public Function CreateCsvFilesFromSpoolEntries(requests As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), oElmaKiStaM As clElmaKiStAM) As clElmaKiStAM.clContentsWithName()
        Return oElmaKiStaM.CreateKiStamCSVs()
    End Function

    ''' <summary>
    ''' Produces exactly one XML file from the ELMA object, without XSD validation. Its name comes
    ''' from CreateFileName.
    ''' </summary>
    Public Function CreateElma5XMLFilesFromSpoolEntries(requests As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), oElmaKiStaM As clElmaKiStAM) As clElmaKiStAM.clContentsWithName()
        Dim oOutFiles = New List(Of clElmaKiStAM.clContentsWithName)
        Dim output = CType(oElmaKiStaM, clELMA).CreateRequestDocument(False)
        Dim strFile = oElmaKiStaM.CreateFileName()
        oOutFiles.Add(New clElmaKiStAM.clContentsWithName() With {.FileName = strFile, .Contents = output.ToString})
        Return oOutFiles.ToArray
    End Function

    ''' <summary>
    ''' Writes the request into the outbox and then marks the given entries as sent under the ELMA
    ''' object's RequestID. If a file with the generated name already exists, a suffix is appended:
    ''' "-", the "u" sortable timestamp with its colons removed, and ".xml".
    ''' </summary>
    Public Sub SubmitSpoolEntriesElma5(requests As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), oElmaKiStaM As clElmaKiStAM)
        Dim strDir = GetOutboxPath()
        EnsureDirExists(strDir)
        strDir = GetOutboxPath() & oElmaKiStaM.CreateFileName
        If File.Exists(strDir) Then
            strDir = strDir & "-" & Date.Now.ToString("u").Replace(":", "") & ".xml"
        End If
        oElmaKiStaM.SubmitRequest(strDir)
        ' This runs only after SubmitRequest has returned, so an exception during submission
        ' leaves the entries in their previous status.
        CommitBatch(requests, oElmaKiStaM.RequestID)

    End Sub

    ''' <summary>
    ''' Creates a batch record in status 200 with the request ID, then moves every entry in status
    ''' 101 into that batch with status 200 and saves it. The entries are sorted by ZusatzID, which
    ''' holds the approval number, and all entries in one batch must share one approval number. A
    ''' second approval number throws, and entries handled before that point are already saved.
    ''' </summary>
    Public Sub CommitBatch(requests As List(Of clKiStAMSpooler.clKiStAMSpoolEntry), strRequestID As String)

        Dim newBatchEntry = New clKiStAMSpoolerBatchEntry(DataBlock) With {.BatchID = strRequestID, .JobStatus = "200 - Warte auf Antwort"}
        newBatchEntry.Save()

        Dim lastBatchId As String = Nothing
        For Each request In requests.OrderBy(Function(x) x.ZusatzID)
            If request.JobStatus = "101 - Zu Xml hinzugefügt" OrElse request.JobStatus = "Lokale Warteschlange" Then
                request.JobStatus = "200 - Warte auf Antwort"
                If lastBatchId Is Nothing Then lastBatchId = request.ZusatzID
                If lastBatchId <> request.ZusatzID Then Throw New mimevel.common.Exceptions.MimevelException("args")
                request.BatchID = strRequestID
                request.Save(DataBlock)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Parses ELMA-5 response documents with an ELMA object built from the default configuration
    ''' and no requesting company.
    ''' </summary>
    Public Function ProcessElma5Responses(oResponseDocuments As List(Of clElmaKiStAM.clContentsWithName)) As List(Of clKiStAMResponseDocument)
        Dim oElmaKiStaM As clElmaKiStAM = CreateElmaKiSTAMObject(clElmaAccountConfiguration.GetConfiguration(Nothing), Nothing)
        Return oElmaKiStaM.ParseElma5XmlResponseDocuments(oResponseDocuments)
    End Function

    ''' <summary>
    ''' Imports parsed response files, each inside its own log file, using a separate data block. A
    ''' response file is skipped when its log already exists or when a ".SkipMe" file sits next to
    ''' it. Matched spool entries get status 515 for a result error code, 900 for success or 500
    ''' when processing them throws, and each result also writes a KiSt record for the person.
    ''' Afterwards the file is moved to the processed folder, and the batch is closed once no entry
    ''' in the 200–299 range remains.
    ''' </summary>
    Public Sub ProcessResponses(lstResponseFiles As List(Of clKiStAMResponseDocument))


        Try
            Using oResponseDataBlock = clDataEngine.GetNewDataBlock("clKiStAM.ProcessResponses")
                For Each responseFile In lstResponseFiles

                    Dim oBatchKiStAM As clKiStAMSpoolerBatchEntry = Nothing
                    'Log-Datei
                    mdTools.CheckPath(mdGlobals.Settings.DBProps.ExportPath.FixedPathValue & cstrProcessedPath, True)
                    ' The log name is the response file's base name with ".log" in the processed
                    ' folder. Its existence is the marker that the file was already imported.
                    Dim strResponseLogFile As String = mdGlobals.Settings.DBProps.ExportPath.FixedPathValue & cstrProcessedPath & Path.GetFileNameWithoutExtension(responseFile.Dateiname) & ".log"
                    Dim responseCountErrors = 0
                    Dim responseCountWarnings = 0
                    If File.Exists(strResponseLogFile) OrElse File.Exists(responseFile.Dateiname & ".SkipMe") Then
                        mdTracer.TraceInfo("Skipping kistam response import because a log file already exists, so it was probably already processed: " & strResponseLogFile & " or " & responseFile.Dateiname & ".SkipMe")
                        Continue For
                    End If
                    Using log = New StreamWriter(strResponseLogFile, False)

                        'Processing response:
                        'Es gibt eine Sammeldatei mit 1..n Unterdatensätzen, welche anhand des OrdBegriffs von uns zugeordnet werden können.

                        Try

                            'Spooler-Einträge laden
                            ''''''''''''''''''''''''
                            Dim strBatchId = responseFile.Anfragekennzeichen
                            ' The status filter is a string Between of "200 - Warte auf Antwort"
                            ' and "299", so "200 - …" matches while "500 - …", "515 - …" and "900
                            ' - …" sort above "299" and drop out.
                            oBatchKiStAM = clKiStAMSpooler.GetSpoolerEntries(Of clKiStAMSpoolerBatchEntry)(oResponseDataBlock, {"C5000"}, Nothing, True, Sub(oSQl As clSQLQuery)
                                                                                                                                                                oSQl.AddSimpleWhereClause("C5802", strBatchId)
                                                                                                                                                                oSQl.AddSimpleWhereClause("C5804", {"200 - Warte auf Antwort", "299"}, ,
                                                                                                                                                                                          clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Between)
                                                                                                                                                            End Sub).FirstOrDefault()
                            Dim requests = clKiStAMSpooler.GetSpoolerEntries(Of clKiStAMSpooler.clKiStAMSpoolEntry)(oResponseDataBlock, {"C5000"}, Nothing, False, Sub(osql As clSQLQuery)
                                                                                                                                                                         osql.AddSimpleWhereClause("C5802", strBatchId)
                                                                                                                                                                         osql.AddSimpleWhereClause("C5804", {"200 - Warte auf Antwort", "299"}, ,
                                                                                                                                                                                                   clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Between)
                                                                                                                                                                     End Sub)


                            Dim updatedRequests = New List(Of clKiStAMSpooler.clKiStAMSpoolEntry)
                            'fehlermeldungen auf globaler Ebene (einzelne Datei)...

                            If Not String.IsNullOrEmpty(responseFile.Error) OrElse Not String.IsNullOrEmpty(responseFile.ErrorMessage) Then
                                ShowKiStError(_TF("Die Datei {0} enthält einen dateiübergreifenden Fehler und " & vbCrLf &
                                                  "kann deshalb nicht weiter verarbeitet werden: " & vbCrLf &
                                                  "Fehler #{1}:{2}", responseFile.Dateiname, responseFile.Error, responseFile.ErrorMessage), "")
                                MoveProcessedFileAway(responseFile.Dateiname, cstrErrorsPath)
                                Return
                            End If

                            '...und pro adressenzeile im element BeantragteAuskunft
                            For Each entry In responseFile

                                ' A result without an Ordnungsbegriff cannot be mapped to an
                                ' entry, so it is only traced.
                                If entry.OrdBegriff Is Nothing Then
                                    mdTracer.TraceWarn("entry.OrdBegriff = Nothing. GrundFuerFehlendenSteuersatz=" & entry.GrundFuerFehlendenSteuersatz)
                                    Continue For
                                End If
                                ' The spool ID is the text before the first " / ", which reverses
                                ' how AddSingleSpoolEntryToDocument built the Ordnungsbegriff.
                                ' Only entries of this batch still in the 200–299 range can match.
                                Dim strSpoolEntryID As String = entry.OrdBegriff.Split(New String() {" / "}, 2, StringSplitOptions.None)(0)
                                Dim spoolEntry = requests.Where(Function(x) x.ID = strSpoolEntryID).FirstOrDefault
                                If spoolEntry IsNot Nothing Then
                                    Try
                                        If entry.ErrorCode <> 0 Then
                                            ' The error code is shown by the description of its
                                            ' enKiStAMReturnCode value, followed by the number and
                                            ' the reason the response gives for the missing rate.
                                            Dim kiStError = CType(entry.ErrorCode, clElmaKiStAM.enKiStAMReturnCode)
                                            '1-Zeilen-Warnung:
                                            spoolEntry.JobStatus = $"515 - Fehler im Merkmal: {mdTools.GetDescription(kiStError)}(#{entry.ErrorCode}) - {entry.GrundFuerFehlendenSteuersatz}"
                                            log.WriteLine($"Warnung bei Kunde/Adresse {spoolEntry.QuellobjektID}   : {spoolEntry.JobStatus}")
                                            updatedRequests.Add(spoolEntry)
                                            responseCountWarnings += 1
                                        Else
                                            'JOB SUCCEEDED
                                            Dim oReq = spoolEntry.RequestDetails
                                            ' An entry that asked for the IdNr stores the returned
                                            ' tax ID. Only an entry without the IdNr bit stores
                                            ' the tax-collecting organisation, so a combined IdNr
                                            ' Or KiStAm query keeps only the tax ID here.
                                            If (oReq.Abfrageart And clElmaKiStAM.enAbfrageart.IdNr) <> 0 Then
                                                oReq.SteuerID = entry.IdNr
                                            ElseIf (oReq.Abfrageart And clElmaKiStAM.enAbfrageart.KiStAm) <> 0 Then
                                                oReq.SteuerOrgaId = entry.IdDerSteuererhebendenOrganisation
                                            End If
                                            spoolEntry.JobStatus = "900 - Abgeschlossen"
                                            updatedRequests.Add(spoolEntry)
                                        End If
                                    Catch ex As Exception
                                        spoolEntry.JobStatus = "500 - Fehler:  beim Verarbeiten der Datei " & responseFile.Dateiname & ": " & ex.ToString()
                                        updatedRequests.Add(spoolEntry)
                                        responseCountErrors += 1
                                        log.WriteLine($"Fehler beim verarbeiten der Datei {responseFile.Anfragekennzeichen}: {ex.Message}")
                                    End Try
                                    ' This runs for warnings as well as successes.
                                    ' CreateKiStRecordForPerson writes the error text in the
                                    ' warning case, and any exception it throws is handled by the
                                    ' file-level Catch below.
                                    If Not String.IsNullOrEmpty(spoolEntry.QuellobjektID) Then
                                        CreateKiStRecordForPerson(spoolEntry.QuellobjektID, entry, spoolEntry.RequestDetails.Anlassanfrage)
                                    End If

                                Else
                                    log.WriteLine($"Fehler beim verarbeiten der Datei {responseFile.Anfragekennzeichen}: Eintrag {entry.OrdBegriff} nicht gefunden. Ergebnis kann nicht zugeordnet werden")
                                End If
                            Next

                            ' The log is flushed before the saves so that it survives a failure
                            ' during saving.
                            log.Flush()
                            For Each updatedRequest In updatedRequests
                                updatedRequest.Save()
                            Next

                            'BATCH aktualisieren bei bedarf
                            '###############################
                            If oBatchKiStAM IsNot Nothing Then
                                ' The re-query runs after the saves, so entries just set to 515,
                                ' 900 or 500 fall outside the 200–299 range. The batch is closed
                                ' only when none remain.
                                requests = clKiStAMSpooler.GetSpoolerEntries(Of clKiStAMSpooler.clKiStAMSpoolEntry)(oResponseDataBlock, {"C5000"}, Nothing, False, Sub(osql As clSQLQuery)
                                                                                                                                                                          osql.AddSimpleWhereClause("C5802", strBatchId)
                                                                                                                                                                          osql.AddSimpleWhereClause("C5804", {"200 - Warte auf Antwort", "299"}, , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Between)
                                                                                                                                                                      End Sub)
                                If requests.Count = 0 Then
                                    oBatchKiStAM.JobStatus = "900 - Abgeschlossen"
                                    oBatchKiStAM.Save()
                                End If
                            End If

                            ' Moving the file only after successful processing means a failed file
                            ' stays in place. Its log file still exists, though, so the next run
                            ' skips it.
                            MoveProcessedFileAway(responseFile.Dateiname, cstrProcessedPath)


                        Catch ex As Exception
                            ' Without a batch record the exception is not recorded on a batch, not
                            ' shown and not logged.
                            If oBatchKiStAM IsNot Nothing Then
                                oBatchKiStAM.JobStatus = "500 - Fehler:  beim verabeiten der Datei " & responseFile.Dateiname & ": " & ex.ToString()
                                oBatchKiStAM.Save()
                                mdTools.ShowError(ex, _TF("Fehler beim verarbeiten der Datei {0}", responseFile.Anfragekennzeichen), True)
                                log.WriteLine($"Fehler beim verarbeiten der Datei {responseFile.Anfragekennzeichen}: {ex.ToString()}")
                                responseCountErrors += 1
                            End If
                        End Try


                    End Using
                    ' The log is read back only after the Using block has closed the writer, so
                    ' all of its lines are included.
                    Dim strLogContents As String
                    If File.Exists(strResponseLogFile) Then
                        strLogContents = File.ReadAllText(strResponseLogFile)
                    Else
                        strLogContents = ""
                    End If
                    ' The log is shown only when the file had warnings or errors and the log is
                    ' not empty.
                    If responseCountErrors > 0 OrElse responseCountWarnings > 0 Then
                        If Not String.IsNullOrEmpty(strLogContents) Then
                            ShowKiStError(_TF("Fehler beim verarbeiten der Datei mit der ID {0}", responseFile.Anfragekennzeichen), vbCrLf & strLogContents)
                        End If
                    End If
                Next

            End Using
        Catch ex As Exception
            mdTools.ShowError(ex, _T("Die Daten konnten nicht abgeholt werden"), True)
        End Try
    End Sub

    Public Overrides Property Verfahren As String = "KISTA"

    ''' <summary>
    ''' Writes a "KiSt" tax-attribute record for the person behind a spool entry. It parses the
    ''' table ID from before the first "_" and the key from after "&lt;owner&gt;_", starting at
    ''' position 3. For "10_OWN_K123" with owner "OWN", the table is "10" and the key is
    ''' Substring(7), "K123". Table "10" goes to MgNr and any other table to AddressID. On success
    ''' the returned IdNr is written back to the person row when it differs, and the rate and
    ''' organisation are stored.
    ''' </summary>
    Private Sub CreateKiStRecordForPerson(strPersonIdentifier As String, entry As clElmaKiStAM.clKiStAMResult, bAnlassanfrage As Boolean)
        Dim strDbOwner = mdGlobals.Settings.DBProps.UID.StringValue
        ' The person ID must belong to this database's owner; otherwise the response is rejected
        ' with an exception.
        If Not strPersonIdentifier.Substring(3).StartsWith(strDbOwner & "_") Then
            Throw New mimevel.common.Exceptions.MimevelException("Der Besitzer des Antwort-Datensatzes " & strPersonIdentifier & " passt nicht zum Datenbank-Owner " & strDbOwner)
        End If
        Dim strPersonKey = strPersonIdentifier.Substring(3 + strDbOwner.Length + 1)
        Dim strTableId = strPersonIdentifier.Split({"_"c}, 2)(0)
        Dim personId = New clRowIdentifier(strPersonKey, strDbOwner, strTableId)

        Dim oSteuerMerkmale = New clSteuermerkmale(DataBlock)
        Dim strUser As String = mdGlobals.User.UserID & ";KiSt-Response-Import"
        ' Default validity for a regular, non-triggered query: January 1 of the following year.
        Dim dtFromDate = New Date(Date.Now.Year + 1, 1, 1)

        oSteuerMerkmale.Typ = cstrKiStTyp

        If personId.TableID = "10" Then oSteuerMerkmale.MgNr = personId.Key Else oSteuerMerkmale.AddressID = personId.Key
        If bAnlassanfrage Then
            'da wir Anlassanfrage mit error="4" oder "5" oder "7" bekommen können muss in das C-Feld bei einer Anlassanfrage das Datum unmittelbar angegeben werden.
            oSteuerMerkmale.ValidFrom = Date.Now()
        Else
            'da die jährliche "neu" Anfrage erst ab Jänner gilt, wird das Datum auf den Jahresbeginn gesetzt
            oSteuerMerkmale.ValidFrom = dtFromDate
        End If
        ' Any positive error code makes the record valid from now and keeps rate and organisation
        ' unset, whatever the query type.
        If entry.ErrorCode > 0 Then
            oSteuerMerkmale.KiStFehler = mdTools.GetDescription(CType(entry.ErrorCode, clElmaKiStAM.enKiStAMReturnCode)) & " - " & entry.GrundFuerFehlendenSteuersatz
            'da wir Anlassanfrage mit error="4" oder "5" oder "7" bekommen können muss in das C-Feld bei einer Anlassanfrage das Datum unmittelbar angegeben werden.
            oSteuerMerkmale.ValidFrom = Date.Now()
        Else
            If personId.TableID = "10" Then
                'wir case-sensitive checken
                If Not String.IsNullOrEmpty(entry.IdNr) Then
                    Dim oCustomer = New clCustomer(DataBlock, personId)
                    ' The string comparison here is ordinal, so a tax ID that differs only in
                    ' letter case is still written back.
                    If oCustomer.GetFieldData(KU_SteuerID).ValueString <> entry.IdNr Then 'I have to beat CS-Collation of SQL-server
                        oCustomer.SetField(KU_SteuerID, entry.IdNr)
                        clDataEngine.UpdateData(DataBlock, oCustomer.Row, strUser)
                    End If
                End If
            Else
                If Not String.IsNullOrEmpty(entry.IdNr) Then
                    Dim oRow = DataBlock.QueryRow(personId)
                    ' Field B0832 holds the address tax ID, the same field that the queue step
                    ' reads as SteuerID.
                    If oRow.FieldData("B0832").ValueStringNullable <> entry.IdNr Then 'I have to beat CS-Collation of SQL-server
                        oRow.SetFieldData("B0832", entry.IdNr)
                        clDataEngine.UpdateData(DataBlock, oRow, strUser)
                    End If
                End If
            End If

            oSteuerMerkmale.KiStSatz = entry.Kirchensteuersatz
            oSteuerMerkmale.KiStOrg = entry.IdDerSteuererhebendenOrganisation
            oSteuerMerkmale.KiStFehler = ""
        End If
        ' The record is saved under the current user ID with ";KiSt-Response-Import" appended.
        oSteuerMerkmale.Save(strUser)
    End Sub

#Region "  KiStAM  "


    ''' <summary>
    ''' Type value of the tax-attribute records written by CreateKiStRecordForPerson.
    ''' </summary>
    Public Const cstrKiStTyp As String = "KiSt"
    ''' <summary>
    ''' Customer field that holds the tax ID, updated from responses for rows in table "10".
    ''' </summary>
    Public Const KU_SteuerID As String = "10805"

#Region "clKiStAMSpoolerBatchEntry"
    ''' <summary>
    ''' Spool record for one submitted batch, identified by its BatchID. CommitBatch creates it in
    ''' status 200, and ProcessResponses sets it to 900 or 500.
    ''' </summary>
    Public Class clKiStAMSpoolerBatchEntry
        Inherits clSpool
        Public Const c_strSpoolEntryKiStAM_Batch As String = "ELMA_KiStAM_Batch"

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
            Init()
        End Sub

        Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier)
            MyBase.New(oDataBlock, oID)
            Init()
        End Sub

        Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(oDataBlock, oRow)
            Init()
        End Sub

        ''' <summary>
        ''' Defaults are applied only to rows that did not load as ready, so a loaded batch keeps
        ''' its stored provider type, start date and status.
        ''' </summary>
        Private Sub Init()
            If Row.Status <> clRowData.enRowStatus.enReady Then
                Providertyp = c_strSpoolEntryKiStAM_Batch

                Startdatum = Date.Now
                JobStatus = "100 - Noch nicht übertragen"
            End If
        End Sub
        ''' <summary>
        ''' The getter parses AdditionalInfos on every call, so changes to the returned object
        ''' persist only when it is assigned back through the setter.
        ''' </summary>
        Public Property KiStAMBatchInfo As KiStamBatchInfo
            Get
                Return New KiStamBatchInfo(Me.AdditionalInfos)
            End Get
            Set(value As KiStamBatchInfo)
                Me.AdditionalInfos = value.ToXml
            End Set
        End Property
    End Class


    ''' <summary>
    ''' XML-serialised extra data of a batch, stored in the batch entry's AdditionalInfos.
    ''' </summary>
    Public Class KiStamBatchInfo
        Inherits XmlSerializableObject

        Public Sub New()
        End Sub

        Public Sub New(xml As String)
            MyBase.New(xml)
        End Sub


        Public InputFilename As String

    End Class
    ''' <summary>
    ''' The serialised request data of a spool entry. Its public fields are what reaches XML, and
    ''' Version records the layout.
    ''' </summary>
    Public Class clKiStAMPersonRequest
        Inherits XmlSerializableObject
        Private Const cnVersion = 1
        Public Version As Integer
        Public AnfragendeGesellschaftKiStaAccountID As String
        Public Abfrageart As clElmaKiStAM.enAbfrageart
        Public SteuerID As String
        Public SteuerOrgaId As String
        Public GebDatum As Date?
        Public Titel As String
        Public Namenszusatz As String
        Public Vorname As String
        Public Nachname As String
        Public Strasse As String
        Public Hausnummer As String
        Public HausnummerZusatz As String
        Public Plz As String
        Public Ort As String
        Public Land As String
        Public Anlassanfrage As Boolean = True

        Public Sub New(xml As String)
            Me.LoadXml(xml)
            ' XML written without a Version loads as 0 and is treated as the current version 1.
            If Version = 0 Then Version = cnVersion
        End Sub

        Public Sub New(strRequestingCompanyKiStaAccountID As String, eAbfrageart As clElmaKiStAM.enAbfrageart, bAnlassanfrage As Boolean,
                       strSteuerID As String, dGebDatum As Date?, strTitel As String, strNamenszusatz As String, strVorname As String,
                       strNachname As String, strStrasse As String, strPlz As String, strOrt As String, strLandISOCode As String)

            Me.Version = cnVersion
            Me.Abfrageart = eAbfrageart
            Me.SteuerID = strSteuerID
            Me.GebDatum = dGebDatum
            Me.Titel = strTitel
            Me.Namenszusatz = strNamenszusatz
            Me.Vorname = strVorname
            Me.Nachname = strNachname
            ' Hausnummer auseinanderfriemeln.
            Dim groups = New Regex("(.*)[ \.]([0-9]+)(?:/[0-9])? *([a-z])*").Match(MakeText(strStrasse)).Groups
            ' A street without a number that follows a space or dot produces no match. The request
            ' then cannot be built.
            If Not groups(0).Success Then Throw New ELMAException("Die Hausnummer konnte nicht aus der Straßenangabe ermittelt werden")
            Me.Strasse = groups(1).Value
            Me.Hausnummer = groups(2).Value
            Me.HausnummerZusatz = groups(3).Value

            Me.Plz = strPlz
            Me.Ort = strOrt
            Me.Land = strLandISOCode
            Me.Anlassanfrage = bAnlassanfrage
            Me.AnfragendeGesellschaftKiStaAccountID = strRequestingCompanyKiStaAccountID
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' One person to query for a customer. IsMainKiStAV marks the first entry in
    ''' GetKiStAVsFromCustomer's list.
    ''' </summary>
    Friend Class clKiStAVPersonInfo
        Public IsMainKiStAV As Boolean
        Public PersonRowIdentifier As clRowIdentifier
        Public Address As clAddress
        Public SharesPercentage As Decimal?
    End Class

    ''' <summary>
    ''' Approval number and approval name of the company making the request. The number is stored in
    ''' each spool entry's ZusatzID.
    ''' </summary>
    Public Class clKiStAMRequestingCompany
        Public KiStAZulassungsnummer As String
        Public KiStAZulassungsname As String
    End Class

    ''' <summary>
    ''' Account settings serialised to XML under the root "config" and stored in the
    ''' KiStAMAccountConfiguration database property.
    ''' </summary>
    <Serializable>
    <XmlType(TypeName:="ElmaAccountConfiguration")>
    Public Class clElmaAccountConfiguration
        Private marrCertPemFile As Byte()
        Public Property KiStAvDL_AccountID As String
        Public Property KiStAvDL_BZStNr As String
        Public Property KiStAvDL_Zulassungsnummer As String
        Public Property KiStAvDL_Zulassungsname As String

        ''' <summary>
        ''' The certificate bytes are exposed to XML as a hex string. Empty or missing bytes give
        ''' Nothing.
        ''' </summary>
        Public Property KiStAvDL_CertPemFile As String
            Get
                If marrCertPemFile Is Nothing OrElse marrCertPemFile.Length = 0 Then
                    Return Nothing
                Else
                    Return clKiStATools.ByteToHex(marrCertPemFile)
                End If
            End Get
            Set(value As String)
                marrCertPemFile = clKiStATools.HexToByteArray(value)
            End Set
        End Property
        ''' <summary>
        ''' Byte access to the same certificate field. It is excluded from XML because the hex
        ''' property above already carries the data.
        ''' </summary>
        <XmlIgnore> Public Property KiStAvDL_CertPemFileBytes As Byte()
            Get
                Return marrCertPemFile
            End Get
            Set(value As Byte())
                marrCertPemFile = value
            End Set
        End Property
        Public Property KiStAvDL_PemFilePassword As String
        Public Property KiStAvDL_UseTestSystem As Boolean = False
        Public Property KiStAvDL_Elma5UseElsterLogin As Boolean = False
        Public Property Zugangsart As clKiStAMManager.enSubmitType
        Public Property SeparateRequestForEachCompany As Boolean = True
        ''' <summary>
        ''' Die Konfiguration von OwnCompanies für die Issuer bzw. DatenlieferantenIDs, die eine Konfiguration als KiStAV brauchen (neben der Meldeberechtigung), die von ELMA-5 verlangt wird
        ''' </summary>
        Public Property IssuerAccounts As clElmaIssuerAccountConfiguration()

        ''' <summary>
        ''' return either the default or the issuer-specific configuration to be used if an issuer is passed.
        ''' </summary>
        Public Shared Function GetConfiguration(riIssuer As clRowIdentifier) As clElmaAccountConfiguration
            ' The database property is parsed fresh on every call. An issuer whose key matches an
            ' entry in IssuerAccounts gets that entry's own account settings; every other issuer,
            ' and a call with Nothing, gets the top-level settings.
            Dim configuration As clKiStAMManager.clElmaAccountConfiguration = FromXML(mdGlobals.Settings.DBProps.KiStAMAccountConfiguration.StringValue)
            If riIssuer Is Nothing Then Return configuration
            If configuration.IssuerAccounts IsNot Nothing Then
                For Each issuerAccountConfiguration In configuration.IssuerAccounts
                    If issuerAccountConfiguration.IssuerId.Equals(riIssuer.Key) Then
                        Return issuerAccountConfiguration.Account
                    End If
                Next
            End If
            Return configuration
        End Function

        ''' <summary>
        ''' Needs an account ID and a BZSt number. For ELMA5_SFTP with a certificate present, an
        ''' empty certificate string or a missing PEM password makes the settings invalid.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                If String.IsNullOrEmpty(Me.KiStAvDL_AccountID) OrElse String.IsNullOrEmpty(Me.KiStAvDL_BZStNr) Then
                    Return False
                End If
                If Me.Zugangsart = enSubmitType.ELMA5_SFTP AndAlso Me.KiStAvDL_CertPemFile IsNot Nothing Then
                    If Me.KiStAvDL_CertPemFile.Length = 0 OrElse String.IsNullOrEmpty(Me.KiStAvDL_PemFilePassword) Then
                        Return False
                    End If
                End If
                Return True
            End Get
        End Property
        Public Property DIPCertificate As String
        ''' <summary>
        ''' Stores the certificate encrypted with mdCrypto.EncryptSymmetricAes under the license
        ''' system token. An empty input keeps the previous value.
        ''' </summary>
        Friend Sub SetDIPCertificate(strCertificate As String)
            If mdTools.IsNotEmpty(strCertificate) Then
                Me.DIPCertificate = mimevel.common.mdCrypto.EncryptSymmetricAes(strCertificate, mdLicense.GetLicSystemToken())
            End If
        End Sub
        ''' <summary>
        ''' Reverses SetDIPCertificate with the same license token. It returns Nothing when nothing
        ''' is stored.
        ''' </summary>
        Friend Function GetDIPCertificate() As String
            If mdTools.IsEmpty(Me.DIPCertificate) Then Return Nothing
            Return mimevel.common.mdCrypto.DecryptSymmetricAes(Me.DIPCertificate, mdLicense.GetLicSystemToken())
        End Function

        Public Property DIPKeyPair As String
        ''' <summary>
        ''' Same scheme as SetDIPCertificate: encrypted under the license system token, and an empty
        ''' input leaves the stored value unchanged.
        ''' </summary>
        Friend Sub SetDIPKeyPair(strKey As String)
            If mdTools.IsNotEmpty(strKey) Then
                Me.DIPKeyPair = mimevel.common.mdCrypto.EncryptSymmetricAes(strKey, mdLicense.GetLicSystemToken)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when no key pair is stored; otherwise decrypts with the license system
        ''' token.
        ''' </summary>
        Public Function GetDIPKeyPair() As String
            If mdTools.IsEmpty(Me.DIPKeyPair) Then Return Nothing
            Return mimevel.common.mdCrypto.DecryptSymmetricAes(Me.DIPKeyPair, mdLicense.GetLicSystemToken())
        End Function

        Public Property DIPID As String

        Private Shared marker As String = "~1X53"
        Private Shared k() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}

        ''' <summary>
        ''' Each character code is XORed with the table entry at index (3 + position) mod the table
        ''' length and then decreased by 1. The bytes are stored as hex behind the marker prefix,
        ''' which GetDecryptedPemFilePassword checks for.
        ''' </summary>
        Public Sub SetPemFilePassword(value As String)
            Dim a(value.Length - 1) As Byte
            For i = 0 To value.Length - 1
                Dim b As Byte = Asc(value(i))
                'Simple enough bit manipulation to perform some scrambling
                Dim d As Integer = 3 + i
                b = CByte(b Xor k((d) Mod k.Length))
                b -= 1
                a(i) = b
            Next
            KiStAvDL_PemFilePassword = marker & clKiStATools.ByteToHex(a)
        End Sub

        ''' <summary>
        ''' A stored value without the marker is returned unchanged, and a value that is only the
        ''' marker gives "". Otherwise each byte after the marker is increased by 1 and XORed with
        ''' the same table index sequence starting at 3, which reverses SetPemFilePassword.
        ''' </summary>
        Public Function GetDecryptedPemFilePassword() As String
            If Not Trim(KiStAvDL_PemFilePassword).StartsWith(marker) Then
                Return KiStAvDL_PemFilePassword
            ElseIf Trim(KiStAvDL_PemFilePassword).Equals(marker) Then
                Return ""
            End If

            Dim sb = New StringBuilder
            Dim j = 3
            For Each b As Byte In clKiStATools.HexToMemoryStream(KiStAvDL_PemFilePassword.Substring(5)).ToArray()
                b += 1
                b = CByte(b Xor k((j) Mod k.Length))
                sb.Append(Chr(b))
                j += 1
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' die Konfiguration für die OwnCompany-Nummern (bzw. Datensammlergruppen), deren Agentur noch keine Registrierung als KiStAV hat, um deren Anfrage absenden zu können
        ''' </summary>
        Public Class clElmaIssuerAccountConfiguration
            Public Property IssuerId As String

            <XmlIgnore> Public Property IssuerName As String

            Public Property Account As New clKiStAMManager.clElmaAccountConfiguration
        End Class

        Public Function ToXML() As String
            Return clElmaAccountConfiguration.ToXML(Me)
        End Function

        ''' <summary>
        ''' Serialises with Windows-1252 encoding, indentation, no XML declaration and empty
        ''' namespaces, then decodes the bytes with the same encoding to return the string.
        ''' </summary>
        Public Shared Function ToXML(oConfig As clElmaAccountConfiguration) As String
            Dim foreingEncoding = Encoding.GetEncoding(1252)
            Dim oSettings = New XmlWriterSettings() With {
                .Encoding = foreingEncoding,
                .OmitXmlDeclaration = True,
                .Indent = True
            }
            Using oMemStream = New MemoryStream()
                Using oXmlWriter = XmlWriter.Create(oMemStream, oSettings)
                    Dim nameSpaces As New XmlSerializerNamespaces
                    nameSpaces.Add("", "") 'keine namespaces
                    GetSerializer().Serialize(oXmlWriter, oConfig, nameSpaces)
                    Return foreingEncoding.GetString(oMemStream.ToArray())
                End Using
            End Using

        End Function


        ''' <summary>
        ''' Liest XML ein und gibt das Objekt zurück
        ''' </summary>
        Public Shared Function FromXML(strXML As String) As clKiStAMManager.clElmaAccountConfiguration
            Dim serializer = GetSerializer()
            Dim ret As clKiStAMManager.clElmaAccountConfiguration
            Try
                If mdTools.IsEmpty(mdTypes.MakeText(strXML).Trim()) Then Return New clElmaAccountConfiguration()
                ret = CType(serializer.Deserialize(New clXmlStringReader(strXML.Trim().Replace(">True<", ">true<").Replace(">False<", ">false<"))), clElmaAccountConfiguration)
            Catch ex As InvalidOperationException
                'we should ensure it is initialized correctly otherwise using it would result in NullReferenceException in many places:
                mdLogger.LogException("Set Elamconfiguration", ex)
                ret = New clElmaAccountConfiguration
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' The cached serializer knows the issuer-account nested type and the "config" root, both
        ''' of which FromXML and ToXML depend on.
        ''' </summary>
        Private Shared Function GetSerializer() As XmlSerializer
            Return GetCachedXmlSerializer(GetType(clKiStAMManager.clElmaAccountConfiguration), Nothing,
                                                         {GetType(clElmaAccountConfiguration.clElmaIssuerAccountConfiguration)}, New XmlRootAttribute("config"), Nothing, Nothing)
        End Function

    End Class

    ''' <summary>
    ''' Submission methods stored in Zugangsart. Only ELMA5_SFTP has an additional check here, in
    ''' IsValid.
    ''' </summary>
    Public Enum enSubmitType
        Browser_KiStAM_Formular_CSV_Import
        ELMA5_Browser_CSV
        ELMA5_Browser_XML
        ELMA5_SFTP
        DIP
    End Enum

    ''' <summary>
    ''' Requesting companies per product, read by GetKiStAMRequestingCompanyForProduct. The cache is
    ''' created with a three-minute TimeSpan.
    ''' </summary>
    Private Shared gmoProduktKistaAccountCache As clObjectCache(Of clKiStAMManager.clKiStAMRequestingCompany) = New clObjectCache(Of clKiStAMManager.clKiStAMRequestingCompany)(New TimeSpan(0, 3, 0))
    ''' <summary>
    ''' Requesting companies per approval number. GetKiStAMRequestingCompanyForKistamID fills it
    ''' after a successful lookup.
    ''' </summary>
    Private Shared gmoKistaAccountCache As clObjectCache(Of clKiStAMManager.clKiStAMRequestingCompany) = New clObjectCache(Of clKiStAMManager.clKiStAMRequestingCompany)(New TimeSpan(0, 3, 0))

#End Region



End Class
