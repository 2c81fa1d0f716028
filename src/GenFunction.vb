''' <summary>
''' Helpers shared by the in-patient pages: the session check, date text, the error log and
''' client script.
''' </summary>
Public Class GenFunction

    ''' <summary>
    ''' Sends the browser to the sign-in page that Web.config names when the session holds no
    ''' HoCode, with the requested address as ReturnUrl. The redirect ends the request.
    ''' </summary>
    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        If Len(context.Session("HoCode")) = 0 Then
            context.Response.Redirect(VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings("SignInPage")) & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
        End If
    End Sub

    ''' <summary>
    ''' Reads text written in the given format, in the current culture, into value. Returns False
    ''' when the text does not fit the format.
    ''' </summary>
    Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, Nothing, DateTimeStyles.None, value)
    End Function

    Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
        Return value.ToString(format)
    End Function

    ''' <summary>
    ''' Appends the time, the message, the user and the module, then the exception's details, to
    ''' the log file that Web.config names.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userName As String, ByVal moduleName As String)
        Dim logPath As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile"))
        Directory.CreateDirectory(Path.GetDirectoryName(logPath))
        File.AppendAllText(logPath, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & userName & " " & moduleName & Environment.NewLine & ex.ToString() & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Runs script in the browser once this response arrives, after a full load or an
    ''' UpdatePanel's partial postback alike. With onLoad True the script waits for the client
    ''' page's load event; False runs it as soon as the response's scripts run.
    ''' </summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal onLoad As Boolean)
        If onLoad Then script = "Sys.Application.add_load(function runOnce() { Sys.Application.remove_load(runOnce); " & script & " });"
        ScriptManager.RegisterStartupScript(page, page.GetType(), script, script, True)
    End Sub
End Class
