Imports System.Net
Imports Microsoft.Reporting.WebForms
Imports MySql.Data.MySqlClient

''' <summary>
''' The jobs of the Credit Log report page, against the site that start.sh started and the printer
''' queue that it set up. Each test first writes the same messages into tpsms.sms.
''' </summary>
Public Class CreditLogTests
    ''' <summary>
    ''' Four levels up from the test binary's folder is the site's src folder, where both Web.config
    ''' and the report definitions are read.
    ''' </summary>
    Private Shared ReadOnly Src As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"))
    ''' <summary>
    ''' Takes the first add element anywhere in Web.config, so the tpsms connection string has to
    ''' come first there.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(Src, "Web.config")).Descendants("add").First().@connectionString
    Private Const Report As String = "frmCreditLogRpt.aspx?dateFrm=2026-12-01&dateTo=2026-12-31"
    ''' <summary>
    ''' The cookie container keeps one ASP.NET session across requests, which the viewer's saved
    ''' LocalReport and the popup's Session("ID") file name both depend on.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    ' A scheduled Standard message to A (sent) and B (failed), an unscheduled Unicode one to C (sent),
    ' D (not sent yet) and E (sent), and a scheduled one that failed to F.
    Public Sub New()
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            ' Emptying the table first means every test starts from exactly these six rows.
            Call New MySqlCommand("delete from sms", conn).ExecuteNonQuery()
            ' Tuple fields run scheduleid, PlanSendDate, msg, MsgType, recipient, recipientid,
            ' issend; issend 1 is sent, 2 failed, 0 not sent yet.
            For Each row In {(7, "2026-12-05 10:00:00", "Sched msg", 0, "A", "", 1), (7, "2026-12-05 10:00:00", "Sched msg", 0, "B", "id2", 2),
                             (0, "2026-12-06 11:30:00", "Free msg", 1, "C", "", 1), (0, "2026-12-06 11:30:00", "Free msg", 1, "D", "", 0),
                             (0, "2026-12-06 11:30:00", "Free msg", 1, "E", "", 1), (8, "2026-12-07 09:00:00", "Lost msg", 0, "F", "", 2)}
                Dim insert As New MySqlCommand("insert into sms (scheduleid, PlanSendDate, msg, MsgType, recipient, recipientid, issend, datesent) " &
                                               "values (?scheduleid, ?plan, ?msg, ?type, ?recipient, ?recipientid, ?issend, ?plan + interval 1 minute)", conn)
                insert.Parameters.AddWithValue("?scheduleid", row.Item1)
                insert.Parameters.AddWithValue("?plan", row.Item2)
                insert.Parameters.AddWithValue("?msg", row.Item3)
                insert.Parameters.AddWithValue("?type", row.Item4)
                insert.Parameters.AddWithValue("?recipient", row.Item5)
                insert.Parameters.AddWithValue("?recipientid", row.Item6)
                insert.Parameters.AddWithValue("?issend", row.Item7)
                insert.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ' Posts the form of a page back with its hidden fields, the named ones set to these values.
    Private Function PostBack(page As String, ParamArray fields As String()) As String
        ' Relies on ASP.NET writing hidden inputs with attributes in the order type, name, id,
        ' value; values are HTML-decoded so view state posts back unchanged.
        Dim form As Dictionary(Of String, String) = Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""").Cast(Of Match)().
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' Fields come as name, value pairs, so an odd count would fail at fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        ' Always posts to the Report URL, not the form's action; a non-success status throws.
        Return client.PostAsync(Report, New FormUrlEncodedContent(form)).Result.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Function

    ' The report's lines, each as the text of its cells.
    Private Shared Function Lines(page As String) As List(Of String)
        ' Each table row becomes its cells joined by "|", with any drillthrough anchor stripped;
        ' this works because the viewer writes each row on one line.
        Return Regex.Matches(page, "<tr>(.*?)</tr>").Cast(Of Match)().Select(
            Function(r) String.Join("|", Regex.Matches(r.Groups(1).Value, "<td>(?:<a [^>]*>)?(.*?)(?:</a>)?</td>").Cast(Of Match)().Select(Function(c) WebUtility.HtmlDecode(c.Groups(1).Value)))).ToList()
    End Function

    <Fact>
    Public Sub ReportShowsCreditsOfEachSendInRange()
        Dim shown As List(Of String) = Lines(client.GetStringAsync(Report).Result)
        ' Parameter lines come first, then the field names, in the order LocalReport.Lines yields
        ' them.
        Assert.Equal({"strDateFrm: 2026-12-01", "strDateTo: 2026-12-31", "Outgoing|Success|Fail|MsgType|DateSent|PlanSendDate|ScheduleId|msg"}, shown.Take(3))
        ' Schedule 7 went to A (issend 1) and B (issend 2): 2 outgoing, 1 success, 1 fail; the
        ' PlanSendDate format is left unchecked.
        Assert.Matches("^2\|1\|1\|Standard\|2026-12-05\|[^|]+\|7\|Sched msg$", shown(3))
        ' C, D and E give 3 outgoing and 2 successes; D, not sent yet, is the one counted under
        ' Fail.
        Assert.Matches("^3\|2\|1\|Unicode\|2026-12-06\|[^|]+\|0\|Free msg$", shown(4))
        Assert.Matches("^1\|0\|1\|Standard\|2026-12-07\|[^|]+\|8\|Lost msg$", shown(5))
        Assert.Equal(6, shown.Count)

        ' November has no messages, leaving only the two parameter lines and the field-name line.
        Assert.Equal(3, Lines(client.GetStringAsync("frmCreditLogRpt.aspx?dateFrm=2026-11-01&dateTo=2026-11-30").Result).Count)
    End Sub

    <Fact>
    Public Sub DrillthroughShowsRecipientsAndFailures()
        Dim page As String = client.GetStringAsync(Report).Result
        ' Argument 0 is the index of the first data row, so RaisePostBackEvent drills into the
        ' scheduled message using the LocalReport that the GET left in the session.
        Dim scheduled As List(Of String) = Lines(PostBack(page, "__EVENTTARGET", "ReportViewer1", "__EVENTARGUMENT", "0"))
        Assert.Matches("^Saturday, December 05, 2026, 10:00:00 AM\|2\|Sched msg\|A,B$", scheduled(5))
        ' Only B failed, and its recipientid shows in parentheses.
        Assert.Equal({"contact|status", "B (id2)|Fail"}, scheduled.Skip(6))
        ' Another unscheduled message at the same plan send date, failed to G, is not among this one's failures.
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            ' G is inserted after the page was fetched; the drillthrough runs its query at
            ' postback, so G would show up if failures matched only on scheduleid 0 and the plan
            ' date.
            Call New MySqlCommand("insert into sms (scheduleid, PlanSendDate, msg, MsgType, recipient, recipientid, issend) values (0, '2026-12-06 11:30:00', 'Other msg', 1, 'G', '', 2)", conn).ExecuteNonQuery()
        End Using
        Dim unscheduled As List(Of String) = Lines(PostBack(page, "__EVENTTARGET", "ReportViewer1", "__EVENTARGUMENT", "1"))
        ' The first cell, a date, is cut off before comparing; D, with issend 0, is listed as Not
        ' Send Yet.
        Assert.Equal({"3|Free msg|C,D,E", "contact|status", "D|Not Send Yet"}, {unscheduled(5).Substring(unscheduled(5).IndexOf("|"c) + 1)}.Concat(unscheduled.Skip(6)))
    End Sub

    <Fact>
    Public Sub ExportOpensPopupWithPdf()
        ' Posting the button's name with its caption is how the page sees a click on btnAdd.
        Assert.Contains("window.open( 'frmPrintRptCreditLog.aspx'", PostBack(client.GetStringAsync(Report).Result, "btnAdd", "Export to PDF"))
        Dim answer As HttpResponseMessage = client.GetAsync("frmPrintRptCreditLog.aspx").Result
        Assert.Equal("application/pdf", answer.Content.Headers.ContentType.MediaType)
        Dim pdf As String = Text.Encoding.ASCII.GetString(answer.Content.ReadAsByteArrayAsync().Result)
        Assert.StartsWith("%PDF", pdf)
        ' The PDF export joins cells with " | ", and msg is the last cell.
        Assert.Contains("| Sched msg", pdf)
    End Sub

    <Fact>
    Public Sub PrintPrintsEachExportedPage()
        Dim folder As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Directory.CreateDirectory(folder)
        Dim before As String() = Directory.GetFiles(folder)
        ' Printing before any export must produce no job, which the single new file checked later
        ' confirms.
        Call New form_ReportForm_frmCreditLogRpt().Print()

        Dim table As New DataTable()
        For Each name In {"Outgoing", "Success", "Fail", "MsgType", "DateSent", "PlanSendDate", "ScheduleId", "msg"}
            table.Columns.Add(name)
        Next
        ' 80 rows plus the two parameter lines and the field-name line give 83 lines, which the
        ' export has to split into exactly two EMF pages.
        For i As Integer = 1 To 80
            table.Rows.Add(3, 2, 1, "Standard", "2026-12-05", "2026-12-05 10:00:00", i, "Message " & i)
        Next
        Dim report As New LocalReport With {.ReportPath = Path.Combine(Src, "Reports/rptCreditLog.rdlc")}
        report.DataSources.Add(New ReportDataSource("DataSet1_vCreditLog", table))
        report.SetParameters({New ReportParameter("strDateFrm", "2026-12-01"), New ReportParameter("strDateTo", "2026-12-31")})
        Dim page As New form_ReportForm_frmCreditLogRpt()
        page.Export(report)
        Assert.Equal(2, page.m_streams.Count)
        page.Print()

        Dim printed As String() = {}
        ' Polls for up to a minute until a new file ends in %%EOF, meaning the print job has been
        ' fully written.
        For wait As Integer = 1 To 60
            Threading.Thread.Sleep(1000)
            printed = Directory.GetFiles(folder).Except(before).ToArray()
            If printed.Length > 0 AndAlso Text.Encoding.ASCII.GetString(File.ReadAllBytes(printed(0))).TrimEnd().EndsWith("%%EOF") Then Exit For
        Next
        ' The extra wait lets any second, unexpected job appear before the single-file check.
        Threading.Thread.Sleep(3000)
        Assert.Single(Directory.GetFiles(folder).Except(before))
        ' The lookahead skips /Pages, so only page objects are counted.
        Assert.Equal(2, Regex.Matches(File.ReadAllText(printed(0)), "/Type\s*/Page\b(?!s)").Count)
    End Sub
End Class
