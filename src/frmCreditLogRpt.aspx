<%@ Page Language="C#" AutoEventWireup="false" Inherits="form_ReportForm_frmCreditLogRpt" %>
<%@ Register Assembly="Microsoft.ReportViewer.WebForms" Namespace="Microsoft.Reporting.WebForms" TagPrefix="rsweb" %>
<!DOCTYPE html>
<html>
<head><title>Credit Log</title></head>
<body>
    <form id="form1" runat="server">
        <rsweb:ReportViewer ID="ReportViewer1" runat="server" />
        <asp:Button ID="btnAdd" runat="server" Text="Export to PDF" />
    </form>
</body>
</html>
