Imports System.Globalization
Imports System.IO

''' <summary>
''' The page's shared helpers: the session check, start-up scripts, the error log and date text.
''' </summary>
Public Class GenFunction

    ''' <summary>
    ''' Sends a request without a signed-in hospital to the sign-in page, which returns to this
    ''' address afterwards, and ends the request.
    ''' </summary>
    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        If Trim(context.Session("HoCode")) = "" Then
            context.Response.Redirect(VirtualPathUtility.ToAbsolute("~/Login.aspx") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
        End If
    End Sub

    ''' <summary>
    ''' Registers the script to run when the page has loaded. Each call gets a key of its own, so
    ''' every script registered in one request runs.
    ''' </summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
        ScriptManager.RegisterStartupScript(page, page.GetType(), Guid.NewGuid().ToString(), script, addScriptTags)
    End Sub

    ''' <summary>
    ''' Appends the message and the exception to the site's error log, App_Data/ErrorLog.txt.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal a As String, ByVal b As String)
        Dim folder As String = HttpContext.Current.Server.MapPath("~/App_Data")
        Directory.CreateDirectory(folder)
        File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message & Environment.NewLine & Convert.ToString(ex) & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Formats a date, or the text of one, in the given format with the invariant culture; ""
    ''' for Nothing or DBNull.
    ''' </summary>
    Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads text written exactly in the given format into result, and says whether it could.
    ''' </summary>
    Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

End Class
