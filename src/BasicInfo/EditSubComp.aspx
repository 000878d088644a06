<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.EditSubComp" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>子组编辑</title></head>
<body>
<form id="form1" runat="server">
机种：<asp:TextBox ID="txtMachine1" runat="server" />
模别：<asp:TextBox ID="txtMachine2" runat="server" />
穴数：<asp:TextBox ID="txtMachine" runat="server" />
库位：<asp:DropDownList ID="ddlMRouteName" runat="server" />
<table>
    <tr><th>穴号</th><th>镭雕码</th><th>状态</th><th>图面版本</th></tr>
    <tr><td>可侧</td><td colspan="3"><asp:CheckBox ID="CheckBox1" runat="server" Text="同步图面版本" /><asp:TextBox ID="TextBox25" runat="server" /></td></tr>
    <tr><td>1</td><td><asp:TextBox ID="TextBox9" runat="server" /></td><td><asp:DropDownList ID="DropDownList9" runat="server" /></td><td><asp:TextBox ID="TextBox50" runat="server" /></td></tr>
    <tr><td>2</td><td><asp:TextBox ID="TextBox10" runat="server" /></td><td><asp:DropDownList ID="DropDownList10" runat="server" /></td><td><asp:TextBox ID="TextBox51" runat="server" /></td></tr>
    <tr><td>3</td><td><asp:TextBox ID="TextBox11" runat="server" /></td><td><asp:DropDownList ID="DropDownList11" runat="server" /></td><td><asp:TextBox ID="TextBox52" runat="server" /></td></tr>
    <tr><td>4</td><td><asp:TextBox ID="TextBox12" runat="server" /></td><td><asp:DropDownList ID="DropDownList12" runat="server" /></td><td><asp:TextBox ID="TextBox53" runat="server" /></td></tr>
    <tr><td>5</td><td><asp:TextBox ID="TextBox13" runat="server" /></td><td><asp:DropDownList ID="DropDownList13" runat="server" /></td><td><asp:TextBox ID="TextBox54" runat="server" /></td></tr>
    <tr><td>6</td><td><asp:TextBox ID="TextBox14" runat="server" /></td><td><asp:DropDownList ID="DropDownList14" runat="server" /></td><td><asp:TextBox ID="TextBox55" runat="server" /></td></tr>
    <tr><td>7</td><td><asp:TextBox ID="TextBox15" runat="server" /></td><td><asp:DropDownList ID="DropDownList15" runat="server" /></td><td><asp:TextBox ID="TextBox56" runat="server" /></td></tr>
    <tr><td>8</td><td><asp:TextBox ID="TextBox16" runat="server" /></td><td><asp:DropDownList ID="DropDownList16" runat="server" /></td><td><asp:TextBox ID="TextBox57" runat="server" /></td></tr>
    <tr><td>固侧</td><td colspan="3"><asp:CheckBox ID="CheckBox2" runat="server" Text="同步图面版本" /><asp:TextBox ID="TextBox26" runat="server" /></td></tr>
    <tr><td>1</td><td><asp:TextBox ID="TextBox17" runat="server" /></td><td><asp:DropDownList ID="DropDownList17" runat="server" /></td><td><asp:TextBox ID="TextBox35" runat="server" /></td></tr>
    <tr><td>2</td><td><asp:TextBox ID="TextBox18" runat="server" /></td><td><asp:DropDownList ID="DropDownList18" runat="server" /></td><td><asp:TextBox ID="TextBox43" runat="server" /></td></tr>
    <tr><td>3</td><td><asp:TextBox ID="TextBox19" runat="server" /></td><td><asp:DropDownList ID="DropDownList19" runat="server" /></td><td><asp:TextBox ID="TextBox44" runat="server" /></td></tr>
    <tr><td>4</td><td><asp:TextBox ID="TextBox20" runat="server" /></td><td><asp:DropDownList ID="DropDownList20" runat="server" /></td><td><asp:TextBox ID="TextBox45" runat="server" /></td></tr>
    <tr><td>5</td><td><asp:TextBox ID="TextBox21" runat="server" /></td><td><asp:DropDownList ID="DropDownList21" runat="server" /></td><td><asp:TextBox ID="TextBox46" runat="server" /></td></tr>
    <tr><td>6</td><td><asp:TextBox ID="TextBox22" runat="server" /></td><td><asp:DropDownList ID="DropDownList22" runat="server" /></td><td><asp:TextBox ID="TextBox47" runat="server" /></td></tr>
    <tr><td>7</td><td><asp:TextBox ID="TextBox23" runat="server" /></td><td><asp:DropDownList ID="DropDownList23" runat="server" /></td><td><asp:TextBox ID="TextBox48" runat="server" /></td></tr>
    <tr><td>8</td><td><asp:TextBox ID="TextBox24" runat="server" /></td><td><asp:DropDownList ID="DropDownList24" runat="server" /></td><td><asp:TextBox ID="TextBox49" runat="server" /></td></tr>
</table>
<asp:Button ID="Button3" runat="server" Text="保存" OnClick="Button3_Click" />
<asp:Button ID="Button4" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
