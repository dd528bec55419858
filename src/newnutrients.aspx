<%@ Page Language="vb" AutoEventWireup="false" Inherits="CodesearchWebApp.newnutrients" %>
<html>
<head>
<title>Nutrients</title>
</head>
<body>
<form id="frmNutrients" runat="server">
<h2>Nutrients</h2>
<p>Food code <asp:Label id="Label1" runat="server" />: <asp:Label id="Label2" runat="server" />
<asp:Label id="Label5" runat="server" /></p>
<p>Search terms: <asp:TextBox id="textBox2n" runat="server" Columns="40" /></p>
<p>
<asp:Button id="Button2" runat="server" Text="Back to portions" OnClick="Button2_Click" />
<asp:Button id="Button3" runat="server" Text="Back to results" />
<asp:Button id="Button1" runat="server" Text="New search" OnClick="Button1_Click" />
</p>
<asp:DataGrid id="Datagrid2" runat="server" AutoGenerateColumns="false" EnableViewState="false">
<Columns>
<asp:BoundColumn DataField="headertext" ItemStyle-Font-Bold="true" />
<asp:BoundColumn DataField="portiontext1" ItemStyle-HorizontalAlign="Right" />
<asp:BoundColumn DataField="portiontext2" ItemStyle-HorizontalAlign="Right" />
<asp:BoundColumn DataField="portiontext3" ItemStyle-HorizontalAlign="Right" />
</Columns>
</asp:DataGrid>
<br />
<asp:DataGrid id="DataGrid1" runat="server" EnableViewState="false" OnItemDataBound="Code_ItemDatabound" />
</form>
</body>
</html>
