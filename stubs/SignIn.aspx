<%@ Page Language="VB" %>
<%-- Stand-in for the hospital system's sign-in: sets the session values the Store Return page reads, then opens it. --%>
<script runat="server">
    Sub SignIn(ByVal sender As Object, ByVal e As EventArgs)
        Session("UserCode") = UserCode.Text
        Session("UserName") = UserName.Text
        Session("HoCode") = HoCode.Text
        Session("IndentOutletCode") = OutletCode.Text
        Session("PHCode") = PHCode.Text
        Session("PHOUTLET") = PHOutlet.Text
        Response.Redirect("/src/StoreReturn.aspx" & If(PharmacyModule.Checked, "?Module=PB", ""))
    End Sub
</script>
<html>
<head><title>Sign in (stand-in)</title></head>
<body>
    <form id="SignInForm" runat="server">
        <h3>Sign in (stand-in)</h3>
        <p>User code <asp:TextBox ID="UserCode" runat="server" Text="U001" /></p>
        <p>User name <asp:TextBox ID="UserName" runat="server" Text="Anita Joseph" /></p>
        <p>Clinic <asp:TextBox ID="HoCode" runat="server" Text="C02" /></p>
        <p>Outlet <asp:TextBox ID="OutletCode" runat="server" Text="W01" /></p>
        <p>Pharmacy outlet <asp:TextBox ID="PHCode" runat="server" Text="P01" />
           name <asp:TextBox ID="PHOutlet" runat="server" Text="Main Pharmacy" /></p>
        <p><asp:CheckBox ID="PharmacyModule" runat="server" Text="Open as pharmacy (Module=PB)" /></p>
        <asp:Button ID="SignInButton" runat="server" Text="Sign in" OnClick="SignIn" />
    </form>
</body>
</html>
