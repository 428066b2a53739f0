' Builds the credit log report page: on first load it reads a date range from the query string,
' looks up the report's SQL, dataset name and report file in tpsms.reportlist, runs that SQL, then
' counts the sent SMS rows for each message to fill Fail, Success and Outgoing rows in mdsTemp,
' which is bound to ReportViewer1. On postbacks it attaches a drillthrough handler. That handler
' reads the clicked report's parameters, fills mdsTempSub with one summary row of recipients, and
' fills a second table with the unsent or failed recipients. mdtTempInitialization must run before
' GetRptSource and detailFilter, since both use mdsTemp.Tables(0). A button renders the report to
' a PDF named from the session ID and opens a print page in a popup, while Export, CreateStream,
' PrintPage and Print share m_streams and m_currentPageIndex to render EMF pages and send them to
' the default printer.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports Microsoft.Reporting.WebForms

Partial Class form_ReportForm_frmCreditLogRpt
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Shared by every query on the page; each query is followed by closing its connection, so the
    ''' next call works on a fresh connection.
    ''' </summary>
    Dim dbConn As New cCommon
    ''' <summary>
    ''' Holds the main report table whose columns mdtTempInitialization defines and whose rows
    ''' detailFilter adds; only Tables(0) is ever read.
    ''' </summary>
    Dim mdsTemp As New DataSet
    ''' <summary>
    ''' Holds the drillthrough summary table built by mdtTempInitializationSub; only Tables(0) is
    ''' read.
    ''' </summary>
    Dim mdsTempSub As New DataSet
    ''' <summary>
    ''' Index of the next page stream PrintPage draws; it must be 0 when printing starts so the
    ''' first page comes first.
    ''' </summary>
    Public m_currentPageIndex As Integer
    ''' <summary>
    ''' One stream per rendered page, created by CreateStream during Export and closed either by
    ''' PrintPage or by Export's failure path.
    ''' </summary>
    Public m_streams As IList(Of System.IO.Stream)

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim DsReportSrc As ReportDataSource
        Dim vstrDateFrm As String
        Dim vstrDateTo As String
        Dim vstrRptName As String = ""
        ' The report data is built only on the first request; a page object is new on every
        ' request, so the drillthrough handler must be attached again on each postback or
        ' drillthrough clicks would not reach it.
        If Not Page.IsPostBack Then
            Try
                Call mdtTempInitialization()
                vstrRptName = "Credit Log List"
                ' The dates are parsed with CDate in the server culture and turned into long
                ' day-month-year text, which detail and SetReportParameters parse again. A missing
                ' dateFrm or dateTo gives Nothing, so Trim throws and the catch rethrows it.
                vstrDateFrm = Format(CDate(Request.QueryString("dateFrm").Trim()), "dd MMMM yyyy")
                vstrDateTo = Format(CDate(Request.QueryString("dateTo").Trim()), "dd MMMM yyyy")

                ' GetRptSource also sets ReportPath, so it runs before SetReportParameters: the
                ' parameters belong to the report definition that path loads.
                DsReportSrc = GetRptSource(vstrRptName, vstrDateFrm, vstrDateTo)
                SetReportParameters(vstrDateFrm, vstrDateTo)
                ReportViewer1.LocalReport.DataSources.Add(DsReportSrc)
                ' Lets the report definition show images referenced by path or URL instead of only
                ' embedded ones.
                ReportViewer1.LocalReport.EnableExternalImages = True
                ReportViewer1.LocalReport.Refresh()
            Catch ex As Exception
                Throw ex
            End Try
        Else
            AddHandler ReportViewer1.Drillthrough, AddressOf DemoDrillthroughEventHandler
        End If
    End Sub
    ''' <summary>
    ''' Finds the report row by name, runs its SQL for the date range, and turns the result into
    ''' mdsTemp rows. Only the first matching row is used. An unknown name leaves dtRptList empty,
    ''' so Rows(0) throws, and the catch closes the connection before rethrowing.
    ''' </summary>
    Private Function GetRptSource(ByVal vstrRptName As String, ByVal vstrDateFrm As String, ByVal vstrDateTo As String) As Microsoft.Reporting.WebForms.ReportDataSource
        Dim dtRpt As New DataTable
        Dim hTbl As New Hashtable
        Dim dtRptList As New DataTable

        Dim vstrSql As String
        Dim DsReportSrc As ReportDataSource
        Try
            vstrSql = "SELECT * FROM tpsms.reportlist where ReportName=?ReportName"
            hTbl.Add("?ReportName", vstrRptName)
            dbConn.execReader(vstrSql, hTbl, dtRptList)
            dbConn.CloseConn()

            ' The SqlString text must use the ?dateFrm and ?dateTo parameters and return the
            ' scheduleid, PlanSendDate, msg, outgoing, MsgType and datesent columns that
            ' detailFilter reads.
            dtRpt = detail(dtRptList.Rows(0).Item("SqlString"), vstrDateFrm, vstrDateTo)

            detailFilter(dtRpt)

            ' The data source name is "DataSet1_" plus the TableName column and must match a
            ' dataset name in the report file. It binds mdsTemp.Tables(0), the filtered rows, not
            ' dtRpt.
            DsReportSrc = New ReportDataSource("DataSet1_" & dtRptList.Rows(0).Item("TableName"), mdsTemp.Tables(0))

            ReportViewer1.LocalReport.ReportPath = dtRptList.Rows(0).Item("ReportPath")
            Return DsReportSrc
        Catch ex As Exception
            dbConn.CloseConn()
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Works like GetRptSource but leaves ReportViewer1's ReportPath as it is, so the data source
    ''' applies to whatever report is already loaded.
    ''' </summary>
    Private Function GetRptSourceTest(ByVal vstrRptName As String, ByVal vstrDateFrm As String, ByVal vstrDateTo As String) As Microsoft.Reporting.WebForms.ReportDataSource
        Dim dtRpt As New DataTable
        Dim hTbl As New Hashtable
        Dim dtRptList As New DataTable

        Dim vstrSql As String
        Dim DsReportSrc As ReportDataSource
        Try
            vstrSql = "SELECT * FROM tpsms.reportlist where ReportName=?ReportName"
            hTbl.Add("?ReportName", vstrRptName)
            dbConn.execReader(vstrSql, hTbl, dtRptList)
            dbConn.CloseConn()

            dtRpt = detail(dtRptList.Rows(0).Item("SqlString"), vstrDateFrm, vstrDateTo)

            detailFilter(dtRpt)

            DsReportSrc = New ReportDataSource("DataSet1_" & dtRptList.Rows(0).Item("TableName"), mdsTemp.Tables(0))
            Return DsReportSrc
        Catch ex As Exception
            dbConn.CloseConn()
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Adds one mdsTemp row per query row, splitting its outgoing count into Success and Fail. Take
    ''' a row with outgoing 10 where the count query finds 7 sent rows: Success becomes 7 and Fail
    ''' 3. If the count query returns no row, Fail is 10 and Success 0. An empty input adds nothing.
    ''' </summary>
    Private Sub detailFilter(ByVal vdtResult As DataTable)
        Dim ireader As Integer
        Dim blschedule As Boolean
        Dim dtrow As DataRow
        Dim dttemp As DataTable
        Dim vstrSql As String
        Dim ParamList As Hashtable
        vstrSql = ""
        ParamList = New Hashtable
        dttemp = New DataTable
        If vdtResult.Rows.Count > 0 Then
            For ireader = 0 To vdtResult.Rows.Count - 1
                ' A scheduleid of 0 marks a message with no schedule. Such a message is matched by
                ' its planned send time and text; any other message is matched by its schedule id
                ' and text.
                If vdtResult.Rows(ireader).Item("scheduleid") = 0 Then
                    blschedule = False
                Else
                    blschedule = True
                End If
                If blschedule = False Then
                    vstrSql = " select count(recipient)as sent from tpsms.sms where  scheduleid=0 and issend=1 and PlanSendDate=?PlanSendDate  " & _
                        " and msg=?msg group by PlanSendDate "
                    ' The planned send date is formatted to the second so that it compares equal
                    ' to the stored value.
                    ParamList.Add("?PlanSendDate", Format(vdtResult.Rows(ireader).Item("PlanSendDate"), "yyyy-MM-dd HH:mm:ss"))
                    ParamList.Add("?msg", vdtResult.Rows(ireader).Item("msg"))
                Else
                    vstrSql = " select count(recipient)as sent from tpsms.sms where  scheduleid=?scheduleid and msg=?msg and  issend=1 group by scheduleid "
                    ParamList.Add("?scheduleid", vdtResult.Rows(ireader).Item("scheduleid"))
                    ParamList.Add("?msg", vdtResult.Rows(ireader).Item("msg"))
                End If
                ' dttemp is reused for every row, so its rows are cleared first; otherwise an
                ' earlier message's count could be read as this one's.
                dttemp.Clear()
                dbConn.execReader(vstrSql, ParamList, dttemp)
                ' Cleared because Hashtable.Add throws on a duplicate key, and the next row adds
                ' the same parameter names again.
                ParamList.Clear()
                dbConn.Conn.Close()
                dtrow = mdsTemp.Tables(0).NewRow
                dtrow.BeginEdit()
                    If dttemp.Rows.Count > 0 Then
                        dtrow.Item("Fail") = vdtResult.Rows(ireader).Item("outgoing") - dttemp.Rows(0).Item("sent")
                        dtrow.Item("Success") = dttemp.Rows(0).Item("sent")
                    Else
                        dtrow.Item("Fail") = vdtResult.Rows(ireader).Item("outgoing")
                        dtrow.Item("Success") = 0
                    End If

                    dtrow.Item("Outgoing") = vdtResult.Rows(ireader).Item("outgoing")
                    dtrow.Item("ScheduleId") = vdtResult.Rows(ireader).Item("scheduleid")
                    dtrow.Item("msg") = vdtResult.Rows(ireader).Item("msg")
                    ' MsgType 0 is shown as Standard; any other value is shown as Unicode.
                    If vdtResult.Rows(ireader).Item("MsgType") = 0 Then
                        dtrow.Item("MsgType") = "Standard"
                    Else
                        dtrow.Item("MsgType") = "Unicode"
                    End If
                    ' DateSent keeps only the date part, as yyyy-MM-dd text, while PlanSendDate
                    ' below is copied unchanged.
                    dtrow.Item("DateSent") = Format(CDate(vdtResult.Rows(ireader).Item("datesent")), "yyyy-MM-dd")
                    dtrow.Item("PlanSendDate") = vdtResult.Rows(ireader).Item("PlanSendDate")
                dtrow.EndEdit()
                mdsTemp.Tables(0).Rows.Add(dtrow)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Defines the eight columns of mdsTemp's report table. Their names must match both what
    ''' detailFilter writes and the fields the report file reads. Fail, Success and Outgoing are
    ''' integers; the rest, ScheduleId included, are strings.
    ''' </summary>
    Private Sub mdtTempInitialization()
        Dim dtCol As New DataColumn
        Dim dtTempTable As New DataTable
        Try
            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.Int32")
            dtCol.ColumnName = "Fail"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.Int32")
            dtCol.ColumnName = "Success"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.Int32")
            dtCol.ColumnName = "Outgoing"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "msg"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "MsgType"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "DateSent"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "PlanSendDate"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "ScheduleId"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            mdsTemp.Tables.Add(dtTempTable)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Defines the four columns of the drillthrough summary table; insertIntoTempDataTable adds one
    ''' row to it for each drillthrough.
    ''' </summary>
    Private Sub mdtTempInitializationSub()
        Dim dtCol As New DataColumn
        Dim dtTempTable As New DataTable
        Try

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "DateSent"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.Int32")
            dtCol.ColumnName = "OutCredit"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "OutMsg"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            dtCol = New DataColumn
            dtCol.DataType = System.Type.GetType("System.String")
            dtCol.ColumnName = "OutMobile"
            dtCol.ReadOnly = False
            dtCol.Unique = False
            dtTempTable.Columns.Add(dtCol)

            mdsTempSub.Tables.Add(dtTempTable)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Runs the report SQL with the two dates converted to yyyy-MM-dd text as ?dateFrm and ?dateTo.
    ''' The closing connection is the same in both paths, and any failure is rethrown to
    ''' GetRptSource.
    ''' </summary>
    Public Function detail(ByVal vstrSql As String, ByVal vstrDateFrm As String, ByVal vstrDateTo As String) As DataTable

        Dim ParamList As New Hashtable
        Dim dtResult As New DataTable

        Try
            ParamList.Add("?dateFrm", Format(CDate(vstrDateFrm), "yyyy-MM-dd"))
            ParamList.Add("?dateTo", Format(CDate(vstrDateTo), "yyyy-MM-dd"))

            dbConn.execReader(vstrSql, ParamList, dtResult)
            ParamList.Clear()

            dbConn.Conn.Close()

            Return dtResult
        Catch ex As Exception
            dbConn.CloseConn()
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Passes the date range to the report as strDateFrm and strDateTo in yyyy-MM-dd form; these
    ''' names must match the report's parameters. arParam(1) gives two elements, because VB array
    ''' bounds are inclusive.
    ''' </summary>
    Private Sub SetReportParameters(ByVal vstrDateFrm As String, ByVal vstrDateTo As String)
        Dim arParam(1) As ReportParameter
        arParam(0) = New ReportParameter("strDateFrm", Format(CDate(vstrDateFrm), "yyyy-MM-dd"))
        arParam(1) = New ReportParameter("strDateTo", Format(CDate(vstrDateTo), "yyyy-MM-dd"))

        ReportViewer1.LocalReport.SetParameters(arParam)
    End Sub
    ''' <summary>
    ''' Fills the data sources of the drilled-to report from its parameters, read by position: 0 is
    ''' the schedule id, 1 the planned send date, 2 the outgoing credit, and 3 the message text.
    ''' </summary>
    Public Sub DemoDrillthroughEventHandler(ByVal sender As Object, ByVal e As DrillthroughEventArgs)
        Dim vreport As Object = e.Report
        Dim vblHaveRecord As Boolean = False

        Dim vdtResult As New DataTable
        Dim viReaderRow As Integer = 0
        Dim arParamValue(10) As Object

        Dim rptPrmInfo As Microsoft.Reporting.WebForms.ReportParameterInfo
        Dim rptPrmInfoClnct As Microsoft.Reporting.WebForms.ReportParameterInfoCollection
        rptPrmInfoClnct = e.Report.GetParameters()
        Dim lstRptPrmt As New System.Collections.Generic.List(Of Microsoft.Reporting.WebForms.ReportParameter)()

        If rptPrmInfoClnct.Count > 0 Then
            ' ReDim takes an upper bound, so this gives one slot more than there are parameters.
            ReDim arParamValue(rptPrmInfoClnct.Count)
        End If

        For Each rptPrmInfo In rptPrmInfoClnct
            ' Only the first parameter's values are checked, once per parameter. If it has none,
            ' the handler returns without adding any data source.
            If rptPrmInfoClnct.Item(0).Values.Count = 0 Then Exit Sub
            arParamValue(viReaderRow) = rptPrmInfo.Values(0).Trim()
            viReaderRow = viReaderRow + 1
            vblHaveRecord = True
        Next

        If vblHaveRecord = True Then
            Dim vdtSubRpt As New DataTable
            Dim vstrSql As String = ""
            Dim MyParamList As New Hashtable
            MyParamList.Clear()
            ' mdsTempSub is a fresh DataSet on each request, so the table is defined here; Clear
            ' then empties its rows while keeping the table.
            Call mdtTempInitializationSub()
            mdsTempSub.Clear()

            If arParamValue(0).ToString.Length > 0 Then
                ' A schedule id of "0" means no schedule, so recipients are found by planned send
                ' time and text. Otherwise they are found by schedule id and text.
                If arParamValue(0).ToString = "0" Then
                    vstrSql = " select PlanSendDate as datesent,recipient,msg,recipientid from tpsms.sms " & _
                        " where scheduleid=0 and plansenddate=?plansenddate and msg=?msg"
                    MyParamList.Add("?plansenddate", Format(CDate(arParamValue(1).ToString.Trim()), "yyyy-MM-dd HH:mm:ss"))
                    MyParamList.Add("?msg", arParamValue(3).ToString.Trim())
                    dbConn.execReader(vstrSql, MyParamList, vdtSubRpt)
                    MyParamList.Clear()
                    If vdtSubRpt.Rows.Count > 0 Then
                        ' The summary row and the failure list are built only when recipients
                        ' exist; with none, both data sources below are still added, one empty and
                        ' one an empty table.
                        insertIntoTempDataTable(vdtSubRpt, 0, arParamValue(2).ToString.Trim())
                        vdtResult = getFailNumber(0, arParamValue(1).ToString.Trim(), arParamValue(3).ToString.Trim())
                    End If

                Else
                    vstrSql = " select PlanSendDate as datesent,recipient,msg,recipientid from tpsms.sms " & _
                        " where scheduleid=?scheduleid  and msg=?msg"
                    MyParamList.Add("?scheduleid", arParamValue(0).ToString.Trim())
                    MyParamList.Add("?msg", arParamValue(3).ToString.Trim())
                    dbConn.execReader(vstrSql, MyParamList, vdtSubRpt)
                    MyParamList.Clear()
                    If vdtSubRpt.Rows.Count > 0 Then
                        insertIntoTempDataTable(vdtSubRpt, arParamValue(0).ToString.Trim(), arParamValue(2).ToString.Trim())
                        ' For a scheduled message getFailNumber filters by schedule id alone; the
                        ' date and text it is given are not used in its query.
                        vdtResult = getFailNumber(arParamValue(0).ToString.Trim(), arParamValue(1).ToString.Trim(), arParamValue(3).ToString.Trim())
                    End If

                End If
            End If
            Dim srcsub As Object
            ' These data source names must match the datasets of the drillthrough report. Both are
            ' added even when no rows were found, so the report gets empty data rather than a
            ' missing dataset.
            srcsub = New ReportDataSource("DataSet1_" & "vCreditLogDetail", mdsTempSub.Tables(0))
            vreport.DataSources.Add(srcsub)

            Dim srcFail As Object
            srcFail = New ReportDataSource("DataSet1_" & "vCreditLogDetailFail", vdtResult)
            vreport.DataSources.Add(srcFail)

        End If
    End Sub
    ''' <summary>
    ''' Builds the one summary row: the date and message come from the first recipient row, and
    ''' OutMobile joins every recipient with commas. For recipients A, B and C it gives "A,B,C".
    ''' </summary>
    Private Sub insertIntoTempDataTable(ByVal vdtsubRpt As DataTable, ByVal vscheduleid As String, ByVal vstroutcredit As String)
        Dim ireader As Integer
        Dim mstrCust As String = ""
        Dim dtrow As DataRow

        dtrow = mdsTempSub.Tables(0).NewRow
        dtrow.BeginEdit()
        ' The date is written as long text, with day name, month name and a 12-hour time with AM
        ' or PM.
        dtrow.Item("DateSent") = Format(CDate(vdtsubRpt.Rows(0).Item("datesent")), "dddd, MMMM dd, yyyy, hh:mm:ss tt")
        dtrow.Item("OutCredit") = vstroutcredit
        dtrow.Item("OutMsg") = vdtsubRpt.Rows(0).Item("msg")

        For ireader = 0 To vdtsubRpt.Rows.Count - 1
            mstrCust = mstrCust & vdtsubRpt.Rows(ireader).Item("recipient") & ","
        Next

        ' Every recipient is followed by a comma, so the last one is cut off; the text is empty
        ' only when there are no rows.
        If mstrCust = "" Then

        Else
            mstrCust = mstrCust.Substring(0, mstrCust.Length() - 1)
        End If
        dtrow.Item("OutMobile") = mstrCust
        dtrow.EndEdit()
        mdsTempSub.Tables(0).Rows.Add(dtrow)
    End Sub
    ''' <summary>
    ''' Lists recipients still unsent (issend 0) or failed (issend 2), using MySQL-style IF and
    ''' CONCAT. The contact is the recipient, plus the recipient id in brackets when that id is not
    ''' empty: recipient R with id 7 gives "R (7)". Status is Fail for 2 and Not Send Yet for 0.
    ''' </summary>
    Private Function getFailNumber(ByVal vscheduleid As String, ByVal vdatesend As String, ByVal vmsg As String) As DataTable
        Dim vstrSql As String = ""
        Dim MyParamList As New Hashtable
        Dim dtResult As New DataTable
        If vscheduleid = "0" Then
            vstrSql = "select concat(recipient,if(recipientid='','',concat(' (',recipientid,')'))) as contact, if(issend=2,'Fail','Not Send Yet') as `status` from tpsms.sms " & _
            "where  (issend=0 or issend=2) and scheduleid = 0 and PlanSendDate=?date and msg=?msg"
            MyParamList.Add("?date", Format(CDate(vdatesend), "yyyy-MM-dd HH:mm:ss"))
            MyParamList.Add("?msg", vmsg)
        Else
            vstrSql = "select concat(recipient,if(recipientid='','',concat(' (',recipientid,')'))) as contact, if(issend=2,'Fail','Not Send Yet') as `status` from tpsms.sms " & _
            "where  (issend=0 or issend=2) and scheduleid =?scheduleid"
            MyParamList.Add("?scheduleid", vscheduleid)
        End If
        dbConn.execReader(vstrSql, MyParamList, dtResult)
        MyParamList.Clear()
        Return dtResult
    End Function
    ''' <summary>
    ''' Renders the report shown now to a PDF file named from the session ID, so each session
    ''' overwrites only its own file, then opens the print page in a popup.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        'define variables - we'll use filename to save report
        Dim PDFFilename As String
        ' These outputs are filled in by Render; the values set here are replaced.
        Dim warnings() As Warning = Nothing
        Dim streamids() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = "pdf" 'pdf, tif, html, xml are all SSRS RPL Formats
        'assign a value to filename (filename includes appropriate extension)
        PDFFilename = "C:\WINDOWS\Temp\" & Session("ID") & "-SMS_CreditLogReport.PDF"

        'delete a pdf file with that filename if it already exists
        File.Delete(PDFFilename)

        'pass the report, format, empty variables, empty list of streamids, warning list and get a byte array of the rendered report
        Dim bytes As Byte() = ReportViewer1.LocalReport.Render("PDF", Nothing, mimeType, _
                                                encoding, extension, _
                                                streamids, warnings)

        'open a writable filestream using filename defined previously
        Dim stream As New FileStream(PDFFilename, FileMode.Create)

        'rather than one by one, we got our byte array and now we write the array out to the filestream. 
        'We must not forget to close the stream, else the pdf file will be locked for until the pool is refreshed 
        'or service is reset.
        stream.Write(bytes, 0, bytes.Length)

        stream.Close()

        Dim openFileName As String
        Dim popupScript As String
        openFileName = "frmPrintRptCreditLog.aspx"
        popupScript = "<script language='javascript'> window.open( '" + openFileName + "','_blank', 'menubar=0,toolbar=0, scrollbars=0, resizable=1,width=600, height=540,left=290,top=135');</script>"
        ' The key "PopupScript" registers the script once per request; a second registration under
        ' the same type and key is ignored.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "PopupScript", popupScript)
    End Sub
    ''' <summary>
    ''' Renders the report into EMF page images, one stream per page, on an 8.5 by 11 inch page with
    ''' 0.25 inch margins. Export must run before Print, since Print uses the streams made here.
    ''' </summary>
    Public Sub Export(ByVal report As LocalReport)
        Dim warnings() As Warning = Nothing
        Dim streamids() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = "pdf" 'pdf, tif, html, xml are all SSRS RPL Formats
        Try
            'Setup the report info
            Dim deviceInfo As String = "<DeviceInfo> <OutputFormat>EMF</OutputFormat> <PageWidth>8.5in</PageWidth> <PageHeight>11in</PageHeight> <MarginTop>0.25in</MarginTop> <MarginLeft>0.25in</MarginLeft> <MarginRight>0.25in</MarginRight> <MarginBottom>0.25in</MarginBottom></DeviceInfo>"
            ' A new list each call, so pages from an earlier export are not printed again.
            m_streams = New List(Of Stream)()
            'Render the report
            report.Render("Image", deviceInfo, AddressOf CreateStream, warnings)

            Dim stream As Stream
            For Each stream In m_streams

                ' Each stream is rewound after writing so that PrintPage can read its page from
                ' the start.
                stream.Position = 0

            Next
        Catch ex As Exception
            ' A failed render prints nothing: the pages made so far are closed and dropped, and the
            ' error goes on to the caller.
            For Each stream As Stream In m_streams
                stream.Close()
            Next
            m_streams.Clear()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Called by Render once for each page it writes. The stream is a file under the Windows temp
    ''' folder, named from the name and extension Render supplies, and FileMode.Create overwrites
    ''' any older file. It stays open in m_streams until PrintPage or Export closes it.
    ''' </summary>
    Public Function CreateStream(ByVal name As String, ByVal fileNameExtension As String, ByVal encoding As System.Text.Encoding, ByVal mimeType As String, ByVal willSeek As Boolean) As System.IO.Stream
        'Export to server
        Dim stream As Stream = New FileStream("C:\WINDOWS\Temp\" & name & "." & fileNameExtension, FileMode.Create)
        m_streams.Add(stream)
        Return stream
    End Function
    ''' <summary>
    ''' Draws one page per call. m_currentPageIndex starts at 0 for a new page instance, and
    ''' printing stops once every stream has been used. Each page's image and stream are closed
    ''' once it is drawn.
    ''' </summary>
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)
        Dim pageImage As New Metafile(m_streams(m_currentPageIndex))
        ev.Graphics.DrawImage(pageImage, ev.PageBounds)
        pageImage.Dispose()
        m_streams(m_currentPageIndex).Close()
        m_currentPageIndex += 1
        ' With three streams, the index is 3 after the third page; 3 is not less than 3, so
        ' printing ends there.
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count)
    End Sub

    ''' <summary>
    ''' Prints the pages from Export on the default printer. It returns at once when Export has not
    ''' run or produced no pages.
    ''' </summary>
    Public Sub Print()
        If m_streams Is Nothing OrElse m_streams.Count = 0 Then
            Return
        End If
        Dim printDoc As New PrintDocument()
        If Not printDoc.PrinterSettings.IsValid Then
            ' The printer name in this message is fixed text and is not read from printDoc.
            Dim msg As String = String.Format("Can't find printer ""{0}"".", "Microsoft Office Document Image Writer")
            Console.WriteLine(msg)
            Return
        End If
        AddHandler printDoc.PrintPage, AddressOf PrintPage
        ' Asks for horizontal two-sided printing; this is set before Print starts the PrintPage
        ' calls.
        printDoc.PrinterSettings.Duplex = Duplex.Horizontal
        printDoc.Print()
    End Sub

End Class
