Namespace Cylaza.Mediware.CAS.Domain
	'One physiotherapy machine booking.
	Public Class PhysioDTO
		''' <summary>
		''' Booking serial. It stays 0 until loaded or set from the query string, and OwnSerial uses
		''' it only in edit mode.
		''' </summary>
		Public BK_SlNo As Long
		Public MultiHospitalCode As String = ""
		Public EquipmentCode As String = ""
		Public EquipmentTypeCode As String = ""
		''' <summary>
		''' Physio request code. The page fills it with Val, so a missing request gives 0.
		''' </summary>
		Public PhysioCode As Long
		Public PatientNo As String = ""
		Public SalutationCode As String = ""
		Public Salutation As String = ""
		Public PatientName As String = ""
		Public Mobile As String = ""
		Public Email As String = ""
		Public Address1 As String = ""
		Public Address2 As String = ""
		Public DOB As Date
		Public DayAge As Integer
		Public MonthAge As Integer
		Public YearAge As Integer
		Public Gender As Char
		'DBNull when the booking has no doctor.
		Public DoCode As Object = ""
		Public PhysioDoCode As String = ""
		Public ProcCode As String = ""
		Public Remarks As String = ""
		''' <summary>
		''' 'Y' marks the booking confirmed. Any other value reads as Reserved in the history.
		''' </summary>
		Public PTC_CONFIRM As Char = "N"c
		Public ConfirmationRemarks As String = ""
		Public Reference As String = ""
		Public RefDoctorCode As String = ""
		Public RefHospCode As String = ""
		Public BookDate As Date
		Public FromTime As Date
		Public ToTime As Date
		''' <summary>
		''' End time before editing. SavePhysioBooking does not send it to the database.
		''' </summary>
		Public OldToTime As Date
		Public OutletCode As String = ""
		Public BillCounterCode As String = ""
		Public UserCode As String = ""
		''' <summary>
		''' "E" makes SavePhysioBooking update the booking of BK_SlNo. Any other value inserts a new
		''' one.
		''' </summary>
		Public EditMode As String = ""
		Public Cancelled As Boolean
	End Class
End Namespace
