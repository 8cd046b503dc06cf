Namespace Cylaza.Mediware.CAS.Domain
	'The booking page creates these business classes but calls none of their members.
	Public Class DoctorBLL
	End Class

	Public Class AppointmentBLL
	End Class

	Public Class ScheduleBLL
	End Class

	Public Class SpecialityBLL
	End Class

	Public Class PhyFileBLL
	End Class

	Public Class AppBlockBLL
	End Class
End Namespace
