<%@ Page Inherits="Login" %>
<%-- Stand-in for the hospital system's sign-in: any non-empty user code signs in, no password is checked --%>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
<form id="formLogin" runat="server">
    <h2>Sign in</h2>
    <p>User code: <asp:TextBox ID="txtUserCode" runat="server" /> <asp:Button ID="btSignIn" runat="server" Text="Sign in" /></p>
    <p><asp:Label ID="lblMessage" runat="server" /></p>
</form>
</body>
</html>
