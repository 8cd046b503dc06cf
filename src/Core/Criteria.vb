Namespace Cylaza.Mediware.CAS.Core
	'The conditions of a search, turned into a WHERE clause whose values are parameters.
	Public Class Criteria
		Private ReadOnly _Items As New List(Of Object())

		Public Sub Clear()
			_Items.Clear()
		End Sub

		Public Sub Add(sField As String, sOperator As String, oValue As Object, sConjunction As String)
			_Items.Add(New Object() {sField, sOperator, oValue, sConjunction})
		End Sub

		Public Function Count() As Integer
			Return _Items.Count
		End Function

		'Adds the values to lstValues and returns " WHERE ..." naming them @p<index>, or "" when empty.
		Friend Function ToSql(lstValues As List(Of Object)) As String
			Dim sWhere As String = ""
			For i As Integer = 0 To _Items.Count - 1
				Dim sParam As String = "@p" & lstValues.Count
				lstValues.Add(_Items(i)(2))
				If _Items(i)(1).ToString.Trim.ToUpper = "LIKE" Then
					sWhere &= _Items(i)(0) & " ILIKE '%' || " & sParam & " || '%'"
				Else
					sWhere &= _Items(i)(0) & " " & _Items(i)(1) & " " & sParam
				End If
				If i < _Items.Count - 1 Then sWhere &= " " & _Items(i)(3) & " "
			Next
			Return If(sWhere = "", "", " WHERE " & sWhere)
		End Function
	End Class
End Namespace
