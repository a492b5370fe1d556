''' <summary>
''' Each job through Zugferd.exe, started as the calling program starts it: one parameter of eight
''' fields, on copies of the files in stubs/host.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own random temp folder
    ''' with fresh copies of the host files and may edit or delete them freely.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zugferd.exe")
    ''' <summary>
    ''' The error log is looked for beside Zugferd.exe, not in the work folder, so all tests share
    ''' this one path; the constructor deletes it so that an assertion sees only what the current
    ''' test's run wrote.
    ''' </summary>
    Private ReadOnly errorLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZugFerdError.txt")

    Public Sub New()
        Directory.CreateDirectory(work)
        For Each hostFile In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "host"))
            File.Copy(hostFile, WorkFile(Path.GetFileName(hostFile)))
        Next
        ' File.Delete does nothing when the file is missing, so this also works before the first
        ' export has run.
        File.Delete(errorLog)
    End Sub

    Private Function WorkFile(name As String) As String
        Return Path.Combine(work, name)
    End Function

    ''' <summary>
    ''' Changes only this test's copy of Rechnung.xml. Call it before Export, because the program
    ''' reads the file from disk when it starts.
    ''' </summary>
    Private Sub EditDocument(oldText As String, newText As String)
        Dim document = WorkFile("Rechnung.xml")
        File.WriteAllText(document, File.ReadAllText(document).Replace(oldText, newText))
    End Sub

    ''' <summary>Runs one export and returns the output PDF as text, or Nothing when none was written.</summary>
    Private Function Export() As String
        Dim output = WorkFile("Rechnung-zugferd.pdf")
        ' All eight fields go into one quoted argument, separated by "|": the document type, the
        ' input PDF, the output PDF, the document, the Firma, Kunde and EinfVar files, and the
        ' literal False. The quotes keep a temp path that contains spaces inside the one argument.
        Dim parameter = """" & String.Join("|", "Rechnung", WorkFile("Rechnung.pdf"), output, WorkFile("Rechnung.xml"),
                                          WorkFile("Firma.xml"), WorkFile("Kunde.xml"), WorkFile("EinfVar.xml"), "False") & """"
        Dim start As New ProcessStartInfo(exe, parameter) With {.UseShellExecute = False}
        ' The Mono.Runtime type exists only under Mono, where the exe has to be started through
        ' the mono host. MONO_IOMAP=all lets Mono resolve paths without regard to case and with
        ' backslashes.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            start = New ProcessStartInfo("mono", """" & exe & """ " & parameter) With {.UseShellExecute = False}
            start.EnvironmentVariables("MONO_IOMAP") = "all"
        End If
        Using program = Process.Start(start)
            ' Fails the test when the program is still running after 60 seconds. Disposing the
            ' Process releases its handle but does not stop the program.
            Assert.True(program.WaitForExit(60000))
        End Using
        ' The PDF is read as UTF-8 text only so that the asserts can search it for the attached
        ' XML and its file name.
        Return If(File.Exists(output), File.ReadAllText(output, Encoding.UTF8), Nothing)
    End Function

    <Fact>
    Public Sub ExportAttachesTheInvoiceToThePdf()
        Dim pdf = Export()

        ' PDF writes string objects in parentheses, so this matches the attachment's file name.
        Assert.Contains("(ZUGFeRD-invoice.xml)", pdf)
        For Each value In {"<ram:ID>RE-10045</ram:ID>", "<ram:Name>Haustechnik Schmidt GmbH</ram:Name>",
                           "<ram:Name>Bäckerei Huber GmbH</ram:Name>", ">1249.5</ram:GrandTotalAmount>", "<ram:IBANID>DE89370400440532013000</ram:IBANID>",
                           "<ram:Name>Wartung Heizungsanlage</ram:Name>", "<ram:Name>Dichtungssatz Brenner</ram:Name>",
                           "der Bäckerei Huber GmbH, für unsere Leistungen"}
            Assert.Contains(value, pdf)
        Next
        Assert.DoesNotContain("Kleinmaterial", pdf)
        ' A clean export must leave no error log behind.
        Assert.False(File.Exists(errorLog))
    End Sub

    <Fact>
    Public Sub RuleViolationIsReportedAndThePdfStillWritten()
        EditDocument("<Nr>RE-10045</Nr>", "<Nr></Nr>")

        Assert.NotNull(Export())
        ' The logged line is the validator's property path and its message, joined by a space.
        Assert.Contains("header.invoiceNumber darf nicht leer sein", File.ReadAllText(errorLog))
    End Sub

    <Fact>
    Public Sub UnreadableDateWritesNoPdf()
        EditDocument("<Datum>2026-12-01</Datum>", "<Datum>kein Datum</Datum>")

        ' An unreadable date stops the export before any PDF is written, and the log names
        ' createInvoice.
        Assert.Null(Export())
        Assert.Contains("createInvoice", File.ReadAllText(errorLog))
    End Sub

    <Fact>
    Public Sub MissingInputFileStopsTheExport()
        File.Delete(WorkFile("Firma.xml"))

        ' With an input file missing, no PDF is written and the log names the missing file.
        Assert.Null(Export())
        Assert.Contains("Firma.xml wurde nicht gefunden", File.ReadAllText(errorLog))
    End Sub
End Class
