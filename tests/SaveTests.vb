' Jobs 8, 9 and 13: rows saved through the internal data source, in and out of transactions on the server.
Public Class SaveTests

	<Fact>
	Public Sub UpdateRowInsertsUpdatesAndDeletes()
		Dim loItem = CreateItem()
		Dim loInfo = CreateTable(loItem, "t_save")
		' Reading the still-empty table gives a DataTable with the id and name columns to stage
		' rows in.
		Dim loTable = loItem.GetDataTable(loInfo, Nothing)

		' id is left DBNull for the serial default, and the Added row makes UpdateRow insert,
		' affecting 1 row.
		loTable.Rows.Add(DBNull.Value, "new")
		Assert.Equal(1, loItem.UpdateRow(loInfo, loTable.Rows(0), Nothing, Nothing))

		' Reading the table again gives the row its assigned id; changing name then makes
		' UpdateRow update by the primary key field id.
		loTable = loItem.GetDataTable(loInfo, Nothing)
		loTable.Rows(0)("name") = "changed"
		Assert.Equal(1, loItem.UpdateRow(loInfo, loTable.Rows(0), Nothing, Nothing))
		Assert.Equal(Of Object)("changed", loItem.ExecuteScalar("SELECT name FROM t_save"))

		' Delete marks the row Deleted, so UpdateRow removes it and count(*) returns 0 as a Long.
		loTable.Rows(0).Delete()
		Assert.Equal(1, loItem.UpdateRow(loInfo, loTable.Rows(0), Nothing, Nothing))
		Assert.Equal(Of Object)(0L, loItem.ExecuteScalar("SELECT count(*) FROM t_save"))
	End Sub

	<Fact>
	Public Sub TransactionsCommitOrRollBackOnTheServer()
		Dim loItem = CreateItem()
		Dim loInfo = CreateTable(loItem, "t_transaction")
		Dim loTable = loItem.GetDataTable(loInfo, Nothing)

		' IsTransactional with a TransactionKey sends table commands into the server transaction
		' of that key.
		loInfo.IsTransactional = True
		For Each lsKey In {"discard", "keep"}
			loInfo.TransactionKey = lsKey
			loItem.TransactionBegin(lsKey, IsolationLevel.Serializable)
			Dim loTransaction = loItem.Transactions(lsKey)
			Assert.Equal(IsolationLevel.Serializable, loTransaction.IsolationLevel)
			Assert.Equal(ConnectionState.Open, loTransaction.Connection.State)

			loTable.Rows.Add(DBNull.Value, lsKey)
			loItem.UpdateRow(loInfo, loTable.Rows(loTable.Rows.Count - 1), Nothing, Nothing)
			' Inside the transaction the new row is visible, while the plain query outside it
			' still counts 0 uncommitted rows.
			Assert.Equal(1, loItem.GetDataTable(loInfo, Nothing).Rows.Count)
			Assert.Equal(Of Object)(0L, loItem.ExecuteScalar("SELECT count(*) FROM t_transaction"))

			' Both commit and rollback close the transaction's connection.
			If lsKey = "keep" Then loItem.TransactionCommit(lsKey) Else loItem.TransactionRollback(lsKey)
			Assert.Equal(ConnectionState.Closed, loTransaction.Connection.State)
		Next

		' Only "keep" remains, so the "discard" insert was rolled back.
		Assert.Equal(Of Object)("keep", loItem.ExecuteScalar("SELECT string_agg(name, ',') FROM t_transaction"))
		loInfo.TransactionKey = "never begun"
		' A key whose transaction was never begun makes the transactional command throw.
		Assert.Throws(Of InvalidOperationException)(Function() loItem.ExecuteScalar(loInfo))
	End Sub

	<Fact>
	Public Sub EnterpriseConnectionSupportsOnlyOpenAndClose()
		Dim loItem = CreateItem()

		loItem.TransactionBegin("connection", IsolationLevel.ReadCommitted)
		Dim loConnection = loItem.Transactions("connection").Connection
		' The transaction's connection serves only to open and close, so these members throw
		' NotSupportedException.
		Assert.Throws(Of NotSupportedException)(Function() loConnection.ConnectionString)
		Assert.Throws(Of NotSupportedException)(Function() loConnection.Database)
		Assert.Throws(Of NotSupportedException)(Function() loConnection.BeginTransaction())
		Assert.Throws(Of NotSupportedException)(Sub() loConnection.ChangeDatabase("other"))
		' Rolling back ends the transaction begun above on the server.
		loItem.TransactionRollback("connection")
	End Sub

End Class
