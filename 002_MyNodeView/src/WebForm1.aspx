<%@ Page Language="C#" AutoEventWireup="false" Inherits="MyNodeView.WebForm1" %>
<%@ Register TagPrefix="fl" Namespace="FunkeLab" Assembly="MyNodeView" %>
<html>
<head><title>WebForm1</title></head>
<body>
  <form id="Form1" method="post" runat="server">
    <fl:MyTreeView id="MyTreeView1" runat="server">
      <fl:MyTreeViewItem Text="Load on demand" LoadOnExpand="True" />
    </fl:MyTreeView>
    <fl:MyTreeView id="Mytreeview2" runat="server" />
  </form>
</body>
</html>
