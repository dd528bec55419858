<%@ Page Language="vb" AutoEventWireup="false" Inherits="CodesearchWebApp.codesearch" %>
<html>
<head>
<title>Food Code Search</title>
<style>.highlight { background-color: #FFFF5E; font-weight: bold }</style>
</head>
<body>
<form id="frmInfo" runat="server">
<h2>Food Code Search</h2>
<asp:Panel id="Panel1" runat="server">
<p>Type one or more words that describe a food and press Search. Every word must be found in
the description or its includes, so more words find fewer foods. Choose a description to see
its portions.</p>
</asp:Panel>
<asp:Panel id="Panel7" runat="server">
<p>Put a phrase in double quotes to search for it whole ("whole milk"). A word with % finds a
percentage (2%), and % alone lists the descriptions that hold one. An entry that starts with a
digit searches the food codes (11-100).</p>
</asp:Panel>
<asp:Panel id="Panel6" runat="server">
<p>Type words or a food code and press Search.</p>
</asp:Panel>
<asp:TextBox id="textBox1" runat="server" Columns="50" OnTextChanged="textBox1_textChanged" />
<asp:Button id="Button1" runat="server" Text="Search" />
<asp:Button id="Button2" runat="server" Text="Start over" Visible="false" />
<asp:Panel id="Panel9" runat="server" Visible="false">
<asp:Label id="Label1" runat="server" />
</asp:Panel>
<asp:Panel id="Panel8" runat="server" Visible="false">
Rows per page:
<asp:Button id="Button4" runat="server" Text="25" />
<asp:Button id="Button5" runat="server" Text="50" />
<asp:Button id="Button6" runat="server" Text="75" />
<asp:Button id="Button3" runat="server" Text="All" />
</asp:Panel>
<asp:Panel id="Panel2" runat="server" Visible="false">
<asp:DataGrid id="MasterGrid" runat="server" AutoGenerateColumns="false" AllowPaging="true"
  PageSize="25" PagerStyle-Mode="NumericPages" CellPadding="3" HeaderStyle-Font-Bold="true"
  AlternatingItemStyle-BackColor="#F5F5F5" OnItemCommand="a" OnPageIndexChanged="MasterGrid_Page"
  OnItemDataBound="Code_ItemDatabound">
<Columns>
<asp:BoundColumn DataField="Food Code" HeaderText="Food Code" />
<asp:BoundColumn DataField="Description" Visible="false" />
<asp:BoundColumn DataField="Includes" Visible="false" />
<asp:TemplateColumn HeaderText="Description">
<ItemTemplate><asp:LinkButton runat="server"
  Text='<%# Highlight(Container.DataItem("Description"), "<span class=highlight>", "</span>", only_number) %>' />
</ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="Includes" HeaderText="Includes" />
</Columns>
</asp:DataGrid>
</asp:Panel>
</form>
</body>
</html>
