Namespace Cylaza.Mediware.CAS.Domain
	''' <summary>
	''' Reads and writes machine bookings through Db. The result columns are aliased to the
	''' upper-case or mixed-case names that the booking page binds and reads.
	''' </summary>
	Public Class PhysioBLL
		''' <summary>
		''' Matches on both the category and one machine code, so it returns at most the rows of
		''' that code. The page reads row 0 without checking that a row exists.
		''' </summary>
		Public Function GetMachines(sCategory As String, sEquipment As String) As DataTable
			Return Fill("SELECT e.eq_code AS ""EQ_CODE"", e.eq_name AS ""EQ_NAME"", t.eqt_name AS ""EQ_TYPE"", e.eqt_code AS ""EQ_TYPE_CODE"" " &
						"FROM equipment e JOIN equipment_type t ON t.eqt_code = e.eqt_code WHERE e.eq_category = @p0 AND e.eq_code = @p1", sCategory, sEquipment)
		End Function

		'Procedures belong to a machine type, so every machine of the type offers them.
		Public Function GetProceduresOfEquipment(sMachine As String, sTypeCode As String) As DataTable
			' sMachine does not appear in the query, so the list depends only on the type code.
			Return Fill("SELECT pd_code AS ""PD_CODE"", pdc_desc AS ""PDC_DESC"" FROM procedures WHERE eqt_code = @p0 ORDER BY pdc_desc", sTypeCode)
		End Function

		Public Function GetDoctorsForPhysio(sHoCode As String) As DataTable
			' physio is a boolean column and serves as the whole condition. The list is limited to
			' doctors of the given hospital code and sorted by name.
			Return Fill("SELECT do_code AS ""DO_CODE"", doc_name AS ""DOC_NAME"" FROM doctor WHERE physio AND ho_code = @p0 ORDER BY doc_name", sHoCode)
		End Function

		Public Function GetReferenceDoctors() As DataTable
			' reference is a boolean column and serves as the condition. Its DO_CODE and DOC_NAME
			' aliases match GetDoctorsForPhysio, so both lists bind the same way.
			Return Fill("SELECT do_code AS ""DO_CODE"", doc_name AS ""DOC_NAME"" FROM doctor WHERE reference ORDER BY doc_name")
		End Function

		Public Function GetReferenceHospitals() As DataTable
			Return Fill("SELECT rh_code AS ""RH_CODE"", rhc_desc AS ""RHC_DESC"" FROM ref_hospital ORDER BY rhc_desc")
		End Function

		'A schedule holds every day; one without a break gets a break of no length at its end.
		Public Function GetScheduleForMachine(sMachine As String, dFrom As Date, dTo As Date) As DataTable
			' generate_series gives one date d for each day from @p1 to @p2. Each date is crossed
			' with every schedule row of the machine, so one schedule row over three days gives
			' three rows. Adding d to a time of day gives a timestamp. With no break and to_time
			' 17:00, both break columns come out as 17:00 on that day. ORDER BY 1 sorts by
			' FromTime. The page reads the alias SlotDuation under exactly this spelling.
			Return Fill("SELECT d + s.from_time AS ""FromTime"", d + s.to_time AS ""ToTime"", d + COALESCE(s.break_start, s.to_time) AS ""BreakStartTime"", " &
						"d + COALESCE(s.break_end, s.to_time) AS ""BreakEndTime"", s.slot_minutes AS ""SlotDuation"" " &
						"FROM machine_schedule s, generate_series(@p1::date, @p2::date, interval '1 day') d WHERE s.eq_code = @p0 ORDER BY 1", sMachine, dFrom, dTo)
		End Function

		Public Function GetAppointmentForMachine(sMachine As String, dFrom As Date, dTo As Date) As DataTable
			' Times come back as HHMM integers, so 09:30 becomes 930. This lets FillFreeSlots
			' compare them as plain numbers in DataTable.Select. Cancelled bookings are included
			' here and filtered out there.
			Return Fill("SELECT eq_code AS ""EQ_CODE"", to_char(from_time, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""ApBk_AppNTo"", " &
						"cancelled AS ""BOOK_CANCEL"", bk_slno AS ""BK_SLNO"" FROM booking WHERE eq_code = @p0 AND book_date BETWEEN @p1::date AND @p2::date", sMachine, dFrom, dTo)
		End Function

		Public Function GetAppSlotBlockingForMachine(sMachine As String, dFrom As Date, dTo As Date) As DataTable
			' Uses the same HHMM integers as the bookings query. Cancelled blocks are also
			' included here and filtered out by FillFreeSlots through BLOCK_CANCEL.
			Return Fill("SELECT to_char(from_time, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""ApBk_AppNTo"", cancelled AS ""BLOCK_CANCEL"" " &
						"FROM slot_block WHERE eq_code = @p0 AND block_date BETWEEN @p1::date AND @p2::date", sMachine, dFrom, dTo)
		End Function

		'The patient's machine bookings from dFrom on, or on every date with bAllDates.
		Public Function GetMachineAppointmentHistory(sPtNo As String, dFrom As Date, nMaxRows As Integer, bAllDates As Boolean) As DataTable
			' When @p3 is true, the date test is bypassed and every date qualifies. LIMIT @p2 caps
			' the rows. STATUS is 'Cancelled' only for a cancelled value of 'Y'. AppStatus is
			' 'Reserved' unless confirmed is 'Y', and BindGridColor looks for that text.
			Return Fill("SELECT b.from_time AS ""PTD_DATETIME"", e.eq_name AS ""DOC_NAME"", CASE b.cancelled WHEN 'Y' THEN 'Cancelled' ELSE 'Booked' END AS ""STATUS"", " &
						"b.bk_slno AS ""val"", CASE b.confirmed WHEN 'Y' THEN 'Confirmed' ELSE 'Reserved' END AS ""AppStatus"" FROM booking b JOIN equipment e ON e.eq_code = b.eq_code " &
						"WHERE b.ptno = @p0 AND (@p3 OR b.book_date >= @p1::date) ORDER BY b.from_time LIMIT @p2", sPtNo, dFrom, nMaxRows, bAllDates)
		End Function

		'True when the patient holds a live booking on another machine at an overlapping time.
		Public Function CheckMultiDevice(oDto As PhysioDTO) As Boolean
			' Two ranges overlap when each one starts before the other ends. So 10:00-10:30
			' overlaps 10:15-10:45, but it does not overlap 10:30-11:00, since 10:30 < 10:30 is
			' false. Bookings with an empty patient number never match. bk_slno <> @p4 leaves out
			' the booking being edited; for a new booking @p4 is 0.
			Return Fill("SELECT 1 FROM booking WHERE ptno = @p0 AND ptno <> '' AND eq_code <> @p1 AND cancelled = 'N' AND from_time < @p3 AND to_time > @p2 AND bk_slno <> @p4",
						oDto.PatientNo, oDto.EquipmentCode, oDto.FromTime, oDto.ToTime, OwnSerial(oDto)).Rows.Count > 0
		End Function

		'Inserts the booking, or in edit mode updates it; refused when another live booking of the machine overlaps it.
		Public Function SavePhysioBooking(oDto As PhysioDTO) As String
			' Column i binds to @pi, so this array and lstValues must stay in the same order. The
			' index numbers used in sFree depend on that order.
			Dim sColumns() As String = {"ho_code", "eq_code", "eqt_code", "phy_code", "ptno", "sacode", "salutation", "patient_name", "mobile", "email", "address1", "address2",
				"dob", "day_age", "month_age", "year_age", "gender", "do_code", "proc_code", "remarks", "confirmed", "confirm_remarks", "reference", "ref_doctor", "ref_hospital",
				"book_date", "from_time", "to_time", "outlet_code", "bill_counter_code", "user_code"}
			' There are 32 values for 31 columns. The last one, OwnSerial, has no column; it is
			' @p31, used only by the overlap guard and the UPDATE key. A DoCode whose text is
			' empty (an empty string or DBNull) is sent as Nothing, so it is stored as NULL.
			Dim lstValues As New List(Of Object) From {oDto.MultiHospitalCode, oDto.EquipmentCode, oDto.EquipmentTypeCode, oDto.PhysioCode, oDto.PatientNo, oDto.SalutationCode,
				oDto.Salutation, oDto.PatientName, oDto.Mobile, oDto.Email, oDto.Address1, oDto.Address2, oDto.DOB, oDto.DayAge, oDto.MonthAge, oDto.YearAge, oDto.Gender.ToString,
				If(oDto.DoCode.ToString = "", Nothing, oDto.DoCode), oDto.ProcCode, oDto.Remarks, oDto.PTC_CONFIRM.ToString, oDto.ConfirmationRemarks, oDto.Reference,
				oDto.RefDoctorCode, oDto.RefHospCode, oDto.BookDate, oDto.FromTime, oDto.ToTime, oDto.OutletCode, oDto.BillCounterCode, oDto.UserCode, OwnSerial(oDto)}
			Dim sParams(sColumns.Length - 1) As String
			For i As Integer = 0 To sColumns.Length - 1
				sParams(i) = "@p" & i
			Next
			' Applies the CheckMultiDevice overlap rule to the machine instead of the patient. @p1
			' is eq_code, @p26 and @p27 are the new from and to times, and @p31 is the booking's
			' own serial. The guard is part of the same statement as the write.
			Dim sFree As String = " WHERE NOT EXISTS (SELECT 1 FROM booking o WHERE o.eq_code = @p1 AND o.cancelled = 'N' AND o.from_time < @p27 AND o.to_time > @p26 AND o.bk_slno <> @p31)"
			Dim sSql As String
			' Only "E" updates. Any other EditMode, including an empty one, inserts.
			If oDto.EditMode = "E" Then
				For i As Integer = 0 To sColumns.Length - 1
					sParams(i) = sColumns(i) & " = " & sParams(i)
				Next
				' The UPDATE sets every column, with the SET list built as "column = @pi". The row
				' is picked by bk_slno = @p31, which is also excluded from the overlap test.
				sSql = "UPDATE booking SET " & String.Join(", ", sParams) & sFree & " AND bk_slno = @p31"
			Else
				' INSERT ... SELECT with a WHERE and no FROM produces one row when the slot is
				' free and none when it is taken. A taken slot therefore inserts nothing.
				sSql = "INSERT INTO booking (" & String.Join(", ", sColumns) & ") SELECT " & String.Join(", ", sParams) & sFree
			End If
			' Zero affected rows means the overlap guard refused the write. In edit mode it can
			' also mean that no booking has that serial. Both cases return the same message.
			If Execute(sSql, lstValues.ToArray) = 0 Then Return "This slot of the machine is already booked"
			Return "Success"
		End Function

		Public Function CancelAppoinment(oDto As PhysioDTO) As Boolean
			' cancelled is set to 'Y' or 'N' from the Cancelled flag, so the same call can also
			' mark a booking as live again. The result is true when a booking of that serial
			' exists.
			Return Execute("UPDATE booking SET cancelled = @p1, cancel_remarks = @p2 WHERE bk_slno = @p0", oDto.BK_SlNo, If(oDto.Cancelled, "Y", "N"), oDto.Remarks) > 0
		End Function

		'An empty booking when there is none of that serial.
		Public Function GetAppoinmentDTO(nSerial As Long) As PhysioDTO
			' ToDto keeps only the first row and returns a default DTO when there is none.
			Return ToDto(Fill("SELECT * FROM booking WHERE bk_slno = @p0", nSerial))
		End Function

		'The live booking made for the procedure of the physio request on that date.
		Public Function GetAppoinmentDetailsFrmPhysioRequest(sPhyCode As String, dDate As Date, sPdCode As String) As PhysioDTO
			' CLng throws on a physio code that is not numeric. The join keeps bookings whose
			' physio code and procedure match a request row. When several rows match, ToDto keeps
			' the first.
			Return ToDto(Fill("SELECT b.* FROM booking b JOIN physio_request r ON r.phy_code = b.phy_code AND r.pd_code = b.proc_code " &
							  "WHERE r.phy_code = @p0 AND r.pd_code = @p2 AND b.book_date = @p1::date AND b.cancelled = 'N'", CLng(sPhyCode), dDate, sPdCode))
		End Function

		'The booking's own serial in edit mode, so that its own slot counts as free; else 0.
		Private Function OwnSerial(oDto As PhysioDTO) As Long
			Return If(oDto.EditMode = "E", oDto.BK_SlNo, 0)
		End Function

		Private Function ToDto(dt As DataTable) As PhysioDTO
			' No row gives a DTO with its field defaults: serial 0, empty strings, and 'N'
			' confirmation.
			If dt.Rows.Count = 0 Then Return New PhysioDTO
			Dim dr As DataRow = dt.Rows(0)
			' Every column except do_code must be non-NULL, because DBNull does not convert to
			' String, Date, Char or a number. DoCode is typed Object, so it keeps DBNull as it is,
			' and PhysioDoCode holds the same code as text, which is empty for NULL. Cancelled is
			' true only for 'Y'.
			Return New PhysioDTO With {.BK_SlNo = dr("bk_slno"), .MultiHospitalCode = dr("ho_code"), .EquipmentCode = dr("eq_code"), .EquipmentTypeCode = dr("eqt_code"),
				.PhysioCode = dr("phy_code"), .PatientNo = dr("ptno"), .SalutationCode = dr("sacode"), .Salutation = dr("salutation"), .PatientName = dr("patient_name"),
				.Mobile = dr("mobile"), .Email = dr("email"), .Address1 = dr("address1"), .Address2 = dr("address2"), .DOB = dr("dob"), .DayAge = dr("day_age"),
				.MonthAge = dr("month_age"), .YearAge = dr("year_age"), .Gender = CChar(dr("gender")), .DoCode = dr("do_code"), .PhysioDoCode = dr("do_code").ToString,
				.ProcCode = dr("proc_code"), .Remarks = dr("remarks"), .PTC_CONFIRM = CChar(dr("confirmed")), .ConfirmationRemarks = dr("confirm_remarks"),
				.Reference = dr("reference"), .RefDoctorCode = dr("ref_doctor"), .RefHospCode = dr("ref_hospital"), .BookDate = dr("book_date"), .FromTime = dr("from_time"),
				.ToTime = dr("to_time"), .OutletCode = dr("outlet_code"), .BillCounterCode = dr("bill_counter_code"), .UserCode = dr("user_code"), .Cancelled = dr("cancelled") = "Y"}
		End Function
	End Class
End Namespace
