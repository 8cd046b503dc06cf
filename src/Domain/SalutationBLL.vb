Namespace Cylaza.Mediware.CAS.Domain
	Public Class SalutationBLL
		Public Function RetrieveAsDt(oCriteria As Core.Criteria) As DataTable
			Dim lstValues As New List(Of Object)
			' The criteria fields must be salutation columns. ToSql adds their values to
			' lstValues, which become @p0, @p1 and so on.
			Return Fill("SELECT sacode AS ""SaCode"", saalias AS ""SaAlias"" FROM salutation" & oCriteria.ToSql(lstValues) & " ORDER BY sacode", lstValues.ToArray)
		End Function
	End Class
End Namespace
