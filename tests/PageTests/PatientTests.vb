'Searching for a patient, and picking one.
Public Class PatientTests
	Private Shared Function OpenNew() As PageClient
		' Each test starts a new signed-in session on the same booking query, so searches and
		' picks do not carry over between tests.
		Return PageClient.Open("Equipment=XF&Ecode=XF&Date=08/01/2030&Time=09:00-15&AE=A")
	End Function

	<Fact>
	Public Sub SearchMatchesPartOfANameInAnyCaseAPatientNumberAsTypedAndADateOfBirth()
		Dim oPage As PageClient = OpenNew()
		' The btnSearch pair presses the button; a part of the name in mixed case must find XP01
		' but not XP02.
		oPage.Post("btnSearch=x", "txtSearchFullName=aVIER q")
		Assert.Contains(">XP01<", oPage.Html)
		Assert.DoesNotContain(">XP02<", oPage.Html)
		' Post resends the fields from the last page, so the earlier name criterion stays unless
		' it is emptied here.
		oPage.Post("btnSearch=x", "txtSearchFullName=", "txtSearchPatientID=xp04")
		Assert.Contains(">XP04<", oPage.Html)
		oPage.Post("btnSearch=x", "txtSearchPatientID=", "txtSearchDOB=20/01/1990")
		Assert.Contains(">XP04<", oPage.Html)
		Assert.DoesNotContain(">XP01<", oPage.Html)
	End Sub

	<Fact>
	Public Sub SearchShowsTenAPageAndClearEmptiesIt()
		Dim oPage As PageClient = OpenNew()
		oPage.Post("btnSearch=x", "txtSearchFullName=xpager")
		Assert.Equal(10, Regex.Matches(oPage.Html, ">XPG\d+<").Count)
		' This raises the grid's post-back with a paging argument, as clicking page 2 would.
		oPage.Post("__EVENTTARGET=grdPatients", "__EVENTARGUMENT=Page$2")
		Assert.Equal({">XPG20<", ">XPG21<"}, Regex.Matches(oPage.Html, ">XPG\d+<").Cast(Of Match).Select(Function(m) m.Value))
		oPage.Post("btnClear=x")
		' Equal("") needs the input to render value=""; an absent attribute would give Nothing.
		Assert.Equal("", oPage.Value("txtSearchFullName"))
		Assert.DoesNotContain("XPG", oPage.Html)
	End Sub

	<Fact>
	Public Sub SearchTellsOfNoCriteriaABadDateAndNoMatch()
		Dim oPage As PageClient = OpenNew()
		' Post returns the new Html, so the message can be checked inline.
		Assert.Contains("Give atleast one criteria", oPage.Post("btnSearch=x"))
		Assert.Contains("Invalid Date Format", oPage.Post("btnSearch=x", "txtSearchDOB=31/02/1980"))
		' The DOB is emptied so the bad date from the last post is not sent again.
		Assert.Contains("No patient found in given criteria", oPage.Post("btnSearch=x", "txtSearchDOB=", "txtSearchFullName=nobody at all"))
	End Sub

	<Fact>
	Public Sub PickFillsTheFormWithTypeAgeAndTintedHistoryAndLocksIt()
		Dim oPage As PageClient = OpenNew()
		' A pick posts the patient number in hidptno with grdclick as the event target.
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP01")
		Assert.Equal("Patient ID: XP01", oPage.Text("lblPatientID"))
		Assert.Equal("General", oPage.Text("lblPatientType"))
		' The birth date is tomorrow 48 years ago, so this year's birthday has not come: for
		' example 47 years, 11 months, and the days since the date one month before tomorrow.
		Dim dDOB As Date = Date.Today.AddDays(1).AddYears(-48)
		Assert.Equal(dDOB.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), oPage.Value("txtDOB"))
		'The age as a person counts it: the birthdays passed, the months since the last one, the days left.
		Dim iYears As Integer = Enumerable.Range(0, 200).Last(Function(n) dDOB.AddYears(n) <= Date.Today)
		Dim iMonths As Integer = Enumerable.Range(0, 12).Last(Function(n) dDOB.AddYears(iYears).AddMonths(n) <= Date.Today)
		Dim iDays As Integer = (Date.Today - dDOB.AddYears(iYears).AddMonths(iMonths)).Days
		' Both sides are compared as strings because the inputs hold text.
		Assert.Equal({iYears, iMonths, iDays}.Select(Function(n) CStr(n)), {oPage.Value("txtAgeYears"), oPage.Value("txtAgeMonths"), oPage.Value("txtAgeDays")})
		Assert.Contains("12 Main St, Kochi</textarea>", oPage.Html)
		Assert.Matches("<select name=""cmbSalutation""[^>]*>\s*<option value=""0"">--Select--</option>\s*<option selected=""selected"" value=""1"">", oPage.Html)
		' A disabled field is never sent by Post, so the locked form cannot be changed through it.
		Assert.Matches("id=""txtFirstName""[^>]*disabled", oPage.Html)
		' The reserved 09:00 row in the patient's history is tinted; the next 09:15 row is not.
		Assert.Contains("LightGoldenrodYellow", oPage.Row("20/01/2030 09:00:00 AM"))
		Assert.Contains("Reserved", oPage.Row("20/01/2030 09:00:00 AM"))
		Assert.DoesNotContain("LightGoldenrodYellow", oPage.Row("20/01/2030 09:15:00 AM"))
	End Sub

	<Fact>
	Public Sub PickRefusesTheDeadAndShowsPatientMessagesHidingSaveWhenTheyBlock()
		Dim oPage As PageClient = OpenNew()
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP02")
		Assert.Contains("Patient is already found in Death Register", oPage.Html)
		Assert.DoesNotContain("Patient ID: XP02", oPage.Html)
		' A new page is opened for each pick so the earlier refusal does not shape the next one.
		oPage = OpenNew()
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP03")
		Assert.Contains("$('#divPMessage').text('Pays First')", oPage.Html)
		Assert.DoesNotContain("id=""btnSaveAppointment""", oPage.Html)
		oPage = OpenNew()
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP04")
		Assert.Contains("$('#divPMessage').text('Use Patient\u0027s Own Gel')", oPage.Html)
		Assert.Contains("id=""btnSaveAppointment""", oPage.Html)
	End Sub
End Class
