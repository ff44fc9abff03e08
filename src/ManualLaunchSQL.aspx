<%@ Page AutoEventWireup="false" Inherits="remotesessionlauncher_manuallaunchsql" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Remote Session Launcher</title>
    <asp:Literal ID="litHead" runat="server" />
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            function openConnection(link, width, height, top, left) {
                window.open(link, '_blank', 'width=' + width + ',height=' + height + ',top=' + top + ',left=' + left);
            }
            function RadSearchBox1_Search(sender, args) {
                document.getElementById('PasswordID').value = args.get_value();
                document.getElementById('PasswordListID').value = args.get_dataItem().PasswordListID;
                document.getElementById('TreePathUserName').value = args.get_text();
            }
        </script>
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <telerik:RadAjaxPanel ID="MainPanel" runat="server">
            <asp:Image ID="Image2" runat="server" ImageUrl="~/Images/Blank.png" />
            <p><asp:Label ID="DescriptionLabal" runat="server" /></p>
            <table id="LinkPasswordTable" runat="server">
                <tr><td>Stored credential</td><td><telerik:RadSearchBox ID="RadSearchBox1" runat="server" DataKeyNames="PasswordListID" OnClientSearch="RadSearchBox1_Search" /></td></tr>
            </table>
            <div id="ManualCredentials" runat="server">
                <p><asp:Label ID="Label4" runat="server" AssociatedControlID="UserName" Text="User Name" /> <asp:TextBox ID="UserName" runat="server" /></p>
                <p><asp:Label ID="Label1" runat="server" AssociatedControlID="Password" Text="Password" /> <asp:TextBox ID="Password" runat="server" TextMode="Password" /></p>
            </div>
            <asp:LinkButton ID="LaunchButton" runat="server" CssClass="stLink2" Text="Launch" />
            <asp:LinkButton ID="CloseButton" runat="server" CssClass="stLink2" Text="Close" OnClientClick="window.close(); return false;" />
        </telerik:RadAjaxPanel>
        <div style="display: none">
            <asp:TextBox ID="RemoteSessionAPIKey" runat="server" />
            <asp:TextBox ID="PasswordListID" runat="server" />
            <asp:TextBox ID="PasswordID" runat="server" />
            <asp:TextBox ID="TreePathUserName" runat="server" />
        </div>
    </form>
</body>
</html>
