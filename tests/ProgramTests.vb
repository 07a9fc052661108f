''' <summary>
''' Runs the built program as a user does: "dotnet LanviRia.dll" in a fresh work folder with temp/
''' and dest/, stubs/ first on PATH, against the order service stand-in serving data that each test
''' writes. One class, so that the tests take the stand-in's port one after another.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Each order's valuator and reviewer links are built on this base. The program follows those
    ''' hrefs for user names, so they must reach the same listener that New starts on port 8085.
    ''' </summary>
    Private Const Api As String = "http://localhost:8085/api/"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temp work folder. Run
    ''' uses it as the program's working directory, and Dispose deletes it with everything inside.
    ''' </summary>
    Private ReadOnly work As String = Directory.CreateTempSubdirectory("lanviria").FullName
    ''' <summary>
    ''' The OrderService listener reads from this folder. Only AddOrder creates data/orders, so a
    ''' test that adds no order leaves the orders listing without its folder.
    ''' </summary>
    Private ReadOnly data As String = Path.Combine(work, "data")
    Private ReadOnly service As HttpListener

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(work, "temp"))
        Directory.CreateDirectory(Path.Combine(work, "dest"))
        ' Users 7 and 8 answer the valuator and reviewer links that AddOrder puts on every order.
        Directory.CreateDirectory(Path.Combine(data, "users"))
        File.WriteAllText(Path.Combine(data, "users", "7.json"), "{""firstName"":""Anna"",""lastName"":""Muster""}")
        File.WriteAllText(Path.Combine(data, "users", "8.json"), "{""firstName"":""Beat"",""lastName"":""Beispiel""}")
        ' The port is fixed, so only one listener can hold it at a time. Dispose must close it
        ' before the next test's constructor starts a new one.
        service = OrderService.Start(data, "http://localhost:8085/", "changeme")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close ends the loop in Start, which runs while IsListening, and frees the port.
        service.Close()
        Directory.Delete(work, True)
    End Sub

    ''' <summary>A finished order of the stand-in; each document's file holds "PDF &lt;fileId&gt;".</summary>
    Private Sub AddOrder(id As String, modified As String, archive As String, ParamArray docs As (fileId As Integer, name As String, documentType As String, comments As String)())
        Dim folder As String = Path.Combine(data, "orders", id)
        Directory.CreateDirectory(Path.Combine(folder, "documents"))
        ' status FINISHED and modificationDate are the two fields ListOrders filters on. A date
        ' before the selection time keeps the order out of the listing.
        File.WriteAllText(folder & ".json", JsonConvert.SerializeObject(New With {
            .id = id, .externalId = "P-" & id, .status = "FINISHED", .modificationDate = modified,
            .details = New With {.endCustomerName = "Eigner " & id},
            .valuationObject = New With {.parcelNumber = "KAT-" & id, .address = New With {.addressLine1 = "Weg " & id, .zipCode = "8000", .place = "Zürich"}},
            .links = {New With {.rel = "valuator", .href = Api & "users/7"}, New With {.rel = "reviewer", .href = Api & "users/8"}}}))
        File.WriteAllText(Path.Combine(folder, "attributes.json"), "{""attributes"":[{""key"":""TKB_Archivierung"",""value"":""" & archive & """}]}")
        ' The tuple fields are copied by name so the JSON keys match clsDocuments.Content. A
        ' Nothing comment is written as null.
        File.WriteAllText(Path.Combine(folder, "documents.json"), JsonConvert.SerializeObject(New With {.content = docs.Select(Function(d) New With {d.fileId, d.name, d.documentType, d.comments})}))
        For Each doc In docs
            ' Naming the file <fileId>.pdf lets GET orders/<id>/documents/<fileId> find it through
            ' the "<name>.*" pattern in Find.
            File.WriteAllText(Path.Combine(folder, "documents", doc.fileId & ".pdf"), "PDF " & doc.fileId)
        Next
    End Sub

    ''' <summary>Runs the program to its end and returns what it logged on the console.</summary>
    Private Function Run() As String
        Dim root As String = AppContext.BaseDirectory
        ' Walks up from the test output folder to the first ancestor that contains stubs.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        ' The dll and its config come from the test output folder. The working directory is the
        ' work folder, so relative files such as TimeParam.txt, Manual_Processing.txt, temp and
        ' dest resolve there.
        Dim start As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "LanviRia.dll")) With {.WorkingDirectory = work, .RedirectStandardOutput = True}
        ' Putting stubs ahead of the inherited PATH means commands the program starts by name are
        ' looked up there first.
        start.Environment("PATH") = Path.Combine(root, "stubs") & Path.PathSeparator & start.Environment("PATH")
        Using program As Process = Process.Start(start)
            ' Reading stdout to its end before WaitForExit keeps the child from blocking on a full
            ' output pipe.
            Dim log As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return log
        End Using
    End Function

    Private Function Dest(name As String) As String
        Return File.ReadAllText(Path.Combine(work, "dest", name))
    End Function

    <Fact>
    Public Sub Transfer_ExportsTheArchivableOrdersFinishedSinceTheLastRun()
        File.WriteAllText(Path.Combine(work, "TimeParam.txt"), "2026-12-01T00:00:00")
        AddOrder("1001", "2026-12-05T10:00:00", "Ja", (5000, "Anhang", "ATTACHMENT", Nothing), (5001, "Schlussbericht", "FINAL_VALUATION_REPORT", Nothing))
        AddOrder("1002", "2026-12-06T10:00:00", "Ja", (5002, "Bericht", "VALUATION_REPORT", "Final"))
        AddOrder("1003", "2026-12-07T10:00:00", "Nein", (5003, "Schlussbericht", "FINAL_VALUATION_REPORT", Nothing))
        AddOrder("1004", "2026-11-30T23:59:59", "Ja", (5004, "Schlussbericht", "FINAL_VALUATION_REPORT", Nothing))
        Dim before As String = Date.Now.ToString("s")
        ' with the HOST setting, every request must name the stand-in's host, as the URL here does not
        Dim config As String = Path.Combine(AppContext.BaseDirectory, "LanviRia.dll.config")
        Dim shipped As String = File.ReadAllText(config)
        ' The config lives in the shared output folder, so Finally restores the shipped text even
        ' if Run throws.
        File.WriteAllText(config, shipped.Replace("//localhost:8085/", "//127.0.0.1:8085/").Replace("<value></value>", "<value>localhost:8085</value>"))
        Dim log As String
        Try
            log = Run()
        Finally
            File.WriteAllText(config, shipped)
        End Try

        ' The quotes are trimmed so the check holds whether the time is written bare or quoted.
        Assert.True(String.CompareOrdinal(File.ReadAllText(Path.Combine(work, "TimeParam.txt")).Trim().Trim(""""c), before) >= 0)
        Assert.Contains("Attribute TKB_Archivierung nicht gesetzt: 1003", log)
        ' Order 1004 was modified one second before the selection time, so the listing omits it
        ' and its id never appears in the log.
        Assert.DoesNotContain("1004", log)
        Assert.DoesNotContain("Fehler", log)
        ' Single checks that 1001.xml holds exactly one record, for the final report; the
        ' attachment 5000 is not exported.
        Dim record As XElement = XDocument.Load(Path.Combine(work, "dest", "1001.xml")).Root.Elements().Single()
        ' Bezeichnung joins the WD-prefixed id, addressLine1, place and parcelNumber, which yields
        ' "WD 1001, Weg 1001, Zürich, KAT-1001" here.
        Assert.Equal({"P-1001", "1001_Schlussbericht.pdf", "1001", "KAT-1001", "Anna Muster", "Beat Beispiel", "WD 1001, Weg 1001, Zürich, KAT-1001"},
                     {"PARTNERNR", "dateiname", "AUFTRAGSNR", "Kataster", "bewertet_von", "plausibilisiert_von", "Bezeichnung"}.Select(Function(column) record.Element(column).Value))
        Assert.Equal("PDF 5001", Dest("1001_Schlussbericht.pdf"))
        Assert.Equal("PDF 5002", Dest("1002_Bericht.pdf"))
        Assert.Contains("<dateiname>1002_Bericht.pdf</dateiname>", Dest("1002.xml"))
        ' The four files are a PDF and an XML each for 1001 and 1002; order 1003 (Nein) and order
        ' 1004 add none.
        Assert.Equal(4, Directory.GetFiles(Path.Combine(work, "dest")).Length)
    End Sub

    <Fact>
    Public Sub ManualProcessing_ExportsEachLineFormAndRenamesTheFile()
        File.WriteAllText(Path.Combine(work, "TimeParam.txt"), "2026-12-01T00:00:00")
        ' Both orders fall before the selection time and carry "Nein", yet the manual list exports
        ' them.
        AddOrder("2001", "2026-11-01T10:00:00", "Nein", (6001, "Bericht", "FINAL_VALUATION_REPORT", Nothing), (6002, "Anhang", "ATTACHMENT", Nothing))
        AddOrder("2002", "2026-11-01T10:00:00", "Nein", (6003, "Bericht", "FINAL_VALUATION_REPORT", Nothing), (6004, "Plan", "ATTACHMENT", Nothing))
        File.WriteAllText(Path.Combine(work, "Manual_Processing.txt"), "2001" & vbCrLf & "2002;Docname=Plan" & vbCrLf & "2001;DocID=6002" & vbCrLf)

        Dim log As String = Run()

        Assert.DoesNotContain("Fehler", log)
        Assert.Equal("PDF 6001", Dest("2001_Bericht.pdf"))
        Assert.Equal("PDF 6004", Dest("2002_Plan.pdf"))
        Assert.Equal("PDF 6002", Dest("2001_Anhang.pdf"))
        Assert.Contains("<AUFTRAGSNR>2002</AUFTRAGSNR>", Dest("2002.xml"))
        Assert.Contains("<dateiname>2001_Anhang.pdf</dateiname>", Dest("2001.xml"))
        Assert.False(File.Exists(Path.Combine(work, "Manual_Processing.txt")))
        ' After processing, the list file is renamed to a single Manual_Processing.txt_*.done.
        Assert.Single(Directory.GetFiles(work, "Manual_Processing.txt_*.done"))
    End Sub

    <Fact>
    Public Sub OrderErrors_EndOnlyTheirOrder_NoReportANameLeavingTempPathOrAFailedAttributesRequest()
        File.WriteAllText(Path.Combine(work, "TimeParam.txt"), "2026-12-01T00:00:00")
        AddOrder("3001", "2026-12-05T10:00:00", "Ja", (7001, "Entwurf", "DRAFT", "Vorabzug"))
        AddOrder("3002", "2026-12-05T10:00:00", "Ja", (7002, "/../../ausserhalb", "FINAL_VALUATION_REPORT", Nothing))
        AddOrder("3003", "2026-12-05T10:00:00", "Ja", (7003, "Schlussbericht", "FINAL_VALUATION_REPORT", Nothing))
        ' Without attributes.json the service answers 404, which surfaces as the
        ' Check_TKB_Archivierung error.
        File.Delete(Path.Combine(data, "orders", "3003", "attributes.json"))

        Dim log As String = Run()

        ' Splitting on the message gives one more piece than there are occurrences. Three orders
        ' fail here, but exactly two aborts carry code 22.
        Assert.Equal(2, log.Split("Verarbeitung mit Fehlercode 22 abgebrochen").Length - 1)
        Assert.Contains("Get_Details Fehler:Ungültiger Dokumentname", log)
        Assert.Contains("Check_TKB_Archivierung Fehler:", log)
        ' Errors in single orders still let the run reach its end.
        Assert.Contains("Ende Dimension-Transfer", log)
        Assert.False(File.Exists(Path.Combine(work, "ausserhalb.pdf")))
        Assert.Empty(Directory.GetFiles(Path.Combine(work, "dest")))
    End Sub

    <Fact>
    Public Sub ErrorMail_WhenTheOrdersRequestFails_LogsAndMailsTheErrorAndKeepsTheSelectionTime()
        File.WriteAllText(Path.Combine(work, "TimeParam.txt"), "2026-12-01T00:00:00")
        ' no order folder yet: the stand-in fails the orders request with 500
        Dim log As String = Run()

        ' After a failed orders request the selection time must stay exactly as written.
        Assert.Equal("2026-12-01T00:00:00", File.ReadAllText(Path.Combine(work, "TimeParam.txt")))

        Dim errors As String() = log.Split(Environment.NewLine).Where(Function(line) line.Contains("Fehler")).ToArray()
        Assert.Contains("Get_Finished_Orders Fehler:", errors(0))
        Assert.EndsWith("Verarbeitung mit Fehlercode 10 abgebrochen", errors(1))
        Assert.Equal(2, errors.Length)
        ' clslog writes the day log beside the program, which is the test output folder.
        Dim dayLog As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Log_" & Date.Now.ToString("yyyyMMdd") & ".log"))
        Assert.Contains(errors(1), dayLog)
        Dim mailFile As String = Path.Combine(work, "sent-mail.txt")
        ' Waits up to 10000 ms for the file to exist and end with the quote that closes -Body, so
        ' a partly written file is never read.
        Threading.SpinWait.SpinUntil(Function() File.Exists(mailFile) AndAlso File.ReadAllText(mailFile).EndsWith("'"), 10000)
        Dim mail As String = File.ReadAllText(mailFile)
        Assert.StartsWith("Send-MailMessage -SmtpServer localhost -From 'transfer@localhost' -To 'admin@localhost' -Subject 'Dimension-Transfer' -Body '", mail)
        ' Every console line containing "Fehler" must reach the mail body, as clslog collects such
        ' lines in errormailtext.
        Assert.All(errors, Sub(line) Assert.Contains(line, mail))
    End Sub
End Class
