<%@ Page AutoEventWireup="false" Inherits="DBManage.ConnectionTest" %>
<html>
<head><title>Connection Test</title></head>
<body>
<form id="Form1" runat="server">
<asp:Button id="btnTest" runat="server" Text="Test Connection" />
<asp:Label id="LblStatus" runat="server" />
</form>
</body>
</html>
