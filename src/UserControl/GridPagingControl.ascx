<%@ Control Language="C#" AutoEventWireup="true" Inherits="SelteRia.UserControl.GridPagingControl" %>
<asp:Panel ID="panel" runat="server">
    <asp:ImageButton ID="btnMoveFirst" runat="server" CommandArgument="first" AlternateText="|&lt;" OnClick="MoveButton_Click" />
    <asp:ImageButton ID="btnMovePrevious" runat="server" CommandArgument="previous" AlternateText="&lt;" OnClick="MoveButton_Click" />
    <asp:Label ID="lblCurrentPageText" runat="server" Text="第" />
    <asp:DropDownList ID="dpdnPagaIndex" runat="server" AutoPostBack="true" OnSelectedIndexChanged="dpdnPagaIndex_SelectedIndexChanged" />
    <asp:Label ID="lbSeperator" runat="server" Text="页 / 共" />
    <asp:Label ID="lblCurrentPageValue" runat="server" Text="0" />
    <asp:Label ID="lblTotalPageText" runat="server" Text="页" />
    <asp:ImageButton ID="btnMoveNext" runat="server" CommandArgument="next" AlternateText="&gt;" OnClick="MoveButton_Click" />
    <asp:ImageButton ID="btnMoveLast" runat="server" CommandArgument="last" AlternateText="&gt;|" OnClick="MoveButton_Click" />
    <asp:Label ID="lbTotalRecordCountText" runat="server" Text="共" />
    <asp:Label ID="lbTotalRecordCountValue" runat="server" Text="0" />
    <asp:Label ID="lblRecords" runat="server" Text="笔" />
    <asp:Label ID="Label1" runat="server" Text="每页" />
    <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPageSize_SelectedIndexChanged">
        <asp:ListItem Value="5" />
        <asp:ListItem Value="10" Selected="True" />
        <asp:ListItem Value="20" />
        <asp:ListItem Value="50" />
    </asp:DropDownList>
    <asp:Label ID="Label2" runat="server" Text="笔" />
</asp:Panel>
