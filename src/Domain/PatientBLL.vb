Namespace Cylaza.Mediware.CAS.Domain
	Public Class PatientDto
		Public PtNo As String = ""
		Public PtFullName As String = ""
		Public PtMobile As String = ""
		Public PtEmail As String = ""
		Public PatientType As String = ""
		Public SalutationCode As String = ""
		Public PtAddress1 As String = ""
		Public PtAddress2 As String = ""
		Public PtAddress3 As String = ""
		Public PtAddress4 As String = ""
		Public PtDOB As Date
		Public PtGender As String = ""
	End Class

	Public Class PatientBLL
		'The criteria's fields are the patient table's: PtNo, PtFullName, PtGender, PtDOB, PtMobile, PtEmail, PtNationality.
		'The two strings are not used by the booking page.
		Public Function RetrieveAsDt(oCriteria As Core.Criteria, sReserved1 As String, sReserved2 As String) As DataTable
			Dim lstValues As New List(Of Object)
			Return Fill("SELECT ptno AS ""PtNo"", ptfullname AS ""PtFullName"", ptgender AS ""PtGender"", date_part('year', age(ptdob))::int AS ""PtAge"", " &
						"ptmobile AS ""PtMobile"", ptemail AS ""PtEmail"", ptnationality AS ""PtNationality"" FROM patient" & oCriteria.ToSql(lstValues) & " ORDER BY ptno", lstValues.ToArray)
		End Function

		'The matching patients; item (0) is Nothing when none matches.
		Public Function Retrieve(oCriteria As Core.Criteria) As List(Of PatientDto)
			Dim lstValues As New List(Of Object)
			Dim lstPatients As New List(Of PatientDto)
			For Each dr As DataRow In Fill("SELECT * FROM patient" & oCriteria.ToSql(lstValues) & " ORDER BY ptno", lstValues.ToArray).Rows
				lstPatients.Add(New PatientDto With {.PtNo = dr("ptno").ToString, .PtFullName = dr("ptfullname").ToString, .PtMobile = dr("ptmobile").ToString,
					.PtEmail = dr("ptemail").ToString, .PatientType = dr("ptcode").ToString, .SalutationCode = dr("sacode").ToString,
					.PtAddress1 = dr("ptaddress1").ToString, .PtAddress2 = dr("ptaddress2").ToString, .PtAddress3 = dr("ptaddress3").ToString,
					.PtAddress4 = dr("ptaddress4").ToString, .PtDOB = dr("ptdob"), .PtGender = dr("ptgender").ToString})
			Next
			If lstPatients.Count = 0 Then lstPatients.Add(Nothing)
			Return lstPatients
		End Function

		'Patient numbers are stored in capitals.
		Public Function PatientNumberConvert(sPatientNo As String) As String
			Return sPatientNo.Trim.ToUpper
		End Function

		Public Function CheckDeathStatus(sPtNo As String) As String
			Return If(Fill("SELECT 1 FROM death_register WHERE ptno = @p0", sPtNo).Rows.Count > 0, "1", "0")
		End Function

		'True when the patient's message blocks booking.
		Public Function GetPatientMessage(sPtNo As String, ByRef sMessage As String) As Boolean
			Dim dt As DataTable = Fill("SELECT message, block_booking FROM patient_message WHERE ptno = @p0", sPtNo)
			If dt.Rows.Count = 0 Then Return False
			sMessage = dt.Rows(0)("message").ToString
			Return dt.Rows(0)("block_booking")
		End Function

		'Nothing when the type is unknown; the first string is not used by the booking page.
		Public Function GetPatientType(sReserved As String, sTypeCode As String) As DataTable
			Return NothingIfEmpty(Fill("SELECT ptc_desc AS ""PTC_DESC"" FROM patient_type WHERE ptcode = @p0", sTypeCode))
		End Function

		'Nothing when the patient is unknown; the four strings are not used by the booking page.
		Public Function GetPatientById(sPtNo As String, s1 As String, s2 As String, s3 As String, s4 As String) As DataTable
			Return NothingIfEmpty(Fill("SELECT ptcode AS ""PTCODE"" FROM patient WHERE ptno = @p0", sPtNo))
		End Function

		Private Function NothingIfEmpty(dt As DataTable) As DataTable
			Return If(dt.Rows.Count = 0, Nothing, dt)
		End Function
	End Class
End Namespace
