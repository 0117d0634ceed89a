''' <summary>
''' Shows the message that a failing page sends as ErrorForm.aspx?Message=..., HTML-encoded.
''' </summary>
Public Class ErrorFormPage
    Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblMessage.InnerText = Request("Message")
    End Sub
End Class
