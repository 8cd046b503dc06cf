'Stand-in for the hospital system's sign-in, which is not part of this page. It signs in whoever
'asks: it stores UserCode, HoCode, OutletCode and BillCounterCode in the session and returns to
'ReturnUrl. With no UserCode given it shows a small form that asks for the four.
Imports System.Web
Imports System.Web.SessionState

Public Class SignInHandler
	Implements IHttpHandler, IRequiresSessionState

	Private Shared ReadOnly sKeys() As String = {"UserCode", "HoCode", "OutletCode", "BillCounterCode"}

	Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
		Get
			Return True
		End Get
	End Property

	Public Sub ProcessRequest(oContext As HttpContext) Implements IHttpHandler.ProcessRequest
		Dim oRequest As HttpRequest = oContext.Request
		Dim sReturnUrl As String = If(oRequest("ReturnUrl"), "/")
		If String.IsNullOrEmpty(oRequest("UserCode")) Then
			oContext.Response.ContentType = "text/html"
			oContext.Response.Write("<form method=""post""><input type=""hidden"" name=""ReturnUrl"" value=""" & HttpUtility.HtmlAttributeEncode(sReturnUrl) & """>")
			For Each sKey As String In sKeys
				oContext.Response.Write("<p><label>" & sKey & " <input name=""" & sKey & """></label></p>")
			Next
			oContext.Response.Write("<button type=""submit"">Sign in</button></form>")
			Return
		End If
		For Each sKey As String In sKeys
			oContext.Session(sKey) = If(oRequest(sKey), "")
		Next
		oContext.Response.Redirect(sReturnUrl, False)
	End Sub
End Class
