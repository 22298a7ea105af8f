<%@ Page AutoEventWireup="false" Inherits="PMS.DatePicker" %>
<!DOCTYPE html>
<html>
<head>
    <title>Date</title>
    <script type="text/javascript">
        // Hands the picked date (yyyy-MM-dd) back to the page that opened the picker.
        function fnSetDate(sDate) {
            window.returnValue = sDate;
            window.close();
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Calendar ID="Calendar1" runat="server" />
    </form>
</body>
</html>
