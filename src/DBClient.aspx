<%@ Page AutoEventWireup="false" Inherits="DBManage.DBClient" %>
<html>
<head>
<title>DB Client</title>
<script type="text/javascript">
function ShowSql() {
    var tables = document.getElementById("DrpTables");
    if (tables.selectedIndex >= 0)
        document.getElementById("txtQuery").value = "Select * from [" + tables.value.replace(/]/g, "]]") + "]";
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<asp:Label id="lblTable" runat="server" Text="Tables" />
<asp:DropDownList id="DrpTables" runat="server" />
<asp:Button id="BtnStructure" runat="server" Text="Structure" />
<asp:Label id="LblTableCount" runat="server" />
<asp:Label id="LblTime" runat="server" /><br />
<asp:Label id="Label1" runat="server" Text="Query" /><br />
<asp:TextBox id="txtQuery" runat="server" TextMode="MultiLine" Rows="4" Columns="80" />
<asp:Button id="BtnRun" runat="server" Text="Run" /><br />
<asp:Label id="Label2" runat="server" Text="DDL / DML" /><br />
<asp:TextBox id="txtDDL" runat="server" TextMode="MultiLine" Rows="4" Columns="80" />
<asp:Button id="BtnExecute" runat="server" Text="Execute" /><br />
<asp:Label id="LblError" runat="server" ForeColor="Red" /><br />
<asp:Label id="Label3" runat="server" Text="Result" />
<asp:DataGrid id="DataGrid1" runat="server" AllowPaging="True" />
</form>
</body>
</html>
