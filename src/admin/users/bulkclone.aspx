<%@ Page Language="C#" AutoEventWireup="false" Inherits="admin_users_bulkclone" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Bulk Clone User Permissions</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <h1><asp:Image ID="Image2" runat="server" ImageUrl="~/images/blank.png" /> Bulk Clone User Permissions</h1>
        <p>Upload a CSV file, one row for each user account whose permissions are cloned onto another.</p>
        <telerik:RadButton ID="GenerateButton" runat="server" Text="CSV Template" NavigateUrl="bulkclone.csv" />
        <telerik:RadUpload ID="RadUpload1" runat="server" TargetFolder="~/Upload" AllowedFileExtensions=".csv" OnFileExists="RadUpload1_FileExists1" />
        <asp:LinkButton ID="SubmitButton" runat="server" Text="Submit" />
        <asp:LinkButton ID="CancelButton" runat="server" Text="Cancel" />
        <asp:Image ID="loadingImage1" runat="server" ImageUrl="~/images/blank.png" />
        <asp:Repeater ID="repeaterResults" runat="server">
            <HeaderTemplate>Uploaded files:</HeaderTemplate>
            <ItemTemplate><div><%# HttpUtility.HtmlEncode(Eval("FileName")) %></div></ItemTemplate>
        </asp:Repeater>
        <asp:Label ID="labelNoInvalidResults1" runat="server" Text="No files were rejected." />
        <asp:Repeater ID="repeaterInvalidResults1" runat="server" Visible="false">
            <HeaderTemplate>Rejected files (only .csv is allowed):</HeaderTemplate>
            <ItemTemplate><div><%# HttpUtility.HtmlEncode(Eval("FileName")) %></div></ItemTemplate>
        </asp:Repeater>
    </form>
</body>
</html>
