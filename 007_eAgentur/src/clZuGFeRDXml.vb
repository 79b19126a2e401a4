' Produces an invoice as CrossIndustryDocument XML text by filling a VB XML literal from private
' fields and a nested invoice object, and is compiled only when TARGET_DB is not "GEMDBE". ToXML
' builds the whole tree in one expression: header data and notes, seller and buyer parties, the
' delivery date, payment and bank data, one tax block with totals, then one element group per
' invoice item. Seller and buyer share GetNameAndPostalAddressNodes, which supplies each party's
' name and postal address elements. The seller, buyer and bank account objects are dereferenced
' while building, so they must be set before ToXML is called or it throws a
' NullReferenceException.
#If TARGET_DB <> "GEMDBE" Then
Imports System.Globalization
Imports System.Xml.Linq
Imports <xmlns:ram="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12">

''' <summary>
''' Keeps the data of one invoice in private fields that ToXML turns into a fresh XML document on
''' each call, so a later call reflects the current field values.
''' </summary>
Public Class clZuGFeRDXml

    ''' <summary>
    ''' Written unchanged as the header ram:Name.
    ''' </summary>
    Private mstrName As String
    ''' <summary>
    ''' An Integer, written as the digits of the header ram:TypeCode.
    ''' </summary>
    Private mstrTypeCode As Integer
    ''' <summary>
    ''' Only the date part is used: ToXML formats it as yyyyMMdd under format 102, so the time of
    ''' day is dropped.
    ''' </summary>
    Private mdtBelegdatum As DateTime
    ''' <summary>
    ''' Written as the actual delivery event date, formatted the same way as the document date.
    ''' </summary>
    Private mdtLieferdatum As DateTime
    ''' <summary>
    ''' Source of the seller's name and postal address; it must not be Nothing when ToXML runs.
    ''' </summary>
    Private moSeller As clAddress
    ''' <summary>
    ''' Source of the buyer's name and postal address; it must not be Nothing when ToXML runs.
    ''' </summary>
    Private moBuyer As clAddress

    ''' <summary>
    ''' Each string becomes one IncludedNote in the header, in list order; an empty list adds no
    ''' note elements.
    ''' </summary>
    Private lstIncludedNotes As New List(Of String)

    Private mstrLieferantAnschriftsfeld As String
    ''' <summary>
    ''' Written as the seller tax registration with schemeID FC; the element is emitted even when
    ''' this is empty.
    ''' </summary>
    Private mstrVerkaeuferSteuernummer As String
    ''' <summary>
    ''' Written as the seller tax registration with schemeID VA; the element is emitted even when
    ''' this is empty.
    ''' </summary>
    Private mstrVerkaeuferSteuerID As String
    ''' <summary>
    ''' Written as the settlement PaymentReference.
    ''' </summary>
    Private mstrPaymentReference As String
    ''' <summary>
    ''' Its IBAN and BIC fill the payee account and institution elements; it must not be Nothing
    ''' when ToXML runs.
    ''' </summary>
    Private moKontoverbindungZahlungsempfaenger As clBankAccountLight

    ''' <summary>
    ''' Created with the instance, so ToXML can always enumerate Items without a null check.
    ''' </summary>
    Private moInvoice As New clInvoice()

    ''' <summary>
    ''' Amounts are Decimal, so the totals ToXML derives from them stay exact in base ten.
    ''' </summary>
    Public Class clInvoice
        ''' <summary>
        ''' Written as the header ram:ID.
        ''' </summary>
        Public Rechnungsnummer As String
        ''' <summary>
        ''' Used as line total, tax basis and the base of tax and grand total; ToXML does not
        ''' recompute it from Items.
        ''' </summary>
        Public NetSum As Decimal
        ''' <summary>
        ''' Treated as a multiplier by ToXML: tax is NetSum * VAT and the grand total is NetSum * (1
        ''' + VAT).
        ''' </summary>
        Public VAT As Decimal
        ''' <summary>
        ''' Repeated as the currencyID attribute on every amount, including each item's line total.
        ''' </summary>
        Public Currency As String
        ''' <summary>
        ''' Friend, so only this assembly can set it; it is written to the summation but not applied
        ''' to the grand total.
        ''' </summary>
        Friend ChargeTotalAmount As Decimal
        ''' <summary>
        ''' Friend like ChargeTotalAmount; written to the summation but not subtracted from the
        ''' grand total.
        ''' </summary>
        Friend AllowanceTotalAmount As Decimal

        ''' <summary>
        ''' Each entry becomes one IncludedSupplyChainTradeLineItem, in list order; an empty list
        ''' yields no line items.
        ''' </summary>
        Public Items As New List(Of clInvoiceItem)

        ''' <summary>
        ''' Holds one line item; ToXML reads it only through the Items list.
        ''' </summary>
        Public Class clInvoiceItem
            ''' <summary>
            ''' Default written as the schemeID attribute of the item's GlobalID, whose text is
            ''' ProductNumber.
            ''' </summary>
            Public GlobalIDScheme As String = "0160"
            Public ProductNumber As String
            Public SellerAssignedID As String
            Public VAT As Decimal
            Public Bezeichnung As String
            ''' <summary>
            ''' Default written as the unitCode attribute of BilledQuantity.
            ''' </summary>
            Public QuantityUnitCode As String = "C62"
            Public Quantity As Decimal
            ''' <summary>
            ''' Total for all units of the item, written as its LineTotalAmount; ToXML does not
            ''' multiply it by Quantity.
            ''' </summary>
            Public NetSum As Decimal

        End Class

    End Class

    Public Sub Test(ByVal oDataBlock As clDataBlock)

    End Sub

    ''' <summary>
    ''' Builds the document from current field values; embedded Decimal and Integer values are
    ''' turned into text by LINQ to XML in invariant form, while the two dates are formatted
    ''' explicitly.
    ''' </summary>
    Public Function ToXML() As String

        Dim oXMLDoc As XDocument

        ' The tax block and summation derive their amounts here: with NetSum 100 and VAT 0.19,
        ' CalculatedAmount and TaxTotalAmount are 19.00, GrandTotalAmount is 119.00 and
        ' ApplicablePercent prints 0.19 through N2 with invariant separators. Notes and items are
        ' embedded as Select sequences, so each list entry adds exactly one element at that
        ' position.
        oXMLDoc = <?xml version="1.0" encoding="UTF-8"?>
                      <rsm:CrossIndustryDocument xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:rsm="urn:ferd:CrossIndustryDocument:invoice:1p0" xmlns:udt="urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15">
                          <rsm:SpecifiedExchangedDocumentContext>
                              <ram:TestIndicator>
                                  <udt:Indicator>false</udt:Indicator>
                              </ram:TestIndicator>
                              <ram:GuidelineSpecifiedDocumentContextParameter>
                                  <ram:ID>urn:ferd:CrossIndustryDocument:invoice:1p0:basic</ram:ID>
                              </ram:GuidelineSpecifiedDocumentContextParameter>
                          </rsm:SpecifiedExchangedDocumentContext>
                          <rsm:HeaderExchangedDocument>
                              <ram:ID><%= moInvoice.Rechnungsnummer %></ram:ID>
                              <ram:Name><%= mstrName %></ram:Name>
                              <ram:TypeCode><%= mstrTypeCode %></ram:TypeCode>
                              <ram:IssueDateTime>
                                  <udt:DateTimeString format="102"><%= mdtBelegdatum.ToString("yyyyMMdd") %></udt:DateTimeString>
                              </ram:IssueDateTime>
                              <%= lstIncludedNotes.Select(Function(strNote As String) <ram:IncludedNote>
                                                                                          <ram:Content><%= strNote %></ram:Content>
                                                                                      </ram:IncludedNote>) %>
                          </rsm:HeaderExchangedDocument>
                          <rsm:SpecifiedSupplyChainTradeTransaction>
                              <ram:ApplicableSupplyChainTradeAgreement>
                                  <!-- Verkaeufer -->
                                  <ram:SellerTradeParty>
                                      <%= GetNameAndPostalAddressNodes(moSeller) %>
                                      <ram:SpecifiedTaxRegistration>
                                          <ram:ID schemeID="FC"><%= mstrVerkaeuferSteuernummer %></ram:ID>
                                      </ram:SpecifiedTaxRegistration>
                                      <ram:SpecifiedTaxRegistration>
                                          <ram:ID schemeID="VA"><%= mstrVerkaeuferSteuerID %></ram:ID>
                                      </ram:SpecifiedTaxRegistration>
                                  </ram:SellerTradeParty>
                                  <!-- Kaeufer -->
                                  <ram:BuyerTradeParty>
                                      <%= GetNameAndPostalAddressNodes(moBuyer) %>
                                  </ram:BuyerTradeParty>
                              </ram:ApplicableSupplyChainTradeAgreement>
                              <!-- Lieferzeitpunkt -->
                              <ram:ApplicableSupplyChainTradeDelivery>
                                  <ram:ActualDeliverySupplyChainEvent>
                                      <ram:OccurrenceDateTime>
                                          <udt:DateTimeString format="102"><%= mdtLieferdatum.ToString("yyyyMMdd") %></udt:DateTimeString>
                                      </ram:OccurrenceDateTime>
                                  </ram:ActualDeliverySupplyChainEvent>
                              </ram:ApplicableSupplyChainTradeDelivery>
                              <ram:ApplicableSupplyChainTradeSettlement>
                                  <!-- Zahlungs-Verwendungszweck -->
                                  <ram:PaymentReference><%= mstrPaymentReference %></ram:PaymentReference>
                                  <ram:InvoiceCurrencyCode><%= moInvoice.Currency %></ram:InvoiceCurrencyCode>
                                  <!-- Bankverbindung des Verkäufers-->
                                  <ram:SpecifiedTradeSettlementPaymentMeans>
                                      <ram:PayeePartyCreditorFinancialAccount>
                                          <ram:IBANID><%= moKontoverbindungZahlungsempfaenger.IBAN %></ram:IBANID>
                                      </ram:PayeePartyCreditorFinancialAccount>
                                      <ram:PayeeSpecifiedCreditorFinancialInstitution>
                                          <ram:BICID><%= moKontoverbindungZahlungsempfaenger.BIC %></ram:BICID>
                                      </ram:PayeeSpecifiedCreditorFinancialInstitution>
                                  </ram:SpecifiedTradeSettlementPaymentMeans>
                                  <!-- enthaltene Steuern -->
                                  <ram:ApplicableTradeTax>
                                      <ram:TypeCode>VAT</ram:TypeCode>
                                      <ram:BasisAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum %></ram:BasisAmount>
                                      <ram:ApplicablePercent><%= moInvoice.VAT.ToString("N2", NumberFormatInfo.InvariantInfo) %></ram:ApplicablePercent>
                                      <ram:CalculatedAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum * moInvoice.VAT %></ram:CalculatedAmount>
                                  </ram:ApplicableTradeTax>
                                  <ram:SpecifiedTradeSettlementMonetarySummation>
                                      <ram:LineTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum %></ram:LineTotalAmount>
                                      <ram:ChargeTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.ChargeTotalAmount %></ram:ChargeTotalAmount>
                                      <ram:AllowanceTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.AllowanceTotalAmount %></ram:AllowanceTotalAmount>
                                      <ram:TaxBasisTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum %></ram:TaxBasisTotalAmount>
                                      <ram:TaxTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum * moInvoice.VAT %></ram:TaxTotalAmount>
                                      <ram:GrandTotalAmount currencyID=<%= moInvoice.Currency %>><%= moInvoice.NetSum * (1D + moInvoice.VAT) %></ram:GrandTotalAmount>
                                  </ram:SpecifiedTradeSettlementMonetarySummation>
                              </ram:ApplicableSupplyChainTradeSettlement>
                              <!-- Einzelposten -->
                              <%= moInvoice.Items.Select(Function(oInvoiceItem As clInvoice.clInvoiceItem) <ram:IncludedSupplyChainTradeLineItem>
                                                                                                               <ram:AssociatedDocumentLineDocument/>
                                                                                                               <!-- Stueckzahl -->
                                                                                                               <ram:SpecifiedSupplyChainTradeDelivery>
                                                                                                                   <ram:BilledQuantity unitCode=<%= oInvoiceItem.QuantityUnitCode %>><%= oInvoiceItem.Quantity %></ram:BilledQuantity>
                                                                                                               </ram:SpecifiedSupplyChainTradeDelivery>
                                                                                                               <!-- Preis der Position (fuer alle Stuecke) -->
                                                                                                               <ram:SpecifiedSupplyChainTradeSettlement>
                                                                                                                   <ram:SpecifiedTradeSettlementMonetarySummation>
                                                                                                                       <ram:LineTotalAmount currencyID=<%= moInvoice.Currency %>><%= oInvoiceItem.NetSum %></ram:LineTotalAmount>
                                                                                                                   </ram:SpecifiedTradeSettlementMonetarySummation>
                                                                                                               </ram:SpecifiedSupplyChainTradeSettlement>
                                                                                                               <ram:SpecifiedTradeProduct>
                                                                                                                   <ram:GlobalID schemeID=<%= oInvoiceItem.GlobalIDScheme %>><%= oInvoiceItem.ProductNumber %></ram:GlobalID>
                                                                                                                   <ram:SellerAssignedID><%= oInvoiceItem.SellerAssignedID %></ram:SellerAssignedID>
                                                                                                                   <ram:Name><%= oInvoiceItem.Bezeichnung %></ram:Name>
                                                                                                               </ram:SpecifiedTradeProduct>
                                                                                                           </ram:IncludedSupplyChainTradeLineItem>) %>
                          </rsm:SpecifiedSupplyChainTradeTransaction>
                      </rsm:CrossIndustryDocument>

        ' XDocument.ToString omits the XML declaration, so the returned text starts at the root
        ' element and is indented.
        Return oXMLDoc.ToString()

    End Function

    ''' <summary>
    ''' Builds the Name and PostalTradeAddress elements for one party under a throwaway wrapper and
    ''' returns its children, so ToXML can embed them as siblings inside either party element.
    ''' </summary>
    Private Function GetNameAndPostalAddressNodes(ByVal oAddress As clAddress) As IEnumerable(Of XElement)

        ' The company name wins when it has any non-whitespace text; otherwise salutation, first
        ' and last name are joined with single spaces and no trimming, so an empty salutation
        ' leaves a leading space and Nothing parts concatenate as empty strings.
        Dim oDoc As XElement = <x>
                                       <ram:Name><%= If(String.IsNullOrWhiteSpace(oAddress.Firma), oAddress.Anrede & " " & oAddress.Vorname & " " & oAddress.Nachname, oAddress.Firma) %></ram:Name>
                                       <ram:PostalTradeAddress>
                                           <ram:LineOne><%= oAddress.Strasse %></ram:LineOne>
                                           <ram:PostcodeCode><%= oAddress.PLZ %></ram:PostcodeCode>
                                           <ram:CityName><%= oAddress.Wohnort %></ram:CityName>
                                           <ram:CountryID><%= oAddress.Land %></ram:CountryID>
                                       </ram:PostalTradeAddress>
                                   </x>

        ' The returned elements still have the wrapper as parent; LINQ to XML copies parented
        ' elements when they are added to another element, so seller and buyer each get their own
        ' nodes.
        Return oDoc.Elements

    End Function

End Class
#End If
