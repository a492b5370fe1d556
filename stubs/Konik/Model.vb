' Stand-in for the ZUGFeRD library that src/frmZugferd.vb was built against: the invoice model.
' Only the types and members that the form calls are here; each setter returns its own object, so
' that the form's chained calls build the whole invoice.
Imports io.konik.zugferd.entity
Imports io.konik.zugferd.entity.trade
Imports io.konik.zugferd.entity.trade.item
Imports io.konik.zugferd.profile
Imports io.konik.zugferd.unece.codes
Imports io.konik.zugferd.unqualified
Imports com.neovisionaries.i18n
Imports java.math

Namespace io.konik.zugferd.profile
    ''' <summary>
    ''' ZUGFeRD 1.0 defines the profiles BASIC, COMFORT and EXTENDED; this stub knows only BASIC.
    ''' </summary>
    Public Enum ConformanceLevel
        BASIC
    End Enum
End Namespace

Namespace io.konik.zugferd
    Public Class Invoice
        Friend ReadOnly level As ConformanceLevel
        Friend header As Header
        Friend trade As Trade

        Public Sub New(level As ConformanceLevel)
            Me.level = level
        End Sub

        Public Function setHeader(header As Header) As Invoice
            Me.header = header
            Return Me
        End Function

        Public Function setTrade(trade As Trade) As Invoice
            Me.trade = trade
            Return Me
        End Function
    End Class

    Public Class Header
        Friend invoiceNumber As String
        Friend name As String
        Friend code As DocumentCode?
        Friend issued As ZfDate
        Friend ReadOnly notes As New List(Of Note)

        Public Function setInvoiceNumber(invoiceNumber As String) As Header
            Me.invoiceNumber = invoiceNumber
            Return Me
        End Function

        Public Function setName(name As String) As Header
            Me.name = name
            Return Me
        End Function

        Public Function setCode(code As DocumentCode) As Header
            Me.code = code
            Return Me
        End Function

        Public Function setIssued(issued As ZfDate) As Header
            Me.issued = issued
            Return Me
        End Function

        Public Function addNote(note As Note) As Header
            notes.Add(note)
            Return Me
        End Function
    End Class
End Namespace

Namespace io.konik.zugferd.entity
    Public Class Note
        Friend ReadOnly content As String

        Public Sub New(content As String)
            Me.content = content
        End Sub
    End Class

    Public Class TradeParty
        Friend name As String
        Friend address As Address
        Friend ReadOnly taxRegistrations As New List(Of TaxRegistration)

        Public Function setName(name As String) As TradeParty
            Me.name = name
            Return Me
        End Function

        Public Function setAddress(address As Address) As TradeParty
            Me.address = address
            Return Me
        End Function

        Public Function addTaxRegistrations(taxRegistration As TaxRegistration) As TradeParty
            taxRegistrations.Add(taxRegistration)
            Return Me
        End Function
    End Class

    Public Class Address
        Friend ReadOnly postcode, lineOne, city As String
        Friend ReadOnly country As CountryCode

        Public Sub New(postcode As String, lineOne As String, city As String, country As CountryCode)
            Me.postcode = postcode
            Me.lineOne = lineOne
            Me.city = city
            Me.country = country
        End Sub
    End Class

    Public Class TaxRegistration
        Friend ReadOnly id As String
        Friend ReadOnly scheme As Reference

        Public Sub New(id As String, scheme As Reference)
            Me.id = id
            Me.scheme = scheme
        End Sub
    End Class

    Public Class PaymentMeans
        Friend payeeAccount As CreditorFinancialAccount
        Friend payeeInstitution As FinancialInstitution

        Public Function setPayeeAccount(payeeAccount As CreditorFinancialAccount) As PaymentMeans
            Me.payeeAccount = payeeAccount
            Return Me
        End Function

        Public Function setPayeeInstitution(payeeInstitution As FinancialInstitution) As PaymentMeans
            Me.payeeInstitution = payeeInstitution
            Return Me
        End Function
    End Class

    Public Class CreditorFinancialAccount
        Friend ReadOnly iban As String

        Public Sub New(iban As String)
            Me.iban = iban
        End Sub
    End Class

    Public Class FinancialInstitution
        Friend ReadOnly bic As String

        Public Sub New(bic As String)
            Me.bic = bic
        End Sub
    End Class

    Public Class Product
        Friend sellerAssignedId As String
        Friend name As String

        Public Function setSellerAssignedId(sellerAssignedId As String) As Product
            Me.sellerAssignedId = sellerAssignedId
            Return Me
        End Function

        Public Function setName(name As String) As Product
            Me.name = name
            Return Me
        End Function
    End Class
End Namespace

Namespace io.konik.zugferd.entity.trade
    Public Class Trade
        Friend agreement As Agreement
        Friend delivery As Delivery
        Friend settlement As Settlement
        Friend ReadOnly items As New List(Of item.Item)

        Public Function setAgreement(agreement As Agreement) As Trade
            Me.agreement = agreement
            Return Me
        End Function

        Public Function setDelivery(delivery As Delivery) As Trade
            Me.delivery = delivery
            Return Me
        End Function

        Public Function setSettlement(settlement As Settlement) As Trade
            Me.settlement = settlement
            Return Me
        End Function

        Public Function addItem(item As item.Item) As Trade
            items.Add(item)
            Return Me
        End Function
    End Class

    Public Class Agreement
        Friend seller, buyer As TradeParty

        Public Function setSeller(seller As TradeParty) As Agreement
            Me.seller = seller
            Return Me
        End Function

        Public Function setBuyer(buyer As TradeParty) As Agreement
            Me.buyer = buyer
            Return Me
        End Function
    End Class

    Public Class Delivery
        Friend ReadOnly actualDelivery As ZfDate

        Public Sub New(actualDelivery As ZfDate)
            Me.actualDelivery = actualDelivery
        End Sub
    End Class

    Public Class Settlement
        Friend currency As CurrencyCode?
        Friend ReadOnly tradeTax As New List(Of TradeTax)
        Friend ReadOnly paymentMeans As New List(Of PaymentMeans)
        Friend monetarySummation As MonetarySummation

        Public Function setCurrency(currency As CurrencyCode) As Settlement
            Me.currency = currency
            Return Me
        End Function

        Public Function addTradeTax(tax As TradeTax) As Settlement
            tradeTax.Add(tax)
            Return Me
        End Function

        Public Function addPaymentMeans(means As PaymentMeans) As Settlement
            paymentMeans.Add(means)
            Return Me
        End Function

        Public Function setMonetarySummation(monetarySummation As MonetarySummation) As Settlement
            Me.monetarySummation = monetarySummation
            Return Me
        End Function
    End Class

    Public Class TradeTax
        Friend calculated, basis As Amount
        Friend percentage As BigDecimal

        Public Function setCalculated(calculated As Amount) As TradeTax
            Me.calculated = calculated
            Return Me
        End Function

        Public Function setBasis(basis As Amount) As TradeTax
            Me.basis = basis
            Return Me
        End Function

        Public Function setPercentage(percentage As BigDecimal) As TradeTax
            Me.percentage = percentage
            Return Me
        End Function
    End Class

    Public Class MonetarySummation
        Friend lineTotal, chargeTotal, allowanceTotal, taxBasisTotal, taxTotal, grandTotal, totalPrepaid, duePayable As Amount

        Public Function setLineTotal(lineTotal As Amount) As MonetarySummation
            Me.lineTotal = lineTotal
            Return Me
        End Function

        Public Function setChargeTotal(chargeTotal As Amount) As MonetarySummation
            Me.chargeTotal = chargeTotal
            Return Me
        End Function

        Public Function setAllowanceTotal(allowanceTotal As Amount) As MonetarySummation
            Me.allowanceTotal = allowanceTotal
            Return Me
        End Function

        Public Function setTaxBasisTotal(taxBasisTotal As Amount) As MonetarySummation
            Me.taxBasisTotal = taxBasisTotal
            Return Me
        End Function

        Public Function setTaxTotal(taxTotal As Amount) As MonetarySummation
            Me.taxTotal = taxTotal
            Return Me
        End Function

        Public Function setGrandTotal(grandTotal As Amount) As MonetarySummation
            Me.grandTotal = grandTotal
            Return Me
        End Function

        Public Function setTotalPrepaid(totalPrepaid As Amount) As MonetarySummation
            Me.totalPrepaid = totalPrepaid
            Return Me
        End Function

        Public Function setDuePayable(duePayable As Amount) As MonetarySummation
            Me.duePayable = duePayable
            Return Me
        End Function
    End Class
End Namespace

Namespace io.konik.zugferd.entity.trade.item
    Public Class Item
        Friend product As Product
        Friend settlement As SpecifiedSettlement
        Friend delivery As SpecifiedDelivery

        Public Function setProduct(product As Product) As Item
            Me.product = product
            Return Me
        End Function

        Public Function setSettlement(settlement As SpecifiedSettlement) As Item
            Me.settlement = settlement
            Return Me
        End Function

        Public Function setDelivery(delivery As SpecifiedDelivery) As Item
            Me.delivery = delivery
            Return Me
        End Function
    End Class

    Public Class SpecifiedSettlement
        Friend monetarySummation As SpecifiedMonetarySummation

        Public Function setMonetarySummation(monetarySummation As SpecifiedMonetarySummation) As SpecifiedSettlement
            Me.monetarySummation = monetarySummation
            Return Me
        End Function
    End Class

    Public Class SpecifiedMonetarySummation
        Friend lineTotal As Amount

        Public Function setLineTotal(lineTotal As Amount) As SpecifiedMonetarySummation
            Me.lineTotal = lineTotal
            Return Me
        End Function
    End Class

    Public Class SpecifiedDelivery
        Friend ReadOnly billedQuantity As Quantity

        Public Sub New(billedQuantity As Quantity)
            Me.billedQuantity = billedQuantity
        End Sub
    End Class
End Namespace

Namespace io.konik.zugferd.unqualified
    Public Class Amount
        Friend ReadOnly value As String
        Friend ReadOnly currency As CurrencyCode

        Public Sub New(value As String, currency As CurrencyCode)
            Me.value = value
            Me.currency = currency
        End Sub
    End Class

    Public Class Quantity
        Friend ReadOnly value As BigDecimal
        Friend ReadOnly unit As UnitOfMeasurement

        Public Sub New(value As BigDecimal, unit As UnitOfMeasurement)
            Me.value = value
            Me.unit = unit
        End Sub
    End Class

    ''' <summary>A date as the invoice writes it: yyyyMMdd (format 102).</summary>
    Public MustInherit Class ZfDate
        Friend ReadOnly value As String

        Protected Sub New(value As String)
            Me.value = value
        End Sub
    End Class

    Public Class ZfDateDay
        Inherits ZfDate

        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class
End Namespace

Namespace io.konik.zugferd.unece.codes
    Public Enum DocumentCode
        _380
    End Enum

    Public Enum Reference
        FC
    End Enum

    Public NotInheritable Class UnitOfMeasurement
        Public Shared ReadOnly UNIT As New UnitOfMeasurement("C62")
        Friend ReadOnly code As String

        Private Sub New(code As String)
            Me.code = code
        End Sub
    End Class
End Namespace

Namespace com.neovisionaries.i18n
    ''' <summary>
    ''' Only DE exists here, while the nv-i18n CountryCode enum lists every ISO 3166-1 country.
    ''' </summary>
    Public Enum CountryCode
        DE
    End Enum

    ''' <summary>
    ''' Only EUR exists here, while the nv-i18n CurrencyCode enum lists the ISO 4217 currencies.
    ''' </summary>
    Public Enum CurrencyCode
        EUR
    End Enum
End Namespace
