<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.frmKeepAlive" EnableSessionState="True" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta http-equiv="refresh" content="300" />
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
            <asp:Label ID="ContentLabel" runat="server" />
            <asp:LinkButton ID="lnkRefresh" runat="server" />
        </ContentTemplate></asp:UpdatePanel>
    </form>
</body>
</html>
