''' <summary>
''' The rules that the export rests on, through the form's public shared members.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Each call reads the host file into a new DataSet, so a test can change rows without
    ''' affecting other calls or other tests.
    ''' </summary>
    Private Shared Function Sample(name As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "host", name))
        Return ds
    End Function

    Private Shared Function CreateInvoice(document As DataSet) As io.konik.zugferd.Invoice
        ' createInvoice reads the document type from the form's shared Belegart, so it is set
        ' before every call. Because the field is shared, the value stays set for later callers.
        frmZugferd.Belegart = "Rechnung"
        Return frmZugferd.createInvoice(document, Sample("EinfVar.xml"), Sample("Firma.xml"), Sample("Kunde.xml"))
    End Function

    <Fact>
    Public Sub SettlementTakesSurchargesAllowancesPrepaymentsAndTaxRate()
        Dim settlement = CreateInvoice(Sample("Rechnung.xml")).trade.settlement

        ' Amount keeps its value as a string, so these asserts compare the text exactly: "20"
        ' passes, but "20.00" would not.
        Assert.Equal("20", settlement.monetarySummation.chargeTotal.value)
        Assert.Equal("12", settlement.monetarySummation.allowanceTotal.value)
        Assert.Equal("200", settlement.monetarySummation.totalPrepaid.value)
        ' The rate goes through BigDecimal, which converts the Double to Decimal, so 19 compares
        ' equal to 19D.
        Assert.Equal(19D, settlement.tradeTax(0).percentage.value)
    End Sub

    <Fact>
    Public Sub ItemQuantityIsOneWithoutValueAndKeepsItsFraction()
        Dim document = Sample("Rechnung.xml")
        ' With no Menge the quantity falls back to 1, so the line total equals the price: 1 × 450
        ' gives "450".
        document.Tables("RechnungPos").Rows(0)("Menge") = DBNull.Value
        document.Tables("RechnungPos").Rows(0)("VK") = "450"
        ' "2,5" reads as 2.5 only with a comma as the decimal separator. The culture is therefore
        ' switched to de-DE for the call and restored in Finally, because the thread may go on to
        ' run other tests.
        document.Tables("RechnungPos").Rows(1)("Menge") = "2,5"

        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim items = CreateInvoice(document).trade.items
            Assert.Equal(1D, items(0).delivery.billedQuantity.value.value)
            Assert.Equal("450", items(0).settlement.monetarySummation.lineTotal.value)
            Assert.Equal(2.5D, items(1).delivery.billedQuantity.value.value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub IsFileInUseOnlyWhileTheFileIsHeldOpen()
        Dim heldFile = Path.GetTempFileName()
        ' FileShare.None makes every other attempt to open the file fail while this stream is
        ' open. GetTempFileName has already created the file, empty.
        Using New FileStream(heldFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.True(frmZugferd.IsFileInUse(heldFile))
        End Using
        ' The Using block has closed the handle, so the same check now returns False.
        Assert.False(frmZugferd.IsFileInUse(heldFile))
    End Sub

    <Fact>
    Public Sub UnknownPlaceholderStaysInTheText()
        Dim row = Sample("Rechnung.xml").Tables("Rechnung").Rows(0)
        ' {Name1} is filled in from the sample data as Bäckerei Huber GmbH. {Kundennummer} has no
        ' value to take and is left exactly as written.
        row("Vortext") = "{Name1} {Kundennummer}"

        Assert.Equal("Bäckerei Huber GmbH {Kundennummer}", frmZugferd.GetTextVarContent(Sample("EinfVar.xml"), row, "Vortext"))
    End Sub
End Class
