<%@ WebService Language="C#" Class="PeldeLio.Report.AutoCompleteWithReportName" %>
