<%@ Page CodeBehind="loggedoutpopup.aspx.vb" Inherits="loggedoutpopup" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Logged out</title>
    <asp:Literal ID="litHead" runat="server" />
    <script type="text/javascript">
        function LogBackIn() {
            window.top.location.href = "/";
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxPanel ID="MainPanel" runat="server">
            <img id="Logo" runat="server" src="/images/logos/default.png" alt="" />
            <h1><asp:Label ID="BrandingLabel1" runat="server" /></h1>
            <p>You have been logged out of <asp:Label ID="BrandingLabel2" runat="server" />.</p>
            <p>To use <asp:Label ID="BrandingLabel3" runat="server" /> again,
                <asp:LinkButton ID="LoginButton" runat="server" Text="Log back in" />.</p>
        </telerik:RadAjaxPanel>
    </form>
</body>
</html>
