Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        ''' <summary>
        ''' Sends a visitor with no user code in the session to the sign-in page.
        ''' </summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If String.IsNullOrEmpty(CStr(context.Session("UserCode"))) Then
                context.Response.Redirect("~/Login.aspx")
            End If
        End Sub

        ''' <summary>
        ''' Appends a dated line with the message, the two details and the exception to the site's log file.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Source As String, ByVal Detail As String)
            Dim sLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & " " & Source & " " & Detail & " " & ex.ToString().Replace(Environment.NewLine, " ") & Environment.NewLine
            File.AppendAllText(HttpContext.Current.Server.MapPath("~/App_Data/ErrorLog.txt"), sLine)
        End Sub

        ''' <summary>
        ''' Registers a script that runs after full and partial postbacks: as a startup script when
        ''' Startup is True, else as a script block.
        ''' </summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal Startup As Boolean)
            If Startup Then
                ScriptManager.RegisterStartupScript(Page, Page.GetType(), Script, Script, True)
            Else
                ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), Script, Script, True)
            End If
        End Sub
    End Class
End Namespace
