' Handles transfers of contracts from source contracts to target contracts. It validates transfer
' types, looks up transfer rules, queries existing transfers, and writes new share-transaction
' rows. Rule lookups are cached in the data engine cache under keys built from owner, transfer
' type and a second key. Amounts and share numbers are split across several calls through shared
' dictionaries keyed by string or row identifier: the first call for an ID seeds the remainder,
' and later calls hand out what is left. InitCache replaces those dictionaries with empty ones
' before a new run. GetSaldoRV and GetSaldoRVPart call each other to follow chains of earlier
' transfers when weighting balances.
Imports ICSharpCode.SharpZipLib
Imports mimevel.SerializerJson
Imports mimevel.common.Exceptions

Imports eAgentur.EVVA
Imports eAgentur.UPColl

''' <summary>
''' Repräsentiert einen Umschreibungsvorgang für einen Vertrag (RN &lt;- RV)
''' </summary>
Partial Public Class clUebertragung : Inherits clRowObjectsBase

   ''' <summary>
   ''' Sucht eine Umschreibungsart
   ''' </summary>
   Public Shared Function CheckTransferType(oDataBlock As clDataBlock, strTransferType As String, nCategory As enTransferCategory, nTransferPayType As enTransferPayType, nAcquisitionType As enAcquisitionType) As clTransferType
      ' The transfer type row is always read under the UA table's default owner, not under the
      ' caller's owner.
      Dim oTT As New clTransferType(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strTransferType, xtbl.UA.Table.DefaultOwner, "6U"), False))
      ' A category mismatch shows an error and returns Nothing, so every caller has to check for
      ' Nothing before using the result.
      If oTT.Category <> nCategory Then
         ShowError(Nothing, _TF("Die Übertragungsart '{0}' ({1}) kann nicht für eine Umschreibung des Typs '{2}' verwendet werden.", strTransferType, oTT.Description, GetDescription(nCategory)),
                              _TF("Der Verwendungszweck der Übertragungsart '{0}' ist '{1}'", strTransferType, GetDescription(oTT.Category)),
                              _TF("Inkompatible Übertragungsart {0}", strTransferType), Nothing)
         Return Nothing
      End If
      ' Acquisition type and pay type are not taken from the stored row; they are set from the
      ' caller's arguments on the returned object only.
      oTT.AcquisitionType = nAcquisitionType
      oTT.TransferPayType = nTransferPayType
      Return oTT
   End Function

   ''' <summary>
   ''' Prüft, ob ein Vertrag bereits umgeschrieben wurde
   ''' </summary>
   Public Shared Function CheckContractIsAlreadyTransfered(oDataData As clDataBlock, riContract As clRowIdentifier) As Boolean
      ' Counts UT rows matching the contract's owner (6T999) and key (6T620), with an extra
      ' condition on 6T804.
      Dim oSQL As New clSQLQueryNew(xtbl.UT.Table)
      oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6T000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
      oSQL.Where.AddSimplePart("6T999", riContract.Owner)
      oSQL.Where.AddSimplePart("6T620", riContract.Key)
      oSQL.Where.AddSimplePart("6T804")
      ' Any count above zero counts as already transferred; zero or no match returns False.
      Return oDataData.GetDataEngine.GetIntFromQuery(oSQL) > 0
   End Function


   ''' <summary>
   ''' Erzeugt eine Umschreibung einer Anteilstransaktion
   ''' </summary>
   Friend Shared Function CreateTransferShareTransaction(oDataBlock As clDataBlock, oShareTransaction As clShareTransaction, nValue As Decimal, nShare As Decimal, oUT As clUebertragung, oRule As clFondsTransactionRule, Optional oTargetContract As clContract = Nothing) As IEnumerable(Of clRowData)

      ' Holds the rows returned by the bulk save at the end; it stays empty when the non-bookout
      ' branch has no target contract.
      Dim arrRows As New List(Of clRowData)
      Dim oBulk As New clRowObjectsBulk

      ' In the bookout case no new row is written: the source share transaction is only ended one
      ' day before the contract handover date and queued in the bulk.
      If oRule.BookOut Then
         ' Abweichende Übertragungslogik für Bookout
         oShareTransaction.ValidUntil = mdDate.ShiftDate(oUT.VertragsUebergang, -1)
         oShareTransaction.SaveBulk(oBulk)
         ' oRNAt Nothing belassen
      Else

         ' Without a target contract the method returns the empty list and leaves the source share
         ' transaction unchanged.
         If oTargetContract Is Nothing Then
            ' Damit wir das Nothing-Problem nicht weiterziehen:
            Return arrRows
         End If

         ' Im Gegensatz zu anderen Umschreibungen werden Anteilstransaktionen NICHT gestückelt
         ' hinzugefügt. Sie müssen also
         ' Neben der Verrechungsart auch die Eintragsart berücksichtigen!
         ' D.H. wir schreiben immer EINE RN-AT pro AT raus.

         ' Für die spätere Ausgangsoption müssen wir pro AT hier die Info zwischenspeichern:
         If Not soTransferedShareTransactions.ContainsKey(oShareTransaction.Identifier) Then
            ' Seeds an empty list per source share transaction; the share number loop further down
            ' reads earlier end numbers from this list.
            soTransferedShareTransactions.Add(oShareTransaction.Identifier, New List(Of clRowData))
         End If

         ' The new row starts as a copy of the source row under the next AB counter value, so
         ' every field not overwritten below keeps the source's value.
         Dim oNewShareRow As clRowData = oShareTransaction.Row.CloneForAddNew(xtbl.AB.Table.GetCounterValue(oDataBlock))
         oNewShareRow.SetFieldData("8A619")
         oNewShareRow.SetFieldData("8A660")
         oNewShareRow.SetFieldData("8A6B2") ' Das Betragsbereinigungsflag, klar :-) 
         oNewShareRow.SetFieldData("8A800", oUT.TransferDate.Value)
         oNewShareRow.SetFieldData("8A68A", oShareTransaction.Key) ' ACHTUNG: das hier MUSS die Anteilstransaktion (AB) sein - NICHT die KundenTransaction (die gibts hier sowieso nicht...)
         oNewShareRow.SetFieldData("8A807", oUT.VertragsUebergang) ' ACHTUNG!! Das ist nicht, was man glaubt, daß es sein könnte ;-) 
         ' Target contract key and customer number move the copied row onto the target contract.
         oNewShareRow.SetFieldData("8A620", oTargetContract.Key)
         oNewShareRow.SetFieldData("8A680", oTargetContract.KundenNr)
         oNewShareRow.SetFieldData("8A66A", oUT.Transaction)
         oNewShareRow.SetFieldData("8A802", nValue)
         ' Transfer type and transfer key link the new row back to this transfer.
         oNewShareRow.SetFieldData("8A66U", oUT.Typ) ' Die Umschreibeart selbst
         oNewShareRow.SetFieldData("8A804", oUT.Key)     ' Die Key der UT
         oNewShareRow.SetFieldData("8A811", Nothing)

         ' Only a rule with a booking text replaces the text copied from the source row.
         If IsNotEmpty(oRule.TransactionText) Then
            ' Den Buchungstext nehmen, sofern definiert
            oNewShareRow.SetFieldData("8A801", oRule.TransactionText)
         End If

         ' Die neue Anteilsnummer muss im Anteilsraum liegen, es holen wir uns also die gesamte Bandbreite, die bei diesem Anteil liegt...
         If oShareTransaction.NrFrom.HasValue AndAlso oShareTransaction.NrUntil.HasValue Then
            ' The number range is inclusive: NrFrom 101 and NrUntil 200 give 100 shares.
            Dim nAnzahlAnteile = oShareTransaction.NrUntil.Value - oShareTransaction.NrFrom.Value + 1
            ' The "_Range" key keeps a remainder per source transaction in the integer cache. With
            ' 100 shares and a quote of 0.3, the first call yields 30 and leaves 70; a call with
            ' share 0 would take all 70.
            Dim nShareRest = GetShareOfShareTransactionInteger(oShareTransaction.Identifier.SerializeWithUnderscores() & "_Range", nAnzahlAnteile, oUT.Quote.Value)
            Dim nNewShareStart As Integer = oShareTransaction.NrFrom.Value
            Dim nNewShareEnd As Integer = oShareTransaction.NrUntil.Value

            ' Wurden bereits Anteilstransaktionen für diesen Anteil umgeschrieben, müssen diese Anteilsnummern bei der
            ' Berechnung der nächsten berücksichtigt werden.
            If soTransferedShareTransactions.ContainsKey(oShareTransaction.Identifier) Then
               ' Each earlier row for the same source pushes the start past its end number
               ' (8A806). Starting at 101 with an earlier end of 130 gives 131.
               For Each oTransferedShareTransaction In soTransferedShareTransactions(oShareTransaction.Identifier)
                  nNewShareStart = Max(nNewShareStart, oTransferedShareTransaction.FieldData("8A806", Nothing).ValueInteger)
                  nNewShareStart += 1
               Next
            End If

            ' The end is start plus share count minus one, capped at the source's NrUntil. Start
            ' 131 with 30 shares gives 160, or 150 if NrUntil is 150.
            nNewShareEnd = Min(nNewShareStart + CInt(nShareRest) - 1, nNewShareEnd)

            oNewShareRow.SetFieldData("8A805", nNewShareStart)
            oNewShareRow.SetFieldData("8A806", nNewShareEnd)
         End If

         oNewShareRow.SetFieldData("8A809")
         ' Only a target with a purchase price gets 8A810 = commercially rounded nShare times
         ' price. For example, 0.25 × 1000 gives 250, which is also added to the source's
         ' SellPrice.
         If oTargetContract.KaufpreisNullable.HasValue Then
            oNewShareRow.SetFieldData("8A810", mdTools.RoundKfm(nShare * oTargetContract.KaufpreisNullable.Value))
            oShareTransaction.SellPrice += oNewShareRow.FieldData("8A810").ValueDouble
            oNewShareRow.SetFieldData("8A812", oTargetContract.DateVertragsBeginn)
         End If
         ' Copies field 8A813 unchanged from the source row into the new row.
         oNewShareRow.SetFieldData(oShareTransaction.Row.FieldData("8A813"))
         oNewShareRow.SetFieldData("8A808")
         ' The new row goes into the bulk, but the source transaction below is saved directly with
         ' Save, so it is written before the bulk save at the end.
         oNewShareRow.SaveBulk(oBulk)

         ' Und die Ausgangsanteilstransaktion beendern (und ihren Restbetrag bereinigen...)

         oShareTransaction.ValidUntil = mdDate.ShiftDate(oUT.VertragsUebergang, -1)
         oShareTransaction.Save(oDataBlock)
      End If
      ' The result is whatever the bulk save returns: the new row in the normal case, the ended
      ' source row in the bookout case.
      arrRows.AddRange(oBulk.Save(oDataBlock))
      Return arrRows

   End Function

   ''' <summary>
   ''' Prüft die Umschreibungsregeln der mitgelieferten Verträge und beginnt die Gelderfassung bzw. gibt die entsprechenden Warnungen aus
   ''' </summary>
   Public Shared Function CheckTransRules(oDataBlock As clDataBlock, oContracts() As clContract, oTransferType As clTransferType, Optional oProgress As clProgressCallback = Nothing) As Boolean
      ' Blocks the caller until the asynchronous check finishes; exceptions from the task surface
      ' through Result wrapped in an AggregateException.
      Return CheckTransRulesAsync(oDataBlock, oContracts, oTransferType, oProgress).Result()
   End Function

   ''' <summary>
   ''' Füllt den Werte-Cache für die Errichtung von Übertragungsvorschlägen
   ''' </summary>
   Public Shared Sub InitCache()
      ' Every remainder, transferred-row list and transfer-type cache is replaced with an empty
      ' one, so values from an earlier run cannot cap or shift the next one.
      soTransactionRestCache = New Dictionary(Of String, Decimal)
      soTransactionRestCacheInteger = New Dictionary(Of String, Integer)
      soTargetOposCache = New Dictionary(Of String, clOpos)
      soTransferedValues = New Dictionary(Of clRowIdentifier, List(Of clRowData))
      soTransferedShareTransactions = New Dictionary(Of clRowIdentifier, List(Of clRowData))
      soProvRestCache = New Dictionary(Of String, Decimal)
      soProvTransactionRestCache = New Dictionary(Of String, Decimal)
      soPaymentPlanRestCache = New Dictionary(Of String, Decimal)
      soTransferTransactionTypes = New Dictionary(Of clRowIdentifier, clFondsTransactionType)
      soMissingTransferTransactionTypes = New List(Of clRowIdentifier)
   End Sub


   ''' <summary>
   ''' Sucht nach einer passenden Regel für eine Umschreibung
   ''' </summary>
   Public Shared Function GetTransRule(oDataBlock As clDataBlock, strTransferType As String, nAccount As Integer, strOwner As String, Optional oFixedRule As clFondsTransactionRule = Nothing) As clFondsTransactionRule
      ' The cache ID combines owner, transfer type and account. The factory only runs on a cache
      ' miss, so oFixedRule is used only when no entry for this ID exists yet. Once cached, later
      ' calls get the stored rule even if they pass a different fixed rule.
      Dim strCacheID As String = "TransRule_" & strOwner & "_" & strTransferType & "_" & nAccount.ToString
      Return oDataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsTransactionRule)(strCacheID, {"G2"}, Function()
                                                                                                Dim oRule As clFondsTransactionRule = oFixedRule
                                                                                                If oRule Is Nothing Then
                                                                                                   ' The rule row key is transfer type and account
                                                                                                   ' joined by an underscore, read from the VV table
                                                                                                   ' under the given owner.
                                                                                                   oRule = New clFondsTransactionRule(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strTransferType & "_" & nAccount.ToString, strOwner, xtbl.VV.Table)))
                                                                                                End If
                                                                                                Return oRule
                                                                                             End Function)
   End Function

   ''' <summary>
   ''' Sucht nach einer passenden Regel für den Werte-Bereich einer Umschreibung
   ''' </summary>
   Friend Shared Function GetValueTransRule(oDataBlock As clDataBlock, strTransferType As String, strValueType As String, strOwner As String) As clFondsTransactionRule
      ' Cached per owner, transfer type and value type; the rule row key is transfer type and
      ' value type joined by an underscore.
      Dim strCacheID As String = "ValueTransRule_" & strOwner & "_" & strTransferType & "_" & strValueType
      Return oDataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsTransactionRule)(strCacheID, {"G2"}, Function()
                                                                                                Return New clFondsTransactionRule(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strTransferType & "_" & strValueType, strOwner, xtbl.VV.Table)))
                                                                                             End Function)
   End Function

   ''' <summary>
   ''' Sucht nach einer passenden Regel für den Anteilstransaktion-Bereich einer Umschreibung
   ''' </summary>
   Friend Shared Function GetShareTransactionTransRule(oDataBlock As clDataBlock, strTransferType As String, strShareType As String, strOwner As String) As clFondsTransactionRule
      ' Built with the "ValueTransRule_" prefix, the same prefix GetValueTransRule uses, followed
      ' by owner, transfer type and share type.
      Dim strCacheID As String = "ValueTransRule_" & strOwner & "_" & strTransferType & "_" & strShareType
      Return oDataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsTransactionRule)(strCacheID, {"G2"}, Function()
                                                                                                Dim oRule = New clFondsTransactionRule(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strTransferType & "_" & strShareType, strOwner, xtbl.VV.Table)))
                                                                                                Return oRule
                                                                                             End Function)
   End Function

   ''' <summary>
   ''' Looks up the transfer rule for a provision type, cached under "ProvTransRule_" plus owner,
   ''' transfer type and provision type, with the row key built as transfer type and provision type.
   ''' </summary>
   Friend Shared Function GetProvTransRule(oDataBlock As clDataBlock, strTransferType As String, strProvType As String, strOwner As String) As clFondsTransactionRule
      Dim strCacheID As String = "ProvTransRule_" & strOwner & "_" & strTransferType & "_" & strProvType
      Return oDataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsTransactionRule)(strCacheID, {"G2"}, Function()
                                                                                                Return New clFondsTransactionRule(oDataBlock, oDataBlock.QueryRow(New clRowIdentifier(strTransferType & "_" & strProvType, strOwner, xtbl.VV.Table)))
                                                                                             End Function)
   End Function

   ''' <summary>
   ''' Listet alle bisher erfolgten Umschreibungen vom RV auf den RN auf
   ''' </summary>
   Public Shared Function GetUebertragungen(oDataBlock As clDataBlock, riContract As clRowIdentifier, Optional bRVs As Boolean = True, Optional bRNs As Boolean = True) As List(Of clUebertragung)
      ' Wraps the single identifier in an array and uses the list overload with the same flags.
      Return GetUebertragungen(oDataBlock, {riContract}, bRVs, bRNs)
   End Function

   ''' <summary>
   ''' Listet die Umschreibungen aller übergebenen RVs oder RNs auf
   ''' </summary>
   Public Shared Function GetUebertragungen(oDataBlock As clDataBlock, arrContract As IEnumerable(Of clRowIdentifier), Optional bRVs As Boolean = True, Optional bRNs As Boolean = True) As List(Of clUebertragung)
      Dim arrUTs As New List(Of clUebertragung)
      Dim oUTs As New clSQLQueryNew(enSqlFlags.None)
      ' The owner comes from the first identifier with a non-empty owner; any later identifier
      ' with a different owner throws, because the query filters on one owner only.
      Dim strOwner As String = ""

      Dim lContractKeys = New List(Of String)
      For Each riContractId As clRowIdentifier In arrContract
         If String.IsNullOrEmpty(strOwner) Then
            strOwner = riContractId.Owner
         End If
         If strOwner <> riContractId.Owner Then
            Throw New MimevelException("GetUebertragungen() funktioniert nur für identische Owner")
         End If
         lContractKeys.Add(riContractId.Key)
      Next


      ' Abfragen, welche Übertragungen berücksichtigt werden sollen...
      Dim arrParams As System.Collections.Generic.List(Of System.Data.Common.DbParameter) = New System.Collections.Generic.List(Of System.Data.Common.DbParameter)()
      ' All contract keys travel as one list parameter named @ArrayVertragsNr, which the IN
      ' subqueries below read.
      arrParams.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayVertragsNr", lContractKeys))

      ' The OR filter matches transfers whose 6T620 is in the list when bRNs is set, or whose
      ' 6T320 is in the list when bRVs is set.
      Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)

      If bRNs Then
         oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(oDataBlock.FieldMap.Item("6T620").GetSQL & " IN (SELECT Id FROM @ArrayVertragsNr)"))
      End If
      If bRVs Then
         oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(oDataBlock.FieldMap.Item("6T320").GetSQL & " IN (SELECT Id FROM @ArrayVertragsNr)"))
      End If

      oUTs.From.Table = xtbl.UT.Table
      oUTs.Fields.AddRange(xtbl.UT.Table.Fields)


      oUTs.Where.AddSimplePart("6T999", strOwner)
      ' Und alle Umschreibungen, die irgendwann mal durchgeführt wurden...
      oUTs.Where.Parts.Add(oFilter)
      ' Only transfers with a non-empty 6T804 are returned, sorted by 6T320.
      oUTs.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T804"))
      oUTs.Sort.Add("6T320")

      For Each oRD As clRowData In oDataBlock.DataEngine.GetListNew(oUTs, arrParams).Rows
         arrUTs.Add(New clUebertragung(oDataBlock, oRD))
      Next
      Return arrUTs
   End Function

   ''' <summary>
   ''' Liefert die Keys aller vorhandenen Übertragungsarten zurück
   ''' </summary>
   Friend Shared Function GetTransferTypes(DataBlock As clDataBlock, ByVal nPayType As enTransferPayType?) As List(Of String)
      ' Reads only the key column of the UA table; a pay type, when given, restricts the rows to
      ' those with that value in 6U803.
      Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
      oSQL.From.Table = xtbl.UA.Table
      oSQL.Fields.Add("6U000")
      If nPayType.HasValue Then
         oSQL.Where.AddSimplePart("6U803", nPayType.Value)
      End If
      Return oSQL.GetRows(Of String)(DataBlock, Function(db, r) r.Key)
   End Function

   ''' <summary>
   ''' Liefert den Saldo aller Anteile, die aus der Umschreibung zu diesem RN stammen (Summe der RV-Anteile gewichtet um Summe der jeweiligen eigenen Anteile/Ausgänge). 
   ''' Falls in diesen RVs wiederum Umschreibungen vorgenommen wurden, wird dies rekursiv verfolgt
   ''' </summary>
   Public Shared Function GetSaldoRV(oDataBlock As clDataBlock, oRN As clContract, fSum As Func(Of clContract, Decimal)) As Decimal
      ' Adds up one part per transfer found with bRVs only; no transfers give 0.
      Dim nSum As Decimal = 0

      For Each oUT In GetUebertragungen(oDataBlock, oRN.Identifier, True, False)
         nSum += GetSaldoRVPart(oDataBlock, oUT, fSum)
      Next

      Return nSum
   End Function

   Private Shared Function GetSaldoRVPart(oDataBlock As clDataBlock, oUbertragung As clUebertragung, fSum As Func(Of clContract, Decimal)) As Decimal
      ' The source contract's total is its own sum from fSum plus, through GetSaldoRV, whatever it
      ' inherited from its own sources. This recurses along the chain of transfers.
      Dim oRV As New clContract(oDataBlock, oUbertragung.QuellVertragsNr, oUbertragung.Owner)
      Dim nTotal As Decimal = fSum.Invoke(oRV) + GetSaldoRV(oDataBlock, oRV, fSum)
      ' Splits that total among all targets of the source contract; only the portion for this
      ' transfer's target is returned, and 0 when the split is Nothing or lacks the target.
      Dim dicSum As Dictionary(Of String, Decimal) = GetShareOfValue(oDataBlock, oRV, nTotal)
      If dicSum IsNot Nothing AndAlso dicSum.ContainsKey(oUbertragung.ZielVertragsNr) Then
         TraceInfo(oUbertragung.ZielVertragsNr & " = " & dicSum.Item(oUbertragung.ZielVertragsNr).ToString("N2"))
         Return dicSum.Item(oUbertragung.ZielVertragsNr)
      End If
      Return 0
   End Function

   ''' <summary>
   ''' Ermittelt für einen RV dessen "noch-Restbetrag"-Anteile für die jeweiligen RNs
   ''' </summary>
   Public Shared Function GetShareOfValue(oDataBlock As clDataBlock, oSrcContract As clContract, nTotal As Decimal) As Dictionary(Of String, Decimal)

      ' Haben wir Übertragungen?
      Dim arrTargets() As clContract = (From oUT In GetUebertragungen(oDataBlock, oSrcContract.Identifier, False, True) Select oUT.GetTargetContract()).ToArray()
      Return GetShareOfValue(oSrcContract.Verssumme, arrTargets, nTotal)

   End Function

   ''' <summary>
   ''' Ermittelt für einen RV dessen "noch-Restbetrag"-Anteile für die jeweiligen RNs
   ''' </summary>
   Public Shared Function GetShareOfValue(oSrcContract As clContract, arrTargetContracts() As clContract, nTotal As Decimal) As Dictionary(Of String, Decimal)

      Return GetShareOfValue(oSrcContract.Verssumme, arrTargetContracts, nTotal)

   End Function

   ''' <summary>
   ''' Ermittelt für einen RV dessen "noch-Restbetrag"-Anteile für die jeweiligen RNs
   ''' </summary>
   ''' <param name="nTotalVerssumme">Versicherungssumme des Ausgangs-Vertragges (Saldo der Umschreibungen)</param>
   ''' <param name="nTotal">Nicht verbrauchter Restanteil zur weiteren Verwendung</param>
   Public Shared Function GetShareOfValue(nTotalVerssumme As Double, arrTargetContracts() As clContract, nTotal As Decimal) As Dictionary(Of String, Decimal)

      ' A zero Verssumme returns Nothing instead of dividing by zero; callers must handle Nothing.
      If nTotalVerssumme = 0 Then
         Return Nothing
      End If

      ' Sorting by contract number fixes which target comes last and so receives the rounding
      ' remainder.
      Dim arr() As clContract = arrTargetContracts.OrderBy(Function(v As clContract) v.VertragsNr).ToArray

      Dim dicSum As New Dictionary(Of String, Decimal)
      ' The remainder starts at nTotal and is shared by all targets in this loop.
      Dim nRestverwertung As Decimal = nTotal
      For i = 0 To arr.GetUpperBound(0)
         ' Each target except the last gets its Verssumme ratio; the last is given share 0, which
         ' takes the whole remainder. Total 1000, Verssumme 3000, targets A 1000 and B 2000: A
         ' gets 333.33 and B gets 666.67. A duplicate contract number overwrites the earlier
         ' entry.
         dicSum(arr(i).VertragsNr) = CalcShareOrRestOfValue(nTotal, If(i < arr.GetUpperBound(0), arr(i).Verssumme / nTotalVerssumme, 0), nRestverwertung)
      Next

      Return dicSum

   End Function

   ''' <summary>
   ''' Holt/erzeugt den oder einen neuen Umschreibungskunden
   ''' </summary>
   Public Shared Function GetOrCreateTargetCustomer(oDataBlock As clDataBlock, oTarget As clTransferTarget, Optional oCase As clCase = Nothing) As clCustomer
      ' Without a member number the customer is looked up through the address. With one, a
      ' customer object is built from that number, which is never Nothing, so only the address
      ' path can lead to creation.
      Dim oAddr As clAddress = oTarget.GetAddresss()
      ' Kunde schon vorhanden?
      Dim oKunde As clCustomer = If(IsEmpty(oTarget.MgNr), oAddr.GetCustomer(), New clCustomer(oDataBlock, New clRowIdentifier(oTarget.MgNr, oAddr.Owner, xtbl.KU.Table)))
      ' A new customer gets a default key from "10", uses it as customer number, links the address
      ' and is saved in a session naming the customer and the optional case.
      If oKunde Is Nothing Then
         oKunde = New clCustomer(oDataBlock)
         oKunde.Owner = oAddr.Owner
         oKunde.Key = oDataBlock.GetDefaultKey("10")
         oKunde.KundenNr = oKunde.Key
         oKunde.AddressID = oAddr.Key
         oKunde.Save(Nothing, New clDataBlock.clSaveSession(oKunde.Identifier, oCase))
      End If
      Return oKunde
   End Function

   ''' <summary>
   ''' Errechnet einen Anteilsbetrag zum Gesamtbetrag
   ''' </summary>
   Private Shared Function GetShareOfFondsValue(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      ' Uses the same helper and dictionary as GetShareOfShareTransaction, so an ID used by both
      ' draws from one remainder.
      Return GetShareOfFondsValueOrShareTransactionInteger(strID, nTotal, nSharePercent)
   End Function

   ''' <summary>
   ''' Foreign values get a "_Foreign" suffix so their remainder is kept apart from the plain value
   ''' under the same ID.
   ''' </summary>
   Private Shared Function GetShareOfTransaction(strID As String, nTotal As Decimal, nSharePercent As Double, Optional bForeignValue As Boolean = False) As Decimal
      If bForeignValue Then
         strID &= "_Foreign"
      End If
      ' Only the first call for an ID seeds the remainder with nTotal; later calls still use their
      ' own nTotal for the share but are capped by the stored remainder.
      If Not soTransactionRestCache.ContainsKey(strID) Then
         soTransactionRestCache.Add(strID, nTotal)
      End If
      ' The dictionary item is passed ByRef, so Visual Basic writes the reduced remainder back
      ' into the dictionary after the call.
      Return CalcShareOrRestOfValue(nTotal, nSharePercent, soTransactionRestCache(strID))
   End Function

   Private Shared Function GetShareOfShareTransaction(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      Return GetShareOfFondsValueOrShareTransactionInteger(strID, nTotal, nSharePercent)
   End Function

   ''' <summary>
   ''' Integer variant with its own dictionary, used for share number counts; the same ID in the
   ''' decimal cache is a separate remainder.
   ''' </summary>
   Private Shared Function GetShareOfShareTransactionInteger(strID As String, nTotal As Integer, nSharePercent As Double) As Decimal
      If Not soTransactionRestCacheInteger.ContainsKey(strID) Then
         soTransactionRestCacheInteger.Add(strID, nTotal)
      End If
      Return CalcShareOrRestOfValueInteger(nTotal, nSharePercent, soTransactionRestCacheInteger(strID))
   End Function

   Private Shared Function GetShareOfFondsValueOrShareTransactionInteger(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      If Not soTransactionRestCache.ContainsKey(strID) Then
         soTransactionRestCache.Add(strID, nTotal)
      End If
      Return CalcShareOrRestOfValue(nTotal, nSharePercent, soTransactionRestCache(strID))
   End Function

   ''' <summary>
   ''' Provisions keep their remainders in a separate dictionary, so IDs cannot collide with value
   ''' or transaction remainders.
   ''' </summary>
   Private Shared Function GetShareOfProv(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      If Not soProvRestCache.ContainsKey(strID) Then
         soProvRestCache.Add(strID, nTotal)
      End If
      Return CalcShareOrRestOfValue(nTotal, nSharePercent, soProvRestCache(strID))
   End Function

   ''' <summary>
   ''' Provision transactions have their own remainder dictionary, seeded on the first call per ID.
   ''' </summary>
   Private Shared Function GetShareOfProvTransaction(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      If Not soProvTransactionRestCache.ContainsKey(strID) Then
         soProvTransactionRestCache.Add(strID, nTotal)
      End If
      Return CalcShareOrRestOfValue(nTotal, nSharePercent, soProvTransactionRestCache(strID))
   End Function

   ''' <summary>
   ''' Payment plan values have their own remainder dictionary, seeded on the first call per ID.
   ''' </summary>
   Private Shared Function GetShareOfPaymentPlanValue(strID As String, nTotal As Decimal, nSharePercent As Double) As Decimal
      If Not soPaymentPlanRestCache.ContainsKey(strID) Then
         soPaymentPlanRestCache.Add(strID, nTotal)
      End If
      Return CalcShareOrRestOfValue(nTotal, nSharePercent, soPaymentPlanRestCache(strID))
   End Function

   ''' <summary>
   ''' Rounds the share to two places and caps it at the remainder. A zero share takes the whole
   ''' remainder, which gives the last recipient the rounding rest. Total 100 at 0.6 gives 60 and
   ''' leaves 40; a second 0.6 is capped to 40. For negative totals the comparisons are mirrored:
   ''' -60 then -40.
   ''' </summary>
   Private Shared Function CalcShareOrRestOfValue(nTotal As Decimal, nSharePercent As Double, ByRef nRest As Decimal) As Decimal
      Dim nVal As Decimal = RoundKfmDec(nTotal * nSharePercent, 2)
      Dim bNullAnteil = (nSharePercent = 0)
      If nTotal < 0 Then
         If nVal < nRest Then
            nVal = nRest
         End If
         If nVal > nRest Then
            If bNullAnteil Then
               nVal = nRest
            End If
         End If
      Else
         If nVal > nRest Then
            nVal = nRest
         End If
         If nVal < nRest Then
            If bNullAnteil Then
               nVal = nRest
            End If
         End If
      End If
      ' The remainder is reduced by the value handed out, so the next call for the same ID sees
      ' only what is left.
      nRest -= nVal
      Return nVal
   End Function

   Private Shared Function CalcShareOrRestOfValueInteger(nTotal As Integer, nSharePercent As Double, ByRef nRest As Integer) As Decimal
      ' Same rules in whole numbers: 100 at 0.3 gives 30 and leaves 70; share 0 then takes all 70.
      ' The result is returned as Decimal.
      Dim nVal As Integer = RoundToInt(nTotal * nSharePercent)
      Dim bNullAnteil = (nSharePercent = 0)
      If nTotal < 0 Then
         If nVal < nRest Then
            nVal = nRest
         End If
         If nVal > nRest Then
            If bNullAnteil Then
               nVal = nRest
            End If
         End If
      Else
         If nVal > nRest Then
            nVal = nRest
         End If
         If nVal < nRest Then
            If bNullAnteil Then
               nVal = nRest
            End If
         End If
      End If
      nRest -= nVal
      Return nVal
   End Function


   ''' <summary>
   ''' Aktuell zum Vertrag erfasste Gelder
   ''' </summary>
   Private Shared Function GetValues(oDataBlock As clDataBlock, oContract As clContract) As clFondsValue()
      ' Reads all WE rows for the contract's key and owner.
      Dim oSQL As New clSQLQueryNew(xtbl.WE.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("G0620", oContract.Key)
      oSQL.Where.AddSimplePart("G0999", oContract.Owner)
      Return oSQL.GetRows(Of clFondsValue)(oDataBlock, Function(db, rd) New clFondsValue(db, rd)).ToArray()
   End Function

   ''' <summary>
   ''' Aktuell zum Vertrag erfasste Abschreibungen
   ''' </summary>
   Private Shared Function GetDepreciations(oDataBlock As clDataBlock, oContract As clContract) As clDepreciation()
      Dim oSQL As New clSQLQueryNew(xtbl.AN.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("6N620", oContract.Key)
      oSQL.Where.AddSimplePart("6N999", oContract.Owner)
      ' Only depreciations whose 6N811 is False are returned.
      oSQL.Where.AddSimplePart("6N811", False)
      Return oSQL.GetRows(Of clDepreciation)(oDataBlock, Function(db, rd) New clDepreciation(db, rd)).ToArray()
   End Function

   ''' <summary>
   ''' Aktuell zum Vertrag erfasste Provisionen
   ''' </summary>
   Private Shared Function GetProvs(oDataBlock As clDataBlock, oContract As clContract) As clProvision()
      Dim oSQL As New clSQLQueryNew(xtbl.PV.Table, enSqlFlags.None)
      ' Provisions are matched through 30620 and 30720 for key and owner.
      oSQL.Where.AddSimplePart("30620", oContract.Key)
      oSQL.Where.AddSimplePart("30720", oContract.Owner)
      Return oSQL.GetRows(Of clProvision)(oDataBlock, Function(db, rd) New clProvision(db, rd)).ToArray()
   End Function

   ''' <summary>
   ''' Aktuell zum Vertrag erfasste Provisionstransaktionen
   ''' </summary>
   Friend Shared Function GetProvTransactions(oDataBlock As clDataBlock, oContract As clContract) As clRowData()
      Dim oSQL As New clSQLQueryNew(xtbl.PB.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("34620", oContract.Key)
      oSQL.Where.AddSimplePart("34720", oContract.Owner)
      ' Returns raw rows instead of typed objects; callers read the fields directly.
      Return oSQL.GetRows(oDataBlock).ToArray
   End Function

   ''' <summary>
   ''' Positionen im Zahlungsplan (Abruf/Umschreibung der Benzahltabelle)
   ''' </summary>
   Private Shared Function GetPaymentPlanItems(oDataBlock As clDataBlock, oContract As clContract) As clRowData()
      ' Reads the ZI payment plan items for the contract's key and owner as raw rows.
      Dim oSQL As New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("6Q620", oContract.Key)
      oSQL.Where.AddSimplePart("6Q999", oContract.Owner)
      Return oSQL.GetRows(oDataBlock).ToArray
   End Function

   ''' <summary>
   ''' Aktuelle Zahlungsplanwerte
   ''' </summary>
   Private Shared Function GetPaymentPlanValues(oDataBlock As clDataBlock, oContract As clContract) As clPaymentPlanValue()
      ' Reads the ZT payment plan values for the contract's key and owner.
      Dim oSQL As New clSQLQueryNew(xtbl.ZT.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("6R620", oContract.Key)
      oSQL.Where.AddSimplePart("6R999", oContract.Owner)
      Return oSQL.GetRows(Of clPaymentPlanValue)(oDataBlock, Function(db, rd) New clPaymentPlanValue(db, rd)).ToArray()
   End Function

   ''' <summary>
   ''' Einzel- und OP-Buchungen im OP (nur solange der OP existiert)
   ''' </summary>
   Private Shared Function GetSingleTransactions(oDataBlock As clDataBlock, oContract As clContract, bNurOffeneOP As Boolean) As clFondsTransactionCollection
      Dim oWhereComp As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
      ' Unlike the other queries here, this one matches on VertragsNr, not on the contract's Key.
      oWhereComp.AddSimplePart("60620", oContract.VertragsNr)
      oWhereComp.AddSimplePart("60999", oContract.Owner)
      If bNurOffeneOP Then
         Dim oOPFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
         ' The filter is created as AND and switched to OR before any part is added, so its parts
         ' are OR-combined.
         oOPFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
         oOPFilter.AddSimplePart("6066M", "", enClause_Operator.Clause_EqualOrNull)
         ' A booking counts as open when 6066M is empty or null, or when the open item it refers
         ' to for the same owner still has a non-zero OP_Rest.
         oOPFilter.Parts.Add(New clSQLQueryNew.clConditionComplex("(SELECT OP_Rest FROM Fonds_OP_OffenePosten WHERE OP_Owner = BD_Owner AND OP_ID = BD_OPOS) != 0"))
         oWhereComp.Parts.Add(oOPFilter)
      End If
      Return New clFondsTransactionCollection(oDataBlock, oWhereComp, Nothing)
   End Function

End Class
