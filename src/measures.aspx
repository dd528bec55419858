<%@ Page Language="vb" AutoEventWireup="false" Inherits="CodesearchWebApp.measures" %>
<%@ Register TagPrefix="mb" Namespace="MetaBuilders.WebControls" Assembly="CodesearchWebApp" %>
<html>
<head>
<title>Food Portions</title>
</head>
<body>
<form id="frmMeasures" runat="server">
<script type="text/javascript"><asp:Literal id="ltlAlert" runat="server" EnableViewState="false" /></script>
<h2>Food Portions</h2>
<p>Food code <asp:Label id="Label1" runat="server" />: <asp:Label id="Label2" runat="server" /></p>
<p>Search terms: <asp:TextBox id="textBox2m" runat="server" Columns="40" /></p>
<p>Check up to three portions, type the number of servings of each ("2", "0.5", "1/2" or
"1 1/2") and press Calculate. <asp:HyperLink id="hyperlink1" runat="server" Text="What do the columns mean?" /></p>
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="false" CellPadding="3"
  HeaderStyle-Font-Bold="true" OnItemCommand="datagrid1_itemcmd">
<Columns>
<mb:RowSelectorColumn />
<asp:TemplateColumn HeaderText="Servings">
<ItemTemplate><asp:TextBox id="textbox1" runat="server" Columns="6" /></ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="Food" Visible="false" />
<asp:BoundColumn DataField="Portion Description" Visible="false" />
<asp:BoundColumn DataField="Gram Weight" Visible="false" />
<asp:TemplateColumn>
<HeaderTemplate><asp:LinkButton runat="server" CommandName="lnkButton_Food" Text="Food" /></HeaderTemplate>
<ItemTemplate><%# Container.DataItem("Food") %></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<HeaderTemplate><asp:LinkButton runat="server" CommandName="lnkPortion" Text="Portion Description" /></HeaderTemplate>
<ItemTemplate><%# Container.DataItem("Portion Description") %></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn ItemStyle-HorizontalAlign="Right">
<HeaderTemplate><asp:LinkButton runat="server" CommandName="lnkGram" Text="Gram Weight" /></HeaderTemplate>
<ItemTemplate><%# Container.DataItem("Gram Weight") %></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<p>
<asp:Button id="Button1" runat="server" Text="Calculate" />
<asp:Button id="Button2" runat="server" Text="New search" />
<asp:Button id="Button3" runat="server" Text="Hide Food column" OnClick="Button3_Click" />
</p>
</form>
</body>
</html>
