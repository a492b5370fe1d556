' Stand-in for the ZUGFeRD library's validator: it checks that every value which the invoice's
' conformance level (BASIC) requires, of those the form sets, is there and not empty.
Imports io.konik.zugferd
Imports javax.validation

Namespace io.konik.validation
    Public Class InvoiceValidator
        ''' <summary>
        ''' Every violation carries this fixed German message whatever the current culture, whereas
        ''' Bean Validation interpolates messages for the locale.
        ''' </summary>
        Private Const Empty As String = "darf nicht leer sein"

        ''' <summary>Returns one violation for each missing value; an empty set for a complete invoice.</summary>
        Public Function validate(invoice As Invoice) As java.util.Set
            ' Violations come back in the order the checks run, header first and then items by
            ' index; a real java.util.Set promises no order.
            Dim violations As New java.util.Set
            Dim header = invoice.header
            Dim trade = invoice.trade
            Dim sum = trade?.settlement?.monetarySummation
            Require(violations, "header.invoiceNumber", header?.invoiceNumber)
            Require(violations, "header.name", header?.name)
            Require(violations, "header.code", header?.code)
            Require(violations, "header.issued", header?.issued?.value)
            Require(violations, "trade.agreement.seller.name", trade?.agreement?.seller?.name)
            Require(violations, "trade.agreement.buyer.name", trade?.agreement?.buyer?.name)
            Require(violations, "trade.settlement.currency", trade?.settlement?.currency)
            Require(violations, "trade.settlement.monetarySummation.lineTotal", sum?.lineTotal?.value)
            Require(violations, "trade.settlement.monetarySummation.chargeTotal", sum?.chargeTotal?.value)
            Require(violations, "trade.settlement.monetarySummation.allowanceTotal", sum?.allowanceTotal?.value)
            Require(violations, "trade.settlement.monetarySummation.taxBasisTotal", sum?.taxBasisTotal?.value)
            Require(violations, "trade.settlement.monetarySummation.taxTotal", sum?.taxTotal?.value)
            Require(violations, "trade.settlement.monetarySummation.grandTotal", sum?.grandTotal?.value)
            If trade IsNot Nothing Then
                For i As Integer = 0 To trade.items.Count - 1
                    Dim item = trade.items(i)
                    Dim itemPath As String = "trade.items[" & i & "]."
                    Require(violations, itemPath & "product.name", item.product?.name)
                    Require(violations, itemPath & "settlement.monetarySummation.lineTotal", item.settlement?.monetarySummation?.lineTotal?.value)
                    Require(violations, itemPath & "delivery.billedQuantity", item.delivery?.billedQuantity)
                Next
            End If
            Return violations
        End Function

        Private Shared Sub Require(violations As java.util.Set, propertyPath As String, value As Object)
            If value Is Nothing OrElse value.ToString() = "" Then
                violations.items.Add(New ConstraintViolation(propertyPath, Empty))
            End If
        End Sub
    End Class
End Namespace
