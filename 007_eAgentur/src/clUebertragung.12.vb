' Declares the enumerations that classify a transfer: its category, acquisition type, payment type
' and effective date, each member carrying a German display label through the Description
' attribute from System.ComponentModel.
Imports System.ComponentModel

Partial Public Class clUebertragung

    Inherits clRowObjectsBase

    ''' <summary>
    ''' Values are explicit with gaps (0, 1, 5, 9, 10), so stored numbers must keep these exact
    ''' values, not member order.
    ''' </summary>
    Public Enum enTransferCategory
        <Description("Umschreibung")> enTransfer = 0
        <Description("Zusammenführung")> enCombination = 1
        <Description("Herabsetzung")> enReduction = 5
        <Description("Beendigung")> enFinalization = 9
        <Description("Auszahlung Bankkonto")> BankAccount_PayOut = 10

    End Enum

    Public Enum enAcquisitionType
        <Description("Ersterwerb")> enFirstBuyer = 0
        <Description("Nacherwerb")> enSecondBuyer = 1
        ''' <summary>
        ''' The same label uses value 9 in enTransferPayType.
        ''' </summary>
        <Description("wie Rechtsvorgänger")> enPredecessor = 9

    End Enum

    Public Enum enTransferPayType
        <Description("Entgeltlich")> enPayed = 0
        <Description("Unentgeltlich")> enNonPayed = 1
        <Description("wie Rechtsvorgänger")> enPredecessor = 9
    End Enum

    ''' <summary>
    ''' Unlike the other enumerations, these values run without gaps from 0 to 5.
    ''' </summary>
    Public Enum enTransferDate
        <Description("zum ursprünglichen Buchungsdatum")> enOriginalDate = 0
        <Description("zum Vertrags-Übergang")> enContractTransition = 1
        <Description("zum Ergebnis-Übergang")> enResultTransition = 2
        <Description("zum Entnahme-Übergang")> enReturnTransition = 3
        <Description("zum Monats-Ende")> enEndOfMonth = 4
        <Description("zum Jahres-Ende")> enEndOfYear = 5
    End Enum


End Class
