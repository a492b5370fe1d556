Imports io.konik
Imports io.konik.zugferd.unqualified
Imports io.konik.zugferd.entity
Imports io.konik.zugferd.entity.trade
Imports io.konik.zugferd.entity.trade.item
Imports io.konik.zugferd.unece.codes
Imports io.konik.zugferd
Imports io.konik.zugferd.profile
Imports io.konik.validation
Imports com.neovisionaries.i18n
Imports java.math
Imports java.io
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports javax.validation


''' <summary>
''' This form runs one export per start. The command line supplies the file paths, a background
''' worker builds, checks and attaches the invoice, and then the form shows the result and closes.
''' </summary>
Public Class frmZugferd

    ''' <summary>
    ''' These shared fields are set by GetCommandLines on the UI thread and read by the worker.
    ''' ErrorText collects every error message of the run.
    ''' </summary>
    Public Shared ErrorText As String = ""
    Public Shared ExportFile As Boolean = False
    Public Shared ExportPDF_File As String = ""
    Public Shared ImportPDF_File As String = ""
    Public Shared Re_File As String = ""
    Public Shared Firma_File As String = ""
    Public Shared Kunde_File As String = ""
    Public Shared EinfVar_File As String = ""
    Public Shared OpenExportPDF As String = ""
    Public Shared Belegart As String = ""


    Sub Start_Zugferd()

        Try
            Dim ds_Re As New DataSet
            Dim ds_Firma As New DataSet
            Dim ds_Kunde As New DataSet
            Dim ds_EinfVar As New DataSet

            'Lade die XML Datei 
            Dim fiRe As New FileInfo(Re_File)

            If (fiRe.Exists) Then
                ds_Re.ReadXml(Re_File)
            Else
                ' ErrorText is assigned here rather than appended, because no other error can have
                ' been recorded yet in this run.
                ErrorText = Belegart & "-XML Datei " & Re_File & " wurde nicht gefunden"
                WriteErrorLog(ErrorText)
                Exit Sub
            End If

            'Lade die Datei für ds_EinfVar 
            Dim fiEinfVar As New FileInfo(EinfVar_File)

            If (fiEinfVar.Exists) Then
                ds_EinfVar.ReadXml(EinfVar_File)
            Else
                ErrorText = "EinfVar-XML Datei " & EinfVar_File & " wurde nicht gefunden"
                WriteErrorLog(ErrorText)
                Exit Sub
            End If

            'Lade die Datei für ds_Firma 
            Dim fiFirma As New FileInfo(Firma_File)

            If (fiFirma.Exists) Then
                ds_Firma.ReadXml(Firma_File)
            Else
                ErrorText = "Firma-XML Datei " & Firma_File & " wurde nicht gefunden"
                WriteErrorLog(ErrorText)
                Exit Sub
            End If

            'Lade die Datei für ds_Kunde 
            Dim fiKunde As New FileInfo(Kunde_File)

            If (fiKunde.Exists) Then
                ds_Kunde.ReadXml(Kunde_File)
            Else
                ErrorText = "Kunden-XML Datei " & Kunde_File & " wurde nicht gefunden"
                WriteErrorLog(ErrorText)
                Exit Sub
            End If

            'Kontrolliere ob die PDF Datei zum einfügen der XML Daten vorhanden ist
            Dim fiPDF As New FileInfo(ImportPDF_File)

            If Not (fiPDF.Exists) Then
                ErrorText = "Import-PDF Datei " & ImportPDF_File & " wurde nicht gefunden"
                WriteErrorLog(ErrorText)
                Exit Sub
            End If

            'Kontrolliere ob die export PDF Datei bereits vorhanden und geöffnet ist
            If (IsFileInUse(ExportPDF_File)) Then
                ' A non-empty ErrorText is what the completion handler treats as a failed export.
                ErrorText = ErrorText & "Die Datei " & ExportPDF_File & " ist bereits vorhanden und geöffnet. ZugFerd-Export wird abgebrochen"
                WriteErrorLog("Die Datei " & ExportPDF_File & " ist bereits vorhanden und geöffnet. ZugFerd-Export wird abgebrochen")
                Exit Sub
            End If

            'Erzeuge die Invoice Entity und fülle sie mit den Daten aus dem Dataset ds_Re
            Dim oInvoice = createInvoice(ds_Re, ds_EinfVar, ds_Firma, ds_Kunde)
            ' createInvoice has already recorded its error; without an invoice no PDF is written.
            If oInvoice Is Nothing Then Exit Sub

            'Führe die Invoice gegen die Prüfregeln für Zugferd und zeige die Fehlermeldungen der unerfüllten Prüfregeln an
            Validate(oInvoice)

            'Hänge die Invoice als xml Datei an die pdf-Datei an
            attachInvoiceToPdf(oInvoice, ImportPDF_File, ExportPDF_File)
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
        End Try

    End Sub

    ''' <summary>
    ''' Builds the invoice from the four datasets. The header and settlement come from the Belegart
    ''' table, and the items come from Belegart plus "Pos". On any exception the error is recorded
    ''' and Nothing is returned.
    ''' </summary>
    Public Shared Function createInvoice(ByVal ds_Re As DataSet, ByVal ds_EinfVar As DataSet, ByVal ds_Firma As DataSet, ByVal ds_Kunde As DataSet) As Invoice

        Try
            'Erstelle die Invoice entität 
            Dim oTrade As New Trade
            ' The invoice is built at the BASIC conformance level; the validator checks against
            ' the profile set here.
            Dim oInvoice As New Invoice(ConformanceLevel.BASIC)

            'Deklaration der Variablen
            Dim Nettopreisaufschläge As Double
            Dim Nettopreisabzuege As Double

            Dim Brutto As Double
            Dim VK_Netto As Double
            Dim VK_Zahlbetrag As Double
            Dim Steuer As Double


            'fülle die Header Datei der Invoice
            'Die Informationen entstammmen der der jeweiligen Re-XML Datei wie z.B. Rechnung
            For Each row As DataRow In ds_Re.Tables(Belegart).Rows
                Dim dt, dtVerbrauch As DateTime
                Dim culture As CultureInfo = CultureInfo.InvariantCulture


                'Belegdatum row("Datum")
                ' A missing column gives DateTime.MinValue, which is written as the first day of
                ' year 1. A value that Convert.ToDateTime cannot parse with the current culture
                ' throws. That exception ends createInvoice, which then returns Nothing.
                If row.Table.Columns.Contains("Datum") Then dt = Convert.ToDateTime(row("Datum").ToString) Else dt = DateTime.MinValue
                Dim dtExportFormat As ZfDate = New ZfDateDay(dt.ToString("yyyyMMdd", culture))

                'Verbrauchsdatum row("DatAusgefuehrt")
                If row.Table.Columns.Contains("DatAusgefuehrt") Then dtVerbrauch = Convert.ToDateTime(row("DatAusgefuehrt").ToString) Else dtVerbrauch = DateTime.MinValue
                Dim dtVerbrauchFormat As ZfDate = New ZfDateDay(dtVerbrauch.ToString("yyyyMMdd", culture))

                'Vortext einholen
                Dim VorText As String = ""
                If (row.Table.Columns.Contains("Vortext")) Then
                    If Not IsDBNull(row("Vortext").ToString) Then
                        VorText = GetTextVarContent(ds_EinfVar, row, "Vortext")
                    End If
                End If
                'Weiterer Vortext
                Dim VorText2 As String = ""
                If (row.Table.Columns.Contains("Vortext2")) Then
                    If Not IsDBNull(row("Vortext2").ToString) Then
                        VorText2 = GetTextVarContent(ds_EinfVar, row, "Vortext2")
                    End If
                End If

                'Nachtext einholen
                Dim NachText As String = ""
                If (row.Table.Columns.Contains("Nachtext")) Then
                    If Not IsDBNull(row("Nachtext").ToString) Then
                        NachText = GetTextVarContent(ds_EinfVar, row, "Nachtext")
                    End If
                End If

                'Belegtext einholen
                Dim Belegtext As String = ""
                If (row.Table.Columns.Contains("Belegtext")) Then
                    If Not IsDBNull(row("Belegtext").ToString) Then
                        Belegtext = GetTextVarContent(ds_EinfVar, row, "Belegtext")
                    End If
                End If


                ' Header Data:
                Dim Id As String = ""
                Dim oHeader As New Header
                If (row.Table.Columns.Contains("Nr")) Then
                    Id = row("Nr").ToString
                End If

                'Die Rechungsnummer wird ermittelt und als invoice-number in das header-field geschrieben
                oHeader.setInvoiceNumber(Id)
                ' The document code is the same fixed value whatever Belegart holds; Belegart only
                ' becomes the document name.
                oHeader.setCode(DocumentCode._380)
                'Issue Date schreiben
                oHeader.setIssued(dtExportFormat)
                'Document name
                oHeader.setName(Belegart)

                'Document notes - hier die Freitexte eintragen
                'Belegtext
                If Not String.IsNullOrEmpty(Belegtext) Then
                    oHeader.addNote(New Note(Belegtext))
                End If
                'Vortext
                If Not String.IsNullOrEmpty(VorText) Then
                    oHeader.addNote(New Note(VorText))
                End If
                'Weiterer Vortext
                If Not String.IsNullOrEmpty(VorText2) Then
                    oHeader.addNote(New Note(VorText2))
                End If
                'Nachtext
                If Not String.IsNullOrEmpty(NachText) Then
                    oHeader.addNote(New Note(NachText))
                End If


                'header wird der Invoice hinzugefügt
                oInvoice.setHeader(oHeader)
                ' end header:

                ' Trade Data: 
                Dim oAgreement As New Agreement()


                'hier die Lieferantendaten ermitteln und in die Variablen einfügen:
                'Der Seller ist die Firma, der Buyer der Kunde
                'Die Adresse des Sellers kommt aus dem Dataset ds_Firma
                Dim S_Name1 As String = ""
                Dim S_PLZ As String = ""
                Dim S_Strasse As String = ""
                Dim S_Ort As String = ""
                Dim S_SteuerNr As String = ""
                Dim S_BIC As String = ""
                Dim S_IBAN As String = ""

                If (ds_Firma.Tables.Contains("Firma")) Then

                    ' Each row overwrites the seller fields, so with several Firma rows the last
                    ' row that has a column wins.
                    For Each dr As DataRow In ds_Firma.Tables("Firma").Rows

                        If (dr.Table.Columns.Contains("Name1")) Then
                            S_Name1 = dr("Name1").ToString
                        End If

                        If (dr.Table.Columns.Contains("S-PLZ")) Then
                            S_PLZ = dr("S-PLZ").ToString
                        End If

                        If (dr.Table.Columns.Contains("Straße")) Then
                            S_Strasse = dr("Straße").ToString
                        End If

                        If (dr.Table.Columns.Contains("Ort")) Then
                            S_Ort = dr("Ort").ToString
                        End If

                        If (dr.Table.Columns.Contains("SteuerNr")) Then
                            S_SteuerNr = dr("SteuerNr").ToString
                        End If

                        If (dr.Table.Columns.Contains("IBAN")) Then S_IBAN = dr("IBAN").ToString
                        If (dr.Table.Columns.Contains("BIC")) Then S_BIC = dr("BIC").ToString

                    Next

                End If

                ' hier die Kundendaten ermitteln:
                Dim B_Name1 As String = ""
                Dim B_PLZ As String = ""
                Dim B_Strasse As String = ""
                Dim B_Ort As String = ""
                Dim B_SteuerNr As String = ""
                Dim B_BIC As String = ""
                Dim B_IBAN As String = ""

                If (row.Table.Columns.Contains("Name1")) Then B_Name1 = row("Name1").ToString
                ' The buyer's postcode and town come from the document row's S-PLZ and S-Ort
                ' columns, not from ds_Kunde.
                If (row.Table.Columns.Contains("S-PLZ")) Then B_PLZ = row("S-PLZ").ToString
                If (row.Table.Columns.Contains("Straße")) Then B_Strasse = row("Straße").ToString
                If (row.Table.Columns.Contains("S-Ort")) Then B_Ort = row("S-Ort").ToString

                'Im Dataset ds_Kunde sind die Steuer-ID und die Bankdaten des Kunden enthalten
                If (ds_Kunde.Tables.Contains("Kdn")) Then
                    ' As with Firma, the last Kdn row wins. This tax ID becomes the buyer's tax
                    ' registration; the payment means below take the seller's IBAN and BIC.
                    For Each dr As DataRow In ds_Kunde.Tables("Kdn").Rows
                        If (dr.Table.Columns.Contains("SteuerID")) Then B_SteuerNr = dr("SteuerID").ToString
                        If (dr.Table.Columns.Contains("IBAN")) Then B_IBAN = dr("IBAN").ToString
                        If (dr.Table.Columns.Contains("BIC")) Then B_BIC = dr("BIC").ToString
                    Next
                End If

                oTrade.setAgreement(
                    oAgreement.setSeller(
                        New TradeParty().setName(S_Name1).setAddress(
                            New Address(S_PLZ, S_Strasse, S_Ort, CountryCode.DE)).
                        addTaxRegistrations(New TaxRegistration(S_SteuerNr, Reference.FC))).
                    setBuyer(
                        New TradeParty().setName(B_Name1).setAddress(
                            New Address(B_PLZ, B_Strasse, B_Ort, CountryCode.DE)).
                        addTaxRegistrations(New TaxRegistration(B_SteuerNr, Reference.FC))))

                'Das Leistungsdatum (bzw. Verbrauchsdatum) wird an dieser Stelle in ein delivery-element geschrieben.
                oTrade.setDelivery(New Delivery(dtVerbrauchFormat))

                ' ======= Ermittlung der Nettoaufschläge und Abzüge =========
                Nettopreisaufschläge = 0
                Nettopreisabzuege = 0
                Dim dNettoAufschlag As Double = 0
                ' Charge and allowance rows live in a table named Belegart plus "NettoAufschlag".
                ' Values that are not numeric are skipped.
                If (ds_Re.Tables.Contains(Belegart & "NettoAufschlag")) Then
                    For Each dr As DataRow In ds_Re.Tables(Belegart & "NettoAufschlag").Rows
                        If (dr.Table.Columns.Contains("NettoAufschlag")) Then
                            If Double.TryParse(dr("NettoAufschlag").ToString, dNettoAufschlag) = True Then
                                If dNettoAufschlag > 0 Then
                                    ' A positive NettoAufschlag is added to the charges and a
                                    ' zero or negative one to the allowances, by its absolute value.
                                    ' For example, rows of 5 and -3 give charges of 5 and
                                    ' allowances of 3.
                                    Nettopreisaufschläge = Nettopreisaufschläge + dNettoAufschlag
                                Else
                                    Nettopreisabzuege = Nettopreisabzuege + Math.Abs(dNettoAufschlag)
                                End If
                            End If
                        End If
                    Next
                End If
                Dim dTotalPrePayment As Double = 0
                If (ds_Re.Tables.Contains(Belegart & "Abzug")) Then
                    For Each dr As DataRow In ds_Re.Tables(Belegart & "Abzug").Rows
                        If (dr.Table.Columns.Contains("Betrag")) Then
                            If Double.TryParse(dr("Betrag").ToString, dNettoAufschlag) = True Then
                                ' Every Abzug amount counts as prepaid by its absolute value. For
                                ' example, -50 and 20 give 70.
                                dTotalPrePayment = dTotalPrePayment + Math.Abs(dNettoAufschlag)
                            End If
                        End If
                    Next
                End If

                'Die Beträge Brutto, Nettobetrag, VK und Steuern werden hier als grand total aufgenommen 
                'bzw. wird die Steuer als Trade-Tax addiert 
                'Summe Rechnungsbetrag inkl. Steuern
                'BelegVKInclMwSt
                Brutto = 0
                If (row.Table.Columns.Contains("BelegVKInclMwst")) Then Double.TryParse(row("BelegVKInclMwst").ToString, Brutto)
                'Nettobetrag
                VK_Netto = 0
                If (row.Table.Columns.Contains("Nettobetrag")) Then Double.TryParse(row("Nettobetrag").ToString, VK_Netto)

                'Summe Steuern
                Dim Steuer_Kalk As Double = Math.Round(Brutto - VK_Netto, 2)

                'Summe Rechnungsbetrag Netto
                'BelegVK
                Dim VK_Brutto As Double = 0
                If (row.Table.Columns.Contains("BelegVK")) Then Double.TryParse(row("BelegVK").ToString, VK_Brutto)

                'Summe Zahlbetrag
                VK_Zahlbetrag = 0
                If (row.Table.Columns.Contains("Zahlbetrag")) Then Double.TryParse(row("Zahlbetrag").ToString, VK_Zahlbetrag)

                'Steuern betrag wird als Prozentangabe ermittelt und im Feld percentage des trade-tax geschrieben
                Steuer = 0
                ' The XML file writes the percent sign of this column name as _x0025_ (MwSt_x0025_);
                ' DataSet.ReadXml decodes it back into the column name MwSt%.
                If (row.Table.Columns.Contains("MwSt%")) Then Double.TryParse(row("MwSt%").ToString, Steuer)

                'The Settlement Data - the billing of a service
                oTrade.setSettlement(
                    New Settlement().
                    addTradeTax(New TradeTax().
                        setCalculated(New Amount(Steuer_Kalk.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setBasis(New Amount(VK_Netto.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setPercentage(New BigDecimal(Steuer))).
                    setCurrency(CurrencyCode.EUR).
                    addPaymentMeans(New PaymentMeans().
                        setPayeeAccount(New CreditorFinancialAccount(S_IBAN)).
                        setPayeeInstitution(New FinancialInstitution(S_BIC))).
                    setMonetarySummation(New MonetarySummation().
                        setLineTotal(New Amount(VK_Brutto.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setChargeTotal(New Amount(Nettopreisaufschläge.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setAllowanceTotal(New Amount(Nettopreisabzuege.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setTaxBasisTotal(New Amount(VK_Netto.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setTaxTotal(New Amount(Steuer_Kalk.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setGrandTotal(New Amount(Brutto.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setTotalPrepaid(New Amount(dTotalPrePayment.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)).
                        setDuePayable(New Amount(VK_Zahlbetrag.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR))))

            Next

            If (ds_Re.Tables.Contains(Belegart & "Pos")) Then
                For Each dr As DataRow In ds_Re.Tables(Belegart & "Pos").Rows
                    Dim ParentID As Integer = 0
                    If (dr.Table.Columns.Contains("ParentID")) Then Integer.TryParse(dr("ParentID").ToString, ParentID)
                    ' A missing or non-numeric ParentID counts as 0, so such a row becomes an
                    ' item.
                    If ParentID = 0 Then
                        'es wird nur die Hauptposition für die Trade-Positionen gefüllt ... Unterpositionen werden im Modus ohne Preisgabe aller Einzelposition oder Teilpositionen weggelassen, da die MonetarySummation selbst nur die Hauptpositionen aufbereitet

                        'Stückpreis der Position (Einzelpreis) 
                        Dim Einzelpreis As Double = 0
                        If (dr.Table.Columns.Contains("VK")) Then Double.TryParse(dr("VK").ToString, Einzelpreis)

                        'Menge (Anzahl)
                        Dim iMenge As Double = 0
                        If (dr.Table.Columns.Contains("Menge")) Then
                            ' A missing column or DBNull means a quantity of 1. A value that is
                            ' present but not numeric gives 0.
                            If IsDBNull(dr("Menge")) = True Then
                                iMenge = 1
                            Else
                                Double.TryParse(dr("Menge").ToString, iMenge)
                            End If
                        Else
                            iMenge = 1
                        End If

                        'Artikel- bzw. Produktnummer (IdentNr)
                        Dim sIdentNr As String = ""
                        If (dr.Table.Columns.Contains("IdentNr")) Then
                            sIdentNr = dr("IdentNr").ToString
                        End If

                        'Artikel/Produktbeschreibung
                        Dim sText As String = ""
                        If (dr.Table.Columns.Contains("Text")) Then
                            sText = dr("Text").ToString
                        End If

                        'Gesamtpreis der Position (setLineTotal) (Menge * Stückpreis)
                        Einzelpreis = Einzelpreis * iMenge

                        'Rechungsposition als Item der Trade hinzufügen
                        oTrade.addItem(New Item().
                            setProduct(New Product().
                                setSellerAssignedId(sIdentNr).
                                setName(sText)).
                            setSettlement(New SpecifiedSettlement().
                                setMonetarySummation(New SpecifiedMonetarySummation().
                                    setLineTotal(New Amount(Einzelpreis.ToString(CultureInfo.CreateSpecificCulture("en-GB")), CurrencyCode.EUR)))).
                            setDelivery(New SpecifiedDelivery(New Quantity(New BigDecimal(iMenge), UnitOfMeasurement.UNIT))))
                    Else
                        'es werden im Modus ohne Preisabgabe auch die Teilpositionen weggelassen, da die MonetarySummation selbst wiederum nur die Hauptpositionen aufbereitet
                    End If
                Next
            End If

            'Trade wird der Invoice hinzugefügt
            oInvoice.setTrade(oTrade)


            'Die vollständig gefüllte Invoice wird als Rückgabewert der FUnktion zurückgegeben
            Return oInvoice

        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
            Return Nothing
        End Try

    End Function


    'Check if a Fiile is in use
    Public Shared Function IsFileInUse(ByVal fullFilePath As String) As Boolean
        ' Get the next available file number
        Dim iFileNumber As Integer = FreeFile()

        ' See if the file exists first before trying to open it.
        If System.IO.File.Exists(fullFilePath) Then
            ' The file is opened binary with an exclusive read/write lock. If another process
            ' holds it, the open throws and the result is True. If the file does not exist or the
            ' open succeeds, the function keeps its default of False. FileClose in Finally
            ' releases the file number in both cases.
            Try
                ' Make the call to open the file.
                ' If the file is already in use the call will fail.
                FileOpen(iFileNumber, fullFilePath, OpenMode.Binary,
                    OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            Catch ex As Exception
                ' Flag that the file is in use
                IsFileInUse = True
            Finally
                FileClose(iFileNumber)
            End Try
        End If
    End Function


    'This function returns the content of the variables library based on variable name ("Varname" instead of "VarCode")
    Public Shared Function GetTextVarContent(ByVal dsEinf As DataSet, ByVal row As DataRow, Textart As String) As String

        ' The names of the placeholders come from the EinfVarFormat table of dsEinf. If that table
        ' is missing, the loop throws; the error is logged and an empty text is returned.
        Try
            'Datazeile mit Text als String übergeben Vortext, Nachtext oder Belegtext
            'Einfügen der Variablen in den Belegtext (Vortext, Nachtext)
            Dim dr As DataRow
            Dim StrText As String = row(Textart).ToString

            'Start Loop durch dsEinfVar 
            For Each dr In dsEinf.Tables("EinfVarFormat").Rows

                Dim VarName As String = dr("VarName").ToString

                ' A placeholder is written as {VarName}. It is replaced only when the document row
                ' has a column of that name with a non-null value; otherwise it stays in the text
                ' as it is. For example, "Hello {Name1}" with Name1 = "X" becomes "Hello X".
                If StrText.Contains("{" & VarName & "}") Then
                    If row.Table.Columns.Contains(VarName) Then
                        If Not IsDBNull(row(VarName)) Then
                            Dim VarValue As String = row(VarName).ToString
                            StrText = StrText.Replace("{" & VarName & "}", VarValue)
                        End If
                    End If
                End If

            Next
            'Ende Loop

            Return StrText

        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The library writes the output PDF from the input stream plus the invoice. ExportFile is set
    ''' only when the output file exists afterwards; it drives the completion message and the
    ''' optional opening of the PDF.
    ''' </summary>
    Private Shared Sub attachInvoiceToPdf(ByVal zfInvoice As Invoice, InputPDF_Path As String, OutputPDF_Path As String)
        Dim inputPdfStream As java.io.InputStream = Nothing
        Dim outputPdfStream As java.io.OutputStream = Nothing

        Try

            ' create new PDF Handler
            Dim pdfHandler As PdfHandler = New PdfHandler()

            ' create input and output stream objects
            inputPdfStream = New FileInputStream(InputPDF_Path)
            outputPdfStream = New FileOutputStream(OutputPDF_Path)

            ' attach invoice
            pdfHandler.appendInvoice(zfInvoice, inputPdfStream, outputPdfStream)

            Dim fi As New FileInfo(OutputPDF_Path)

            If (fi.Exists) Then
                ExportFile = True
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
        Finally
            If inputPdfStream IsNot Nothing Then inputPdfStream.close()
            If outputPdfStream IsNot Nothing Then outputPdfStream.close()
        End Try

    End Sub


    ''' <summary>
    ''' Every violation is appended to ErrorText, so any rule violation marks the run as failed.
    ''' Start_Zugferd still attaches the invoice to the PDF afterwards.
    ''' </summary>
    Private Shared Sub Validate(ByVal zfInvoice As Invoice)
        Try
            Dim strError As String = ""

            Dim validator As New InvoiceValidator()
            Dim violations As java.util.Set = validator.validate(zfInvoice)
            If (violations.size() > 0) Then
                Dim iAnzahlRegelverstöße As Integer = violations.size()
                strError = Belegart & " hat (" & iAnzahlRegelverstöße & ") Verstöße."
                For Each violation As ConstraintViolation In violations.toArray()
                    strError = strError & vbCrLf & violation.getPropertyPath.ToString & " " & violation.getMessage & " @ "
                Next
                ErrorText = ErrorText & strError
            Else
                strError = "Keine Verstöße in der " & Belegart & " gefunden."
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
        End Try
    End Sub


    ''' <summary>
    ''' Parameters are read on the UI thread before the worker starts, because Start_Zugferd uses
    ''' only the shared fields they fill.
    ''' </summary>
    Private Sub frmZugferd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If GetCommandLines() = True Then
            ProgressBar1.Visible = True
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Refresh()
            RichTextBox1.Text = RichTextBox1.Text & "ZugFerd - Export wird initialisiert ... "
            BackgroundWorker1.RunWorkerAsync()
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' This runs on a worker thread, so Start_Zugferd must not touch the form's controls.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Start_Zugferd()

    End Sub

    ''' <summary>
    ''' This runs on the UI thread after the worker ends, so it may update the controls. It shows
    ''' the result for 5 seconds on success and 10 on error, then closes.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.MarqueeAnimationSpeed = 0
        ProgressBar1.Value = 0
        ProgressBar1.Refresh()

        If ErrorText = "" Then
            RichTextBox1.Text = RichTextBox1.Text & vbCrLf & "ZugFerd - Export erfolgreich abgeschlossen ... "
        Else
            RichTextBox1.Text = RichTextBox1.Text & vbCrLf & ErrorText
            RichTextBox1.Text = RichTextBox1.Text & vbCrLf & "ZugFerd - Export war nicht erfolgreich ... "
            WriteErrorLog(ErrorText)
        End If

        If (ExportFile = True) Then
            RichTextBox1.Text = RichTextBox1.Text & vbCrLf & "Datei " & ExportPDF_File & " wurde exportiert"
        Else
            RichTextBox1.Text = RichTextBox1.Text & vbCrLf & "Datei " & ExportPDF_File & " wurde nicht exportiert"
        End If

        If (ErrorText = "") Then
            Delay(5)
        Else
            Delay(10)
        End If

        If (ExportFile = True) Then
            If (OpenExportPDF = "True") Then
                Process.Start(ExportPDF_File)
            End If
        End If

        Me.Close()

    End Sub

    'Die Funktion Delay wird aufgerufen mit der Zeit (Verzögerung) in Sekunden
    Private Sub Delay(dblSecs As Double)
        Dim Target As Date
        Target = DateAndTime.Now.AddSeconds(1 / 86400).AddSeconds(dblSecs)
        ' The wait keeps the form responsive by pumping messages until the target time has passed.
        Do While Date.Compare(Now, Target) <= 0
            Application.DoEvents()
        Loop
    End Sub

    Private Function GetCommandLines() As Boolean

        Try
            ' Index 0 is the program path, so a count of 1 means no parameters were given.
            If Environment.GetCommandLineArgs().Count = 1 Then
                Me.Close()
                Return False
            Else
                Dim i As Integer
                For Each arg In Environment.GetCommandLineArgs()
                    Select Case i
                        Case 1
                            ' Parameter 1 is a single string split on "|" into eight fields in
                            ' this order: Belegart, import PDF, export PDF, Re, Firma, Kunde,
                            ' EinfVar and the open flag. With fewer fields the indexing throws,
                            ' the function returns False and the form closes. Fields read before
                            ' that point keep their values.
                            Dim ParameterInput() As String = arg.Split("|")
                            If Not ParameterInput(0) Is Nothing Then Belegart = ParameterInput(0)
                            If Not ParameterInput(1) Is Nothing Then ImportPDF_File = ParameterInput(1)
                            If Not ParameterInput(2) Is Nothing Then ExportPDF_File = ParameterInput(2)
                            If Not ParameterInput(3) Is Nothing Then Re_File = ParameterInput(3)
                            If Not ParameterInput(4) Is Nothing Then Firma_File = ParameterInput(4)
                            If Not ParameterInput(5) Is Nothing Then Kunde_File = ParameterInput(5)
                            If Not ParameterInput(6) Is Nothing Then EinfVar_File = ParameterInput(6)
                            ' The PDF is opened later only when this field is exactly "True".
                            If Not ParameterInput(7) Is Nothing Then OpenExportPDF = ParameterInput(7)
                    End Select
                    i = i + 1
                Next
            End If
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the parent of the startup folder. For example, X\Y\Z gives X\Y.
    ''' </summary>
    Private Function getHandwerkDirectory() As String
        Try
            Dim dirinfo As DirectoryInfo = New DirectoryInfo(Application.StartupPath)
            Dim pDir As DirectoryInfo = New DirectoryInfo(dirinfo.Parent.FullName)
            Return pDir.ToString()
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Return ""
        End Try
    End Function

    Private Function getTempDirectory() As String
        Try
            Dim HandwerkDir As DirectoryInfo = New DirectoryInfo(getHandwerkDirectory())

            Dim pDir As DirectoryInfo = New DirectoryInfo(HandwerkDir.Parent.FullName)

            ' Goes one level above getHandwerkDirectory. For example, startup folder X\Y\Z gives
            ' X\TEMP.
            Return pDir.ToString() & "\TEMP"
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Return ""
        End Try
    End Function

    Private Shared Function ApplicationPath() As String
        Return Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)
    End Function

    Public Shared Sub WriteErrorLog(ByVal ErrorMessage As String)
        ' All errors are swallowed so that logging never throws into the callers' Catch blocks.
        Try
            ' Write error log into a local file
            Dim FileName As String = ApplicationPath() & "\ZugFerdError.txt"

            If FileName <> "" Then
                Dim fi As New FileInfo(FileName)

                If (fi.Exists) Then
                    ' 2097152 bytes is 2 × 1024 × 1024, so the log is moved aside once it exceeds
                    ' 2 MiB. The moved copy gets the current day as a prefix, and a new log is
                    ' started.
                    If (fi.Length > 2097152) Then
                        Dim MovedFileName As String = fi.DirectoryName & "\" & Format(Now, "yyyy-MM-dd") & "_" & fi.Name
                        fi.MoveTo(MovedFileName)
                    End If
                End If

                Dim fs As FileStream = New FileStream(FileName, FileMode.OpenOrCreate, FileAccess.Write)
                Dim r As StreamWriter = New StreamWriter(fs)

                ' OpenOrCreate starts at position 0, so the seek to the end is what makes each
                ' entry an append.
                r.BaseStream.Seek(0, SeekOrigin.End)
                r.WriteLine()
                r.Write(Now)
                r.Write(" " + ErrorMessage + vbCrLf + "---------------------------------------------------------------------------------------------------------------------------------")
                r.Close()
                fs.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
