<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="PP_Login" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>|| Patient Portal ||</title>
</head>
<body>
    <form id="form1" runat="server">
    <div class="content_box">
        <h2>
            Sign In</h2>
        <p>
            User Name</p>
        <asp:TextBox ID="txtUserName" runat="server"></asp:TextBox>
        <p>
            Password</p>
        <asp:TextBox ID="txtPassword" runat="server" TextMode="Password"></asp:TextBox>
        <asp:Button ID="btnLogin" runat="server" Text="Sign In" />
        <div runat="server" id="divMessage" style="color: red; margin: 10px; font-weight: bold;">
        </div>
    </div>
    </form>
</body>
</html>
