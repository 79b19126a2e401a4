' Maps a row of table 07 to typed place properties, from country down to coordinates and postcode,
' through FieldID attributes, and guards saving. Save ignores entries without a postcode. It also
' ignores new entries whose postcode and country already exist, and hands all others to the base
' save.
Option Explicit On
Option Strict On

Namespace xtbl
Public Class clGeoDBEntry
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "07"
        End Get
    End Property


    Sub New()
        MyBase.New
    End Sub

    Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("07800")>
    Public Property Staat As String
    <FieldID("07801")>
    Public Property Bundesland As String
    <FieldID("07802")>
    Public Property Regierungsbezirk As String
    <FieldID("07803")>
    Public Property Landkreis As String
    <FieldID("07804")>
    Public Property Verwaltung As String
    <FieldID("07805")>
    Public Property Ort As String
    <FieldID("07806")>
    Public Property Ortsteil As String
    <FieldID("07807")>
    Public Property Gemeindeteil As String
    <FieldID("07808")>
    Public Property AndererOrt As String
    <FieldID("07809")>
    Public Property Laengengrad As Double
    <FieldID("07810")>
    Public Property Breitengrad As Double
    <FieldID("07811")>
    Public Property Autokennzeichen As String
    <FieldID("07812")>
    Public Property PLZ As String

    Public Function CheckExistance() As Boolean
        ' Counts places with the same PLZ and Staat. Missing values compare as empty strings, and
        ' single quotes are doubled, so "D'Or" becomes 'D''Or' in the query.
        Return 0 < DataBlock.DataEngine.GetIntFromQuery(String.Format("SELECT Count(*) FROM Common_OR_Orte WHERE OR_PLZ = '{0}' AND OR_Staat = '{1}'", If(PLZ, "").Replace("'", "''"), If(Staat, "").Replace("'", "''")), False, Nothing)
    End Function

    Public Overrides Function Save(Optional strUserName As String = Nothing) As String
        ' Returning Nothing here means no save took place, the same result as for a duplicate.
        If String.IsNullOrEmpty(PLZ) Then Return Nothing
        If Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
            ' Only new rows are checked; an existing row is saved even if another row has the same
            ' postcode and country.
            If CheckExistance() Then Return Nothing

        End If
        Return MyBase.Save(strUserName)
    End Function
End Class
End Namespace
