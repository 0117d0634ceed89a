<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignInStandIn" %>
<%-- Stand-in for the hospital's sign-in, which this program does not hold. --%>
<!DOCTYPE html>
<html>
<head><title>Sign in (stand-in)</title></head>
<body>
    <form id="SignIn" runat="server">
        <p>Sign-in stand-in: the codes typed here go into the session as they are.</p>
        <p>User <input type="text" id="txtUserCode" runat="server" /></p>
        <p>Hospital <input type="text" id="txtHoCode" runat="server" value="H1" /></p>
        <p>Outlet <input type="text" id="txtOutletCode" runat="server" value="O1" /></p>
        <p>Bill counter <input type="text" id="txtBillCounterCode" runat="server" value="B1" /></p>
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
    </form>
</body>
</html>
