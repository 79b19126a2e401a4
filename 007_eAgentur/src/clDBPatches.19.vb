' Holds numbered patch routines, each a private method that brings the schema, field map entries
' or lookup list data to a newer state. Most patches hand a group name to
' AddDefaultLookupListEntries or call UpdateWithDefaults on field map entries through ExecLayer.
' Schema and field map definition changes go through a DataEngine.BeginAlterTables scope that ends
' at End Using. The patches read and write the shared mdGlobals.FieldMap, so a field renamed in
' one patch is seen under its new real name by later code. Many guard their work with ContainsKey,
' name or content checks, so a repeat run skips work already done.
Partial Public Class clDBPatches

#Region "Patches"
    ' Patchstand am 14.06.2024
    'Liste der Patches die seit dem Release des großen Patches "V3.32.374 - DBPatch_1.22.0174" dazugekommen sind
    'Selbstauskunft in AD_FatcaCrsKlassifizierung umbenennen
    Private Sub Patch_1_23_0188() 'als 188 !
        ' This branch handles a database where B0853 still holds the name AD_Selbstauskunft. That
        ' column is moved to AD_FatcaCrsKlassifizierung before B0851 takes over AD_Selbstauskunft,
        ' because two columns of Agentur_AD_Adressen cannot share a name, so the two renames must
        ' not be swapped.
        If mdGlobals.FieldMap.Item("B0853").RealFieldName = "AD_Selbstauskunft" Then
            ' The whole move is skipped when any field map entry already carries the target real
            ' name, so a second run does nothing.
            If mdGlobals.FieldMap.FieldbyRealName("AD_FatcaCrsKlassifizierung") Is Nothing Then
                ' The field map alone is not enough, because the physical column may exist even
                ' when no entry maps to it, so the catalog is queried per dialect. On any other
                ' dialect the flag stays False and the rename goes ahead.
                Dim blnDBColumnAlreadyExists = False
                If DBLayer.SQLServer() Then
                    blnDBColumnAlreadyExists = DataEngine.GetBoolFromQuery("SELECT 1 FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.Agentur_AD_Adressen') AND Name = N'AD_FatcaCrsKlassifizierung'", True)
                ElseIf DBLayer.Postgres Then
                    ' ILIKE compares case-insensitively, so the match holds however PostgreSQL
                    ' stored the case of the table and column names.
                    blnDBColumnAlreadyExists = DataEngine.GetBoolFromQuery("SELECT * FROM information_schema.columns WHERE table_name ILIKE 'Agentur_AD_Adressen' and column_name ILIKE 'AD_FatcaCrsKlassifizierung'", True)
                End If
                If Not blnDBColumnAlreadyExists Then
                    'Feld umbenennen
                    If mdGlobals.FieldMap.ContainsKey("B0853") Then
                        ' The physical column is renamed first, then the stored field map
                        ' definition inside an alter-tables scope, then the in-memory entry. All
                        ' three must agree so that later lookups by real name find the column.
                        DBLayer.RenameDbColumn("Agentur_AD_Adressen", mdGlobals.FieldMap.Item("B0853").RealFieldName, "AD_FatcaCrsKlassifizierung")
                        Using aTablesTrans = DataEngine.BeginAlterTables
                            aTablesTrans.ChangeFieldmapField("B0853", "", "AD_FatcaCrsKlassifizierung")
                        End Using
                        'Umbenennen im FieldMap durchführen
                        mdGlobals.FieldMap.Item("B0853").RealFieldName = "AD_FatcaCrsKlassifizierung"
                    End If

                    'AD
                    Try
                        ' The changed field map is uploaded by a sync run on its own data engine
                        ' and data block. DefaultSessionInfo points to a session for a local user
                        ' only around the DoFullSync call and is set back to Nothing afterwards.
                        Using SyncEngine As clDataEngine = DataEngineFactory("Patch_1.22.0190")
                            Using SyncDataBlock As New clDataBlock(SyncEngine, New clCache, "Patch_1.22.0190")
                                Dim Admin As clUser = New clUserLocal(SyncDataBlock)
                                DefaultSessionInfo = New clSessionInfo(SyncDataBlock, Admin, False)
                                clSyncSystem.DoFullSync(SyncDataBlock, "B0",,,, {clSyncSystem.enSyncType.UploadFieldmap})
                                DefaultSessionInfo = Nothing
                            End Using
                        End Using
                    Catch ex As Exception
                        ' A failed sync is only logged, and the B0851 rename below still runs, so
                        ' the local schema finishes the switch even when the upload did not.
                        LogException("clDBPatches.AD_Selbstauskunft Umstellung", "Fehler beim Durchführen der Synchronisation", ex)
                    End Try

                    ' AD_Selbstauskunft is free only at this point, since B0853 has just been
                    ' moved away from it.
                    If mdGlobals.FieldMap.ContainsKey("B0851") Then
                        DBLayer.RenameDbColumn("Agentur_AD_Adressen", mdGlobals.FieldMap.Item("B0851").RealFieldName, "AD_Selbstauskunft")
                        Using aTablesTrans = DataEngine.BeginAlterTables
                            aTablesTrans.ChangeFieldmapField("B0851", "", "AD_Selbstauskunft")
                        End Using

                        'Umbenennen im FieldMap durchführen
                        mdGlobals.FieldMap.Item("B0851").RealFieldName = "AD_Selbstauskunft"
                    End If
                End If
            End If
        ElseIf mdGlobals.FieldMap.Item("B0853").RealFieldName <> "AD_Selbstauskunft" AndAlso mdGlobals.FieldMap.Item("B0851").RealFieldName <> "AD_Selbstauskunft" Then
            'haben wir das Feld schon angelegt?
            If mdGlobals.FieldMap.FieldbyRealName("AD_Selbstauskunft") Is Nothing Then
                ' This branch is reached when neither B0853 nor B0851 is named AD_Selbstauskunft,
                ' for example after a run that moved B0853 but stopped before B0851. It repeats
                ' the same catalog check and performs only the B0851 rename, without a sync.
                Dim blnDbColumnAlreadyExists = False
                If DBLayer.SQLServer() Then
                    blnDbColumnAlreadyExists = DataEngine.GetBoolFromQuery("Select 1 FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.Agentur_AD_Adressen') AND Name = N'AD_Selbstauskunft'", True)
                ElseIf DBLayer.Postgres Then
                    blnDbColumnAlreadyExists = DataEngine.GetBoolFromQuery("SELECT * FROM information_schema.columns WHERE table_name ILIKE 'Agentur_AD_Adressen' and column_name ILIKE 'AD_Selbstauskunft'", True)
                End If

                ' If a column with that name is already present, nothing is renamed, since a
                ' second column with the same name cannot exist in the table.
                If blnDbColumnAlreadyExists = False Then
                    If mdGlobals.FieldMap.ContainsKey("B0851") Then
                        DBLayer.RenameDbColumn("Agentur_AD_Adressen", mdGlobals.FieldMap.Item("B0851").RealFieldName, "AD_Selbstauskunft")
                        Using aTablesTrans = DataEngine.BeginAlterTables
                            aTablesTrans.ChangeFieldmapField("B0851", "", "AD_Selbstauskunft")
                        End Using

                        'Umbenennen im FieldMap durchführen
                        mdGlobals.FieldMap.Item("B0851").RealFieldName = "AD_Selbstauskunft"
                    End If
                End If
            End If
        End If
    End Sub

    ' 3.31.0072 KV_Währung als auswertung hinzufügen
    Private Sub Patch_1_23_0194()
        ' The expression is replaced only when it still equals this exact text, so one that was
        ' changed locally is left alone. Equals compares case-sensitively, and the new text starts
        ' with "(CASE WHEN" instead of "(Case When", so after one run the condition fails and a
        ' repeat run does nothing.
        If mdGlobals.FieldMap.ContainsKey("B2930") AndAlso mdGlobals.FieldMap.Item("B2930").Parameters.Equals("(Case When KV_Sperrgrund!='' THEN 'SPERRE (' + KV_Sperrgrund + ') ' ELSE '' END + CASE WHEN KV_IBAN!='' THEN SubString(KV_IBAN, 1, 4) + ' ' + SubString(KV_IBAN, 5, 4) + ' ' + SubString(KV_IBAN, 9, 4) + ' ' + SubString(KV_IBAN, 13, 4) + ' ' + SubString(KV_IBAN, 17, 4) + ' ' + SubString(KV_IBAN, 21, 40) WHEN KV_KontoNr!='' THEN IsNull(KV_Land, '' ) + ', ' + IsNull(KV_KontoNr, '') + ' (' + IsNull(KV_BLZ, '') + ')' ELSE '(kein Konto angegeben)' END + CASE WHEN KV_Bank!='' THEN ', ' + IsNull(KV_Bank, '') ELSE '' END + ', ' + CASE WHEN KV_Inhaber!='' THEN KV_Inhaber ELSE (SELECT AD_Suchname FROM Agentur_AD_Adressen WHERE AD_ID = KV_AddressID AND AD_Owner = KV_Owner) END)") Then
            Using aTablesTrans = DataEngine.BeginAlterTables
                ' The new expression adds a KV_Currency segment between the bank part and the
                ' holder part. The ninth argument carries the text, and the skipped optional
                ' arguments stay at their defaults.
                aTablesTrans.ChangeFieldmapField("B2930", , , , , , , , "(CASE WHEN KV_Sperrgrund!='' THEN 'SPERRE (' + KV_Sperrgrund + ') ' ELSE '' END + CASE WHEN KV_IBAN!='' THEN SubString(KV_IBAN, 1, 4) + ' ' + SubString(KV_IBAN, 5, 4) + ' ' + SubString(KV_IBAN, 9, 4) + ' ' + SubString(KV_IBAN, 13, 4) + ' ' + SubString(KV_IBAN, 17, 4) + ' ' + SubString(KV_IBAN, 21, 40) WHEN KV_KontoNr!='' THEN IsNull(KV_Land, '' ) + ', ' + IsNull(KV_KontoNr, '') + ' (' + IsNull(KV_BLZ, '') + ')' ELSE '(kein Konto angegeben)' END + CASE WHEN KV_Bank!='' THEN ', ' + IsNull(KV_Bank, '') ELSE '' END + ', ' + CASE WHEN KV_Currency!='' THEN ', ' + IsNull(KV_Currency, '') ELSE '' END + ', ' + CASE WHEN KV_Inhaber!='' THEN KV_Inhaber ELSE (SELECT AD_Suchname FROM Agentur_AD_Adressen WHERE AD_ID = KV_AddressID AND AD_Owner = KV_Owner) END)")
            End Using
        End If
    End Sub

    '  3.31.0108, 3.31.0110
    Private Sub Patch_1_23_0196()
        ' Lookup patches like this one only pass the group name, and AddDefaultLookupListEntries
        ' does the filling. The patch itself checks nothing beforehand.
        Me.AddDefaultLookupListEntries("VeranstaltungStatus")
    End Sub

    Private Sub Patch_1_24_0208()
        If mdGlobals.FieldMap.ContainsKey("29813") Then
            ' Only an empty Parameters value is filled in, so a value already set on this entry is
            ' kept.
            If mdTools.IsEmpty(mdGlobals.FieldMap.Item("29813").Parameters) Then
                Using aTablesTrans = DataEngine.BeginAlterTables
                    aTablesTrans.ChangeFieldmapField("29813", , , , , , , , "Enum,mdPublicEnums.enRoundingType")
                End Using
            End If
        End If
    End Sub

    Private Sub Patch_1_25_0212()
        Me.AddDefaultLookupListEntries("ExperienceTransactionFrequency")
    End Sub

    Private Sub Patch_1_25_0213()
        Me.AddDefaultLookupListEntries("FremderfassungEventTargets")
    End Sub

    Private Sub Patch_1_25_0214()
        Me.AddDefaultLookupListEntries("AgreementPartyType")
    End Sub

    Private Sub Patch_1_25_0216()
        Me.AddDefaultLookupListEntries("NoticePeriod")
    End Sub

    Private Sub Patch_1_25_0222()
        Me.AddDefaultLookupListEntries("WS_Vellezo")
    End Sub

    Private Sub Patch_1_25_0223()
        Me.AddDefaultLookupListEntries("Vellezo_KYC_Provider")
    End Sub

    Private Sub Patch_1_25_0228()
        Me.AddDefaultLookupListEntries("WebserverSettingsLookupLists")
    End Sub

    Private Sub Patch_1_25_0233()
        'Standard befüllen
        Me.AddDefaultLookupListEntries("GeprueftDurch")
    End Sub

    Private Sub Patch_1_25_0234()
        ' The delete is guarded by ContainsKey, so once the entry is gone a repeat run skips it.
        If mdGlobals.FieldMap.ContainsKey("2F916") Then
            Using aTablesTrans = DataEngine.BeginAlterTables()
                aTablesTrans.DeleteFieldMapField("2F916")
            End Using
        End If
    End Sub

    Private Sub Patch_1_25_0240()
        Me.AddDefaultLookupListEntries("PaymentMethod")
    End Sub

    Private Sub Patch_1_25_0241()
        Using aTablesTrans = DataEngine.BeginAlterTables
            ' The current definitions of both entries are applied to the tables within one
            ' alter-tables scope, which ends at End Using.
            aTablesTrans.AddOrChangeField(mdGlobals.FieldMap.Item("00914"))
            aTablesTrans.AddOrChangeField(mdGlobals.FieldMap.Item("00917"))
        End Using
    End Sub

    Private Sub Patch_1_26_0244()
        ' UpdateWithDefaults is called through ExecLayer for each of the five listed entries, one
        ' after the other.
        FieldMap.Item("14801").UpdateWithDefaults(ExecLayer)
        FieldMap.Item("14802").UpdateWithDefaults(ExecLayer)
        FieldMap.Item("14806").UpdateWithDefaults(ExecLayer)
        FieldMap.Item("14804").UpdateWithDefaults(ExecLayer)
        FieldMap.Item("14805").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_1_26_0229()
        ' Five lookup groups are filled in turn, with one call per group.
        Me.AddDefaultLookupListEntries("ComplianceCheckAE")
        Me.AddDefaultLookupListEntries("ComplianceCheckKU")
        Me.AddDefaultLookupListEntries("ComplianceCheckVT")
        Me.AddDefaultLookupListEntries("ComplianceError")
        Me.AddDefaultLookupListEntries("ComplianceFilterArt")
    End Sub

    Private Sub Patch_1_26_0249()
        Me.AddDefaultLookupListEntries("WS_mimevel")
    End Sub

    Private Sub Patch_1_26_0250()
        ' This repeats the PaymentMethod group already filled by Patch_1_25_0240.
        ' AddDefaultLookupListEntries must therefore cope with a group that already has entries.
        ' The same applies to WS_Lionware, WS_PostIdent, WS_Vellezo and Vellezo_KYC_Provider.
        Me.AddDefaultLookupListEntries("PaymentMethod")
    End Sub

    Private Sub Patch_1_26_0251()
        Me.AddDefaultLookupListEntries("EreignisTyp")
    End Sub

    Private Sub Patch_1_26_0252()
        Me.AddDefaultLookupListEntries("WS_PostIdent")
    End Sub

    Private Sub Patch_1_26_0254()
        Me.AddDefaultLookupListEntries("DepotProvider")
    End Sub

    Private Sub Patch_1_26_0255()
        Me.AddDefaultLookupListEntries("WalletProvider")
    End Sub

    ''' <summary>
    ''' Each entry is updated only when it is present in the field map, so a database lacking one of
    ''' them skips just that entry.
    ''' </summary>
    Private Sub Patch_1_26_0257()
        'Transaktionen
        If FieldMap.ContainsKey("J06J1") Then FieldMap.Item("J06J1").UpdateWithDefaults(ExecLayer)
        'Depot-/Conto-Positionen
        If FieldMap.ContainsKey("J16J1") Then FieldMap.Item("J16J1").UpdateWithDefaults(ExecLayer)
        'Konten
        If FieldMap.ContainsKey("J1807") Then FieldMap.Item("J1807").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("J1808") Then FieldMap.Item("J1808").UpdateWithDefaults(ExecLayer)
        'Zertifikatsanteile
        If FieldMap.ContainsKey("J1811") Then FieldMap.Item("J1811").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_1_26_0258()
        Me.AddDefaultLookupListEntries("Vellezo_KYC_Provider")
    End Sub

    Private Sub Patch_1_26_0259()
        ' The three updates swap keys within one group, and the caption filter keeps them apart.
        ' After the first update 'Nein' holds key 2, and the third update, which moves key 2 to 1,
        ' matches only the caption 'Ich möchte keine Angaben machen', so 'Nein' is not moved
        ' again.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '2' , LL_Sort = '1', LL_Changed = 1 WHERE LL_Key = '0' AND LL_Caption = 'Nein' AND LL_Group = 'ExperienceFinancialInstruments'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '3' , LL_Sort = '0', LL_Changed = 1 WHERE LL_Key = '1' AND LL_Caption = 'Ja' AND LL_Group = 'ExperienceFinancialInstruments'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '1' , LL_Sort = '2', LL_Changed = 1 WHERE LL_Key = '2' AND LL_Caption = 'Ich möchte keine Angaben machen' AND LL_Group = 'ExperienceFinancialInstruments'")

        ' Each key here moves up by one, for example 0 to 1 and then 1 to 2. Without the caption
        ' filter, the second statement would also catch the row just moved to key 1 and push it on
        ' to key 2.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '1' , LL_Changed = 1 WHERE LL_Key = '0' AND LL_Caption = 'Relevanter Beruf: Bank- und/oder Versicherungswesen' AND LL_Group = 'ExperienceProfession'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '2' , LL_Changed = 1 WHERE LL_Key = '1' AND LL_Caption = 'Relevantes Studium/Ausbildung z. B. BWL/Bankkaufmann/-frau' AND LL_Group = 'ExperienceProfession'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '3' , LL_Changed = 1 WHERE LL_Key = '2' AND LL_Caption = 'Beides' AND LL_Group = 'ExperienceProfession'")

        ' The same shift is applied across four captions. Once applied, no WHERE clause matches
        ' any more, because each caption now holds a different key, so a repeat run changes
        ' nothing. Every updated row also gets LL_Changed = 1.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '1' , LL_Changed = 1 WHERE LL_Key = '0' AND LL_Caption = 'Ich habe noch nicht investiert' AND LL_Group = 'ExperienceTransactionSize'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '2' , LL_Changed = 1 WHERE LL_Key = '1' AND LL_Caption = 'Bis zu 5.000 €' AND LL_Group = 'ExperienceTransactionSize'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '3' , LL_Changed = 1 WHERE LL_Key = '2' AND LL_Caption = 'Bis zu 25.000 €' AND LL_Group = 'ExperienceTransactionSize'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = '4' , LL_Changed = 1 WHERE LL_Key = '3' AND LL_Caption = 'Mehr als 25.000 €' AND LL_Group = 'ExperienceTransactionSize'")
    End Sub

    Private Sub Patch_1_26_0260()
        Me.AddDefaultLookupListEntries("Vellezo_ExperienceYesNo")
    End Sub

    Private Sub Patch_1_26_0261()
        Me.AddDefaultLookupListEntries("Vellezo_ExperienceInYears")
    End Sub

    Private Sub Patch_1_26_0262()
        'Ertragsfelder ExperienceBondsGrade & ExperienceCertificateGrade
        If FieldMap.ContainsKey("15824") Then FieldMap.Item("15824").UpdateWithDefaults(ExecLayer)
        ' 15822 and 15824 are updated again in Patch_1_26_0265, along with six other entries.
        If FieldMap.ContainsKey("15822") Then FieldMap.Item("15822").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_1_26_0265()
        'AD Fragenkatalog Vellezo
        If FieldMap.ContainsKey("15806") Then FieldMap.Item("15806").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15807") Then FieldMap.Item("15807").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15820") Then FieldMap.Item("15820").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15821") Then FieldMap.Item("15821").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15822") Then FieldMap.Item("15822").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15823") Then FieldMap.Item("15823").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15824") Then FieldMap.Item("15824").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("15825") Then FieldMap.Item("15825").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_1_26_0268()
        If FieldMap.ContainsKey("I0501") Then FieldMap.Item("I0501").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("I16I0") Then FieldMap.Item("I16I0").UpdateWithDefaults(ExecLayer)
        If FieldMap.ContainsKey("I17I0") Then FieldMap.Item("I17I0").UpdateWithDefaults(ExecLayer)
    End Sub

    Private Sub Patch_1_26_0270()
        'Lionware Webservice
        Me.AddDefaultLookupListEntries("WS_Lionware")
    End Sub

    Private Sub Patch_1_27_0273()
        If FieldMap.ContainsKey("B0501") Then
            FieldMap.Item("B0501").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    'IsTrue-Bedingung der Seite "VermittlerProvision" anpassen
    Private Sub Patch_1_27_0278()
        If FieldMap.ContainsKey("J16J1") Then
            FieldMap.Item("J16J1").UpdateWithDefaults(ExecLayer)
        End If

        If FieldMap.ContainsKey("J1811") Then
            FieldMap.Item("J1811").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_1_27_0280()
        ' The field key 50890 is passed as it stands, with no ContainsKey check beforehand.
        AddFieldToAnonymise("50890")
    End Sub

    Private Sub Patch_1_27_0285()
        'Lionware Webservice
        Me.AddDefaultLookupListEntries("WS_Lionware")
    End Sub

    Private Sub Patch_1_27_0290()
        'Beschreibung des Lionware Providers korrigieren
        ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_DESC = 'Einstellungen für Lionware/Multiconnectportal als Identprovider. Der RSA private key muss im PKCS #8 Format bereitgestellt werden und Base64 codiert sein.' , LG_Changed = 1 WHERE LG_Group = 'WS_Lionware'")
    End Sub

    Private Sub Patch_1_28_0297()
        if FieldMap.ContainsKey("R7509") then
            FieldMap.Item("R7509").UpdateWithDefaults(ExecLayer)
        end if
    End Sub


    Private Sub Patch_1_28_0311()
        Me.AddDefaultLookupListEntries("WS_PostIdent")
    End Sub

    Private Sub Patch_1_28_0313()
        Me.AddDefaultLookupListEntries("WS_IDnow")
    End Sub

    Private Sub Patch_1_28_0314()
        'Vellezo Provider hinzufügen
        Me.AddDefaultLookupListEntries("WS_Vellezo")
    End Sub

    Private Sub Patch_1_28_0315()
        Me.AddDefaultLookupListEntries("WS_Lionware")
    End Sub

    Private Sub Patch_1_28_0316()
        'Falls der Applicant keine web_settings hat, sollte der Eintrag in der applicantResultData entfernt werden, damit es nicht in der Übersicht auftaucht
        '  (Ursache: Legacycode ist von 2010, Versucht "applyResultData" und "callbackResultData" aus dem Dataset zu laden obwohl die DB Felder nicht mehr für uns sichtbar sind (rs6))
        Dim prefixList As String() = {"WS_PostIdent", "WS_IDnow", "WS_Lionware"}

        ' Each prefix is handled on its own, so a category that still has web settings keeps its
        ' entry while the others lose theirs.
        For Each prefix In prefixList
            ' Substring(3) drops the three characters of "WS_", which turns the lookup group name
            ' into the category name passed to GetWebSettingsOfCategory. The row is removed only
            ' when that category returns no settings.
            If clSettings.clWebSettings.GetWebSettingsOfCategory(prefix.Substring(3)).Count = 0 Then 'Prefix kürzen um "WS_X" zu "X" zu machen
                'Löschen
                Dim sql = "SELECT * FROM crm_LL_LookupListen WHERE LL_Group = '" & prefix & "' AND LL_Key = 'applyResultData'"
                ' Only the applyResultData row of the group is fetched. Nothing means there is
                ' nothing to delete, and the loop moves on to the next prefix.
                Dim LLrd = DataEngine.GetRowDataFromQuery(sql)
                If LLrd IsNot Nothing Then
                    ' The delete runs through its own data engine and data block, and both are
                    ' disposed at End Using.
                    Using aEngine As clDataEngine = DataEngineFactory("DBPatch_1.24.0236")
                        Using aDataBlock As New clDataBlock(aEngine, New clCache, "DBPatch_1.24.0236")
                            LLrd.Delete(aDataBlock)
                        End Using
                    End Using
                End If
            End If
        Next
    End Sub

    Private Sub Patch_1_28_0317()
        Me.AddDefaultLookupListEntries("TableNames")
    End Sub

    Private Sub Patch_1_28_0326()
        Me.AddDefaultLookupListEntries("Bundesland")
    End Sub

    Private Sub Patch_1_28_0329()
        'Initialisierung der neuen Felder für das PostIdent Formular
        If FieldMap.ContainsKey("S1814") Then
            FieldMap.Item("S1814").UpdateWithDefaults(ExecLayer)
        End If
        If FieldMap.ContainsKey("S1813") Then
            FieldMap.Item("S1813").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    'TexteKategorie
    Private Sub Patch_1_29_0347()
        Me.AddDefaultLookupListEntries("TexteKategorie")
    End Sub

    'Neues Feld: Agentur_rFA.FA_Info2'
    Private Sub Patch_1_29_0347_NewField_H1801()
        ' As with the other field entries, the update happens only when the key is present, so a
        ' database without H1801 is left unchanged.
        If FieldMap.ContainsKey("H1801") Then
            FieldMap.Item("H1801").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_1_29_0351()
        'Adressen.AD_ReferenzNummerKunde soll gelöscht werden. Auswertungen sind bereits angepasst
        If FieldMap.ContainsKey("Q7802") Then
            ' Like Patch_1_25_0234, this is guarded by ContainsKey, so a run after the entry has
            ' been removed does nothing.
            Using aTablesTrans = DataEngine.BeginAlterTables
                aTablesTrans.DeleteFieldMapField("Q7802")
            End Using
        End If
    End Sub

    Private Sub Patch_1_29_0352()
        'OpenData Webservice
        Me.AddDefaultLookupListEntries("WS_OpenData")
    End Sub

    Private Sub Patch_1_29_0354()
        'Ereignis meldeempfänger
        Me.AddDefaultLookupListEntries("MeldungsEmpfaenger")
    End Sub

    Private Sub Patch_1_29_0362()
        'Initialisierung des Feldes "R7811 / Agentur_rFAAS.FAAS_ProduktSouveign" als Boolean (Ist AIF-Produkt (DE: offen))
        If FieldMap.ContainsKey("R7811") Then
            ' The field entry is updated before the lookup group below is filled, and the lookup
            ' step runs whether or not R7811 exists.
            FieldMap.Item("R7811").UpdateWithDefaults(ExecLayer)
        End If

        'Risikostrategie
        Me.AddDefaultLookupListEntries("RiskManagementStrategy")
    End Sub

    Private Sub Patch_1_29_0369()
        'Limits
        Me.AddDefaultLookupListEntries("LimitStatus")
    End Sub

    Private Sub Patch_1_29_0370()
        ' Field keys such as 7K809 and 6I66H are used exactly as stored in the field map, and each
        ' one is updated only if present.
        If FieldMap.ContainsKey("7K809") Then
            FieldMap.Item("7K809").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_1_29_0373()
        If FieldMap.ContainsKey("6I66H") Then
            FieldMap.Item("6I66H").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_1_30_0375()
        'Initialisierung des Feldes "Ausfertigungsgrund" als LookupListe anstatt String
        Me.AddDefaultLookupListEntries("Ausfertigungsgrund")
    End Sub

#End Region

End Class
