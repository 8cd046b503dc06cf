Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
	'Runs SQL on the database named "Physio" in Web.config; the values become @p0, @p1, ...
	Friend Module Db
		''' <summary>
		''' Fills a new table from the query. The data adapter opens and closes the connection by
		''' itself, so no Open call is needed here. The Using block disposes both the connection and
		''' the adapter.
		''' </summary>
		Friend Function Fill(sSql As String, ParamArray oValues() As Object) As DataTable
			Dim dt As New DataTable
			Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Physio").ConnectionString), da As New NpgsqlDataAdapter(NewCommand(sSql, cn, oValues))
				da.Fill(dt)
			End Using
			Return dt
		End Function

		''' <summary>
		''' Opens the connection, because a command run without an adapter needs it open, and
		''' returns the number of rows changed. PhysioBLL reads 0 as a write that its WHERE guard
		''' refused.
		''' </summary>
		Friend Function Execute(sSql As String, ParamArray oValues() As Object) As Integer
			Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Physio").ConnectionString)
				cn.Open()
				Return NewCommand(sSql, cn, oValues).ExecuteNonQuery()
			End Using
		End Function

		Private Function NewCommand(sSql As String, cn As NpgsqlConnection, oValues() As Object) As NpgsqlCommand
			Dim cmd As New NpgsqlCommand(sSql, cn)
			For i As Integer = 0 To oValues.Length - 1
				cmd.Parameters.AddWithValue("p" & i, If(oValues(i), DBNull.Value))
			Next
			Return cmd
		End Function
	End Module
End Namespace
