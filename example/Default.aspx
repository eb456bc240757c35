<%@ Page Language="C#" %>
<%@ Register TagPrefix="ir" Namespace="IRWebParts.IRWebParts" Assembly="IRWebPartsIRWebParts" %>
<!DOCTYPE html>
<html>
<head><title>Interactive Reporting</title></head>
<body>
<form runat="server">
<table><tr>
<td valign="top">
<ir:IRFavourites ID="favourites" Title="My Favourites" runat="server" />
<ir:IRReports ID="reports" Title="My Mappings" runat="server" />
</td>
<td valign="top"><ir:IRData ID="data" runat="server" /></td>
</tr></table>
</form>
</body>
</html>
