Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml


Module Module1
    ''' <summary>
    ''' Late-bound holders for the deserialized API responses. Get_Details sets Order and Documents,
    ''' and Write_PRIVETEC08_Struktur and get_user_data read Order afterwards, so those two must
    ''' only run after Get_Details has loaded the current order.
    ''' </summary>
    Dim Orders
    Dim Order
    Dim Documents
    Dim Document
    Dim Attributes
    Dim User

    Dim clslog As New clslog
    ''' <summary>
    ''' Stage marker for log messages: 10 while fetching the order list, 20 for the order, 21 for
    ''' its documents, 22 for the download and 23 for writing the import data. A failure log line
    ''' reports the last stage reached.
    ''' </summary>
    Dim Process_Step As Integer = 0
    Dim haserror As Boolean = False

    ''' <summary>
    ''' Path of the PDF for the order being processed. Get_Details resets it for each order and
    ''' extends it with the document name, and Write_PRIVETEC08_Struktur then moves that file.
    ''' </summary>
    Dim filename As String = ""

    Private Enum Enum_MapTyp
        Mappen
        Loeschen
    End Enum


    ''' <summary>
    ''' Fetches the finished orders and handles each one whose archiving attribute is set. It then
    ''' works through the manual request file, which is skipped if the order list could not be
    ''' fetched. An error mail goes out whenever the logger has collected error text, even after a
    ''' successful run.
    ''' </summary>
    Sub Main()
        clslog.Writelog("Start Dimension-Transfer")
        If Get_Finished_Orders() = True Then
            ' Orders.content is indexed by position. The same index is passed to both the
            ' attribute check and Get_Details, which look up the order id again from it.
            For i As Integer = 0 To Orders.content.count - 1
                If Check_TKB_Archivierung(i) = True Then
                    If Get_Details(i) = False Then
                        clslog.Writelog("Verarbeitung mit Fehlercode " & Process_Step.ToString & " abgebrochen")
                    End If
                Else
                    clslog.Writelog("Attribute TKB_Archivierung nicht gesetzt: " + Orders.content(i).id)
                End If
            Next
            Manual_Processing()

            clslog.Writelog("Ende Dimension-Transfer")
        Else
            clslog.Writelog("Verarbeitung mit Fehlercode " & Process_Step.ToString & " abgebrochen")
        End If
        If clslog.errormailtext <> "" Then
            send_mail()
        End If

    End Sub

    ''' <summary>
    ''' Reprocesses orders listed in a file. A line holding only an order id lets Get_Details choose
    ''' the document. An entry of the form "id;Docname..." or "id;DocID..." requests one named or
    ''' numbered document instead.
    ''' </summary>
    Sub Manual_Processing()
        Dim line As String
        If File.Exists(My.Settings.Manual_Processing_File) = True Then
            ' File number 2 is used so this cannot collide with number 1, which
            ' Get_Finished_Orders uses for the time file. Input reads one comma- or
            ' newline-delimited field per call.
            FileOpen(2, My.Settings.Manual_Processing_File, OpenMode.Input)
            Do Until EOF(2) = True
                Input(2, line)
                clslog.Writelog("Manuelle Verarbeitung: " & line)
                Dim s() As String = line.Split(";")
                If s.Length > 1 Then
                    line = s(1)
                    If line.IndexOf("Docname") > -1 Then
                        ' Strips the first eight characters of the second part. For example,
                        ' "Docname:Gutachten" (17 characters) keeps the rightmost 9, "Gutachten".
                        ' That string is passed as the document name to match.
                        line = Right(line, Len(line) - 8)
                        If Get_Details(0, s(0), line) = False Then
                            clslog.Writelog("Verarbeitung mit Fehlercode " & Process_Step.ToString & " abgebrochen")
                        End If

                    End If
                    ' This test runs on line, which the Docname branch may already have shortened.
                    ' An entry is therefore only treated as a document id if the remaining text
                    ' still contains "DocID".
                    If line.IndexOf("DocID") > -1 Then
                        ' Drops the six-character prefix, so "DocID:4711" becomes "4711". The
                        ' string is then handed to Get_Details' Double parameter docid.
                        line = Right(line, Len(line) - 6)
                        If Get_Details(0, s(0), "", line) = False Then
                            clslog.Writelog("Verarbeitung mit Fehlercode " & Process_Step.ToString & " abgebrochen")
                        End If

                    End If
                Else
                    If Get_Details(0, line) = False Then
                        clslog.Writelog("Verarbeitung mit Fehlercode " & Process_Step.ToString & " abgebrochen")
                    End If

                End If

            Loop
            FileClose(2)
            ' Renaming the file with a timestamp and a ".done" suffix means File.Exists fails next
            ' run, so the same requests are not processed twice.
            File.Move(My.Settings.Manual_Processing_File, My.Settings.Manual_Processing_File & "_" & Date.Now.ToString("yyyyMMdd_ HHmmss") & ".done")

        End If
    End Sub

    ''' <summary>
    ''' Loads the attribute list of the order at position ID and returns True only if an attribute
    ''' has the exact key "TKB_Archivierung" with the exact value "Ja". A request or parse failure
    ''' is logged and counts as not set.
    ''' </summary>
    Function Check_TKB_Archivierung(ByVal ID As Integer) As Boolean
        Try
            Dim Urlstr As String = My.Settings.BaseURL + "/" + My.Settings.Orders + "/" + Orders.content(ID).id + "/attributes"
            Dim request_Attributes As HttpWebRequest = TryCast(HttpWebRequest.Create(Urlstr), HttpWebRequest)
            request_Attributes.Method = "GET"
            request_Attributes.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)

            ' An optional Host override lets the requests go to BaseURL while presenting a
            ' different host name. The same pattern repeats for every request in this module.
            If My.Settings.HOST <> "" Then request_Attributes.Host = My.Settings.HOST

            Dim AttributesString As String = ""
            Using response As HttpWebResponse = TryCast(request_Attributes.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    AttributesString = reader.ReadToEnd()
                End Using
                Attributes = JsonConvert.DeserializeObject(Of clsAttributes.Root)(AttributesString)
            End Using

            For i As Integer = 0 To Attributes.attributes.count - 1
                If Attributes.attributes(i).key = "TKB_Archivierung" And Attributes.attributes(i).value = "Ja" Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            clslog.Writelog("Check_TKB_Archivierung Fehler:" & ex.Message)
            haserror = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the first link of the current Order whose rel equals type and returns the linked
    ''' user's first and last name joined by a space. It returns "" if no link matches. Request
    ''' errors are not caught here, so they reach the caller's Try block.
    ''' </summary>
    Function get_user_data(ByVal type As String) As String
        For i As Integer = 0 To Order.links.count - 1
            If Order.links(i).rel = type Then
                Dim link As String = Order.links(i).href
                Dim user_Request As HttpWebRequest = TryCast(HttpWebRequest.Create(link), HttpWebRequest)
                user_Request.Method = "GET"
                user_Request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
                If My.Settings.HOST <> "" Then user_Request.Host = My.Settings.HOST
                Dim UserString As String = ""
                Using response As HttpWebResponse = TryCast(user_Request.GetResponse, HttpWebResponse)
                    Using reader As New StreamReader(response.GetResponseStream())
                        UserString = reader.ReadToEnd()
                    End Using
                    User = JsonConvert.DeserializeObject(Of clsUser.Root)(UserString)
                    Return User.firstName + " " + User.lastName
                End Using
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Reads the last selection time from the TimeParam file and substitutes it into the order
    ''' filter. It then loads the matching orders into Orders and stores a new time for the next
    ''' run.
    ''' </summary>
    Function Get_Finished_Orders() As Boolean
        Dim Selectiontime As String
        Try
            Process_Step = 10

            FileOpen(1, My.Settings.TimeParam, OpenMode.Input)
            Input(1, Selectiontime)
            FileClose(1)
            ' The new time is taken before the request is sent. Orders that finish while this run
            ' is in progress therefore still fall inside the next run's window. The "s" format
            ' gives the sortable yyyy-MM-ddTHH:mm:ss form.
            Dim Newtime As String = Now.ToString("s")

            clslog.Writelog("Finished Orders seit " & Selectiontime)
            ' Forces TLS 1.2 for all later requests in the process. Get_Details sets the same
            ' values again.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim FilterStr As String = My.Settings.OrderFilter.Replace("&SelectionTime&", Selectiontime)
            Dim Urlstr As String = My.Settings.BaseURL & "/" & My.Settings.Orders & FilterStr
            Dim request As HttpWebRequest = TryCast(HttpWebRequest.Create(Urlstr), HttpWebRequest)
            request.Method = "GET"
            request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
            If My.Settings.HOST <> "" Then request.Host = My.Settings.HOST

            Dim OrdersString As String = ""
            Using response As HttpWebResponse = TryCast(request.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    OrdersString = reader.ReadToEnd()
                End Using
                Orders = JsonConvert.DeserializeObject(Of clsOrders.Orders)(OrdersString)
            End Using
            ' The time file is only rewritten after the order list has been read and parsed. If
            ' anything fails, the catch leaves the old time in place and the next run repeats the
            ' same window.
            FileOpen(1, My.Settings.TimeParam, OpenMode.Output)
            WriteLine(1, Newtime)
            FileClose(1)
            Return True
        Catch ex As Exception
            clslog.Writelog("Get_Finished_Orders Fehler:" & ex.Message)
            haserror = True

            Return False
        End Try


    End Function


    ''' <summary>
    ''' Loads one order and its document list, downloads one PDF into TempPath and hands it to
    ''' Write_PRIVETEC08_Struktur. A non-empty manualid overrides the index id. If neither docname
    ''' nor docid is given, the final valuation report is preferred, and otherwise a document
    ''' commented "Final" is used. The function returns False with Process_Step still at 22 when no
    ''' document qualifies.
    ''' </summary>
    Function Get_Details(ByVal id As Integer, Optional ByVal manualid As String = "", Optional ByVal docname As String = "", Optional ByVal docid As Double = 0) As Boolean
        Try
            Process_Step = 20
            clslog.Writelog("-----------")
            If manualid <> "" Then
                clslog.Writelog(manualid)
            Else
                clslog.Writelog(Orders.content(id).id)
            End If

            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim Urlstr As String = ""
            If manualid <> "" Then
                Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & manualid
            Else
                Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & Orders.content(id).id
            End If

            Dim request_Order As HttpWebRequest = TryCast(HttpWebRequest.Create(Urlstr), HttpWebRequest)
            request_Order.Method = "GET"
            request_Order.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
            If My.Settings.HOST <> "" Then request_Order.Host = My.Settings.HOST
            Dim OrderString As String = ""
            Using response As HttpWebResponse = TryCast(request_Order.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    OrderString = reader.ReadToEnd()
                End Using
                Order = JsonConvert.DeserializeObject(Of clsOrder.Root)(OrderString)
            End Using

            Process_Step = 21
            ' Get Documents
            Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & My.Settings.Documents.Replace("&OrderID&", Order.id)
            request_Order = TryCast(HttpWebRequest.Create(Urlstr), HttpWebRequest)
            request_Order.Method = "GET"
            request_Order.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
            If My.Settings.HOST <> "" Then request_Order.Host = My.Settings.HOST
            Dim DocumentsString As String = ""
            Using response As HttpWebResponse = TryCast(request_Order.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    DocumentsString = reader.ReadToEnd()
                End Using
                Documents = JsonConvert.DeserializeObject(Of clsDocuments.Root)(DocumentsString)
            End Using

            ' Built from TempPath with no separator added, so TempPath must end with one. An order
            ' "123" gives TempPath + "123_", and the document name plus ".pdf" is appended later.
            filename = My.Settings.TempPath + Order.id + "_"
            Process_Step = 22

            ' load pdf file
            Dim webClient As New System.Net.WebClient()
            If My.Settings.HOST <> "" Then webClient.Headers.Add(HttpRequestHeader.Host, My.Settings.HOST)

            If docname = "" And docid = 0 Then
                Dim ReportID As String = ""
                Dim ReportName As String = ""
                Dim EndID As String = ""
                Dim EndName As String = ""
                Dim ReportFound As Boolean = False
                Dim EndFound As Boolean = False

                ' The whole list is scanned without stopping early. If several documents match,
                ' the last one of each kind wins.
                For i As Integer = 0 To Documents.content.count - 1
                    If Documents.content(i).documentType = "FINAL_VALUATION_REPORT" Then
                        ReportFound = True
                        ReportID = Documents.content(i).fileid.ToString
                        ReportName = Documents.content(i).name
                    End If
                    Dim Comment As String = ""
                    If Not IsNothing(Documents.content(i).comments) Then

                        Comment = Documents.content(i).comments
                    End If
                    If Comment = "Final" Then
                        EndFound = True
                        EndID = Documents.content(i).fileid.ToString
                        EndName = Documents.content(i).name
                    End If
                Next
                ' The report is checked first and returns in both outcomes. The "Final" document
                ' is therefore only used when no FINAL_VALUATION_REPORT exists.
                If ReportFound Then
                    Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & My.Settings.Documents.Replace("&OrderID&", Order.id) & "/" & ReportID
                    webClient.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
                    filename = filename & ReportName & ".pdf"
                    ' Document names come from the API and become part of the file name.
                    ' Check_Temp_File throws if a name such as one containing a path separator
                    ' would place the file outside TempPath, and the catch below turns that into
                    ' False.
                    Check_Temp_File(filename)
                    webClient.DownloadFile(Urlstr, filename)
                    If Write_PRIVETEC08_Struktur(Order.id) = False Then
                        haserror = True
                        Return False
                    Else
                        Return True
                    End If
                End If
                If EndFound = True Then
                    Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & My.Settings.Documents.Replace("&OrderID&", Order.id) & "/" & EndID
                    webClient.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
                    filename = filename & EndName & ".pdf"
                    Check_Temp_File(filename)
                    webClient.DownloadFile(Urlstr, filename)
                    If Write_PRIVETEC08_Struktur(Order.id) = False Then
                        haserror = True
                        Return False
                    Else
                        Return True
                    End If
                End If

            End If
            ' In automatic mode this loop matches nothing, because docname is "" and docid is 0,
            ' so it falls through to return False. In manual mode the first document with the
            ' given name or file id is used.
            For i As Integer = 0 To Documents.content.count - 1
                If docname <> "" And Documents.content(i).name = docname Then
                    Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & My.Settings.Documents.Replace("&OrderID&", Order.id) & "/" & Documents.content(i).fileid.ToString

                    webClient.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
                    filename = filename + Documents.content(i).name + ".pdf"
                    Check_Temp_File(filename)
                    webClient.DownloadFile(Urlstr, filename)
                    ' Here the XML file is named after manualid rather than Order.id, whereas the
                    ' automatic branches pass Order.id.
                    If Write_PRIVETEC08_Struktur(manualid) = False Then
                        haserror = True
                        Return False
                    Else
                        Return True
                    End If
                End If
                If docid <> 0 And Documents.content(i).fileId = docid Then
                    Urlstr = My.Settings.BaseURL & "/" & My.Settings.Orders & "/" & My.Settings.Documents.Replace("&OrderID&", Order.id) & "/" & Documents.content(i).fileid.ToString
                    webClient.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & My.Settings.Token)
                    filename = filename + Documents.content(i).name + ".pdf"
                    Check_Temp_File(filename)
                    webClient.DownloadFile(Urlstr, filename)
                    If Write_PRIVETEC08_Struktur(manualid) = False Then
                        haserror = True
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next
            Return False

        Catch Ex As Exception
            clslog.Writelog("Get_Details Fehler:" & Ex.Message)
            haserror = True
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Fills the first row of the template DIPStruktur.xml, found next to the executable, with
    ''' order data. It then moves the downloaded PDF to DestPath and writes the row there as
    ''' "&lt;OrderID&gt;.xml". Any failure, including a failure in get_user_data, returns False.
    ''' </summary>
    Function Write_PRIVETEC08_Struktur(ByVal OrderID As String) As Boolean
        Try
            Process_Step = 23
            Dim dataset As New DataSet
            dataset.ReadXml(ApplicationPath() & "DIPStruktur.xml")

            Dim xRoot As DataRow = dataset.Tables(0).Rows(0)
            xRoot("PARTNERNR") = Order.externalId
            xRoot("dateiname") = Path.GetFileName(filename)
            xRoot("Dateiformat") = "PDF"
            xRoot("Herkunftsapplikation") = "Dimensions"
            xRoot("AUFTRAGSNR") = Order.id
            If Not IsNothing(Order.valuationObject.parcelNumber) Then
                xRoot("Kataster") = Order.valuationObject.parcelNumber
            Else
                xRoot("Kataster") = ""
            End If
            xRoot("BEWERTET_VON") = Order.valuationObject.address.addressLine1 + " " +
                                    Order.valuationObject.address.zipCode + " " +
                                    Order.valuationObject.address.place
            xRoot("eigentuemer") = Order.details.endcustomername
            xRoot("bewertet_von") = get_user_data("valuator")
            xRoot("plausibilisiert_von") = get_user_data("reviewer")
            xRoot("plausibilisiert_am") = Order.modificationdate
            xRoot("Status_Vertraege") = "Aktiv"

            ' Builds a description from the order id and the non-empty address parts. For example,
            ' id "123", line1 "Hauptstrasse 1", empty line2, place "Bern" and Kataster "NULL" give
            ' "WD 123, Hauptstrasse 1, Bern".
            Dim Bezeichnung As String = "WD " & Order.id
            Dim Addresspart As String
            If Not IsNothing(Order.valuationObject.address.addressline1) Then
                Addresspart = Order.valuationObject.address.addressline1
            Else
                Addresspart = ""
            End If
            If Addresspart <> "" Then
                Bezeichnung &= ", " & Addresspart
            End If
            If Not IsNothing(Order.valuationObject.address.addressline2) Then
                Addresspart = Order.valuationObject.address.addressline2
            Else
                Addresspart = ""
            End If
            If Addresspart <> "" Then
                Bezeichnung &= ", " & Addresspart
            End If

            If Not IsNothing(Order.valuationObject.address.place) Then
                Addresspart = Order.valuationObject.address.place
            Else
                Addresspart = ""
            End If
            If Addresspart <> "" Then
                Bezeichnung &= ", " & Addresspart
            End If

            Addresspart = xRoot("Kataster").ToString
            ' Removes the text "NULL" from the parcel number so that it does not appear in the
            ' description. If nothing else is left, the part is skipped.
            Addresspart = Addresspart.Replace("NULL", "")
            If Addresspart <> "" Then
                Bezeichnung &= ", " & Addresspart
            End If

            xRoot("Bezeichnung") = Bezeichnung

            dataset.Tables(0).AcceptChanges()
            ' Existing targets are deleted first because File.Move throws when the destination
            ' already exists. This makes a reprocessed order replace its earlier PDF and XML.
            If File.Exists(My.Settings.DestPath & Path.GetFileName(filename)) = True Then
                File.Delete(My.Settings.DestPath & Path.GetFileName(filename))
            End If
            If File.Exists(My.Settings.DestPath & OrderID & ".xml") = True Then
                File.Delete(My.Settings.DestPath & OrderID & ".xml")
            End If
            ' The PDF is moved before the XML is written. If WriteXml fails, the PDF is already in
            ' DestPath without its XML.
            File.Move(filename, My.Settings.DestPath & Path.GetFileName(filename))
            dataset.WriteXml(My.Settings.DestPath & OrderID & ".xml")
            clslog.Writelog("Import-Daten und Datei bereitgestellt - Order-ID :" & OrderID)
            Return True
        Catch ex As Exception
            clslog.Writelog("Write_PRIVETEC08_Struktur Fehler:" & ex.Message)
            haserror = True
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Throws an IOException unless filepath resolves to the same directory as TempPath, compared
    ''' without regard to case. Appending "x" makes GetDirectoryName return TempPath itself when it
    ''' ends with a separator. For example, "C:\tmp\" gives "C:\tmp", while "C:\tmp\..\a.pdf"
    ''' resolves to "C:\", which does not match.
    ''' </summary>
    Private Sub Check_Temp_File(ByVal filepath As String)
        Dim tempDir As String = Path.GetDirectoryName(Path.GetFullPath(My.Settings.TempPath & "x"))
        Dim fileDir As String = Path.GetDirectoryName(Path.GetFullPath(filepath))
        If Not String.Equals(tempDir, fileDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Ungültiger Dokumentname: " & filepath)
        End If
    End Sub

    Public Function ApplicationPath() As String

        ' Returns the entry assembly's folder with a trailing separator, so callers can append a
        ' file name directly.
        Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & IO.Path.DirectorySeparatorChar
    End Function


    ''' <summary>
    ''' Fills the sender, recipient and collected error text into the PowerShell template and writes
    ''' it to a script file in TempPath. PowerShell is started with sendmailcmd followed by that
    ''' script path only when the sendmail setting is "1". Otherwise the script is written but not
    ''' run.
    ''' </summary>
    Function send_mail()
        Dim powershellstr As String = My.Settings.sendmail_ps
        powershellstr = powershellstr.Replace("&sender&", My.Settings.sender)
        powershellstr = powershellstr.Replace("&recipient&", My.Settings.recipient)
        powershellstr = powershellstr.Replace("&body&", clslog.errormailtext)
        Dim streamw As New StreamWriter(My.Settings.TempPath & My.Settings.sendmailfile)
        streamw.Write(powershellstr)
        streamw.Close()
        Dim cmd As String = My.Settings.sendmailcmd
        cmd &= My.Settings.TempPath & My.Settings.sendmailfile
        If My.Settings.sendmail = "1" Then
            clslog.Writelog("Mailversand: " & cmd)
            System.Diagnostics.Process.Start("powershell.exe", cmd)
        End If

    End Function



End Module
