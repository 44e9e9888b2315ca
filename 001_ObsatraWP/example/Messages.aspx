<%@ Page Language="C#" %>
<%@ Register TagPrefix="obs" Namespace="Obsatra.WP" Assembly="Obsatra.WP" %>
<%@ Register TagPrefix="sp" Namespace="Microsoft.SharePoint.WebPartPages" Assembly="Microsoft.SharePoint" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Browsers without a readable library</title></head>
<body>
  <form id="Form1" runat="server">
    <sp:ToolPane id="ToolPane" runat="server" />
    <h3>No library</h3>
    <obs:DocumentLibraryBrowser id="Unset" runat="server" />
    <obs:DocumentLibraryBrowserDyn id="UnsetDyn" runat="server" />
    <h3>Missing library</h3>
    <obs:DocumentLibraryBrowser id="Missing" runat="server" DocLibName="Old Documents" />
    <obs:DocumentLibraryBrowserDyn id="MissingDyn" runat="server" DocLibName="Old Documents" />
    <h3>Denied library</h3>
    <obs:DocumentLibraryBrowser id="Denied" runat="server" DocLibName="Private Documents"
      DocLibViewId="4a6e2f10-8b3d-4c7a-9e21-5f0d8c1b2a34" />
    <obs:DocumentLibraryBrowserDyn id="DeniedDyn" runat="server" DocLibName="Private Documents"
      DocLibViewId="4a6e2f10-8b3d-4c7a-9e21-5f0d8c1b2a34" />
  </form>
</body>
</html>
