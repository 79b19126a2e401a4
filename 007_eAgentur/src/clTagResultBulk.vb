' Loads tags in bulk for a set of row identifiers and groups them per identifier, so each object's
' tags can be looked up later and used for access checks. The constructors store the distinct
' objects and an optional action bit mask, then call Fill, which builds SQL queries on one base
' query from clTagResult.GetBaseQuery. Fill either loads every tag and groups by target, or reuses
' one OR filter whose parts change between several queries for the given objects. CheckAccess then
' reads the filled dictionary.
Imports Microsoft.Data.SqlClient
Imports sys20999


Public Class clTagResultBulk

	''' <summary>
	''' Tags collected per row identifier; when objects are given, Fill replaces this with one entry
	''' per distinct object, even if that object gets no tags.
	''' </summary>
	Public Tags As New Generic.Dictionary(Of clRowIdentifier, clTagResult)
	Public Objects As Generic.IEnumerable(Of clRowIdentifier)
	''' <summary>
	''' When Nothing, Fill adds no action filter and tags of every action are loaded.
	''' </summary>
	Public ActionMask As clTagAction.enTagAction?

	Public Sub New(oDataBlock As clDataBlock, oRI As Generic.IEnumerable(Of clRowIdentifier), nAction As clTagAction.enTagActionBitNo?, bFullTags As Boolean)
		If oRI IsNot Nothing Then
			Me.Objects = oRI.Distinct
		End If
		If nAction.HasValue Then
			' Turns a bit number into a single-bit mask, e.g. bit number 3 gives 2^3 = 8.
			Me.ActionMask = Math.Pow(2, nAction.Value)
		End If
		Me.Fill(oDataBlock, bFullTags)
	End Sub
	Public Sub New(oDataBlock As clDataBlock, oRI As Generic.IEnumerable(Of clRowIdentifier), nActionMask As clTagAction.enTagAction)
		If oRI IsNot Nothing Then
			Me.Objects = oRI.Distinct
		End If
		Me.ActionMask = nActionMask
		Me.Fill(oDataBlock, False)
	End Sub

	''' <summary>
	''' True when the dictionary has any entry; with a non-empty object list this holds even if no
	''' tag was found, because Fill prefills one entry per object.
	''' </summary>
	ReadOnly Property State As Boolean
		Get
			Return Tags.Count > 0
		End Get
	End Property
	Private Sub Fill(oDataBlock As clDataBlock, bFullTags As Boolean)
		Dim oSQLBasqueMain As clSQLQueryNew = clTagResult.GetBaseQuery(bFullTags)

		If Me.ActionMask.HasValue Then

			' Restricts the base query to tags whose column 2G802 matches the action mask.
			oSQLBasqueMain.Where.Parts.Add(New clSQLQueryNew.clConditionBitCheck("2G802", Me.ActionMask.Value, False))

		End If


		' Without an object list, all tags matching the base query are loaded and grouped by their
		' Target, creating a result entry the first time a target is seen.
		If Me.Objects Is Nothing Then
			Dim oTags As List(Of clTag) = oSQLBasqueMain.GetRows(oDataBlock, Function(d, r) New clTag(oDataBlock, r))
			For Each oTag As clTag In oTags
				Dim oTagResult As clTagResult = Nothing
				Dim oRI = oTag.Target
				If Not Me.Tags.TryGetValue(oRI, oTagResult) Then
					oTagResult = New clTagResult
					Me.Tags(oRI) = oTagResult
				End If
				oTagResult.Tags.Add(oTag)
			Next oTag
		Else


			' One OR filter is attached to the base query once; later steps change its parts
			' before each GetRows call, so each query sees the current parts.
			Dim oCL_AB As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
			oSQLBasqueMain.Where.Parts.Add(oCL_AB)
			' Wir gehen nun alles durch und merken uns nur die, wo wir einen Tag zugeordnet haben
			Me.Tags = Me.Objects.Select(Function(ri) ri).Distinct.ToDictionary(Function(r) r, Function(r) New clTagResult)

			If True Then
				Dim oTagsAgent As IEnumerable(Of clTag) = Nothing
				' Objects of tables 21, 80 and 20 are matched through their Owner, not their Key.
				Dim astr_ADIDs = Me.Objects.Where(Function(ri) ri.TableID.IsAnyOf("21", "80", "20")).Select(Function(ri) ri.Owner).Distinct.ToArray
				If astr_ADIDs.Length > 0 Then
					Dim oCL = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
					oCL.AddSimplePart("2F621", astr_ADIDs, enClause_Operator.Clause_IN)
					oCL.AddSimplePart("2G803", "21")
					oCL_AB.Parts.Add(oCL)
					Dim oTagRows As List(Of clTag) = oSQLBasqueMain.GetRows(oDataBlock, Function(d, r) New clTag(oDataBlock, r))
					If oTagRows.Count > 0 Then

						' Each owner id maps to the tags whose Product equals it; the Where is
						' lazy and runs when the tags are added below.
						Dim oDic = astr_ADIDs.ToDictionary(Function(strProdukt) strProdukt, Function(strProdukt) oTagRows.Where(Function(tmp) tmp.Product = strProdukt))
						For Each oRI In Me.Objects
							If oRI.TableID = "10" Then
								' geht nicht zu, dei Person muss schon eine Adresse haben
								Continue For
							End If
							' zu allen Institutionen und MA gibt es hier Einträge (egal ob Phone, Adresse, Mail, wurscht), nur zu de Terminen nicht
							If oDic.TryGetValue(oRI.Owner, oTagsAgent) Then
								Me.Tags(oRI).Tags.AddRange(oTagsAgent)
							End If
						Next oRI
					End If
				End If
				' Jetzt haben wir die Einträge für die Personen, müssen wir noch für Institutionen machen
				Dim astrINs = Me.Objects.Where(Function(ri) ri.TableID = "08").Select(Function(ri) ri.Key).Distinct.ToArray
				' oCL_AB is not cleared before this query, so its OR filter still holds the owner
				' part added above; tags are then matched to institutions by Country.
				If astrINs.Length > 0 Then
					Dim oCL = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
					oCL.AddSimplePart("2F608", astrINs, enClause_Operator.Clause_IN)
					oCL.AddSimplePart("2G803", "08")
					oCL_AB.Parts.Add(oCL)
					Dim oTagRows As List(Of clTag) = oSQLBasqueMain.GetRows(oDataBlock, Function(d, r) New clTag(oDataBlock, r))
					If oTagRows.Count > 0 Then


						Dim oDic = astrINs.ToDictionary(Function(strLand) strLand, Function(strLand) oTagRows.Where(Function(tmp) tmp.Country = strLand))
						For Each oRI In Me.Objects
							If oRI.TableID = "08" Then
								If oDic.TryGetValue(oRI.Key, oTagsAgent) Then
									Me.Tags(oRI).Tags.AddRange(oTagsAgent)
								End If
							End If
						Next oRI
					End If

				End If

				' Nun geht es an die MA
				Dim astrMAIDs = Me.Objects.Where(Function(ri) ri.TableID = "20").Select(Function(ri) ri.Key).ToArray

				' Nun geht es an die Versicherungsnehmer
				Dim astrKU_Nrs = Me.Objects.Where(Function(ri) ri.TableID = "10" OrElse ri.TableID = "80").Select(Function(ri) ri.Key).ToArray

				' Nun geht es an die Versicherungen
				Dim astrBE_Nrs = Me.Objects.Where(Function(ri) ri.TableID = "50").Select(Function(ri) ri.Key).ToArray

				' Here the OR filter is cleared, so this query asks only for tags of table 50
				' whose Agent matches one of the BE numbers.
				If astrBE_Nrs.Length > 0 Then
					oCL_AB.Parts.Clear()
					Dim oCL = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
					oCL.AddSimplePart("2F650", astrBE_Nrs, enClause_Operator.Clause_IN)
					oCL.AddSimplePart("2G803", "50")
					oCL_AB.Parts.Add(oCL)
					Dim oTagRows As List(Of clTag) = oSQLBasqueMain.GetRows(oDataBlock, Function(d, r) New clTag(oDataBlock, r))
					If oTagRows.Count > 0 Then

						Dim oDic = astrBE_Nrs.ToDictionary(Function(strBeNr) strBeNr, Function(strBeNr) oTagRows.Where(Function(tmp) tmp.Agent = strBeNr))
						For Each oRI In Me.Objects
							If oRI.TableID = "50" AndAlso oDic.TryGetValue(oRI.Key, oTagsAgent) Then
								Me.Tags(oRI).Tags.AddRange(oTagsAgent)
							End If
						Next oRI
					End If
				End If


				' These maps link an object's FullID to the customer row (from VT) or address row
				' (from KU or BE) it belongs to, for the address pass at the end.
				Dim oDicAddressFromVT As New Generic.Dictionary(Of String, clRowIdentifier)
				Dim astrAD_Nrs = Me.Objects.Where(Function(ri) ri.TableID = "B0").Select(Function(ri) ri.Key).ToArray
				Dim oDicAddressFromKU As New Generic.Dictionary(Of String, clRowIdentifier)
				Dim oDicAddressFromBE As New Generic.Dictionary(Of String, clRowIdentifier)

				' Must run before the KU query: each employee row adds its customer key to
				' astrKU_Nrs, so those customers get their address looked up too.
				If astrMAIDs.Length > 0 Then
					Dim oMAQuery As New clSQLQueryNew(enSqlFlags.None)
					oMAQuery.From.Table = xtbl.VT.Table
					' The field order is relied on by GetString(0) to GetString(3) below.
					oMAQuery.Fields.AddRange("20000", "20999", "20610", "20710")
					oMAQuery.Where.AddSimplePart("20000", astrMAIDs, enClause_Operator.Clause_IN)
					Using oDR = oDataBlock.DataEngine.GetDataReaderFromQuery(oMAQuery, True, Nothing, True, True, -1)
						Dim a = New List(Of String)(astrKU_Nrs)
						While oDR.Read
							Dim oMARI = New clRowIdentifier(oDR.GetString(0), oDR.GetString(1), xtbl.VT.Table)
							Dim oKURI = New clRowIdentifier(oDR.GetString(2), oDR.GetString(3), xtbl.KU.Table)
							oDicAddressFromVT(oMARI.FullID) = oKURI
							a.Add(oKURI.Key)
						End While
						' Removes duplicates when several employees point to the same customer.
						astrKU_Nrs = a.ToArray.Distinct.ToArray
					End Using
				End If

				' The BE and KU queries both extend astrAD_Nrs, so the final address query covers
				' addresses reached through either path.
				If astrBE_Nrs.Length > 0 Then
					Dim oBEQuery As New clSQLQueryNew(enSqlFlags.None)
					oBEQuery.From.Table = xtbl.BE.Table
					oBEQuery.Fields.AddRange("50000", "50999", "506B0")
					oBEQuery.Where.AddSimplePart("50000", astrBE_Nrs, enClause_Operator.Clause_IN)
					Using oDR = oDataBlock.DataEngine.GetDataReaderFromQuery(oBEQuery, True, Nothing, True, True, -1)
						Dim a = New List(Of String)(astrAD_Nrs)
						While oDR.Read
							Dim oBERI = New clRowIdentifier(oDR.GetString(0), oDR.GetString(1), xtbl.BE.Table)
							Dim oADRI = New clRowIdentifier(oDR.GetString(2), xtbl.AD.Table)
							oDicAddressFromBE(oBERI.FullID) = oADRI
							a.Add(oADRI.Key)
						End While
						astrAD_Nrs = a.ToArray.Distinct.ToArray
					End Using
				End If

				' Example: employee M1 gives customer K1 via VT, this query gives address A1 for
				' K1, and A1's tags are then filtered back to M1.
				If astrKU_Nrs.Length > 0 Then
					Dim oKUQuery As New clSQLQueryNew(enSqlFlags.None)
					oKUQuery.From.Table = xtbl.KU.Table
					oKUQuery.Fields.AddRange("10000", "10999", "106B0")
					oKUQuery.Where.AddSimplePart("10000", astrKU_Nrs, enClause_Operator.Clause_IN)
					Using oDR = oDataBlock.DataEngine.GetDataReaderFromQuery(oKUQuery, True, Nothing, True, True, -1)
						Dim a = New List(Of String)(astrAD_Nrs)
						While oDR.Read
							Dim oKURI = New clRowIdentifier(oDR.GetString(0), oDR.GetString(1), xtbl.KU.Table)
							Dim oADRI = New clRowIdentifier(oDR.GetString(2), xtbl.AD.Table)
							oDicAddressFromKU(oKURI.FullID) = oADRI
							a.Add(oADRI.Key)
						End While
						astrAD_Nrs = a.ToArray.Distinct.ToArray
					End Using
				End If

				If astrAD_Nrs.Length > 0 Then
					' The OR filter now holds only one IN part on the address column 2F6B0.
					oCL_AB.Parts.Clear()
					oCL_AB.AddSimplePart("2F6B0", astrAD_Nrs, enClause_Operator.Clause_IN)
					Dim oTagsAdress As List(Of clTag) = oSQLBasqueMain.GetRows(oDataBlock, Function(d, r) New clTag(oDataBlock, r))
					If oTagsAdress.Count > 0 Then

						' Groups address tags by Person; every key in astrAD_Nrs has an entry,
						' possibly empty.
						Dim oDic = astrAD_Nrs.ToDictionary(Function(strADID) strADID, Function(strADID) oTagsAdress.Where(Function(tmp) tmp.Person = strADID))
						For Each oRI In Me.Objects
							Select Case oRI.TableID
								' Tables 21 and 08 get no tags from this address pass.
								Case "21"
								Case "08"
								Case "20"
									' The indexers throw KeyNotFoundException if the VT or KU
									' query returned no row for this object, so each such object
									' must have its customer and address rows.
									Dim oKURI = oDicAddressFromVT(oRI.FullID)
									Dim oBNRI As New clRowIdentifier(oKURI.Key, oRI.Owner, xtbl.BN.Table)
									Dim oADRI = oDicAddressFromKU(oKURI.FullID)

									' Keeps only tags aimed at the address, the customer, the BN
									' row built from customer key and owner, or the employee
									' itself.
									Me.Tags(oRI).Tags.AddRange(oDic(oADRI.Key).Where(Function(tag) tag.Target = oADRI OrElse tag.Target = oKURI OrElse tag.Target = oBNRI OrElse tag.Target = oRI))
								Case "80"
									' Table 80 objects are looked up as customers with the KU
									' table's default owner.
									Dim oKURI As New clRowIdentifier(oRI.Key, xtbl.KU.Table.DefaultOwner(), xtbl.KU.Table)
									Dim oADRI = oDicAddressFromKU(oKURI.FullID)

									Me.Tags(oRI).Tags.AddRange(oDic(oADRI.Key).Where(Function(tag) tag.Target = oADRI OrElse tag.Target = oKURI OrElse tag.Target = oRI))
								Case "10"
									Dim oADRI = oDicAddressFromKU(oRI.FullID)

									Me.Tags(oRI).Tags.AddRange(oDic(oADRI.Key).Where(Function(tag) tag.Target = oRI OrElse tag.Target = oADRI))
								Case "50"
									Dim oADRI = oDicAddressFromBE(oRI.FullID)

									Me.Tags(oRI).Tags.AddRange(oDic(oADRI.Key).Where(Function(tag) tag.Target = oRI OrElse tag.Target = oADRI))
								Case "B0"
									Me.Tags(oRI).Tags.AddRange(oDic(oRI.Key).Where(Function(tag) tag.Target = oRI))
							End Select
						Next oRI

					End If

				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Returns the target's own check result only when it failed; a missing target, an unknown
	''' target or a passed check all give a clTagActionCheckAccessResultNone.
	''' </summary>
	Function CheckAccess(oEventArgs As clTagAction.clTagActionEventArgs) As clTagAction.clTagActionCheckAccessResult
		Dim oResult As clTagAction.clTagActionCheckAccessResult
		Dim oTagResult As clTagResult = Nothing
		If oEventArgs.Target IsNot Nothing AndAlso Me.Tags.TryGetValue(oEventArgs.Target, oTagResult) Then
			oResult = oTagResult.CheckAccess(oEventArgs)
			If oResult.CheckFailed Then
				Return oResult
			End If
		End If
		Return New clTagAction.clTagActionCheckAccessResultNone
	End Function
End Class
