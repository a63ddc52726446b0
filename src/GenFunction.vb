Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction

        Public Sub CheckSession()
            Dim _context = HttpContext.Current
            ' Without UserCode in the session, the user goes to the sign-in URL with this
            ' request's raw URL encoded as ReturnUrl so sign-in can return here, and Redirect with
            ' one argument ends the request.
            If _context.Session("UserCode") Is Nothing Then
                _context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(_context.Request.RawUrl))
            End If
        End Sub

        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal moduleName As String, ByVal userCode As String)
            Dim _path = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile"))
            ' Appends one line per call, made of the timestamp, module, user, message and
            ' exception text, and Convert.ToString gives empty text when ex is Nothing.
            System.IO.File.AppendAllText(_path, GetDateString(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & " " & moduleName & " " & userCode & " " & message & " " & Convert.ToString(ex) & Environment.NewLine)
        End Sub

        Public Sub RunScript(ByVal page As System.Web.UI.Page, ByVal script As String, ByVal isAsync As Boolean)
            ' The key depends on isAsync, and True makes ScriptManager wrap the text in script
            ' tags.
            System.Web.UI.ScriptManager.RegisterStartupScript(page, page.GetType(), If(isAsync, "AsyncScript", "Script"), script, True)
        End Sub

        Public Function ConvertToDate(ByVal text As String, ByRef value As DateTime, ByVal format As String) As Boolean
            ' Only text in exactly the given format parses, independent of the server culture, and
            ' on failure it returns False with value set to DateTime.MinValue.
            Return DateTime.TryParseExact(text, format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, value)
        End Function

        Public Function GetDateString(ByVal value As DateTime, ByVal format As String) As String
            Return value.ToString(format, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
