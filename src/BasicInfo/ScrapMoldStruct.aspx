<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.ScrapMoldStruct" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具结构失效</title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="Panel1" runat="server">
    <asp:Label ID="Label1" runat="server" Text="机种：" /><asp:TextBox ID="txtMachine0" runat="server" />
    <asp:Label ID="Label6" runat="server" Text="模别：" /><asp:TextBox ID="TextBox1" runat="server" />
    类别：<asp:TextBox ID="TextBox2" runat="server" />
    穴数：<asp:TextBox ID="TextBox3" runat="server" />
    零配件：<asp:DropDownList ID="DropDownList2" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList2_SelectedIndexChanged" />
    状态：<asp:DropDownList ID="DropDownList3" runat="server" />
    <asp:Button ID="Button6" runat="server" Text="失效" OnClick="Button6_Click" />
    <asp:Button ID="Button7" runat="server" Text="子组入库" OnClick="Button2_Click" />
</asp:Panel>
</form>
</body>
</html>
