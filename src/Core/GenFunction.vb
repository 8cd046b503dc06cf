Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
	Public Class GenFunction

		'Sends a visitor with no signed-in user to the sign-in page, which brings him back here.
		Public Sub CheckSession()
			Dim oContext As HttpContext = HttpContext.Current
			If oContext.Session("UserCode") Is Nothing Then
				oContext.Response.Redirect(VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings("SignInPage")) & "?ReturnUrl=" & HttpUtility.UrlEncode(oContext.Request.RawUrl), False)
			End If
		End Sub

		Public Function ConvertToDate(sText As String, ByRef dValue As Date, sFormat As String) As Boolean
			Dim dResult As Date
			If Not Date.TryParseExact(sText, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dResult) Then Return False
			dValue = dResult
			Return True
		End Function

		Public Function ConvertToTime(sText As String, ByRef dValue As Date, sFormat As String) As Boolean
			Return ConvertToDate(sText, dValue, sFormat)
		End Function

		'Runs the script in the browser after this postback, full or partial. bMultiDevice marks the
		'page's multi-device warning as shown, so that the next save of the page books.
		Public Sub RunScript(oPage As Page, sScript As String, bMultiDevice As Boolean)
			If bMultiDevice Then sScript &= ";$('#HdnisMultiDevice').val('true');"
			ScriptManager.RegisterStartupScript(oPage, oPage.GetType, Guid.NewGuid.ToString, sScript, True)
		End Sub

		Public Sub AddToLogFile(sMessage As String, ex As Exception, sUser As String, sModule As String)
			Dim sPath As String = HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
			Directory.CreateDirectory(Path.GetDirectoryName(sPath))
			File.AppendAllText(sPath, Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & sMessage & " " & sUser & " " & sModule & " " & If(ex Is Nothing, "", ex.ToString) & Environment.NewLine)
		End Sub
	End Class
End Namespace
