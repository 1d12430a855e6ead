Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Holds no instance state, only a constant, so callers such as MicroBiologyBLL can create a
    ''' new GenFunction for each call.
    ''' </summary>
    Public Class GenFunction
        ' The session key under which the sign-in stores the signed-in user's code
        Public Const SessionUserKey As String = "UserCode"

        ''' <summary>
        ''' With no value under SessionUserKey, it sends the browser to Login.aspx with the current
        ''' raw URL, URL-encoded, as ReturnUrl. The True argument ends the response, so the caller's
        ''' code after this call does not run for a user who has not signed in.
        ''' </summary>
        Public Sub CheckSession()
            Dim _Context As HttpContext = HttpContext.Current
            If _Context.Session(SessionUserKey) Is Nothing Then
                _Context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(_Context.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>
        ''' Builds one entry: the timestamp and message, then a Page line and a User line only when
        ''' those are non-empty (Nothing counts as empty in VB), then the exception's full text. The
        ''' entry is appended to the file named by the LogFile app setting, mapped from a virtual
        ''' path. The folder is created first so that the first write cannot fail for want of it.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal PageName As String, ByVal UserCode As String)
            Dim _Entry As New StringBuilder
            _Entry.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & Message)
            If PageName <> "" Then _Entry.AppendLine("Page : " & PageName)
            If UserCode <> "" Then _Entry.AppendLine("User : " & UserCode)
            If ex IsNot Nothing Then _Entry.AppendLine(ex.ToString())
            Dim _LogFile As String = System.Web.Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(_LogFile))
            File.AppendAllText(_LogFile, _Entry.ToString())
        End Sub

        ''' <summary>
        ''' The invariant culture keeps separators and AM/PM fixed whatever the thread culture, so
        ''' ConvertToDate can read the string back with the same format.
        ''' </summary>
        Public Function GetDateString(ByVal Value As Date, ByVal Format As String) As String
            Return Value.ToString(Format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Returns through the ByRef Result. ParseExact throws when Text does not match Format
        ''' exactly, so the caller must catch that. For example, "16/12/2026 12:05 AM" with
        ''' "dd/MM/yyyy hh:mm tt" gives 00:05.
        ''' </summary>
        Public Sub ConvertToDate(ByVal Text As String, ByRef Result As Date, ByVal Format As String)
            Result = Date.ParseExact(Text, Format, CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' When AddScriptTag is set, the script is wrapped to run on jQuery's document ready; the
        ''' final True makes ScriptManager add the script tags. A new Guid key on each call means
        ''' that blocks registered in one request all stay, and none replaces another.
        ''' </summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal AddScriptTag As Boolean)
            If AddScriptTag Then
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), Guid.NewGuid().ToString(), Script, True)
        End Sub
    End Class
End Namespace
