' Starts the Enterprise Server stand-in in this process on a free loopback port, with a plain and an encrypted
' and compressed remote data source on the PostgreSQL database that .ci/run starts.
Friend Module TestServer

	Friend ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("ENTERPRISE_TEST_DATABASE"), "Host=localhost;Username=postgres;Password=postgres;Database=postgres")
	Friend ReadOnly EncryptionKey() As Byte = Enumerable.Range(1, 24).Select(Function(i) CByte(i)).ToArray
	Friend ReadOnly EncryptionVector() As Byte = Enumerable.Range(1, 8).Select(Function(i) CByte(i)).ToArray
	Private ReadOnly _Port As Integer = StartServer()

	Private Function StartServer() As Integer
		Dim liPort As Integer = FreePort()
		Dim laArgs() As String = {liPort.ToString, "plain|" & ConnectionString, "secure|" & ConnectionString & "|" & Convert.ToBase64String(EncryptionKey) & "|" & Convert.ToBase64String(EncryptionVector) & "|True"}
		Dim loServer As New Threading.Thread(Sub() EnterpriseServer.EnterpriseServer.Main(laArgs)) With {.IsBackground = True}

		loServer.Start()
		Do
			Try
				Using loClient As New TcpClient("localhost", liPort)
					Return liPort
				End Using
			Catch loEx As SocketException
				Threading.Thread.Sleep(50)
			End Try
		Loop
	End Function

	Friend Function FreePort() As Integer
		Dim loListener As New TcpListener(IPAddress.Loopback, 0)

		loListener.Start()
		FreePort = CType(loListener.LocalEndpoint, IPEndPoint).Port
		loListener.Stop()
	End Function

	Friend Function CreateItem(Optional ByVal RemoteKey As String = "plain") As EnterpriseDataSourceItem
		Return New EnterpriseDataSourceItem("", "localhost", _Port, RemoteKey, New NpgsqlDataSourceItem("", ""))
	End Function

	' A command whose values are the parameters p0, p1, ...
	Friend Function CreateCommand(ByVal Item As EnterpriseDataSourceItem, ByVal Statement As String, ByVal ParamArray Values() As Object) As DbCommand
		Dim loCommand As DbCommand = Item.CreateBlankDbCommand

		loCommand.CommandText = Statement
		For liIndex As Integer = 0 To Values.Length - 1
			Dim loParameter As DbParameter = Item.CreateBlankDbParameter
			loParameter.ParameterName = "p" & liIndex
			loParameter.Value = Values(liIndex)
			loCommand.Parameters.Add(loParameter)
		Next
		Return loCommand
	End Function

	' A new table of the given name: id serial primary key, name text
	Friend Function CreateTable(ByVal Item As EnterpriseDataSourceItem, ByVal Name As String) As QueryInformation
		Item.ExecuteNonQuery("DROP TABLE IF EXISTS " & Name & "; CREATE TABLE " & Name & " (id serial PRIMARY KEY, name text)")
		Return New QueryInformation With {.TableName = Name, .PrimaryKeyField = "id"}
	End Function

End Module
