<%@ Page Language="C#" %>
<%@ Register TagPrefix="ir" Namespace="IRWebParts.IRWebParts" Assembly="IRWebPartsIRWebParts" %>
<!DOCTYPE html>
<html>
<head><title>Interactive Reporting: other settings</title></head>
<body>
<form runat="server">
<ir:IRFavourites ID="favouritesOnly" Title="Favourites only" showDashboards="false" runat="server" />
<ir:IRFavourites ID="dashboardsOnly" Title="Dashboards only" showFavourites="false" runat="server" />
<ir:IRData ID="myReport" sharedFavourite="false" resizeableChart="true" runat="server" />
<ir:IRData ID="sharedReport" showReportList="false" SharedFavID="4" resizeableChart="true" runat="server" />
</form>
</body>
</html>
