' Stand-in for the ZUGFeRD library's PDF handler: it writes the invoice as ZUGFeRD 1.0 XML and
' attaches it to the PDF as ZUGFeRD-invoice.xml. The PDF itself is read and written by PDFsharp.
Imports <xmlns:rsm="urn:ferd:CrossIndustryDocument:invoice:1p0">
Imports <xmlns:ram="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12">
Imports <xmlns:udt="urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15">
Imports System.Globalization
Imports io.konik.zugferd
Imports io.konik.zugferd.entity
Imports io.konik.zugferd.unqualified
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace io.konik
    Public Class PdfHandler

        ''' <summary>Reads the PDF from input, attaches the invoice and writes the result to output; the caller closes both.</summary>
        Public Sub appendInvoice(invoice As Invoice, input As java.io.InputStream, output As java.io.OutputStream)
            Using pdf As PdfDocument = PdfReader.Open(input.stream, PdfDocumentOpenMode.Modify), xml As New System.IO.MemoryStream
                ToXml(invoice).Save(xml)
                xml.Position = 0
                ' Only the XML is attached here. The library's handler also makes the PDF a
                ' PDF/A-3 and adds the ZUGFeRD XMP metadata, which ZUGFeRD 1.0 requires; this stub
                ' adds neither.
                pdf.AddEmbeddedFile("ZUGFeRD-invoice.xml", xml)
                pdf.Save(output.stream)
            End Using
        End Sub

        ''' <summary>The invoice as ZUGFeRD 1.0 XML; a value that was not set leaves its element out.</summary>
        Private Shared Function ToXml(invoice As Invoice) As XDocument
            Dim header = invoice.header
            Dim trade = invoice.trade
            Dim agreement = trade?.agreement
            Dim settlement = trade?.settlement
            Dim sum = settlement?.monetarySummation
            Dim doc = <?xml version="1.0" encoding="UTF-8"?>
                      <rsm:CrossIndustryDocument>
                          <rsm:SpecifiedExchangedDocumentContext>
                              <ram:GuidelineSpecifiedDocumentContextParameter>
                                  <ram:ID>urn:ferd:CrossIndustryDocument:invoice:1p0:<%= invoice.level.ToString().ToLowerInvariant() %></ram:ID>
                              </ram:GuidelineSpecifiedDocumentContextParameter>
                          </rsm:SpecifiedExchangedDocumentContext>
                          <rsm:HeaderExchangedDocument>
                              <ram:ID><%= header?.invoiceNumber %></ram:ID>
                              <ram:Name><%= header?.name %></ram:Name>
                              <ram:TypeCode><%= header?.code?.ToString().TrimStart("_"c) %></ram:TypeCode>
                              <ram:IssueDateTime><%= DateElement(header?.issued) %></ram:IssueDateTime>
                              <%= From note In If(header?.notes, New List(Of Note))
                                  Select <ram:IncludedNote><ram:Content><%= note.content %></ram:Content></ram:IncludedNote> %>
                          </rsm:HeaderExchangedDocument>
                          <rsm:SpecifiedSupplyChainTradeTransaction>
                              <ram:ApplicableSupplyChainTradeAgreement>
                                  <ram:SellerTradeParty><%= PartyContent(agreement?.seller) %></ram:SellerTradeParty>
                                  <ram:BuyerTradeParty><%= PartyContent(agreement?.buyer) %></ram:BuyerTradeParty>
                              </ram:ApplicableSupplyChainTradeAgreement>
                              <ram:ApplicableSupplyChainTradeDelivery>
                                  <ram:ActualDeliverySupplyChainEvent>
                                      <ram:OccurrenceDateTime><%= DateElement(trade?.delivery?.actualDelivery) %></ram:OccurrenceDateTime>
                                  </ram:ActualDeliverySupplyChainEvent>
                              </ram:ApplicableSupplyChainTradeDelivery>
                              <ram:ApplicableSupplyChainTradeSettlement>
                                  <ram:InvoiceCurrencyCode><%= settlement?.currency?.ToString() %></ram:InvoiceCurrencyCode>
                                  <%= From means In If(settlement?.paymentMeans, New List(Of PaymentMeans))
                                      Select <ram:SpecifiedTradeSettlementPaymentMeans>
                                                 <ram:PayeePartyCreditorFinancialAccount>
                                                     <ram:IBANID><%= means.payeeAccount?.iban %></ram:IBANID>
                                                 </ram:PayeePartyCreditorFinancialAccount>
                                                 <ram:PayeeSpecifiedCreditorFinancialInstitution>
                                                     <ram:BICID><%= means.payeeInstitution?.bic %></ram:BICID>
                                                 </ram:PayeeSpecifiedCreditorFinancialInstitution>
                                             </ram:SpecifiedTradeSettlementPaymentMeans> %>
                                  <%= From tax In If(settlement?.tradeTax, New List(Of trade.TradeTax))
                                      Select <ram:ApplicableTradeTax>
                                                 <%= AmountElement("CalculatedAmount", tax.calculated) %>
                                                 <%= AmountElement("BasisAmount", tax.basis) %>
                                                 <ram:ApplicablePercent><%= tax.percentage?.value.ToString(CultureInfo.InvariantCulture) %></ram:ApplicablePercent>
                                             </ram:ApplicableTradeTax> %>
                                  <ram:SpecifiedTradeSettlementMonetarySummation>
                                      <%= AmountElement("LineTotalAmount", sum?.lineTotal) %>
                                      <%= AmountElement("ChargeTotalAmount", sum?.chargeTotal) %>
                                      <%= AmountElement("AllowanceTotalAmount", sum?.allowanceTotal) %>
                                      <%= AmountElement("TaxBasisTotalAmount", sum?.taxBasisTotal) %>
                                      <%= AmountElement("TaxTotalAmount", sum?.taxTotal) %>
                                      <%= AmountElement("GrandTotalAmount", sum?.grandTotal) %>
                                      <%= AmountElement("TotalPrepaidAmount", sum?.totalPrepaid) %>
                                      <%= AmountElement("DuePayableAmount", sum?.duePayable) %>
                                  </ram:SpecifiedTradeSettlementMonetarySummation>
                              </ram:ApplicableSupplyChainTradeSettlement>
                              <%= From item In If(trade?.items, New List(Of trade.item.Item))
                                  Select <ram:IncludedSupplyChainTradeLineItem>
                                             <ram:SpecifiedSupplyChainTradeDelivery>
                                                 <ram:BilledQuantity unitCode=<%= item.delivery?.billedQuantity?.unit.code %>><%= item.delivery?.billedQuantity?.value.value.ToString(CultureInfo.InvariantCulture) %></ram:BilledQuantity>
                                             </ram:SpecifiedSupplyChainTradeDelivery>
                                             <ram:SpecifiedSupplyChainTradeSettlement>
                                                 <ram:SpecifiedTradeSettlementMonetarySummation>
                                                     <%= AmountElement("LineTotalAmount", item.settlement?.monetarySummation?.lineTotal) %>
                                                 </ram:SpecifiedTradeSettlementMonetarySummation>
                                             </ram:SpecifiedSupplyChainTradeSettlement>
                                             <ram:SpecifiedTradeProduct>
                                                 <ram:SellerAssignedID><%= item.product?.sellerAssignedId %></ram:SellerAssignedID>
                                                 <ram:Name><%= item.product?.name %></ram:Name>
                                             </ram:SpecifiedTradeProduct>
                                         </ram:IncludedSupplyChainTradeLineItem> %>
                          </rsm:SpecifiedSupplyChainTradeTransaction>
                      </rsm:CrossIndustryDocument>
            ' Elements left without a value are dropped, then the parents that this leaves empty.
            Do
                Dim emptyElements = doc.Descendants().Where(Function(e) Not e.HasElements AndAlso e.Value = "").ToList()
                If emptyElements.Count = 0 Then Return doc
                emptyElements.Remove()
            Loop
        End Function

        Private Shared Function PartyContent(party As TradeParty) As IEnumerable(Of XElement)
            If party Is Nothing Then Return Nothing
            Return {<ram:Name><%= party.name %></ram:Name>,
                    <ram:PostalTradeAddress>
                        <ram:PostcodeCode><%= party.address?.postcode %></ram:PostcodeCode>
                        <ram:LineOne><%= party.address?.lineOne %></ram:LineOne>
                        <ram:CityName><%= party.address?.city %></ram:CityName>
                        <ram:CountryID><%= party.address?.country.ToString() %></ram:CountryID>
                    </ram:PostalTradeAddress>}.Concat(
                    From registration In party.taxRegistrations
                    Select <ram:SpecifiedTaxRegistration>
                               <ram:ID schemeID=<%= registration.scheme.ToString() %>><%= registration.id %></ram:ID>
                           </ram:SpecifiedTaxRegistration>)
        End Function

        Private Shared Function DateElement(value As ZfDate) As XElement
            Return <udt:DateTimeString format="102"><%= value?.value %></udt:DateTimeString>
        End Function

        Private Shared Function AmountElement(name As String, amount As Amount) As XElement
            If amount Is Nothing Then Return Nothing
            Return New XElement(GetXmlNamespace(ram) + name, New XAttribute("currencyID", amount.currency.ToString()), amount.value)
        End Function
    End Class
End Namespace
