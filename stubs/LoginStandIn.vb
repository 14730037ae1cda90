Imports System.Web

''' <summary>
''' Stand-in for the hospital system's sign-in, which is not part of this project (served at
''' ~/Login.aspx). GET without codes shows a form; with UserCode and HoCode in the query it stores
''' them in the session, as the real sign-in does, and sends the browser to the dashboard.
''' No passwords.
''' </summary>
Public Class LoginStandIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim userCode As String = context.Request.QueryString("UserCode")
        Dim hoCode As String = context.Request.QueryString("HoCode")
        If String.IsNullOrEmpty(userCode) OrElse String.IsNullOrEmpty(hoCode) Then
            context.Response.ContentType = "text/html"
            context.Response.Write("<!DOCTYPE html><html><head><title>Sign in (stand-in)</title></head><body><form method='get' action='Login.aspx'>" &
                                   "User code <input name='UserCode' /> Hospital code <input name='HoCode' /> <input type='submit' value='Sign in' /></form></body></html>")
        Else
            context.Session("UserCode") = userCode
            context.Session("HoCode") = hoCode
            context.Response.Redirect("~/Radiology/RadiologyDashboards.aspx")
        End If
    End Sub

End Class
