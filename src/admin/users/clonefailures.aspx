<%@ Page Language="C#" AutoEventWireup="false" Inherits="admin_users_clonefailures" %>
<!DOCTYPE html>
<html>
<head>
    <title>Bulk Clone User Permissions</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <p><asp:Label ID="labelFailures" runat="server" /> rows failed and <asp:Label ID="labelSuccesses" runat="server" /> user accounts' permissions were cloned.</p>
    <asp:Repeater ID="repeaterImportErrors" runat="server">
        <ItemTemplate><div><%# HttpUtility.HtmlEncode(Eval("message")) %></div></ItemTemplate>
    </asp:Repeater>
</body>
</html>
