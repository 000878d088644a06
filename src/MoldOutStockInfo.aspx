<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldOutStockInfo" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具出库资料</title></head>
<body>
<form id="form1" runat="server">
模具编号：<asp:TextBox ID="txtMachine1" runat="server" />
库位：<asp:DropDownList ID="DropDownList1" runat="server" />
去向：<asp:DropDownList ID="DropDownList2" runat="server" /><asp:TextBox ID="TextBox1" runat="server" />
人员：<asp:TextBox ID="txtMachine3" runat="server" />
<asp:Button ID="Button3" runat="server" Text="保存" OnClick="Button3_Click" />
<asp:Button ID="Button4" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
