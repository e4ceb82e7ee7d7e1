' Uses the library as a caller would: arguments HOST PORT REMOTEDATASOURCEKEY of a running Enterprise Server.
Module Program
	Sub Main(ByVal Args() As String)
		' Args(0) is the host, Args(1) the port, parsed with CInt, and Args(2) the remote data
		' source key; with fewer than three arguments this line throws an index error.
		Dim loItem As New EnterpriseDataSourceItem("", Args(0), CInt(Args(1)), Args(2), New NpgsqlDataSourceItem("", ""))

		loItem.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS example_note (id serial PRIMARY KEY, note text)")

		Dim loCommand = loItem.CreateBlankDbCommand
		Dim loParameter = loItem.CreateBlankDbParameter
		loCommand.CommandText = "INSERT INTO example_note (note) VALUES (@note)"
		loParameter.ParameterName = "note"
		loParameter.Value = "Written at " & DateTime.Now.ToString("s")
		loCommand.Parameters.Add(loParameter)

		' The INSERT adds one row, so 1 is printed when it succeeds.
		Console.WriteLine("Rows inserted: " & loItem.ExecuteNonQuery(loCommand))
		Console.WriteLine("Server time: " & loItem.ExecuteScalar("SELECT now()"))
		' Passing Nothing gives no change callback; each row prints as its id and its note.
		For Each loRow As DataRow In loItem.GetDataTable("SELECT id, note FROM example_note ORDER BY id", Nothing).Rows
			Console.WriteLine(loRow("id") & ": " & loRow("note"))
		Next
	End Sub
End Module
