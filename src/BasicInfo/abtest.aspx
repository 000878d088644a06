<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.BasicInfo.abtest" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>abtest</title></head>
<body>
<form id="form1" runat="server">
机种：<asp:TextBox ID="txtProduct" runat="server" />
<asp:Button ID="Button1" runat="server" Text="查询" OnClick="Button1_Click" />
<asp:GridView ID="gvData" runat="server" />
</form>
</body>
</html>
