<%@ Page Inherits="SolveFen.AjaxAction" AutoEventWireup="false" EnableViewState="false" %>
<body id="body" runat="server"></body>
