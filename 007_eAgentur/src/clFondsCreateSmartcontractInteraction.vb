' Prepares and queues the creation of a token smart contract for a fund, working as a task inside
' an interactive progress dialog. WorkAsync checks the fund's default tariff, share type, issuer
' wallet, terms file and precision, returning False with an error at the first failed check. It
' then asks the user for the provider when none is set, then for the environment, chain and a
' final confirmation; a Cancel at any of these prompts ends the task. For mimevel it also unlocks
' a registrar wallet on the chosen chain. Last, it spools the creation through
' clTokenSaleAsyncWrapper, which reads provider settings through _Settings.
Imports Nethereum.Hex.HexConvertors.Extensions
Imports mimevel.crypto

<TableID("21")>
Public Class clFondsCreateSmartcontractInteraction
	Inherits clInteractionTask

	''' <summary>
	''' Built from the task's DataBlock and Row in the constructor; provider changes are saved back
	''' through the same DataBlock.
	''' </summary>
	Public Fonds As clFonds
	''' <summary>
	''' Collects the spool entry returned at the end of a successful run; it stays empty when
	''' WorkAsync stops early.
	''' </summary>
	Public ResultEntries As New List(Of clTokenSaleSpoolEntry)

	Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
		MyBase.New(oProgress, ri)
		Fonds = New clFonds(DataBlock, Row)

		SuccessTitle = _T("SmartContract-Erstellung erfolgreich", Nothing)
		ErrorTitle = _T("SmartContract-Erstellung fehlgeschlagen", Nothing)
	End Sub
	Protected Overrides Function ProgressMax() As Integer
		' Sets the bar's maximum; WorkAsync moves it with seven single steps and one final jump of
		' 19.
		Return 30
	End Function

	''' <summary>
	''' Used as a callback by the token sale wrapper, which asks for provider settings by name;
	''' looks up the web settings for the fund's current provider and this settings UID.
	''' </summary>
	Private Function _Settings(strName As String) As Object
		Dim WS = clSettings.clWebSettings.GetWebSetting(Fonds.RegistrarProvider, Settings.UID)
		If WS IsNot Nothing Then
			Return WS.GetSetting(strName)
		Else
			' Only the cashlink provider reports missing settings as an error; any other provider
			' just gets Nothing back.
			If Fonds.RegistrarProvider = "cashlink" Then
				Progress.AddError(_TF("Bitte erfassen sie die Cashlink-Zugangsdaten in den Einstellungen."))
			End If
			Return Nothing
		End If
	End Function

	Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
		' The error below speaks of the default tariff, so "-" selects that tariff; its share type
		' supplies the token's name, ID and precision.
		Dim tariff = Fonds.GetTariff("-")
		Dim sharetype = tariff.GetShareType()
		If sharetype Is Nothing Then
			Progress.AddError(_TF("Es muss eine Anteilsart im Standardtarif hinterlegt sein."))
			Return False
		End If

		'Tokeneigenschaften auslesen
		Dim shid As String = sharetype.ID
		Dim shDescr As String = sharetype.Description
		If String.IsNullOrEmpty(shDescr) Then
			Progress.AddError(_TF("Es muss ein Name für die Anteilsart hinterlegt sein."))
			Return False
		End If

		Dim strIsin As String = MakeText(Fonds.ISIN)

		'Rescuewallet finden
		Dim rescuewallet As String

		' The provider is asked for only when it is neither mimevel nor cashlink. Saving the
		' choice means later runs skip this prompt.
		If Not Fonds.RegistrarProvider = "mimevel" AndAlso
	 Not Fonds.RegistrarProvider = "cashlink" Then
			Dim provider = New clUserInteraction.clPart("provider") With {
				.Title = _T("Smartcontract", Nothing),
				.Message = _T("Bitte wählen sie den Tokenisierungsprovider aus auf dem der Smartcontract erzeugt werden soll?", Nothing),
				.Options = New String() {"mimevel", "cashlink"}.Select(Function(c) New KeyValuePair(Of String, String)(c, c)).ToList(),
				.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
			}
			Dim selectedval = Await Progress.ShowUserActionAsync(New clUserInteraction() With {
			.Parts = {provider},
			.Style = New clUserInteraction.clStyle() With {.Icon = "info"}
		})
			' Every prompt handles Cancel the same way: the success title becomes "cancelled", the
			' progress is terminated and the task returns False.
			If selectedval = DialogResult.Cancel Then
				SuccessTitle = _T("SmartContract-Erstellung abgebrochen", Nothing)
				Progress.Terminate()
				Return False
			Else
				Fonds.RegistrarProvider = provider.Result
				Fonds.Save(DataBlock)
			End If
		End If

		Progress.Increment(1, Nothing)

		' Stays 0 when the tariff has no total volume, which the error text treats as unlimited.
		Dim nInitialSupply As Integer = 0
		If tariff.TotalVolume.HasValue Then
			If tariff.TotalVolume.Value = 0 Then
				Progress.AddError(_TF("Das Gesamtvolumen darf nicht 0 sein. Die Angabe muss entweder leer (=unbegrenzt) oder >0 sein."))
				Return False
			End If
			' The tariff's share price wins over the share type's nominal price; without either, a
			' fixed volume cannot be split into units.
			Dim decSharePrice As Decimal = 0
			If tariff.SharePrice.HasValue Then
				decSharePrice = tariff.SharePrice.Value
			ElseIf sharetype.NominalPrice.HasValue Then
				decSharePrice = sharetype.NominalPrice.Value
			Else
				Progress.AddError(_TF("Ein Anteilspreis muss angegeben werden, da das Gesamtvolumen mit {0} definiert ist.", tariff.TotalVolume.Value))
				Return False
			End If
			If decSharePrice = 0 Then
				Progress.AddError(_TF("Der Stückpreis darf nicht 0 sein. Die Angabe ist nötig um die zu erzeugenden Stücke auf Basis des Gesamtvolumens zu berechnen."))
				Return False
			End If
			' Example: a volume of 100000 at a price of 50 gives 2000 units; CInt rounds when the
			' division leaves a fraction.
			nInitialSupply = CInt(tariff.TotalVolume / decSharePrice)
		End If

		Progress.Increment(1, Nothing)

		'Den Issuer kennen wir bereits
		Dim strIssuerWallet As String = Fonds.GetIssuerWallet()?.KontoNr
		If String.IsNullOrEmpty(strIssuerWallet) Then
			Progress.AddError(_TF("Das Emittentenwallet konnte nicht gefunden werden."))
			Return False
		End If

		rescuewallet = Settings.DBProps.RescueWalletAddress.Value
		' The rescue wallet is mandatory only for mimevel, while other providers may go on with
		' an empty value.
		If Fonds.RegistrarProvider = "mimevel" AndAlso String.IsNullOrEmpty(rescuewallet) Then
			Progress.AddError(_TF("Das Notfallwallet (Setting RescueWalletAddress) konnte nicht gefunden werden."))
			Return False
		End If

		'Standardvariablen, die nicht aus der Property Fonds stammen. 

		Progress.Increment(1, Nothing)

		' With no trade-lock date on the fund, the lock-in time is thirty minutes from now.
		Dim lockintime As Date = Fonds.TradeLockUntil.GetValueOrDefault(Date.Now.AddMinutes(30))
		Dim strTermsHash As String = ""
		Dim fTermsAndConditions As clFile = Fonds.GetCmsEntries("TermsAndConditions")
		If fTermsAndConditions Is Nothing OrElse String.IsNullOrEmpty(fTermsAndConditions.File) Then
			Progress.AddError(_TF("Für das Produkt sind keine Zeichnungsbedingungen im CMS hinterlegt. (product, key={0})." _
														, "TermsAndConditions"))
			Return False
		End If
		' A hash that cannot be computed is reported as a terms file that is registered but not
		' found.
		Try
			strTermsHash = fTermsAndConditions.CalcFileHash()
		Catch ex As Exception
			Progress.AddError(_TF("Für das Produkt sind Zeichnungsbedingungen im CMS hinterlegt, die Datei konnte aber nicht gefunden werden. (product, key={0})." _
														, "TermsAndConditions"))
			Return False
		End Try
		' A second check reads the file's SHA-256 from archive storage and converts it from hex; a
		' Nothing result gets the same error as the failed hash.
		If clArchiveStorage.GetFileSha256(fTermsAndConditions.File).HexToByteArray() Is Nothing Then
			Progress.AddError(_TF("Für das Produkt sind Zeichnungsbedingungen im CMS hinterlegt, die Datei konnte aber nicht gefunden werden. (product, key={0})." _
												, "TermsAndConditions"))
			Return False
		End If


		' Decimals default to 0; a value that is set must lie between 0 and 6.
		Dim nPrecision As Integer = 0
		If sharetype.Precision IsNot Nothing Then
			If sharetype.Precision < 0 Then
				Progress.AddError(_TF("Die Anteilsart hat eine negative Angabe der Nachkommastellen."))
				Return False
			End If
			If sharetype.Precision > 6 Then
				Progress.AddError(_TF("Die Anteilsart hat mehr als 6 Nachkommastellen."))
				Return False
			End If
			nPrecision = sharetype.Precision.Value
		End If

		' ######## Umgebung ausgeben ######## 
		Progress.Increment(1, Nothing)

		Dim environments = New Dictionary(Of String, String) From {
		{"staging", "Testumgebung"}
		}
		' The production choice is offered only with a valid token sale license, otherwise only
		' staging can be picked.
		If LicenseCheck(enLicenseTask.StartTokenSale, False) = enLicense.enLicValid Then environments.Add("prod", "Produktionsumgebung")
		Dim environment = New clUserInteraction.clPart("environment") With {
	.Title = _T("Umgebung", Nothing),
	.Message = _T("Bitte wählen sie die Umgebung aus auf der der Smartcontract erzeugt werden soll?", Nothing),
	.Options = environments.ToList,
	.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
}
		Dim selectedenvironment = Await Progress.ShowUserActionAsync(New clUserInteraction() With {
	.Parts = {environment},
	.Style = New clUserInteraction.clStyle() With {.Icon = "info"}
})
		If selectedenvironment = DialogResult.Cancel Then
			SuccessTitle = _T("SmartContract-Erstellung abgebrochen", Nothing)
			Progress.Terminate()
			Return False
		End If

		' ######## Chaindefinitionen ausgeben ######## 
		Progress.Increment(1, Nothing)

		' Lists only chains that are not deprecated and that support the fund's provider; mainnets
		' appear only when "prod" was chosen and test chains only for staging.
		Dim chainpart = New clUserInteraction.clPart("chain") With {
		.Title = _T("Blockchain", Nothing),
		.Message = _T("Bitte wählen sie die Blockchain aus auf der der Smartcontract erzeugt werden soll?", Nothing),
		.Options = clChain.GetChains().Where(Function(c) Not c.IsDeprecated AndAlso c.ProviderSupport.Contains(Fonds.RegistrarProvider) AndAlso c.IsMainNet = (environment.Result = "prod")).Select(Function(c) New KeyValuePair(Of String, String)(c.Name, c.Name + If(c.IsMainNet, "  (Produktion)", "  (Test)"))).ToArray().ToList(),
		.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
	}
		Dim chain = Await Progress.ShowUserActionAsync(New clUserInteraction() With {
	.Parts = {chainpart},
	.Style = New clUserInteraction.clStyle() With {.Icon = "info"}
})
		If chain = DialogResult.Cancel Then
			SuccessTitle = _T("SmartContract-Erstellung abgebrochen", Nothing)
			Progress.Terminate()
			Return False
		End If

		'Und damit auch die Chain
		Dim selectedchain = clChain.GetChainByNameOrCurrencySymbol(chainpart.Result)
		If selectedchain Is Nothing Then
			Progress.AddError(_TF("Die Chain muss ausgewählt werden."))
			Return False
		End If

		Progress.Increment(1, Nothing)

		'  ######## Registrarwallet ausgeben ########


		Dim registrarwallet As clWallet = Nothing
		' A registrar wallet is needed only for mimevel. It is unlocked for the selected chain,
		' so this step must come after the chain choice.
		If Fonds.RegistrarProvider = "mimevel" Then
			Dim reg = Fonds.GetRegistrarWallet()
			If reg Is Nothing Then
				Progress.AddError(_TF("Das Registrarwallet konnte nicht gefunden werden."))
				Return False
			End If
			' Das Registrarwallet wird benötigt damit der Token explizit und ohne Automatismen vom Kunden an das Emittentenwallet übertragen werden kann.
			Dim AuthManager As New clWalletAuthManager(Nothing, reg.KontoNr)
			AuthManager.SetInteractionMode(Progress)
			Try
				registrarwallet = Fonds.GetWalletFromAccount(AuthManager, reg, selectedchain.Name)
			Catch ex As Exception
				' An exception while unlocking is logged silently and handled like a wallet that
				' could not be unlocked.
				mdLogger.SilentlyIgnoreException(ex)
			End Try
			If registrarwallet Is Nothing Then
				Progress.AddError(_TF("Das Registrarwallet konnte nicht entsperrt werden."))
				Return False
			End If
		End If

		Progress.Increment(1, Nothing)

		' ######## Deployment ausführen ######## 

		Dim confirmation = Await Progress.ShowUserActionAsync(New clUserInteraction() With {
			.Parts = {New clUserInteraction.clPart("title") With {
			.Title = _TF("Smartcontract erzeugen"),
			.Message = _TF("Möchten Sie den Vertrag auf der {0} Chain mit Provider {1} erzeugen?", selectedchain.Name, Fonds.RegistrarProvider),
			.Details = _TF("Name: {0}, {1}\nIsin: {2}\nIssuer: {3}, Registrar: {4}, Terms: {5}, InitialSupply: {6}, Decimals: {7}, Lockintime: {8}, Chain: {9}" _
			, shid, shDescr, strIsin, strIssuerWallet, registrarwallet?.Address, strTermsHash, nInitialSupply, nPrecision, lockintime, selectedchain.Name),
			.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
			}},
		    .Style = New clUserInteraction.clStyle() With {.Icon = "info"}
		})
		If confirmation = DialogResult.Cancel Then
			SuccessTitle = _T("SmartContract-Erstellung abgebrochen", Nothing)
			Progress.Terminate()
			Return False
		End If
		' The wrapper calls back into _Settings, so provider settings are read for the provider
		' that is current at this point.
		Dim fnCallback As Func(Of String, Object) = AddressOf _Settings

		Dim TokenSale As New clTokenSaleAsyncWrapper(DataBlock, fnCallback, New clSigningProvider)

		' The contract is not created here; the wrapper spools the request for the fund on the
		' chosen chain and returns its entry.
		Dim entry = TokenSale.SpoolCreateNewTokenSale(Fonds.Identifier, selectedchain.Name)
		ResultEntries.Add(entry)

		Progress.Increment(19, Nothing)
		Return True
	End Function

End Class
