Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Helpers the pages share: the session check, client scripts, date parsing and the error log.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' A request without a signed-in user (no UserCode in the session) goes to the sign-in page
        ''' named by the SignInUrl setting, which sends it back to this address.
        ''' </summary>
        Public Sub CheckSession()
            Dim context = Web.HttpContext.Current
            If context.Session("UserCode") Is Nothing Then
                context.Response.Redirect(Configuration.ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & Web.HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        ''' <summary>
        ''' Registers the script through ScriptManager, so it also reaches partial postbacks. With
        ''' afterLoad it runs once the page's elements exist, otherwise where the form begins. The
        ''' ";" keeps it apart from the next script, which Mono writes right after it.
        ''' </summary>
        Public Sub RunScript(ByVal page As Web.UI.Page, ByVal script As String, ByVal afterLoad As Boolean)
            script &= ";"
            If afterLoad Then
                Web.UI.ScriptManager.RegisterStartupScript(page, page.GetType, Guid.NewGuid.ToString, script, True)
            Else
                Web.UI.ScriptManager.RegisterClientScriptBlock(page, page.GetType, Guid.NewGuid.ToString, script, True)
            End If
        End Sub

        ''' <summary>
        ''' Parses text exactly in format (invariant culture). Returns False and leaves result as it
        ''' was when the text does not fit.
        ''' </summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Dim parsed As Date
            If Not Date.TryParseExact(Trim(text), format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then Return False
            result = parsed
            Return True
        End Function

        Public Function ConvertToTime(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Return ConvertToDate(text, result, format)
        End Function

        ''' <summary>
        ''' Appends the message and the exception to the log file named by the ErrorLog setting.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal formName As String, ByVal userCode As String)
            Dim path As String = Web.Hosting.HostingEnvironment.MapPath(Configuration.ConfigurationManager.AppSettings("ErrorLog"))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            IO.File.AppendAllText(path, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}{4}{5}{4}", Now, formName, userCode, message, Environment.NewLine, ex))
        End Sub
    End Class
End Namespace
