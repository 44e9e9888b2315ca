<%@ Application Language="C#" Inherits="MyNodeView.Global" %>
