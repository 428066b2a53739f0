<%@ Page Language="C#" AutoEventWireup="false" Inherits="form_ReportForm_frmPrintRptCreditLog" %>
