' Jobs 10, 11, 12 and 14: encryption and compression, errors from the server, the dialect and the requests.
Public Class RuleTests

	<Fact>
	Public Sub EncryptedAndCompressedRequestsStillWork()
		' "secure" is the remote data source that the test server starts with its key and vector,
		' encryption and compression.
		Dim loItem = CreateItem("secure")

		' The key and vector must match the ones registered for "secure", and both encryption and
		' compression are on, so a request goes through both.
		loItem.EncryptionKey = EncryptionKey
		loItem.EncryptionVector = EncryptionVector
		loItem.IsEncrypted = True
		loItem.IsCompressed = True
		Assert.Equal(Of Object)("hidden", loItem.ExecuteScalar(CreateCommand(loItem, "SELECT @p0", "hidden")))
		' A five-row result checks that a whole table, not just a scalar, survives both steps.
		Assert.Equal(5, loItem.GetDataTable(CreateCommand(loItem, "SELECT generate_series(1, @p0)", 5), Nothing).Rows.Count)
	End Sub

	<Fact>
	Public Sub EncryptionNeedsAKeyOf24AndAVectorOf8()
		Dim loItem = CreateItem("secure")

		' Byte(22) has 23 elements, one short of 24, and Byte(8) has 9, one more than 8, so each
		' setter throws.
		Assert.Throws(Of InvalidOperationException)(Sub() loItem.EncryptionKey = New Byte(22) {})
		Assert.Throws(Of InvalidOperationException)(Sub() loItem.EncryptionVector = New Byte(8) {})
		' With neither value accepted, running a command with encryption on throws.
		loItem.IsEncrypted = True
		Assert.Throws(Of InvalidOperationException)(Function() loItem.ExecuteScalar("SELECT 1"))
	End Sub

	<Fact>
	Public Sub ServerErrorsReachTheCaller()
		Dim loItem = CreateItem()
		Dim loShown As New IO.StringWriter

		' PostgreSQL's error text for the missing table comes back inside an
		' EnterpriseDataSourceException.
		Assert.Contains("does not exist", Assert.Throws(Of EnterpriseDataSourceException)(Function() loItem.ExecuteNonQuery("DELETE FROM t_missing")).Message)

		' ShowMessage writes to Console.Error, so redirecting it captures what the message window
		' shows for an unknown remote key.
		Console.SetError(loShown)
		Assert.Throws(Of EnterpriseServerMessageException)(Function() CreateItem("unknown").ExecuteScalar("SELECT 1"))
		Assert.Contains("The Enterprise Server responded:<br><br>The remote data source 'unknown'", loShown.ToString)
	End Sub

	<Fact>
	Public Sub TheDialectComesFromTheInternalDataSource()
		' Empty strings are enough for the internal item, because its dialect methods only create
		' blank objects and never connect.
		Dim loItem As New EnterpriseDataSourceItem("", "somehost", 1234, "remote", New NpgsqlDataSourceItem("", ""))
		Dim loWithout As New EnterpriseDataSourceItem("", "somehost", 1234, "remote", Nothing)
		Dim loParameter = loItem.CreateBlankDbParameter

		Assert.IsType(Of NpgsqlCommand)(loItem.CreateBlankDbCommand)
		Assert.IsType(Of NpgsqlConnection)(loItem.CreateBlankDbConnection)
		Assert.IsType(Of NpgsqlDataAdapter)(loItem.CreateBlankDbDataAdapter)
		' A description with only a table name becomes SELECT * FROM that table.
		Assert.Equal("SELECT * FROM t_dialect", loItem.CreateDbCommand(New QueryInformation With {.TableName = "t_dialect"}).CommandText)
		loItem.SetParameterNativeType(loParameter, NpgsqlDbType.Bytea)
		Assert.Equal(NpgsqlDbType.Bytea, CType(loParameter, NpgsqlParameter).NpgsqlDbType)
		Assert.Equal(CInt(NpgsqlDbType.Bytea), loItem.GetNativeDbType(loParameter))
		' The database name is the remote key, and the connection string is the handler URL built
		' from host and port.
		Assert.Equal("remote", loItem.GetDatabaseName)
		Assert.Equal("http://somehost:1234/RemoteDataSource.ashx", loItem.ConnectionString)

		' With no internal data source, every dialect call throws ArgumentNullException.
		Assert.Throws(Of ArgumentNullException)(Function() loWithout.CreateBlankDbCommand)
		Assert.Throws(Of ArgumentNullException)(Function() loWithout.CreateBlankDbConnection)
		Assert.Throws(Of ArgumentNullException)(Function() loWithout.CreateBlankDbDataAdapter)
		Assert.Throws(Of ArgumentNullException)(Function() loWithout.CreateBlankDbParameter)
		Assert.Throws(Of ArgumentNullException)(Function() loWithout.CreateDbCommand(New QueryInformation))
	End Sub

	' The proxy accepts each connection and closes it at once, or holds it without an answer.
	<Theory>
	<InlineData(True, 30, 6)>
	<InlineData(False, 1, 1)>
	Public Sub FailedRequestsGoThroughTheProxyAndAreRetriedUnlessTimedOut(ByVal CloseAtOnce As Boolean, ByVal CommandTimeout As Integer, ByVal Connections As Integer)
		' Port 0 lets the system choose a free port, which is read back from LocalEndpoint for the
		' proxy address.
		Dim loProxy As New TcpListener(IPAddress.Loopback, 0)
		Dim loAccepted As New List(Of TcpClient)
		' The host cannot be reached, so the connection counts only add up if every request goes
		' through the proxy.
		Dim loItem As New EnterpriseDataSourceItem("", "unreachable.invalid", 80, "plain", New NpgsqlDataSourceItem("", ""))
		Dim loCommand = loItem.CreateBlankDbCommand

		loProxy.Start()
		Task.Run(Sub()
					 Do
						 Dim loClient = loProxy.AcceptTcpClient
						 ' The lock guards the list, because the accept loop adds to it while the
						 ' test thread reads its count.
						 SyncLock loAccepted
							 loAccepted.Add(loClient)
						 End SyncLock
						 If CloseAtOnce Then loClient.Close()
					 Loop
				 End Sub)
		loItem.Proxy = New WebProxy("http://127.0.0.1:" & CType(loProxy.LocalEndpoint, IPEndPoint).Port)
		loCommand.CommandText = "SELECT 1"
		' With 30 seconds and closed connections, each failure is retried, giving 6 connections;
		' with 1 second and a held connection, the request times out once and is not retried.
		loCommand.CommandTimeout = CommandTimeout

		Dim loEx = Assert.Throws(Of WebException)(Function() loItem.ExecuteScalar(loCommand))
		Assert.Equal(CommandTimeout = 1, loEx.Status = WebExceptionStatus.Timeout)
		Assert.Equal(Connections, loAccepted.Count)
		' Stopping the listener frees the port and ends the blocking accept call.
		loProxy.Stop()
	End Sub

End Class
