<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.AddSubComp" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>子组入库</title></head>
<body>
<form id="form1" runat="server">
机种：<asp:TextBox ID="txtMachine1" runat="server" />
模别：<asp:TextBox ID="txtMachine2" runat="server" />
穴数：<asp:TextBox ID="txtMachine3" runat="server" />
库位：<asp:DropDownList ID="ddlMRouteName" runat="server" />
<asp:Menu ID="Menu1" runat="server" Orientation="Horizontal">
    <Items><asp:MenuItem Text="可侧" Value="0" Selected="true" /><asp:MenuItem Text="固侧" Value="1" /></Items>
</asp:Menu>
<asp:MultiView ID="MultiView1" runat="server" ActiveViewIndex="0">
    <asp:View ID="View1" runat="server" />
    <asp:View ID="View2" runat="server" />
</asp:MultiView>
<asp:Button ID="Button3" runat="server" Text="保存" OnClick="Button3_Click" />
<asp:Button ID="Button4" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
