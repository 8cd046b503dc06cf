'Opening the booking page for a slot of a machine: sign-in, the lists it fills and the free end times.
Public Class SlotTests
	<Fact>
	Public Sub PageOpensForTheSlotOnlyAfterSignIn()
		' No sign-in here, so the page must answer with the sign-in form.
		Dim oClient As New PageClient(False)
		oClient.Get("/Physiotherapy/NewAppointment.aspx?Equipment=XA&Ecode=XA&Date=07/01/2030&Time=09:30-15&AE=A")
		Assert.Contains("name=""UserCode""", oClient.Html)
		' This posts the sign-in fields back to the address the form came from; the reply is then
		' the booking page for machine XA.
		oClient.Post("UserCode=TESTER", "HoCode=H1", "OutletCode=O1", "BillCounterCode=B1")
		Assert.Equal("Test Machine A", oClient.Text("lblMachineName"))
		Assert.Equal("07/01/2030", oClient.Text("lblAppDate"))
		Assert.Equal("09:30", oClient.Text("lblAppStartTime"))
	End Sub

	<Fact>
	Public Sub ListsEndTimesUpToTheNextBookingAndShowsTheChosenDuration()
		Dim oPage As PageClient = PageClient.Open("Equipment=XA&Ecode=XA&Date=07/01/2030&Time=09:30-15&AE=A")
		' The list stops at 10:15, before the machine's next booking.
		Assert.Equal({"09:45", "10:00", "10:15"}, oPage.EndTimes)
		For Each sListed As String In {"Dr. Physio One", "Dr. Referring One", "City Clinic", "Ultrasound Therapy Session", "Mrs.", "Ultrasound Therapy</h1>"}
			Assert.Contains(sListed, oPage.Html)
		Next
		' Picking 10:15 posts back; 09:30 to 10:15 gives 45 minutes.
		oPage.Post("__EVENTTARGET=cmbSlotTimeTo", "cmbSlotTimeTo=10:15")
		Assert.Equal("45 Minutes", oPage.Text("lblAppDuration"))
	End Sub

	<Fact>
	Public Sub BreakAndBlockStopTheListButCancelledBookingsAndBlocksDoNot()
		Assert.Equal({"09:45"}, PageClient.Open("Equipment=XB&Ecode=XB&Date=07/01/2030&Time=09:30-15&AE=A").EndTimes)
		Assert.Equal({"09:45"}, PageClient.Open("Equipment=XC&Ecode=XC&Date=07/01/2030&Time=09:30-15&AE=A").EndTimes)
		Dim lstTimes As List(Of String) = PageClient.Open("Equipment=XD&Ecode=XD&Date=07/01/2030&Time=09:30-15&AE=A").EndTimes
		Assert.Equal("09:45", lstTimes.First)
		Assert.Equal("12:00", lstTimes.Last)
		' The list runs from 09:45 to 12:00 in steps of 15 minutes, which makes 10 entries.
		Assert.Equal(10, lstTimes.Count)
	End Sub
End Class
