' Maps rows of Agentur_SM_SteuerMerkmale onto typed properties through FieldID attributes and
' looks up entries for a member or address row. FindEntrys selects rows by type and date,
' FindEntry takes the first of them, and the shared GetValue and GetUnit build on FindEntry. KiSt
' entries report KiStSatz in percent, while every other type reports CalcValue with CalcUnit.
Imports mimevel.common.Exceptions

Public Class clSteuermerkmale
    Inherits clRowObjectsBase

    'NV = Namensverzeichnis
    Public Const cstrMerkmalsTypKiSt = "KiSt"
    ''' <summary>
    ''' FSA and NV take the same path as any other non-KiSt type: the date-window query and
    ''' CalcValue/CalcUnit.
    ''' </summary>
    Public Const cstrMerkmalsTypFSA = "FSA"
    Public Const cstrMerkmalsTypNV = "NV"

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Every FieldID below starts with this B5 prefix.
            Return "B5"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, strID As String, strOwner As String)
        MyBase.New(DataBlock, New clRowIdentifier(strID, strOwner, xtbl.SM.Table))
    End Sub


    ''' <summary>
    ''' FindEntrys uses this overload to wrap each row it has loaded.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    <FieldID("B5610")> Public Property MgNr As String
    <FieldID("B56B0")> Public Property AddressID As String
    <FieldID("B5621")> Public Property Product As String
    <FieldID("B5802")> Public Property Typ As String
    <FieldID("B5800")> Public Property ValidFrom As Date?
    <FieldID("B5801")> Public Property ValidUntil As Date?
    <FieldID("B5803")> Public Property KiStSatz As Decimal?
    <FieldID("B5804")> Public Property KiStOrg As String
    <FieldID("B5805")> Public Property KiStFehler As String
    <FieldID("B5806")> Public Property CalcValue As Decimal?
    <FieldID("B5807")> Public Property CalcUnit As String

    ''' <summary>
    ''' Returns Nothing on no match. Both queries sort by SM_ValidFrom descending, so the entry with
    ''' the latest start date is chosen.
    ''' </summary>
    Public Shared Function FindEntry(oDataBlock As clDataBlock, strTyp As String, rid As clRowIdentifier, gueltigZum As Date) As clSteuermerkmale
        Return FindEntrys(oDataBlock, strTyp, rid, gueltigZum).FirstOrDefault
    End Function

    Public Shared Function FindEntrys(oDataBlock As clDataBlock, strTyp As String, rid As clRowIdentifier, gueltigZum As Date) As List(Of clSteuermerkmale)
        If rid.IsEmpty Then
            Throw New MimevelException("clSteuermerkmale.FindEntry: Die rid ist leer")
        End If

        ' Only table 10 and B0 identifiers are accepted. The KiSt query matches table 10 keys
        ' against SM_MgNr and B0 keys against SM_AddressID. The other query always matches
        ' SM_AddressID.
        If rid.TableID <> "10" AndAlso rid.TableID <> "B0" Then
            Throw New MimevelException("Keine Steuermerkmale für Tabelle " & rid.TableID)
        End If


        Dim aryRows As List(Of clRowData) = Nothing

        If strTyp = cstrMerkmalsTypKiSt Then
            ' Any date in year Y gives 1 January of Y+1, so entries starting anywhere in Y, or on
            ' that following New Year's day, qualify.
            Dim dtStichtag As New Date(gueltigZum.Year + 1, 1, 1)
            ' Quotes in the key are doubled before it is embedded. SM_ValidUntil is not checked
            ' here, so the latest start up to the cutoff wins.
            aryRows = oDataBlock.GetDataEngine.GetRowDataList("SELECT * FROM Agentur_SM_SteuerMerkmale WHERE  SM_Typ='" & strTyp & "' AND " & If(rid.TableID = "10", "SM_MgNr", "SM_AddressID") & "='" & rid.Key.Replace("'", "''") & "'  AND SM_ValidFrom <= " & New clRowData.clFieldData("B5800", dtStichtag).GetSQL("", "") & "ORDER BY SM_ValidFrom DESC", Nothing, True, True)
        Else
            ' @ValidAt must lie inclusively between the start and end dates. A missing bound
            ' becomes one day beyond @ValidAt, so an open end never excludes the row.
            Dim sql As String = <sql>
									SELECT *
									FROM Agentur_SM_SteuerMerkmale
									WHERE SM_Typ = @Typ
										AND SM_AddressID = @AddressId
										AND @ValidAt BETWEEN IsNull(SM_ValidFrom, DateAdd(d, -1, @ValidAt)) AND IsNull(SM_ValidUntil, DateAdd(d, 1, @ValidAt))
										ORDER BY SM_ValidFrom DESC
								   </sql>.Value

            Dim lstParams As New List(Of Data.Common.DbParameter)
            lstParams.Add(DBLayer.NewParameter("Typ", strTyp))
            lstParams.Add(DBLayer.NewParameter("AddressId", rid.Key))
            lstParams.Add(DBLayer.NewParameter("ValidAt", gueltigZum))
            aryRows = oDataBlock.GetDataEngine.GetRowDataList(sql, lstParams.ToArray(), True, True)
        End If

        Dim lstRet As New List(Of clSteuermerkmale)
        ' If no rows are returned, the result is an empty list, never Nothing.
        If aryRows IsNot Nothing Then
            For Each row As clRowData In aryRows
                lstRet.Add(New clSteuermerkmale(oDataBlock, row))
            Next
        End If

        Return lstRet
    End Function

    ''' <summary>
    ''' Ruft den eigentlichen Wert aus dem MerkmalsSatz ab (entweder KiStSatz oder rechnerischen Wert).
    ''' </summary>
    ''' <returns>Immer der Satz oder Steuermerkmal vom richtigen Typ</returns>
    Public Function GetValue() As Double?
        ' The Decimal? fields are converted to Double? on return. An empty field yields Nothing.
        If Typ = cstrMerkmalsTypKiSt Then
            Return KiStSatz
        Else
            Return CalcValue
        End If
    End Function

    ''' <summary>
    ''' Ruft den eigentlichen Wert aus dem MerkmalsSatz ab (entweder KiStSatz oder rechnerischen Wert).
    ''' </summary>
    ''' <returns>Immer der Satz oder Steuermerkmal vom richtigen Typ</returns>
    Public Shared Function GetValue(oDataBlock As clDataBlock, strTyp As String, rid As clRowIdentifier, gueltigZum As Date) As Double?
        Dim oMM = FindEntry(oDataBlock, strTyp, rid, gueltigZum)

        ' Unlike the instance version, a missing entry yields 0, although a found entry can still
        ' yield Nothing.
        If oMM Is Nothing Then
            Return 0
        Else
            ' FindEntrys filters on SM_Typ, so strTyp matches the found entry's own Typ.
            If strTyp = cstrMerkmalsTypKiSt Then
                Return oMM.KiStSatz
            Else
                Return oMM.CalcValue
            End If
        End If
    End Function

    ''' <summary>
    ''' Ruft die Einheit des Wertes eines Steuermerkmals ab (DejaVu!?)
    ''' </summary>
    ''' <returns>Die Einheit des Wertes (bei KiSt immer %)</returns>
    Public Function GetUnit() As String
        ' KiSt values are reported in percent whatever CalcUnit holds.
        If Typ = cstrMerkmalsTypKiSt Then
            Return "%"
        Else
            Return CalcUnit
        End If
    End Function

    ''' <summary>
    ''' Ruft die Einheit des Wertes eines Steuermerkmals ab (DejaVu!?)
    ''' </summary>
    ''' <returns>Die Einheit des Wertes (bei KiSt immer %)</returns>
    Public Shared Function GetUnit(oDataBlock As clDataBlock, strTyp As String, rid As clRowIdentifier, gueltigZum As Date) As String
        Dim oMM = FindEntry(oDataBlock, strTyp, rid, gueltigZum)

        ' A missing entry gives Nothing here, whereas GetValue returns 0 for the same case.
        If oMM Is Nothing Then
            Return Nothing
        Else
            If strTyp = cstrMerkmalsTypKiSt Then
                Return "%"
            Else
                Return oMM.CalcUnit
            End If
        End If
    End Function
End Class
