<%@ Page Language="C#" %>
<%@ Register TagPrefix="obs" Namespace="Obsatra.WP" Assembly="Obsatra.WP" %>
<%@ Register TagPrefix="sp" Namespace="Microsoft.SharePoint.WebPartPages" Assembly="Microsoft.SharePoint" %>
<%@ Register TagPrefix="spc" Namespace="Microsoft.SharePoint.WebPartPages.Communication" Assembly="Microsoft.SharePoint" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Example page</title></head>
<body>
  <form id="Form1" runat="server">
    <sp:ToolPane id="ToolPane" runat="server" />
    <h3>Document Library Browser <a href="javascript:MSOTlPn_ShowToolPane(1,'DocBrowser');">Modify</a></h3>
    <obs:DocumentLibraryBrowser id="DocBrowser" runat="server" DocLibName="Shared Documents"
      DocLibViewId="0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a61" HideCount="false" DepthOpenFolder="2" TargetName="_blank" />
    <h3>Dynamic Document Library Browser <a href="javascript:MSOTlPn_ShowToolPane(1,'DocBrowserDyn');">Modify</a></h3>
    <obs:DocumentLibraryBrowserDyn id="DocBrowserDyn" runat="server" DocLibName="Shared Documents"
      DocLibViewId="0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a61" HideCount="false" TargetName="_blank" />
    <h3>List view</h3>
    <sp:ListViewWebPart id="SharedDocumentsView" runat="server" Title="Shared Documents"
      ListName="{7D3C1B52-52C4-4B9E-9A41-0C6D3F5E8A11}" ViewGuid="{0B1F7A2E-3C4D-4E5F-8A9B-1C2D3E4F5A61}" />
    <h3>Cell provider and consumer <a href="javascript:MSOTlPn_ShowToolPane(1,'Consumer');">Modify</a></h3>
    <asp:TextBox id="CellProvider" runat="server" /> <asp:Button id="Send" runat="server" Text="Send" />
    <obs:ConsumerWebPart1 id="Consumer" runat="server" />
    <spc:SPWebPartConnection runat="server" ConsumerID="Consumer" ProviderID="CellProvider" />
  </form>
</body>
</html>
