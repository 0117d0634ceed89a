''' <summary>
''' Stand-in for the hospital's sign-in, which is not part of this program and is not rebuilt. It
''' checks nothing: it puts the typed codes in the session and returns to ReturnUrl.
''' </summary>
Public Class SignInStandIn
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserCode As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtHoCode As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOutletCode As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtBillCounterCode As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSignIn As Global.System.Web.UI.WebControls.Button

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSignIn.Click
        Session("UserCode") = txtUserCode.Value.Trim
        Session("HoCode") = txtHoCode.Value.Trim
        Session("OutletCode") = txtOutletCode.Value.Trim
        Session("BillCounterCode") = txtBillCounterCode.Value.Trim
        Response.Redirect(If(Request.QueryString("ReturnUrl"), "/"))
    End Sub
End Class
