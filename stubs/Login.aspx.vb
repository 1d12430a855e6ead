' Stand-in for the hospital system's sign-in: it stores any non-empty user code in the session
' under the key that GenFunction.CheckSession reads, then goes back to ReturnUrl
Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btSignIn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label

    Protected Sub btSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSignIn.Click
        If txtUserCode.Text.Trim() = "" Then
            lblMessage.Text = "Enter your user code"
            Exit Sub
        End If
        Session(Cylaza.Mediware.CAS.Core.GenFunction.SessionUserKey) = txtUserCode.Text.Trim()
        Dim _ReturnUrl As String = Request("ReturnUrl")
        Response.Redirect(If(_ReturnUrl <> "", _ReturnUrl, "~/MicroBiologyRequest.aspx"))
    End Sub
End Class
