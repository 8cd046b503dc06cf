Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Web

'A browser's part for the tests: signs in through the stand-in, opens the booking page and posts its form
'back as a browser would (enabled fields only), keeping the session cookie.
Public Class PageClient
	Public Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
	Private ReadOnly _Http As HttpClient
	Private _Url As String
	Public Html As String

	Public Sub New(Optional bSignIn As Boolean = True)
		' The handler's cookie container carries the session cookie from sign-in on every later
		' Get and Post of this instance, so each PageClient is its own session.
		_Http = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
		' With False no sign-in request is made, which lets a test see what the page does for a
		' session that has not signed in.
		If bSignIn Then [Get]("/SignIn.axd?UserCode=TESTER&HoCode=H1&OutletCode=O1&BillCounterCode=B1")
	End Sub

	Public Shared Function Open(sQuery As String) As PageClient
		Dim oClient As New PageClient
		' The loaded page is kept in Html and its address in _Url, ready for Post.
		oClient.Get("/Physiotherapy/NewAppointment.aspx?" & sQuery)
		Return oClient
	End Function

	Public Function [Get](sUrl As String) As HttpResponseMessage
		' This blocks on Result; callers pass a path, and SiteUrl is put in front of it.
		Dim oResponse As HttpResponseMessage = _Http.GetAsync(SiteUrl & sUrl).Result
		' This keeps the address after any redirect, so a later Post goes to the page actually
		' shown, such as a sign-in form.
		_Url = oResponse.RequestMessage.RequestUri.ToString
		Html = oResponse.Content.ReadAsStringAsync.Result
		Return oResponse
	End Function

	'Each pair is "name=value"; a button's pair presses it, "__EVENTTARGET=id" raises that control's post-back.
	Public Function Post(ParamArray sPairs() As String) As String
		' Fields are keyed by name, so a later assignment replaces an earlier one, and the
		' caller's pairs, applied last, override what was scraped.
		Dim oFields As New Dictionary(Of String, String)
		For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
			' An input without a type counts as text; submit, button and other types are left out,
			' so a button is sent only when a pair names it.
			Dim sType As String = If(Attr(m.Value, "type"), "text")
			If Attr(m.Value, "disabled") Is Nothing AndAlso Attr(m.Value, "name") IsNot Nothing AndAlso
				(sType = "text" OrElse sType = "hidden" OrElse (sType = "checkbox" AndAlso Attr(m.Value, "checked") IsNot Nothing)) Then
				' A checked checkbox with no value attribute sends "on".
				oFields(Attr(m.Value, "name")) = If(Attr(m.Value, "value"), If(sType = "checkbox", "on", ""))
			End If
		Next
		For Each m As Match In Regex.Matches(Html, "(<select\b[^>]*>)(.*?)</select>", RegexOptions.Singleline)
			Dim oOptions = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>").Cast(Of Match).Select(Function(o) o.Value).ToList
			If Attr(m.Groups(1).Value, "disabled") Is Nothing AndAlso oOptions.Count > 0 Then
				' This sends the first option marked selected, else the first option's value; a
				' select with no options is not sent.
				oFields(Attr(m.Groups(1).Value, "name")) = Attr(If(oOptions.FirstOrDefault(Function(o) Attr(o, "selected") IsNot Nothing), oOptions(0)), "value")
			End If
		Next
		For Each m As Match In Regex.Matches(Html, "(<textarea\b[^>]*>)(.*?)</textarea>", RegexOptions.Singleline)
			' The textarea's content is HTML-decoded, as a browser would submit the shown text.
			If Attr(m.Groups(1).Value, "disabled") Is Nothing Then oFields(Attr(m.Groups(1).Value, "name")) = HttpUtility.HtmlDecode(m.Groups(2).Value)
		Next
		For Each sPair As String In sPairs
			' The key is the text before the first "=" and the value is everything after it, so
			' "txtSearchFullName=" sends an empty value and "__EVENTARGUMENT=Page$2" sends
			' "Page$2".
			oFields(sPair.Split("="c)(0)) = sPair.Substring(sPair.IndexOf("="c) + 1)
		Next
		' The response replaces Html, so the next Post scrapes the fields the server sent back;
		' _Url is not changed.
		Html = _Http.PostAsync(_Url, New FormUrlEncodedContent(oFields)).Result.Content.ReadAsStringAsync.Result
		Return Html
	End Function

	Private Shared Function Attr(sTag As String, sName As String) As String
		' The attribute must follow whitespace and end at whitespace, "/" or ">". A bare attribute
		' such as disabled yields "" and an absent one yields Nothing, so "Is Nothing" tests
		' presence. Only double-quoted values are read.
		Dim m As Match = Regex.Match(sTag, "\s" & sName & "(=""([^""]*)"")?[\s/>]")
		If Not m.Success Then Return Nothing
		Return HttpUtility.HtmlDecode(m.Groups(2).Value)
	End Function

	'The end times the page offers.
	Public Function EndTimes() As List(Of String)
		' This finds the select by its literal opening text; with no match m.Value is "" and the
		' list comes back empty.
		Dim m As Match = Regex.Match(Html, "<select name=""cmbSlotTimeTo"".*?</select>", RegexOptions.Singleline)
		Return Regex.Matches(m.Value, "value=""([^""]*)""").Cast(Of Match).Select(Function(o) o.Groups(1).Value).ToList
	End Function

	'The text of the element with that id.
	Public Function Text(sId As String) As String
		' This reads the text only up to the first "<", then decodes and trims it; a missing id
		' gives "".
		Return HttpUtility.HtmlDecode(Regex.Match(Html, "id=""" & sId & """[^>]*>([^<]*)<").Groups(1).Value).Trim
	End Function

	'The table row that holds the text.
	Public Function Row(sText As String) As String
		' The tempered token stops the match from running across an earlier "</tr>", so the match
		' starts in the row that holds the text; no match gives "".
		Return Regex.Match(Html, "<tr\b(?:(?!</tr>).)*" & Regex.Escape(sText) & ".*?</tr>", RegexOptions.Singleline).Value
	End Function

	'The value of the input with that id.
	Public Function Value(sId As String) As String
		Dim m As Match = Regex.Match(Html, "<input\b[^>]*\sid=""" & sId & """[^>]*>")
		' This is Nothing when there is no such input or it has no value attribute.
		Return Attr(m.Value, "value")
	End Function
End Class
