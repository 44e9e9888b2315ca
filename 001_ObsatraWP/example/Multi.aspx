<%@ Page Language="C#" %>
<%@ Register TagPrefix="obs" Namespace="Obsatra.WP" Assembly="Obsatra.WP" %>
<%@ Register TagPrefix="sp" Namespace="Microsoft.SharePoint.WebPartPages" Assembly="Microsoft.SharePoint" %>
<%@ Register TagPrefix="spc" Namespace="Microsoft.SharePoint.WebPartPages.Communication" Assembly="Microsoft.SharePoint" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Libraries of a web</title></head>
<body>
  <form id="Form1" runat="server">
    <sp:ToolPane id="ToolPane" runat="server" />
    <h3>Multi Document Library Browser <a href="javascript:MSOTlPn_ShowToolPane(1,'Multi');">Modify</a></h3>
    <obs:MultiDocumentLibraryBrowser id="Multi" runat="server" />
    <h3>Connected Multi Document Library Browser</h3>
    Web site URL: <asp:TextBox id="SiteUrl" runat="server" /> <asp:Button id="Send" runat="server" Text="Send" />
    <obs:MultiDocumentLibraryBrowser id="MultiConnected" runat="server" RepeatCol="1" />
    <spc:SPWebPartConnection runat="server" ConsumerID="MultiConnected" ProviderID="SiteUrl" />
  </form>
</body>
</html>
