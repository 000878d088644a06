<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.CoreOutStationInfo" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模仁出站资料</title></head>
<body>
<form id="form1" runat="server">
模仁编号：<asp:TextBox ID="txtMachine1" runat="server" />
站别：<asp:DropDownList ID="DropDownList1" runat="server" />
机种：<asp:TextBox ID="txtMachine2" runat="server" />
库位：<asp:DropDownList ID="ddlMRouteName" runat="server" />
模别：<asp:TextBox ID="txtMachine3" runat="server" />
穴号：<asp:TextBox ID="txtMachine4" runat="server" />
<asp:Button ID="Button5" runat="server" Text="查询" />
人员：<asp:TextBox ID="txtMachine5" runat="server" />
<asp:Button ID="Button1" runat="server" Text="出站" />
<asp:Button ID="Button2" runat="server" Text="取消" />
<asp:Button ID="Button3" runat="server" Text="保存" OnClick="Button3_Click" />
<asp:Button ID="Button4" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
