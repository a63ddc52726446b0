' Stand-in for the sign-in of the larger hospital program, which is not part of this page and is not rebuilt.
' No passwords: it puts UserCode, StoreCounter and HoCode (from its form or the query) into Session and returns to ReturnUrl.
Public Class SignInStandIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If String.IsNullOrEmpty(context.Request("UserCode")) Then
            context.Response.Write("<form method='post'>UserCode <input name='UserCode'/> StoreCounter <input name='StoreCounter'/> HoCode <input name='HoCode'/> <input type='submit' value='Sign in'/></form>")
            Return
        End If
        For Each _key In {"UserCode", "StoreCounter", "HoCode"}
            context.Session(_key) = context.Request(_key)
        Next
        context.Response.Redirect(If(context.Request("ReturnUrl"), "~/PurchaseOrderPreparation.aspx"))
    End Sub
End Class
