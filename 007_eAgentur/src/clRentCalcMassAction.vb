' Sets up a mass action over real-estate row identifiers and turns rent-calculation filters into
' the unit-level assets they cover. The constructor hands the identifier list, progress callback,
' test flag and the FondsCalcMaxThreads setting to the generic base. RunnerFactory supplies a
' runner for a given number and set of IDs. GetAssets turns the comma-separated ID lists of a
' clRentCalcItem into four SQL subqueries and feeds them into one recursive query that walks from
' matched assets down to the assets nested under them. It then wraps each resulting row in a
' clCalcableAsset keyed by its Key.
Imports mimevelSQL

''' <summary>
''' Pseudoklasse für MassAction für DatenMassnahmen
''' </summary>
Public Class clRentCalcMassAction
    Inherits clMassAction(Of clAssetImmo)


#Region "Konstruktoren"
    Public Sub New(oDataBlock As clDataBlock,
                   oProgress As clProgressCallback,
                   oList As IEnumerable(Of clRowIdentifier),
                   oAdditionalInfos As clAssetImmo,
                   bTestMode As Boolean,
                   oSetIDs As clRowIdentifier())

        ' FondsCalcMaxThreads is read once here, and its value at construction time is passed to
        ' the base together with the literal 100 and the set IDs.
        MyBase.New(oDataBlock, oProgress, oList, oAdditionalInfos, bTestMode, 100, mdGlobals.Settings.DBProps.FondsCalcMaxThreads.Value, oSetIDs)
    End Sub
#End Region

#Region "Massnahmen-Implementationen"

    ''' <summary>
    ''' Each call creates a fresh runner bound to this action, its AdditionalInfos and the given
    ''' number and set IDs. Nothing is cached here.
    ''' </summary>
    Public Overrides Function RunnerFactory(lNumber As Integer, oSetIDs As clRowIdentifier()) As clMassActionRunner

        Return New clRentCalcMassActionRunner(Me, Me.AdditionalInfos, lNumber, oSetIDs)
    End Function

    Public Shared Sub RunTest(oDataBlock As clDataBlock,
                              oProgress As clProgressCallback,
                              oRealEstate As clAssetImmo)
    End Sub
#End Region

#Region "Funktionen"


    ''' <summary>
    ''' Returns the matched assets keyed by Key, limited to rows whose IA_AssetType is 'unit'. If
    ''' every filter in oInput is empty, the query still runs, with only the placeholder subqueries.
    ''' </summary>
    Private Function GetAssets(oDataBlock As clDataBlock,
                               oInput As clRentCalcItem) As Dictionary(Of String, clCalcableAsset)

        Dim dicAssets = New Dictionary(Of String, clCalcableAsset)
        Dim dicSources = New Dictionary(Of String, clSQLQueryNew)

        ' A placeholder stays in place whenever its filter is empty, so the WITH clause always
        ' receives four well-formed subqueries that each return one column.
        Dim strFondsIds As String = " SELECT '' AS ID "
        Dim strManagementCompanyIds As String = " SELECT '' AS ID "
        Dim strRealestateIds As String = " SELECT '' AS ID "
        Dim strPropertiesIds As String = " SELECT '' AS ID "

        'fonds
        If mdTools.IsNotEmpty(oInput.ImmoFonds) Then
            Dim oSqlFonds = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
            oSqlFonds.From.AddTable(xtbl.MO.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSqlFonds.From.AddTable(xtbl.MU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSqlFonds.From.AddTable(xtbl.IA.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("L0", "H1", "L0999", "H16H0", "L0999", "H16H0", Nothing, True, False, True, False, False, False))
            oSqlFonds.Fields.Add("L0000")
            ' This condition splits with RemoveEmptyEntries, so an input of "a,,b" gives two IDs
            ' here.
            oSqlFonds.Where.Parts.Add(New clSQLQueryNew.clConditionIn("21999", oInput.ImmoFonds.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
            dicSources.Add("fondsIds", oSqlFonds)

            Dim strFondsIdInStatement As New Text.StringBuilder

            ' The raw IN list is split without removing empty entries, and each ID has its single
            ' quotes doubled before it is quoted. For example, "x,o'k" becomes " 'x'  ,  'o''k' ".
            For Each strID As String In oInput.ImmoFonds.Split(","c)
                If strFondsIdInStatement.Length > 0 Then
                    strFondsIdInStatement.Append(" , ")
                End If

                strFondsIdInStatement.Append(String.Format(" '{0}' ", strID.Replace("'", "''")))
            Next

            ' Selects assets owned by the structure entries of mandators whose product matches a
            ' product whose PR_Owner is in the given list.
            strFondsIds = String.Format("SELECT IA_ID 
					FROM Agentur_PR_Produkte 
					INNER JOIN Agentur_MO_Mandator ON MO_Product = PR_Produktname AND MO_Product = PR_Owner 
					INNER JOIN Agentur_MU_MandatorStructure ON MU_Owner = MO_ID 
					INNER JOIN Asset_IA_ImmoAsset ON IA_Owner = MU_MandatorID 
					WHERE PR_Owner IN ( {0} ) ", strFondsIdInStatement.ToString())


        End If


        'Wohnungsverwaltungsgesellschaft
        If mdTools.IsNotEmpty(oInput.ImmoSPV) Then
            Dim oSqlManagementCompany = New clSQLQueryNew(xtbl.MO.Table, enSqlFlags.None)
            oSqlManagementCompany.From.AddTable(xtbl.MU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSqlManagementCompany.From.AddTable(xtbl.IA.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("L0", "H1", "L0999", "H16H0", "L0999", "H16H0", Nothing, True, False, True, False, False, False))
            oSqlManagementCompany.Fields.Add("L0000")
            oSqlManagementCompany.Where.Parts.Add(New clSQLQueryNew.clConditionIn("H0000", oInput.ImmoSPV.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
            oSqlManagementCompany.Where.AddSimplePart("H0818", "SPV")
            oSqlManagementCompany.Where.AddSimplePart("H0817", "Verwaltungsgesellschaft")
            dicSources.Add("managementCompanyIds", oSqlManagementCompany)


            Dim strManagementCompanyIdInStatement As New Text.StringBuilder

            For Each strID As String In oInput.ImmoSPV.Split(","c)
                If strManagementCompanyIdInStatement.Length > 0 Then
                    strManagementCompanyIdInStatement.Append(" , ")
                End If

                strManagementCompanyIdInStatement.Append(String.Format(" '{0}' ", strID.Replace("'", "''")))
            Next

            ' Uses the same quoting as the fund list. Only mandators with category 'SPV' and type
            ' 'Verwaltungsgesellschaft' contribute the assets of their structure entries.
            strManagementCompanyIds = String.Format("
				SELECT IA_ID 
				FROM Agentur_MO_Mandator 
				INNER JOIN Agentur_MU_MandatorStructure ON MU_Owner = MO_ID 
				INNER JOIN Asset_IA_ImmoAsset ON IA_Owner = MU_MandatorID 
				WHERE MO_ID IN ( {0} ) 
					AND MO_Category = 'SPV' 
					AND MO_Type = 'Verwaltungsgesellschaft' ", strManagementCompanyIdInStatement.ToString())

        End If

        'Immobilie
        If mdTools.IsNotEmpty(oInput.ImmoRealestate) Then
            Dim oSqlRealestate = New clSQLQueryNew(xtbl.IA.Table, enSqlFlags.None)
            oSqlRealestate.Fields.Add("L0000")
            oSqlRealestate.Where.Parts.Add(New clSQLQueryNew.clConditionIn("L0000", oInput.ImmoRealestate.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
            dicSources.Add("realEstates", oSqlRealestate)

            Dim strRealestateIdInStatement As New Text.StringBuilder

            For Each strID As String In oInput.ImmoRealestate.Split(","c)
                If strRealestateIdInStatement.Length > 0 Then
                    strRealestateIdInStatement.Append(" , ")
                End If

                strRealestateIdInStatement.Append(String.Format(" '{0}' ", strID.Replace("'", "''")))
            Next

            ' Real-estate IDs are matched directly against IA_ID, so only IDs that exist as assets
            ' reach the main query.
            strRealestateIds = String.Format(" SELECT IA_ID FROM Asset_IA_ImmoAsset WHERE IA_ID IN ( {0} ) ", strRealestateIdInStatement.ToString())

        End If

        'Liegenschaft
        If Not String.IsNullOrEmpty(oInput.ImmoProperty) Then
            ' Unlike the other filters, this one is checked with String.IsNullOrEmpty. Otherwise
            ' it builds the same direct IA_ID lookup as the real-estate filter.
            Dim oSqlProperty = New clSQLQueryNew(xtbl.IA.Table, enSqlFlags.None)
            oSqlProperty.Fields.Add("L0000")
            oSqlProperty.Where.Parts.Add(New clSQLQueryNew.clConditionIn("L0000", oInput.ImmoProperty.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
            dicSources.Add("properties", oSqlProperty)

            Dim strPropertyIdInStatement As New Text.StringBuilder

            For Each strID As String In oInput.ImmoProperty.Split(","c)
                If strPropertyIdInStatement.Length > 0 Then
                    strPropertyIdInStatement.Append(" , ")
                End If

                strPropertyIdInStatement.Append(String.Format(" '{0}' ", strID.Replace("'", "''")))
            Next

            strPropertiesIds = String.Format(" SELECT IA_ID FROM Asset_IA_ImmoAsset WHERE IA_ID IN ( {0} ) ", strPropertyIdInStatement.ToString())

        End If

        ' The anchor part takes every asset matched by any of the four lists, at Pos 0. Its street
        ' and address come from its owner's address, and its SPV and fund come from the mandator
        ' that owns its structure entry; OUTER APPLY keeps assets without one, and '&amp;' is
        ' turned back into '&'. The recursive part adds each asset whose IA_ImmoAssetID points to
        ' an asset already found, at Pos + 1, inheriting Street, Address, SPV and Fonds from that
        ' parent. For example, building B at Pos 0 yields its unit U at Pos 1 carrying B's street,
        ' and the final filter returns only U.
        Dim strSQL = String.Format("
		WITH 
		  tblFonds AS( {0} ), 
		  tblSPV AS( {1} ), 
		  tblRealestates AS( {2} ), 
		  tblProperties AS( {3} ), 

		tblAssets AS
		  (
			SELECT Pos = 0, IA_ID, IA_Owner, IA_ImmoAssetID, IA_AssetType, IA_Area, IA_RentCap, IA_Projektname
				, Street = AD_Strasse
				, Address = CONCAT(AD_PLZ, ' ', AD_Wohnort, ' ', AD_Land)
                , SPV    = REPLACE(tblSPV.MO_Designation, '&amp;', '&')
                , Fonds    = tblSPV.MO_Product
			FROM Asset_IA_ImmoAsset
			INNER JOIN Agentur_MO_Mandator ON MO_ID = IA_Owner AND MO_ID = IA_Owner
            INNER JOIN Agentur_AD_Adressen ON AD_ID = MO_AddressID AND AD_Owner = MO_Vertrieb

            OUTER APPLY (
                SELECT spv.MO_Designation, spv.MO_Product
                FROM Agentur_MU_MandatorStructure 
                INNER JOIN Agentur_MO_Mandator spv ON spv.MO_ID = MU_Owner 
                WHERE MU_MandatorID = IA_Owner
                ) tblSPV

			WHERE IA_ID IN (SELECT * FROM tblFonds) 
			   OR IA_ID IN (SELECT * FROM tblSPV)
			   OR IA_ID IN (SELECT * FROM tblRealestates)
			   OR IA_ID IN (SELECT * FROM tblProperties)

			UNION ALL 

			SELECT Pos = tblAssets.Pos + 1, ia.IA_ID, ia.IA_Owner, ia.IA_ImmoAssetID, ia.IA_AssetType, ia.IA_Area, ia.IA_RentCap, ia.IA_Projektname
				, Street = tblAssets.Street
				, Address = tblAssets.Address
                , SPV    = tblAssets.SPV
                , Fonds    = tblAssets.Fonds
			FROM Asset_IA_ImmoAsset ia
			INNER JOIN Agentur_MO_Mandator ON MO_ID = ia.IA_Owner AND MO_ID = ia.IA_Owner
            INNER JOIN Agentur_AD_Adressen ad ON ad.AD_ID = MO_AddressID AND ad.AD_Owner = MO_Vertrieb
			INNER JOIN tblAssets ON tblAssets.IA_ID = ia.IA_ImmoAssetID
		  )

		SELECT * 
		FROM tblAssets 
		WHERE IA_AssetType = 'unit' ",
        strFondsIds,
        strManagementCompanyIds,
        strRealestateIds,
        strPropertiesIds)

        ' Each row is wrapped through the DataRow constructor of clCalcableAsset, which also reads
        ' the computed Fonds, SPV, Street and Address columns.
        For Each row As DataRow In oDataBlock.GetDataEngine().GetDataTableFromQuery(strSQL, True, Nothing, -1).Rows
            Dim asset As New clRentCalcMassAction.clCalcableAsset(oDataBlock, row)

            ' A unit can arrive more than once, for instance when it matches a filter itself and
            ' is also reached from a matched parent. Only the first row per Key is kept, even if
            ' later rows differ in Pos or in their inherited columns.
            If Not dicAssets.ContainsKey(asset.Key) Then
                dicAssets(asset.Key) = asset
            End If
        Next

        Return dicAssets

    End Function

#End Region

#Region "Subklassen"

    ''' <summary>
    ''' Runner type produced by RunnerFactory. It forwards False and the optional set IDs to the
    ''' base runner and keeps the action's additional details in oDetails.
    ''' </summary>
    Public Class clRentCalcMassActionRunner
        Inherits clMassActionGeneric(Of clRowIdentifier, clAssetImmo).clMassActionRunner

        Private oDetails As clAssetImmo

        Public Sub New(oMassAction As clRentCalcMassAction, oAdditionalInfos As clAssetImmo, lNumber As Integer, Optional oSetIds() As clRowIdentifier = Nothing)

            MyBase.New(oMassAction, lNumber, False, oSetIds)
            Me.oDetails = oAdditionalInfos
        End Sub


    End Class

    ''' <summary>
    ''' Input for the rent calculation. GetAssets reads only the four Immo* properties, each a
    ''' comma-separated list of IDs where an empty value switches that filter off.
    ''' </summary>
    Public Class clRentCalcItem

        Public Property CalcDate As Date
        Public Property ImmoFonds As String
        Public Property ImmoSPV As String
        Public Property ImmoRealestate As String
        Public Property ImmoProperty As String

        Public Property AdjustmentType As String 'adjustmentType
        Public Property AdjustmentLimit As Double? 'adjustmentLimit
        '#Zielmiete überschreiten
        Public Property ExceedTargetRent As Double?

    End Class

    ''' <summary>
    ''' Asset row used for calculation. Table-bound values come through FieldID attributes, while
    ''' Fonds, SPV, Street and Address are query-computed columns held in private fields.
    ''' </summary>
    Public Class clCalcableAsset
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Returns "L0", the same prefix as the FieldID values below and as the L0000 field used in
        ''' the GetAssets conditions.
        ''' </summary>
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "L0"
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub

        Public Sub New(oDataBlock As clDataBlock, oId As clRowIdentifier)
            MyBase.New(oDataBlock, oId)
        End Sub

        Public Sub New(oDataBlock As clDataBlock, rdRow As clRowData)
            MyBase.New(oDataBlock, rdRow)
        End Sub

        ''' <summary>
        ''' The whole row is wrapped as clRowData with "60" for the base class, and then the four
        ''' columns that have no FieldID are read by name. A query feeding this constructor must
        ''' therefore supply Fonds, SPV, Street and Address, or Item throws.
        ''' </summary>
        Public Sub New(oDataBlock As clDataBlock, oRow As DataRow)
            MyBase.New(oDataBlock, New clRowData("60", oRow))

            mstrFonds = mdTypes.MakeText(oRow.Item("Fonds"))
            mstrSPV = mdTypes.MakeText(oRow.Item("SPV"))
            mstrStreet = mdTypes.MakeText(oRow.Item("Street"))
            mstrAddress = mdTypes.MakeText(oRow.Item("Address"))
        End Sub

        <FieldID("L0801")> Public Property AssetType As String

        <FieldID("L0809")> Public Property Area As Double

        <FieldID("L0835")> Public Property RentCap As Double

        <FieldID("L0800")> Public Property Projektname As String

        ''' <summary>
        ''' These four values are only set by the DataRow constructor, so objects built through the
        ''' other constructors return Nothing here.
        ''' </summary>
        Public ReadOnly Property Fonds As String
            Get
                Return mstrFonds
            End Get
        End Property

        Public ReadOnly Property SPV As String
            Get
                Return mstrSPV
            End Get
        End Property

        Public ReadOnly Property Street As String
            Get
                Return mstrStreet
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return mstrAddress
            End Get
        End Property

        Private mstrFonds As String

        Private mstrSPV As String

        Private mstrStreet As String

        Private mstrAddress As String


    End Class
#End Region

End Class
