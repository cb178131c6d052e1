' The portal's helpers shared by its pages.
Public Class GenFunction

    ' Without a signed-in portal user the browser goes to the sign-in page.
    Public Sub CheckPotalSession()
        If HttpContext.Current.Session("PortalUserCode") Is Nothing Then HttpContext.Current.Response.Redirect("~/PP/Login.aspx")
    End Sub

    ' Runs the script in the browser once this postback, full or partial, is loaded. everyTime: under a key of its own,
    ' so it runs as often as it is asked (a message, a window); else keyed by the script, which then runs once a postback.
    Public Sub RunScript(page As Page, script As String, everyTime As Boolean)
        ScriptManager.RegisterStartupScript(page, page.GetType, If(everyTime, Guid.NewGuid.ToString, script), script, True)
    End Sub

    ' Appends the message and the exception to the site's log file, App_Data/ErrorLog.txt.
    Public Sub AddToLogFile(message As String, ex As Exception, userCode As String, pageName As String)
        Dim folder = HttpContext.Current.Server.MapPath("~/App_Data")
        Directory.CreateDirectory(folder)
        File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), String.Join(" | ", Now.ToString("s"), message, userCode, pageName, ex.ToString) & vbNewLine)
    End Sub

End Class
