Imports System.Globalization
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Helpers the pages share: the session check, startup scripts and exact-format date conversions.
''' </summary>
Public Class GenFunction

    ''' <summary>
    ''' Sends the browser to the sign-in page when nobody is signed in.
    ''' </summary>
    Public Sub CheckSession()
        If HttpContext.Current.Session("UserCode") Is Nothing Then
            HttpContext.Current.Response.Redirect("~/Login.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Registers the script through the ScriptManager, so it also runs after partial postbacks.
    ''' The script is its own key, so different scripts of one request all run.
    ''' </summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
        ScriptManager.RegisterStartupScript(page, page.GetType(), script, script, addScriptTags)
    End Sub

    Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
    End Function

End Class
