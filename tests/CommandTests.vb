' Jobs 1 to 7: commands run through the Enterprise Server stand-in on PostgreSQL.
Public Class CommandTests

	<Fact>
	Public Sub ExecuteNonQueryReturnsTheRowsAffected()
		' The remaining tests in this class follow the same pattern: each builds its own item
		' against the plain remote data source.
		Dim loItem = CreateItem()
		' CreateTable drops and recreates the table, so every run starts empty with serial ids
		' counting from 1.
		Dim loInfo = CreateTable(loItem, "t_nonquery")

		' A single insert of two value rows from parameters p0 and p1 reports the total it
		' inserted, 2.
		Assert.Equal(2, loItem.ExecuteNonQuery(CreateCommand(loItem, "INSERT INTO t_nonquery (name) VALUES (@p0), (@p1)", "a", "b")))
		' The command built from the table description alone is a SELECT over the table, which
		' reports -1 rows affected.
		Assert.Equal(-1, loItem.ExecuteNonQuery(loInfo))
		' Both rows inserted above are removed, so the count is 2.
		Assert.Equal(2, loItem.ExecuteNonQuery("DELETE FROM t_nonquery"))
	End Sub

	<Fact>
	Public Sub ExecuteScalarKeepsTheValueAndItsType()
		Dim loItem = CreateItem()
		Dim loInfo = CreateTable(loItem, "t_scalar")
		' The value carries milliseconds, so the round trip must keep them exactly.
		Dim loDate As New DateTime(2024, 2, 29, 13, 14, 15, 16)

		loItem.ExecuteNonQuery(CreateCommand(loItem, "INSERT INTO t_scalar (name) VALUES (@p0)", "first"))
		' The table query returns id as its first column, so the scalar is the serial id 1 of the
		' only row, as an Integer.
		Assert.Equal(Of Object)(1, loItem.ExecuteScalar(loInfo))
		' count(*) is bigint in PostgreSQL, so the value arrives as Long; an Integer 1 boxed as
		' Object would not be equal.
		Assert.Equal(Of Object)(1L, loItem.ExecuteScalar("SELECT count(*) FROM t_scalar"))
		' A SQL NULL arrives as DBNull.Value, not Nothing.
		Assert.Equal(Of Object)(DBNull.Value, loItem.ExecuteScalar("SELECT NULL"))
		' Decimal, date and byte array parameters must come back with their own types, not as text
		' or Double.
		Assert.Equal(Of Object)(2.5D, loItem.ExecuteScalar(CreateCommand(loItem, "SELECT @p0", 2.5D)))
		Assert.Equal(Of Object)(loDate, loItem.ExecuteScalar(CreateCommand(loItem, "SELECT @p0", loDate)))
		Assert.Equal(Of Object)(New Byte() {0, 1, 255}, loItem.ExecuteScalar(CreateCommand(loItem, "SELECT @p0", New Byte() {0, 1, 255})))
	End Sub

	<Fact>
	Public Sub GetDataTableReturnsTheRows()
		Dim loItem = CreateItem()
		Dim loInfo = CreateTable(loItem, "t_table")

		loItem.ExecuteNonQuery(CreateCommand(loItem, "INSERT INTO t_table (name) VALUES (@p0), (@p1)", "a", "b"))
		Assert.Equal(2, loItem.GetDataTable(loInfo, Nothing).Rows.Count)
		' Descending id order puts the later insert, "b", first.
		Assert.Equal(Of Object)("b", loItem.GetDataTable("SELECT name FROM t_table ORDER BY id DESC", Nothing).Rows(0)("name"))
		' "a" was inserted first, so its serial id is 1.
		Assert.Equal(Of Object)(1, loItem.GetDataTable(CreateCommand(loItem, "SELECT * FROM t_table WHERE name = @p0", "a"), Nothing).Rows(0)("id"))
	End Sub

	<Fact>
	Public Sub GetDataSetReturnsEachResult()
		Dim loItem = CreateItem()
		' Two statements joined by a semicolon give two result tables, and @p1 is used twice in
		' the second.
		Dim loSet = loItem.GetDataSet(CreateCommand(loItem, "SELECT @p0 AS a; SELECT @p1 AS b, @p1 AS c", 1, "x"))

		Assert.Equal(2, loSet.Tables.Count)
		Assert.Equal(Of Object)("x", loSet.Tables(1).Rows(0)("c"))
	End Sub

	<Fact>
	Public Sub TheInternalDataSourceReadsThroughTheServer()
		Dim loItem = CreateItem()

		' generate_series(1, 3) yields 1, 2 and 3, so after two Read calls the current row holds
		' 2.
		Using loReader = loItem.DataSource.ExecuteReader(CreateCommand(loItem, "SELECT generate_series(1, @p0) AS n", 3))
			Assert.True(loReader.Read())
			Assert.True(loReader.Read())
			Assert.Equal(Of Object)(2, loReader("n"))
		End Using
	End Sub

	<Fact>
	Public Sub GetStreamingReaderReadsTheRows()
		Dim loItem = CreateItem()

		' Summing the rows, 1 + 2 + 3 = 6, shows that every streamed row arrived.
		Using loReader = loItem.GetStreamingReader(CreateCommand(loItem, "SELECT generate_series(1, @p0) AS n", 3))
			Dim liCount As Integer
			Do While loReader.Read()
				liCount += loReader.GetInt32(0)
			Loop
			Assert.Equal(6, liCount)
		End Using
	End Sub

	<Fact>
	Public Sub StoredProcedureReturnsItsOutputParameters()
		Dim loItem = CreateItem()
		Dim loInput = loItem.CreateBlankDbParameter
		Dim loOutput = loItem.CreateBlankDbParameter

		' CREATE OR REPLACE lets the test run again against a database that already has the
		' procedure.
		loItem.ExecuteNonQuery("CREATE OR REPLACE PROCEDURE p_double(IN a integer, OUT b integer) LANGUAGE plpgsql AS $$ BEGIN b := a * 2; END $$")
		loInput.ParameterName = "a"
		loInput.Value = 21
		loOutput.ParameterName = "b"
		loOutput.Direction = ParameterDirection.Output
		' The output parameter gets its native integer type through the internal dialect, as it
		' carries no value to infer it from.
		loItem.SetParameterNativeType(loOutput, NpgsqlDbType.Integer)

		loItem.ExecuteStoredProcedure("p_double", DbCommandExecutionType.ExecuteNonQuery, loInput, loOutput)
		' The value 21 * 2 = 42 is written back into the same parameter object.
		Assert.Equal(Of Object)(42, loOutput.Value)
		' 9 is none of the enum's three members, so the call throws with this message.
		Assert.Equal("The selected ExecutionType is not supported.", Assert.Throws(Of Exception)(Function() loItem.ExecuteStoredProcedure("p_double", CType(9, DbCommandExecutionType))).Message)
	End Sub

End Class
