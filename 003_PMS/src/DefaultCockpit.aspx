<%@ Page AutoEventWireup="false" Inherits="PMS.DefaultCockpit" %>
<!DOCTYPE html>
<html>
<head>
    <title>PMS Cockpit</title>
</head>
<body>
    <form id="Form1" runat="server">
        <h1>PMS Cockpit</h1>
        <p>Schedules, tasks, their progress and their cost.</p>
    </form>
</body>
</html>
