''' <summary>
''' Handle-Class zum speichern von Daten. Sollte kein automatischer Abgleich zwischen BaseOrg, Current und New funktionieren, kann über
''' die automatische Zusammenführungs Funktion eine Manuelle ausgelößt werden.
''' BaseOrg: Ursprüngliche Daten. Kann Nothing sein, wenn kein Originaldatensatz vorhanden ist.
''' Current: Aktuelle bereits verarbeitete Daten. Kann BaseOrg sein, wenn BaseOrg Nothing ist oder noch keine Daten verarbeitet wurden
''' New: Noch unverarbeitete Daten mit Änderungen.
''' </summary>
Public Class clSaveMergeConflict
    Inherits clManagedClassWithIdentifier

    Public BaseData As clRowData
    Public CurrentData As clRowData
    Public NewData As clRowData

    Public ResultData As clRowData

    Sub New(ByVal DataBlock As clDataBlock, _
            ByVal oBaseData As clRowData, _
            ByVal oCurrentData As clRowData, _
            ByVal oNewData As clRowData)
        MyBase.New(DataBlock)

        BaseData = oBaseData
        CurrentData = oCurrentData
        NewData = oNewData

        Identifier = oBaseData.Identifier
    End Sub

    Dim FieldsChangedBoth As New List(Of FieldMap.Entry)

    ''' <summary>
    ''' Return FALSE wenn Konflikte im Merge vorhanden sind
    ''' </summary>
    Function AutoSolve() As Boolean
        'Diff zwischen Base und Current suchen um zu prüfen, welche Felder in Current verändert wurden.
        Dim oDiff As clRowData = CurrentData.Diff(BaseData, False, False)

        'Diff zwischen Base und New suchen um zu prüfen, welche Felder in New verändert wurden.
        Dim oDiffNew As clRowData = NewData.Diff(BaseData, False, False)

        ResultData = CurrentData.Clone()

        For Each oTestField As FieldMap.Entry In oDiffNew.Fields.Where(Function(oField) Not oField.IsSpecialField)
            'Abfrage ob in versionCurrent das betroffene Feld im Diff gefunden wird
            'Wenn nicht wurde nur in New geändert und kann direkt in übernommen werden
            If oDiff.ContainsField(oTestField) Then
                'Änderung sowohl in Current als auch in New vorhanden. Konflikt!
                'Feldinhalt in immer beide gleich? (Wenn ja wird es nicht als veränderung in Current oder meist noch ID führen)

                Dim bValuesEqual As Boolean = True
                If NewData.FieldData(oTestField, Nothing).Value Is Nothing Then
                    bValuesEqual = CurrentData.FieldData(oTestField, Nothing).Value Is Nothing
                Else
                    bValuesEqual = NewData.FieldData(oTestField, Nothing).Value.Equals(CurrentData.FieldData(oTestField, Nothing).Value)
                End If

                If Not bValuesEqual Then
                    'Inhalt der veränderten Felder ist unterschiedlich -> Konflikt!
                    FieldsChangedBoth.Add(oTestField)
                End If
            Else
                'Feld nur in new verändert -> direkt übernehmen
                ResultData.SetFieldData(NewData.FieldData(oTestField, Nothing))
            End If
        Next

        Return FieldsChangedBoth.Count = 0
    End Function

    ''' <summary>
    ''' Dialog mit allen Unterschieden anzeigen, und eine Abfrage stellen, mit welcher der (variklierten) Felder gespeichert werden soll,
    ''' um Merge-Konflikt zu lösen
    ''' </summary>
    Sub ShowMergeDialog()
        'Alle Datenquery-Werte zu Inhalt machen, wenn Merge-Konflikt aus Datenquery-Wert entsteht, man sieht sonst nur ID 
        ResultData.RemoveQueryData()
        ResultData.SetQueryData()
        ResultData.Save(DataBlock, Nothing, Nothing)
        ResultData.RemoveQueryData()
        ResultData.SetQueryData()

        ResultData.RemoveQueryData()
        NewData.SetQueryData()

        'Conflikt für resultData erstellen
        Dim oConflict As New clMergeConflict(DataBlock, ResultData, NewData, clMergeConflict.enConflictType.enMergeForChangeRequest)

        Dim oFrm As New frmConflictManager
        oFrm.Init(New List(Of clMergeConflict)(New clMergeConflict() {oConflict}), False, _T("", Nothing), If(IsNotEmpty(ResultData.ModifiedBy), _TF("Änderungen vom Benutzer {0} mit aktuellen Änderungen vergleichen. (Die Felder wurden von beiden Benutzern verändert)", ResultData.ModifiedBy), _T("", Nothing)))
        oFrm.ShowDialog()

    End Sub
End Class
