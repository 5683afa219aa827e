' Shared helpers of the medical record's pages: sign-in check, error log, dates and browser scripts.
Public Class GenFunction

    ' Sends a browser that has not signed in to the sign-in page, which returns it here afterwards.
    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        If context.Session("UserCode") Is Nothing OrElse context.Session("UserCode").ToString() = "" Then
            context.Response.Redirect(FormsAuthentication.LoginUrl & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
        End If
    End Sub

    Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Source As String, ByVal Note As String)
        Dim folder As String = HttpContext.Current.Server.MapPath("~/App_Data")
        Directory.CreateDirectory(folder)
        File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & " " & Source & " " & Note & Environment.NewLine & ex.ToString() & Environment.NewLine)
    End Sub

    Public Function ConvertToDate(ByVal Value As String, ByRef Result As DateTime, ByVal Format As String) As Boolean
        Return DateTime.TryParseExact(Value, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
    End Function

    Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal StartupScript As Boolean)
        Dim key As String = DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500)
        If StartupScript Then
            ScriptManager.RegisterStartupScript(Page, Page.GetType, key, Script, True)
        Else
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType, key, Script, True)
        End If
    End Sub

End Class
