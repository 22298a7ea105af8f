<%@ Page AutoEventWireup="false" Inherits="PMS.CostSummary" %>
<!DOCTYPE html>
<html>
<head>
    <title>Cost Summary</title>
    <script type="text/javascript">
        function getRef(id) { return document.getElementById(id); }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <div><asp:Label ID="lblPageNav" runat="server" /></div>
        <h1><asp:Label ID="lblPageSubject" runat="server" /></h1>
        <h2><asp:Label ID="lblOutput" runat="server" /></h2>
        <asp:Repeater ID="rptOutput" runat="server">
            <HeaderTemplate>
                <table>
                    <tr><th id="lblTblHead1">No</th><th id="lblTblHead2">Task Name</th><th id="lblTblHead3">Budget</th><th id="lblTblHead4">Real cost</th></tr>
            </HeaderTemplate>
            <ItemTemplate>
                    <tr><td><%# Eval("No") %></td><td><%# Eval("Task Name") %></td><td><%# Eval("Budget") %></td><td><%# Eval("Real cost") %></td></tr>
            </ItemTemplate>
            <FooterTemplate>
                </table>
            </FooterTemplate>
        </asp:Repeater>
    </form>
</body>
</html>
