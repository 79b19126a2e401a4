Imports System.ComponentModel
Namespace Global.eAgentur.Meldewesen

Public Module mdReporting


    ''' <summary>
    ''' Description holds the display text. Values of 1000 and above are the test variants of
    ''' the submission types.
    ''' </summary>
    Public Enum enSubmissionType

        ''' <summary>
        ''' enUnknown is -1 so it stays separate from enNothing, which is 0 and therefore the
        ''' value of an unset variable of this type.
        ''' </summary>
        <Description("Unbekannt")>
        enUnknown = -1

        <Description("")>
        enNothing = 0
        ''' <summary>
        ''' Der Bericht wird übermittet, weil er neu erstellt wurde 
        ''' </summary>
        <Description("Neu")>
        enNewReport = 1
        ''' <summary>
        ''' Versenden wenn Bericht zu korrigierten oder angepasst wurde (Fälligkeit der periode ist noch nicht erreicht)
        '''  Durch Anpassung an der alten Meldung und mit gleicher delivery ID können diese dann storniert werden
        ''' </summary>
        <Description("Korrektur")>
        enPatchReport = 50

        ''' <summary>
        ''' Bericht wurde geändert nachdem er eingereicht wurde, wird versendet, wenn eine bereits versendete Meldung geändert wird. Diese Meldung kann mit der gleichen Delivery ID nicht verändert werden
        ''' </summary>
        <Description("Änderung")>
        enPatchCorrectReport = 60

        ''' <summary>
        ''' Die Meldung soll storniert werden und ist falsch eingegangen, Der Bericht wird dann storniert wenn ein Bericht nachträglich gelöscht wird und wenn ein Bericht in Elster gemeldet nachträglich nicht gemeldet werden muss
        ''' </summary>
        <Description("Storno")>
        enStornoReport = 100

        ''' <summary>
        ''' Soll Daten löschen: Die Meldung wird entfernt, wenn die Elster-Meldung Aufgrund einer fehlenden Steuernummer abgelehnt wurde sind die DS im Elster DB noch vermerkt. Wenn die DS aber nun irgendwie unbrauchbar ist, soll sie gelöscht werden.
        ''' </summary>
        <Description("Löschung")>
        enDeleteReport = 150

        <Description("Neu (Test)")>
        enTestNewReport = 1000
        <Description("Korrektur (Test)")>
        enTestPatchReport = 1050
        <Description("Änderung (Test)")>
        enTestPatchCorrectReport = 1060
        <Description("Storno (Test)")>
        enTestStornoReport = 1100
        <Description("Löschung (Test)")>
        enTestDeleteReport = 1150
    End Enum


    ''' <summary>
    ''' Only German numbers are changed. A 12-character number gets a "0" inserted at index 4,
    ''' for example "123456789012" becomes "1234056789012". The length is counted as given, with
    ''' no separators removed.
    ''' </summary>
    Public Function FixTaxNumberForTransmitting(strTaxNumber As String, strCountryCode As String) As String

        ' A null or empty country code or tax number is returned unchanged.
        If String.IsNullOrEmpty(strCountryCode) Then
            Return strTaxNumber
        End If
        If String.IsNullOrEmpty(strTaxNumber) Then
            Return strTaxNumber
        End If

        ' ToUpper makes the country match case-insensitive, so "de" also matches.
        Select Case strCountryCode.ToUpper
            Case "DE"
                If strTaxNumber.Length = 12 Then
                    Return strTaxNumber.Insert(4, "0")
                End If
            Case Else
                Return strTaxNumber
        End Select
        ' This line is reached only for DE numbers whose length is not 12.
        Return strTaxNumber

    End Function

End Module
End Namespace
