<%@ Page AutoEventWireup="false" Inherits="SignIn" %>
<!DOCTYPE html>
<html>
<body>
    <form method="post">User ID <input name="UserID" /> <input type="submit" value="Sign in" /></form>
    <asp:Label ID="Message" runat="server" />
</body>
</html>
