' Defines the enumerations that control fund calculations, with German display texts in
' Description attributes, plus two helpers. ShowModuleConfig picks the custom form of the chosen
' calculation module and fills a dialog from an XML-serialized dictionary. It returns the edited
' values as XML, or Nothing if the module is unknown or the dialog is not confirmed.
' RunFondsCalcForSingleContract copies a template calc item for one contract and finds or creates
' the calc run for the period of the valuta date. It then saves the item, gathers recipients and a
' transaction set, and starts a mass calculation.
Imports System.ComponentModel

Public Module mdFondsCalc
    ''' <summary>
    ''' Numbering starts at 10, so later members are 11 through 15 implicitly; inserting a member in
    ''' the middle shifts the numbers of all members after it.
    ''' </summary>
    Enum enGewinnMode
        <Description("Gebühren")> enFondsGebuehren = 10
        <Description("Gewinne")> enGewinnVerteilung
        <Description("Verzinsung")> enVerzinsung
        <Description("Entnahme")> enEntnahme
        <Description("Forderungen")> enForderungen
        <Description("Anteilskauf")> enAnteilskauf
    End Enum

    ''' <summary>
    ''' Module values go in steps of 100 and are set explicitly, so their order here does not affect
    ''' their numbers.
    ''' </summary>
    Enum enCalcModule
        <Description("Steuer DE EStG 15")> enModuleTaxDeEstg15 = 100
        <Description("Steuer DE KeSt/Soli/KiSt")> enModuleTaxDeKeSt = 200
        <Description("Abschreibung")> enModuleDepreciation = 300
        <Description("Anteilskauf")> enModuleSharePurchase = 400
    End Enum

    Public Function GetCalcPrefix(lMode As enGewinnMode) As String
        Return mdTools.GetDescription(lMode)
    End Function

    Public Function ShowModuleConfig(oDataBlock As clDataBlock, Parent As Form, oFillBase As clRowIdentifier, nModule As enCalcModule, strXML As String) As String
        Dim strFormName As String = ""
        Dim dicData As Dictionary(Of String, Object)
        Dim dlg As frmCustomFormDialog
        ' Each module class is built with Nothing only to read its CustomFormName; an unknown
        ' module returns Nothing before any XML is parsed or a dialog is shown.
        Select Case nModule
            Case enCalcModule.enModuleTaxDeEstg15
                strFormName = New clFondsCalcModuleTaxDeEstg15(Nothing).CustomFormName
            Case enCalcModule.enModuleTaxDeKeSt
                strFormName = New clFondsCalcModuleTaxDeKest(Nothing).CustomFormName
            Case enCalcModule.enModuleDepreciation
                strFormName = New clFondsCalcModuleAbschreibung(Nothing).CustomFormName
            Case enCalcModule.enModuleSharePurchase
                strFormName = New clFondsCalcModuleSharePurchase(Nothing).CustomFormName
            Case Else
                Return Nothing
        End Select
        ' The stored configuration XML becomes a dictionary that pre-fills the dialog controls.
        dicData = clSerializer.DeserializeDictionaryStringObjectXml(strXML)
        dlg = New frmCustomFormDialog(oDataBlock, strFormName, _T("Konfiguration bearbeiten"), "", True, False, Nothing, False, False)
        ' Only OK serializes the control data back to XML; every other result returns Nothing, the
        ' same value as for an unknown module.
        Select Case dlg.ShowAndFill(oFillBase, True, dicData, Parent)
            Case DialogResult.OK
                Return clSerializer.SerializeXml(dlg.GetControlData)
            Case Else
                Return Nothing
        End Select
    End Function

    Enum enGewinnCalcType
        <Description("Salden/Buchungen")> enSaldo = 0
        <Description("Feld")> enField
        <Description("Formel")> enFormula
        <Description("Werte")> enValues
        <Description("Modul")> enModule
        <Description("Import/neue Werte")> enImport
        <Description("Transaktionen")> enTransaction
        <Description("Anteilsart")> enShareType
    End Enum

    ''' <summary>
    ''' Explicit values are out of declaration order: enMonthly is 2 and enYearly is 3, so the
    ''' implicit enSaldoEnd becomes 4 and enCode becomes 5, while the two later daily modes are
    ''' pinned to 6 and 7.
    ''' </summary>
    Enum enGewinnCalcMode
        <Description("Tägl. Verzinsung (act/act, Kalendertage)")> enDaily = 0
        <Description("Tägl. Verzinsung (30/360, incl. Zugangstag)")> enDaily360 = 1
        <Description("Tägl. Verzinsung (30/360, ohne Zugangstag)")> enDaily360_2 = 6
        <Description("Tägl. Verzinsung (act/360, ohne Zugangstag, Eurozinsmethode)")> enDailyAct360_Euro = 7
        <Description("Monatliche Verzinsung")> enMonthly = 2
        <Description("Jährliche Verzinsung")> enYearly = 3
        <Description("Endstand")> enSaldoEnd
        <Description("individuelle Berechnung per Modul")> enCode
    End Enum

    Enum enEqualizingMode
        <Description("Gesamte Laufzeit")> enTotal = 0
        <Description("Jedes Jahr")> enYearByYear
    End Enum

    Enum enZinsZeitraum
        <Description("Jahreszins")> enYearly = 0
        <Description("Zeitraum")> enPeriod
    End Enum

    Enum enRundungsMode
        <Description("kaufm. Rundung")> enNormal = 0
        <Description("abrunden")> enFloor
        <Description("aufrunden")> enCeiling
    End Enum

    Public Function RunFondsCalcForSingleContract(oDataBlock As clDataBlock, oProgress As clProgressCallback, ByVal riCalcItemToCopy As clRowIdentifier,
                                dValutaDate As Date,
                                oContract As clContract, Optional oSetIDs() As clRowIdentifier = Nothing) As clFondsCalcItem
        Dim oTemplate As New clFondsCalcItem(oDataBlock, riCalcItemToCopy)
        Dim oCalcProfileRow As clRowData
        Dim strCalcRunID As String
        Dim oCalcTerms As clCalcTerms
        Dim oCurrentCalcRun As clFondsCalcRun

        oCalcProfileRow = oDataBlock.GetRow(New clRowIdentifier(oTemplate.Run.CalcProfile, oTemplate.Run.Owner, "6F"), True)
        ' The integer from profile field 6F806, together with the valuta date, yields the Term,
        ' FirstDate and LastDate used for the run lookup and the item's period.
        oCalcTerms = New clCalcTerms(oCalcProfileRow.FieldData("6F806").ValueInteger, dValutaDate)
        'find calc run matching the required valuta
        strCalcRunID = CStr(oDataBlock.GetDom("6H000", enDOMFunction.DOMFirst, New Collection From {
                            New Object() {"6H66F", oCalcProfileRow.Key},
                            New Object() {"6H62B", oCalcTerms.Term}}))
        ' No run exists for this profile key and term, so a new ID comes from the counter. The
        ' template's run row is cloned with the new term and saved, so the item below can point to
        ' it.
        If String.IsNullOrEmpty(strCalcRunID) Then
            strCalcRunID = xtbl.BL.Table.GetCounterValue(oDataBlock)
            'no calc run of required term found, create a new one
            oCurrentCalcRun = New clFondsCalcRun(oDataBlock, oTemplate.Run.Row.CloneForAddNew(strCalcRunID))
            oCurrentCalcRun.SetField("6H62B", oCalcTerms.Term)
            oCurrentCalcRun.Save(oDataBlock)
        End If
        'now create a new calc item based on the template
        Dim oCalcItem As New clFondsCalcItem(oDataBlock, oTemplate.Row.CloneForAddNew(xtbl.BR.Table.GetCounterValue(oDataBlock)))
        ' The item is attached to the found or new run, under the template run's owner.
        oCalcItem.RunIdentifier = New clRowIdentifier(strCalcRunID, oTemplate.Run.Owner, "6H")
        With oCalcItem
            ' The clone carries the template's transaction ID, so it is cleared before the first
            ' save; a fresh ID is assigned after saving.
            .TransaktionsID = Nothing
            .Startdatum = oCalcTerms.FirstDate
            .Enddatum = oCalcTerms.LastDate
            ' The booking date is set to the end of the calculated period.
            .Buchungsdatum = oCalcTerms.LastDate
            .FilterVertragsNr = oContract.VertragsNr
            .Owner = oContract.Owner

            ' The item is saved first; recipients and date differences are then computed on the
            ' stored item.
            .Save(oDataBlock)
            .QueryRecipients()
            .CalcDateDiffs()
            .TransaktionsID = GetNextTransactionSet(oDataBlock)
            'create places in calctransactionset
            .TransaktionsSet = clFondsTransactionSet.StoreTransactionSet(oDataBlock, .TransaktionsID.Value,
                                                                                       .Modus, .Owner)
            'run calculation
            Dim moCalc As New clFondsCalcMassAction(oDataBlock, oProgress, .Recipients, oCalcItem, False, oSetIDs)
            moCalc.Start()
            Return oCalcItem
        End With
    End Function

End Module
