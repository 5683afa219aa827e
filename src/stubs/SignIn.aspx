<%@ Page Language="VB" %>
<%-- Stand-in for the hospital's sign-in, which is not part of this project: it takes a user code, keeps it
     in the session as the medical record's pages expect, and returns to the page that sent the browser here. --%>
<script runat="server">
    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If txtUserCode.Text.Trim() = "" Then
            lblMessage.Text = "Enter user code"
            Return
        End If
        Session("UserCode") = txtUserCode.Text.Trim()
        Response.Redirect(Request.QueryString("ReturnUrl"))
    End Sub
</script>
<!DOCTYPE HTML>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="frmSignIn" runat="server">
        User code <asp:TextBox ID="txtUserCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" OnClick="btnSignIn_Click" />
        <asp:Label ID="lblMessage" runat="server" />
    </form>
</body>
</html>
