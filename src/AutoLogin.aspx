<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="AutoLogin.aspx.vb" Inherits="tmAct.AutoLogin" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>AutoLogin</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:GridView ID="GridView1" runat="server"></asp:GridView>
    </form>
</body>
</html>
