<%@ Page Inherits="DradeVexExample.DefaultPage" %>
<%@ Register TagPrefix="dv" Namespace="DradeVex" Assembly="DradeVex" %>
<html>
<head><title>SearchControl example</title></head>
<body>
<form id="form1" runat="server">
  <dv:SearchControl id="search1" runat="server" SearchFields="Title,Body" TypeOfSearch="Expression" TextBoxCssClass="search" />
  <asp:Button id="btnSearch" runat="server" Text="Search" />
  <p>WHERE: <asp:Label id="lblWhere" runat="server" /></p>
  <p>TextChanged: <asp:Label id="lblChanged" runat="server" /></p>
</form>
</body>
</html>
