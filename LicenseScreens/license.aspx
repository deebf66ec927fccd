<%@ Page AutoEventWireup="false" Inherits="licensing_calranex_v3_mia_license" %>
<!--MELVAREX-URL-IS-VALID-->
<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
