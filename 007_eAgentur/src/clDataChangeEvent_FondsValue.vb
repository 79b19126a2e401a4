' Keeps a parent value type's fund value in step with its child value types. When a fund value of
' a child type changes, Run finds the parent type's records with the same check fields, widening
' the period step by step if needed, and builds one if none exists. It then stores on them the
' weighted sum of all child values. Value types are read through the data engine cache, keyed by
' owner and type ID. GetQueryCondition turns a field into an equality or empty-or-null condition,
' and GetCalcTermList expands a period into its sub-periods down to a given term type. The second
' class archives a case through clMoneyLaundering when a record is deleted.
Option Strict On
Option Explicit On
Imports eAgentur.Tools

Public Class clDataChangeEvent_FondsValue
  Inherits clDataChangeEventMgr.clMessage

  ''' <summary>
  ''' Fields that every fund value lookup in Run must match; an empty value is matched as
  ''' empty-or-null. "G062B" among them is the period that gets widened or expanded.
  ''' </summary>
  Private Shared gmarrCheckFieldIds() As String = {"G0620", "G062B", "G0680", "G06B0"}
  ''' <summary>
  ''' A diff made up only of these fields does not trigger the recalculation.
  ''' </summary>
  Private Shared gmarrChangeAssignedFieldIds() As String = {"G0620", "G06B0", "G0680", "G0907", "G0908"}

  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    Dim oState As New Text.StringBuilder
    Dim lStrWertartID = GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G06G1").ValueString
    Dim lHauptWertart As clFondsValueType
    Dim lStrInhaberID As String
    Dim lParentWertart As clFondsValueType


    ' Without a value type in "G06G1" there is nothing to propagate.
    If String.IsNullOrEmpty(lStrWertartID) Then Return Nothing
    'Falls die Wertart geändert wurde, sind auch alle ihre Parentwertart geänderten Werte erst relevant!
    'Die Wertart ist erst dann geändert, wenn sie nicht in der Liste mit den Wertart abhängigen Feldern aufscheint

    If Not oDiffRow Is Nothing Then
      ' Continues only if the diff holds at least one field outside gmarrChangeAssignedFieldIds. A
      ' diff of {"G0620","G0907"} returns here, while one that also holds "G0801" goes on. An
      ' empty diff also returns.
      If oDiffRow.Fields.Select(Function(oFM) oFM.FieldID).
                         Except(gmarrChangeAssignedFieldIds).
                         Any = False Then
        Return Nothing
      End If
    End If

    lStrInhaberID = ""
    ' The owner comes from the new row, else the old row, else stays empty.
    If Not oRowNew Is Nothing Then
      lStrInhaberID = oRowNew.Owner
    ElseIf Not oRowOld Is Nothing Then
      lStrInhaberID = oRowOld.Owner
    End If

    'Wenn es einen Parent zu der Wertart gibt, muss dieser in diesem Datum evaluiert und tlw. gebucht werden!
    lParentWertart = DataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsValueType)(lStrInhaberID & vbTab & lStrWertartID, {"G1"},
                                                                                              Function()
                                                                                                Return New clFondsValueType(DataBlock, DataBlock.QueryRow(New clRowIdentifier(lStrWertartID, lStrInhaberID, "G1"), False))
                                                                                              End Function)
    ' lParentWertart is the changed record's own value type, built on a cache miss from the "G1"
    ' row. A type that names itself as parent is rejected with an exception.
    If lParentWertart.ParentID = lStrWertartID Then
      Throw New mdGlobals.clLocalizedException("Die Wertart {0} hat sich selbst als Hauptwertart (Parent) eingetragen. Dies ist unzulässig, da es zu einer Rekursion führen würde", lStrWertartID)
    End If
    If String.IsNullOrEmpty(lParentWertart.ParentID) Then
      'Es gibt keine Hauptwertart in der aktuellen zu überprüfenden Wertart, hier ist es an sich schon vorbei.
      Return Nothing
    End If

    ' The parent type is loaded the same way, keyed by owner and parent ID.
    lHauptWertart = DataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of clFondsValueType)(lStrInhaberID & vbTab & lParentWertart.ParentID, {"G1"},
                                                                                                    Function()
                                                                                                      Return New clFondsValueType(DataBlock, DataBlock.QueryRow(New clRowIdentifier(lParentWertart.ParentID, lStrInhaberID, "G1"), False))
                                                                                                    End Function)

    'Dieser Code soll sicherstellen, dass in allen Episoden die einzige FondsWertart innerhalb eines Entstehungsdatum gebucht wird.
    Dim lQuerySelect As New clSQLQueryNew(xtbl.WE.Table)
    ' Finds the parent type's records under the parent's owner that share all four check field
    ' values of the changed record.
    For Each lStrFieldID In gmarrCheckFieldIds
      lQuerySelect.Where.Parts.Add(GetQueryCondition(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, lStrFieldID)))
    Next
    lQuerySelect.Where.AddSimplePart(New clRowData.clFieldData("G06G1", lHauptWertart.Key))
    lQuerySelect.Where.AddSimplePart(New clRowData.clFieldData("G0999", lHauptWertart.Owner))
    Dim lstrPcol As New Generic.List(Of clFondsValue)
    lQuerySelect.GetRowDataList(DataBlock).ForEach(Sub(row As clRowData)
                                                     lstrPcol.Add(New clFondsValue(DataBlock, DataBlock.GetRow(row, False)))
                                                   End Sub)
    Dim lPeriode As New clCalcTerms(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G062B").ValueString)
    ' If none exist for the record's own period, the "G062B" condition is swapped for the next
    ' greater term and the query is repeated. This stops at the first term that finds records, or
    ' once a yearly term has been tried. A record whose period is already yearly is never widened.
    Do While lstrPcol.Count = 0 AndAlso lPeriode.TermType <> clCalcTerms.enCalcTermTypes.enYearly
      Dim lnextPeriode = clCalcTerms.GreaterTerm(lPeriode)
      ' Find returns the first condition on "G062B", and Remove drops it, so only the widened term
      ' is matched.
      lQuerySelect.Where.Parts.Remove(lQuerySelect.Where.Parts.Find(Function(f) TypeOf f Is clSQLQueryNew.clCondition AndAlso TypeOf DirectCast(f, clSQLQueryNew.clCondition).Field Is mdFieldmap.FieldMap.Entry AndAlso DirectCast(DirectCast(f, clSQLQueryNew.clCondition).Field, mdFieldmap.FieldMap.Entry).FieldID = "G062B"))
      lQuerySelect.Where.AddSimplePart(New clRowData.clFieldData("G062B", lnextPeriode.Term))
      lQuerySelect.GetRowDataList(DataBlock).ForEach(Sub(row As clRowData)
                                                       lstrPcol.Add(New clFondsValue(DataBlock, DataBlock.GetRow(row, False)))
                                                     End Sub)
      lPeriode = lnextPeriode
    Loop
    ' With no match at any level, an unsaved fund value is built for the parent type from the
    ' record's check fields and "G0802", "G0810" and "G066A". Its period is the record's own, not
    ' a widened one.
    If lstrPcol.Count = 0 Then
      'Falls wir jetzt für die aktuelle Wertart keinen Wert finden, müssen wir uns einen ausborgen.
      'Egal welchen, der ist immer der gleiche (sowas darf es überhaupt pro Episode nur einmal geben!)
      Dim lFondsValue As New clFondsValue(DataBlock) With {.Owner = lStrInhaberID}
      For Each lStrFieldID In gmarrCheckFieldIds
        lFondsValue.SetField(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, lStrFieldID))
      Next
      lFondsValue.WertArt = lHauptWertart.Key
      lFondsValue.SetField(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G0802"))
      lFondsValue.SetField(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G0810"))
      lFondsValue.SetField(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G066A"))
      lstrPcol.Add(lFondsValue)
    End If


    'Erst jetzt bekommt das erste stichtagsbezogene FondsValue seinen Wert der Summe aller Wertarten.
    Dim ldecSumme As Decimal
    ldecSumme = 0

    ' Child types are the WA rows whose "G16G1" is the parent key and whose "G1999" is the
    ' parent's owner.
    Dim lQueryGuV As New clSQLQueryNew(xtbl.WA.Table)
    lQueryGuV.Where.AddSimplePart("G16G1", lHauptWertart.Key)
    lQueryGuV.Where.AddSimplePart("G1999", lHauptWertart.Owner)

    Dim lrowListGuV = lQueryGuV.GetRowDataList(DataBlock)
    For Each row In lrowListGuV
      'row ist ein Datensatz aus der Wertartabhängigkeit.  Ist also ein Accounting unter der ParentWertart
      Dim lGuv As New clFondsValueType(DataBlock, row)
      ' Child values are searched under the changed record's owner, not the parent's, with the
      ' same check fields and the child type's key.
      Dim lQuery As New clSQLQueryNew(xtbl.WE.Table)
      lQuery.Where.AddSimplePart("G0999", lStrInhaberID)
      For Each lStrFieldID In gmarrCheckFieldIds
        lQuery.Where.Parts.Add(GetQueryCondition(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, lStrFieldID)))
      Next
      lQuery.Where.AddSimplePart(New clRowData.clFieldData("G06G1", row.Key))

      ' When the parent record was found at a greater period than the record's, the single period
      ' condition is replaced by an IN list. That list holds the greater term and all its
      ' sub-terms down to the record's term type, so every child value inside the parent period is
      ' summed.
      If lstrPcol(0).Periode <> GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G062B").ValueString Then
        lQuery.Where.Parts.Remove(lQuery.Where.Parts.Find(Function(f) TypeOf f Is clSQLQueryNew.clCondition AndAlso TypeOf DirectCast(f, clSQLQueryNew.clCondition).Field Is mdFieldmap.FieldMap.Entry AndAlso DirectCast(DirectCast(f, clSQLQueryNew.clCondition).Field, mdFieldmap.FieldMap.Entry).FieldID = "G062B"))
        Dim lArr = GetCalcTermList(New clCalcTerms(lstrPcol(0).Periode), New clCalcTerms(GetFieldData(lType, oDiffRow, oRowNew, oRowOld, "G062B").ValueString).TermType)
        lQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("G062B", lArr.ToArray))
      End If
      Dim plist = lQuery.GetRowDataList(DataBlock)
      For Each wam In plist
        ' Each child's "G0801" is weighted by the child type's "G1804" when that has a value, else
        ' by 1. For example, values 100 and 50 with factors 2 and none sum to 250.
        ldecSumme += wam.FieldData("G0801").ValueDecimal * If(lGuv.GetFieldData("G1804").ValueDecimalNullable.HasValue, lGuv.GetFieldData("G1804").ValueDecimal, Decimal.One)
      Next
    Next

    For Each wam In lstrPcol
      ' A parent record flagged in "G0502" keeps its sum and adds a message. That message makes
      ' Run throw at the end, after the other parent records have already been saved.
      If wam.GetFieldData("G0502", DataBlock).ValueBoolean Then
        'Wenn der aktuelle Datensatz eine Schlussbuchung ist, dann darf das nicht angerührt werden ...
        oState.AppendLine(_T("#CXXX Die Summe konnt nicht aktualisiert werden."))
        Continue For
      End If
      wam.BuchungsSumme = ldecSumme
      ' Only for a type of exactly After|Delete: a zero sum on a parent record that was just built
      ' above is not saved, so no empty record is added.
      If lType = (clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso ldecSumme = Decimal.Zero AndAlso wam.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
        Continue For
      End If
      wam.Save()
    Next


    If oState.Length > 0 Then
      Throw New mdGlobals.clLocalizedException("Speichern fehlgeschlagen: {0}", vbCrLf + oState.ToString)
    End If
  End Function

  ''' <summary>
  ''' Same resolution as in clDataChangeEvent_File: the new row on a first insert, otherwise the
  ''' diff before the old row, and an empty field when the field is missing or there is no old row.
  ''' </summary>
  Private Function GetFieldData(lType As clDataChangeEventMgr.enChangeEventMessageType, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
    If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso Not oRowNew Is Nothing Then
      'Ersterfassung -> nur newData verwenden
      If Not oRowNew.ContainsField(strFieldID) Then
        Return New clRowData.clFieldData(strFieldID)
      Else
        Return oRowNew.FieldData(strFieldID)
      End If
    Else
      If Not oRowOld Is Nothing Then
        'Es kann nur oldData verwendet werden. Nur dann, wenn es in beiden nicht enthalten ist, diesen Wert 
        If Not oDiffRow Is Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then
          Return oDiffRow.FieldData(strFieldID)
        Else
          If Not oRowOld.ContainsField(strFieldID) Then
            Return New clRowData.clFieldData(strFieldID)
          Else
            Return oRowOld.FieldData(strFieldID)
          End If
        End If
      Else
        Return New clRowData.clFieldData(strFieldID)
      End If
    End If
  End Function

  ''' <summary>
  ''' An empty field matches rows where the column is empty or null, so a record with an unset check
  ''' field only finds partners that are also unset.
  ''' </summary>
  Private Function GetQueryCondition(oFieldData As clRowData.clFieldData) As ISQL
    If oFieldData.Empty Then
      Return New clSQLQueryNew.clConditionEmptyOrNull(oFieldData.FieldID)
    Else
      Return New clSQLQueryNew.clCondition(oFieldData, mdPublicEnums.enClause_Operator.Clause_Equals)
    End If

  End Function

  ''' <summary>
  ''' Collects the terms level by level, starting at oHighestCalcTerm and expanding each level
  ''' through LesserTerms. It stops when a level's type is the one directly below oMinCalcTermType,
  ''' whose terms are not added.
  ''' </summary>
  Private Function GetCalcTermList(oHighestCalcTerm As clCalcTerms, oMinCalcTermType As clCalcTerms.enCalcTermTypes, Optional nYearBound As Integer = Integer.MinValue) As Generic.List(Of String)
    Dim lTermList As New Generic.List(Of String)

    'Die Grenzen höher/niedriger sind bei Monatsabschnitte anders als bei Wochen
    If oHighestCalcTerm.TermType = clCalcTerms.enCalcTermTypes.enMonthly Then
      nYearBound = oHighestCalcTerm.FirstDate.Year
    ElseIf oHighestCalcTerm.TermType = clCalcTerms.enCalcTermTypes.enWeekly _
      OrElse oHighestCalcTerm.TermType = clCalcTerms.enCalcTermTypes.enTwoWeekly _
      OrElse oHighestCalcTerm.TermType = clCalcTerms.enCalcTermTypes.enFourWeekly Then
      'It is weekly, we need year
      nYearBound = mdTypes.MakeInt(oHighestCalcTerm.Term.Substring(0, 4))
    End If

    Dim lNextLevel As New Generic.List(Of clCalcTerms)
    lNextLevel.Add(oHighestCalcTerm)
    Do While lNextLevel.Count > 0 AndAlso lNextLevel.Item(0).TermType <> clCalcTerms.LesserTermType(oMinCalcTermType)
      Dim oNextNextLevel As New Generic.List(Of clCalcTerms)
      lNextLevel.ForEach(
        Sub(oTerm As clCalcTerms)
          lTermList.Add(oTerm.Term)
          oNextNextLevel.AddRange(clCalcTerms.LesserTerms(oTerm, nYearBound))
        End Sub)
      lNextLevel.Clear()
      lNextLevel.AddRange(oNextNextLevel)
      oNextNextLevel.Clear()
      ' Daily terms are added as soon as their level is produced, before the loop condition is
      ' tested again.
      If lNextLevel.Count > 0 AndAlso lNextLevel(0).TermType = clCalcTerms.enCalcTermTypes.enDaily Then
        lNextLevel.ForEach(Sub(oTerm As clCalcTerms) lTermList.Add(oTerm.Term))
      End If
    Loop

    Return lTermList
  End Function
End Class


''' <summary>
''' Reacts to change events that carry the Delete flag by calling clMoneyLaundering.ArchiveCase with
''' the old row's "B0403", but only when WorldCheckOneAvailable reports true.
''' </summary>
Public Class clDataChangeEvent_WorldCheckOneAdressDelete
  Inherits clDataChangeEventMgr.clMessage
  Private vb As clVBA

  Public Sub New()
  End Sub

  Public Sub New(vb As clVBA)
    Me.vb = vb
  End Sub

  Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
    ' Any error is shown through ShowError and swallowed, so the delete itself is never blocked.
    ' Run returns Nothing because no value is assigned.
    Try
      If (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) <> 0 AndAlso clMoneyLaundering.WorldCheckOneAvailable() Then
        clMoneyLaundering.ArchiveCase(oRowOld.FieldData("B0403").ValueString)
      End If
    Catch ex As Exception
      'Nur ein ausgehängter Worldcheck ist besser als gar keiner ;-)

      ShowError(ex, _T(""))

    End Try
  End Function
End Class
