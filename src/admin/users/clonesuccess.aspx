<%@ Page Language="C#" AutoEventWireup="false" Inherits="admin_users_clonesuccess" %>
<!DOCTYPE html>
<html>
<head>
    <title>Bulk Clone User Permissions</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <p><asp:Label ID="labelSuccesses" runat="server" /> user accounts' permissions were cloned.</p>
</body>
</html>
