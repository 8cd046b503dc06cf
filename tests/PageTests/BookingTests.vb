'Saving a booking, and editing, cutting and re-saving one.
Public Class BookingTests
	''' <summary>
	''' Form fields for a walk-in person with no patient ID. Every Save call posts these fields and
	''' presses the save button, so callers add only the end time or any other extra field.
	''' </summary>
	Private Shared ReadOnly NewPerson() As String = {"cmbSalutation=2", "txtFirstName=Walk In", "txtMobile=5551234", "txtDOB=01/02/1985", "txtAgeYears=41",
		"txtAgeMonths=10", "txtAgeDays=13", "DdlGender=F", "txtAddress=Flat 4, Hill Road", "cmbProcedure=USTH", "btnSaveAppointment=x"}
	''' <summary>
	''' This is the script the page writes after a successful save. The tests look for it in the
	''' returned HTML instead of reading stored bookings.
	''' </summary>
	Private Const Saved As String = "ShowError('Warning','Data Saved Successfully')"

	''' <summary>
	''' The caller's pairs go after the fixed person fields. Callers pass only fields that NewPerson
	''' does not already hold, such as cmbSlotTimeTo or txtEmail.
	''' </summary>
	Private Shared Function Save(oPage As PageClient, ParamArray sPairs() As String) As String
		Return oPage.Post(NewPerson.Concat(sPairs).ToArray)
	End Function

	<Fact>
	Public Sub SaveForAPickedPatientTakesTheSlotAndStandsInTheHistory()
		Dim oPage As PageClient = PageClient.Open("Equipment=XE&Ecode=XE&Date=10/01/2030&Time=10:00-15&AE=A")
		oPage.Post("btnSearch=x", "txtSearchPatientID=XP01")
		' The search result's select control is an image button whose name ends in imgEdit.
		' Posting that name with .x and .y coordinates is how WebForms registers a click on an
		' image button.
		Dim sSelect As String = Regex.Match(oPage.Html, "name=""([^""]*imgEdit)""").Groups(1).Value
		oPage.Post(sSelect & ".x=1", sSelect & ".y=1")
		Assert.Equal("Patient ID: XP01", oPage.Text("lblPatientID"))
		Assert.Contains(Saved, oPage.Post("cmbSlotTimeTo=10:30", "cmbProcedure=USTH", "cmbDoctor=D1", "btnSaveAppointment=x"))
		oPage = PageClient.Open("Equipment=XE&Ecode=XE&Date=10/01/2030&Time=09:30-15&AE=A")
		' With 15-minute steps and a start of 09:30, the next booked slot begins at 10:00, so
		' 09:45 is the only end time left.
		Assert.Equal({"09:45"}, oPage.EndTimes)
		' Posting grdclick with hidptno loads the patient's history, and the row at the booked
		' start must name the machine.
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP01")
		Assert.Contains("TEST MACHINE E", oPage.Row("10/01/2030 10:00:00 AM"))
	End Sub

	<Fact>
	Public Sub SaveForAPersonWhoIsNotRegisteredTakesTheSlot()
		Assert.Contains(Saved, Save(PageClient.Open("Equipment=XE&Ecode=XE&Date=11/01/2030&Time=09:30-15&AE=A"), "cmbSlotTimeTo=10:00"))
		' The 09:30–10:00 booking now blocks 09:30, so a slot starting at 09:00 can end only at
		' 09:15.
		Assert.Equal({"09:15"}, PageClient.Open("Equipment=XE&Ecode=XE&Date=11/01/2030&Time=09:00-15&AE=A").EndTimes)
	End Sub

	<Fact>
	Public Sub SaveRefusesAMalformedEmail()
		Assert.Contains("Please Enter a Valid Email ID", Save(PageClient.Open("Equipment=XE&Ecode=XE&Date=16/01/2030&Time=09:00-15&AE=A"), "cmbSlotTimeTo=09:15", "txtEmail=not-an-email"))
		' The refused save stored nothing, so the full list of 12 end times is still offered.
		Assert.Equal(12, PageClient.Open("Equipment=XE&Ecode=XE&Date=16/01/2030&Time=09:00-15&AE=A").EndTimes.Count)
	End Sub

	<Fact>
	Public Sub SaveWarnsOfABookingOnAnotherMachineThenBooksOnTheNextSave()
		Dim oPage As PageClient = PageClient.Open("Equipment=XE&Ecode=XE&Date=20/01/2030&Time=09:00-15&AE=A")
		oPage.Post("__EVENTTARGET=grdclick", "hidptno=XP01")
		oPage.Post("cmbSlotTimeTo=09:15", "cmbProcedure=USTH", "btnSaveAppointment=x")
		' The first save only warns and sets HdnisMultiDevice through script. The second save
		' posts that flag as true and books.
		Assert.Contains("Patient Is Already Taken Appointment On Another Machine In The Same Time');$('#HdnisMultiDevice').val('true')", oPage.Html)
		Assert.DoesNotContain(Saved, oPage.Html)
		Assert.Contains(Saved, oPage.Post("btnSaveAppointment=x", "HdnisMultiDevice=true"))
	End Sub

	<Fact>
	Public Sub SaveRefusesASlotTakenMeanwhile()
		Dim oFirst As PageClient = PageClient.Open("Equipment=XE&Ecode=XE&Date=12/01/2030&Time=09:00-15&AE=A")
		Dim oSecond As PageClient = PageClient.Open("Equipment=XE&Ecode=XE&Date=12/01/2030&Time=09:00-15&AE=A")
		Assert.Contains(Saved, Save(oFirst, "cmbSlotTimeTo=09:30"))
		' Both pages loaded while the slot was free. The overlap is caught at save time:
		' 09:00–09:15 falls inside the 09:00–09:30 booking.
		Assert.Contains("ShowError('Error','This slot of the machine is already booked')", Save(oSecond, "cmbSlotTimeTo=09:15"))
	End Sub

	<Fact>
	Public Sub EditLoadsTheBookingUnlocksOnEditAndSavesIt()
		' AE=E with AppSerial and AppLhCode opens a stored booking for editing, with the person
		' fields disabled until btnEdit is pressed.
		Dim sEdit As String = "Equipment=XE&Ecode=XE&Date=13/01/2030&Time=10:00-15&AE=E&AppSerial=900001&AppLhCode=H1"
		Dim oPage As PageClient = PageClient.Open(sEdit)
		Assert.Equal("Patient ID: XP01", oPage.Text("lblPatientID"))
		For Each sSelected As String In {"value=""D1"">Dr. Physio One", "value=""USTH"">", "value=""R1"">", "value=""RH1"">", "value=""10:30"">"}
			Assert.Contains("<option selected=""selected"" " & sSelected, oPage.Html)
		Next
		Assert.Matches("id=""chkConfirm""[^>]*checked", oPage.Html)
		Assert.Matches("id=""chkreference""[^>]*checked", oPage.Html)
		Assert.Equal("E", oPage.Value("hdnMode"))
		Assert.Matches("id=""txtFirstName""[^>]*disabled", oPage.Html)
		oPage.Post("btnEdit=x")
		Assert.DoesNotMatch("id=""txtFirstName""[^>]*disabled", oPage.Html)
		Assert.Contains(Saved, oPage.Post("cmbSlotTimeTo=10:45", "txtFirstName=Xavier Quill Jr", "btnSaveAppointment=x"))
		' Reopening the same booking shows that both the new end time and the new name were
		' stored.
		oPage = PageClient.Open(sEdit)
		Assert.Contains("<option selected=""selected"" value=""10:45"">", oPage.Html)
		Assert.Equal("Xavier Quill Jr", oPage.Value("txtFirstName"))
	End Sub

	<Fact>
	Public Sub EditThroughThePhysioRequestLoadsItsBooking()
		Dim sEdit As String = "Equipment=XE&Ecode=XE&Date=14/01/2030&Time=09:00-15&AE=E&AppSerial=900002&AppLhCode=H1&PhyCode=4242&Pdcode=USTH"
		Dim oPage As PageClient = PageClient.Open(sEdit)
		Assert.Equal("Patient ID: XP01", oPage.Text("lblPatientID"))
		Assert.Contains("<option selected=""selected"" value=""09:30"">", oPage.Html)
		Assert.Contains(Saved, oPage.Post("cmbSlotTimeTo=09:45", "btnSaveAppointment=x"))
		Assert.Contains("<option selected=""selected"" value=""09:45"">", PageClient.Open(sEdit).Html)
	End Sub

	<Fact>
	Public Sub CutBooksTheNewSlotAndCancelsTheOldOne()
		' CopyMode=X opens the booking as a cut, so saving books the new slot for the copied
		' person.
		Dim oPage As PageClient = PageClient.Open("Equipment=XE&Ecode=XE&Date=15/01/2030&Time=11:00-15&AE=E&AppSerial=900003&AppLhCode=H1&CopyMode=X")
		Assert.Equal("Cut Me", oPage.Value("txtFirstName"))
		Assert.Contains(Saved, oPage.Post("cmbSlotTimeTo=11:30", "cmbProcedure=USTH", "btnSaveAppointment=x"))
		' From 09:00 the end times run only to 10:45, because the new booking holds 11:00 onward.
		Dim lstTimes As List(Of String) = PageClient.Open("Equipment=XE&Ecode=XE&Date=15/01/2030&Time=09:00-15&AE=A").EndTimes
		Assert.Equal("09:15", lstTimes.First)
		Assert.Equal("10:45", lstTimes.Last)
	End Sub
End Class
