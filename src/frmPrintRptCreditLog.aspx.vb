''' <summary>
''' The popup that btnAdd_Click of the Credit Log report opens: it sends the PDF that the export wrote
''' for this session.
''' </summary>
Public Class form_ReportForm_frmPrintRptCreditLog
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.ContentType = "application/pdf"
        Response.WriteFile("C:\WINDOWS\Temp\" & Session("ID") & "-SMS_CreditLogReport.PDF")
        Response.End()
    End Sub
End Class
