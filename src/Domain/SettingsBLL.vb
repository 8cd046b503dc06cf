Namespace Cylaza.Mediware.CAS.Domain
	Public Class HospitalSettingsDto
		Public Enum AppointmentModes
			Fixed
			Free
		End Enum

		Public AppointmentMode As AppointmentModes = AppointmentModes.Fixed
	End Class

	Public Class SettingsBLL
		Public Function GetHospitalSettings() As HospitalSettingsDto
			Dim oSettings As New HospitalSettingsDto
			Dim dt As DataTable = Fill("SELECT appointment_mode FROM hospital_settings LIMIT 1")
			' Only the first row is read. Its text is matched to an enum name ignoring case, so
			' "free" gives Free, and a name that matches no member throws. When there is no row,
			' the mode stays Fixed.
			If dt.Rows.Count > 0 Then oSettings.AppointmentMode = [Enum].Parse(GetType(HospitalSettingsDto.AppointmentModes), dt.Rows(0)(0).ToString, True)
			Return oSettings
		End Function
	End Class
End Namespace
