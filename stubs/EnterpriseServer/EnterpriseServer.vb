' Stand-in for the Enterprise Server: it serves http://localhost:PORT/RemoteDataSource.ashx on loopback, reads
' each request as EnterpriseDataSourceItem writes it, runs the command on PostgreSQL through the framework
' stand-in's Npgsql item of the remote data source, and answers what the library's results read.
'
' Command line: PORT KEY|CONNECTIONSTRING[|ENCRYPTIONKEY|ENCRYPTIONVECTOR[|COMPRESSED]] ...
' (the encryption key and vector in Base64, COMPRESSED True or False; an empty key leaves the source unencrypted)

Public Module EnterpriseServer

#Region "Module Variables"
	Private _Sources As New Dictionary(Of String, RemoteDataSource)
#End Region

	Private Class RemoteDataSource
		Public Item As NpgsqlDataSourceItem
		Public CryptoProvider As SymmetricAlgorithm
		Public IsCompressed As Boolean
	End Class

	Public Sub Main(ByVal Args() As String)
		Dim loListener As New HttpListener

		For Each lsSource In Args.Skip(1)
			Dim laParts() As String = lsSource.Split("|"c)
			Dim loSource As New RemoteDataSource With {.Item = New NpgsqlDataSourceItem(laParts(0), laParts(1))}

			If laParts.Length > 3 AndAlso laParts(2) <> String.Empty Then
				loSource.CryptoProvider = TripleDES.Create
				loSource.CryptoProvider.Key = Convert.FromBase64String(laParts(2))
				loSource.CryptoProvider.IV = Convert.FromBase64String(laParts(3))
			End If
			loSource.IsCompressed = laParts.Length > 4 AndAlso CBool(laParts(4))
			_Sources.Add(laParts(0), loSource)
		Next

		loListener.Prefixes.Add("http://localhost:" & Args(0) & "/")
		loListener.Start()
		Console.WriteLine("Enterprise Server stand-in listening on http://localhost:" & Args(0) & "/RemoteDataSource.ashx")

		' One request at a time, in the order they come
		Do
			Dim loContext As HttpListenerContext = loListener.GetContext

			Try
				Dim loReply() As Byte = Answer(loContext.Request.InputStream)
				loContext.Response.ContentLength64 = loReply.Length
				loContext.Response.OutputStream.Write(loReply, 0, loReply.Length)
			Catch loEx As Exception
				Console.Error.WriteLine(loEx)
				loContext.Response.StatusCode = 500
			End Try
			loContext.Response.Close()
		Loop
	End Sub

	Private Function Answer(ByVal Request As Stream) As Byte()
		Dim loIn As New MemoryStream
		Dim loOut As New MemoryStream
		Dim loReader As BinaryReader
		Dim loSource As RemoteDataSource = Nothing

		Request.CopyTo(loIn)
		loIn.Position = 0
		loReader = New BinaryReader(loIn)
		loReader.ReadBoolean()
		Dim lsKey As String = loReader.ReadString

		If Not _Sources.TryGetValue(lsKey, loSource) Then
			Dim loWriter As New BinaryWriter(loOut)
			loWriter.Write(True)
			loWriter.Write("The remote data source '" & lsKey & "' is not defined on this server.")
			Return loOut.ToArray
		End If

		' Through the source's decryption and decompression: 6-byte MAC address, client ID, ticks, command, requesting key
		Dim loStream As Stream = loIn
		If loSource.CryptoProvider IsNot Nothing Then loStream = New CryptoStream(loStream, loSource.CryptoProvider.CreateDecryptor, CryptoStreamMode.Read)
		If loSource.IsCompressed Then loStream = New DeflateStream(loStream, CompressionMode.Decompress)
		loReader = New BinaryReader(loStream)
		loReader.ReadBytes(6 + 16 + 8)
		Dim liCommand As RemoteDataSourceCommand = loReader.ReadByte
		loReader.ReadString()

		Dim loResults As BaseResults = Execute(loSource.Item, liCommand, DbCommandDescriptor.CreateFromStream(loReader), loReader)

		' The reply through the source's compression and encryption
		Dim loCrypto As CryptoStream = Nothing
		loStream = loOut
		If loSource.CryptoProvider IsNot Nothing Then
			loCrypto = New CryptoStream(loOut, loSource.CryptoProvider.CreateEncryptor, CryptoStreamMode.Write, True)
			loStream = loCrypto
		End If
		If loSource.IsCompressed Then loStream = New DeflateStream(loStream, CompressionMode.Compress, True)
		loResults.WriteDataToStream(New BinaryWriter(loStream))
		If loSource.IsCompressed Then loStream.Close()
		If loCrypto IsNot Nothing Then loCrypto.Close()
		Return loOut.ToArray
	End Function

	Private Function Execute(ByVal Item As NpgsqlDataSourceItem, ByVal Command As RemoteDataSourceCommand, ByVal Descriptor As DbCommandDescriptor, ByVal Reader As BinaryReader) As BaseResults
		Dim loResults As Object
		Dim loCommand As DbCommand = Nothing

		Select Case Command
			Case RemoteDataSourceCommand.ExecuteNonQuery
				loResults = New ExecuteNonQueryResults
			Case RemoteDataSourceCommand.ExecuteScalar
				loResults = New ExecuteScalarResults
			Case RemoteDataSourceCommand.TransactionAction
				loResults = New TransactionActionResults
			Case RemoteDataSourceCommand.GetDataTable
				loResults = New ExecuteDataTableResults
			Case RemoteDataSourceCommand.ExecuteReader
				loResults = New ExecuteReaderResults
			Case RemoteDataSourceCommand.ExecuteStreamingReader
				loResults = New ExecuteStreamingReaderResults
			Case Else
				loResults = New ExecuteDataSetResults
		End Select

		Try
			If Command = RemoteDataSourceCommand.TransactionAction Then
				Dim lsTransactionKey As String = Reader.ReadString

				Select Case CType(Reader.ReadByte, TransactionAction)
					Case TransactionAction.Begin
						Item.TransactionBegin(lsTransactionKey, CType(Reader.ReadInt32, IsolationLevel))
					Case TransactionAction.Commit
						Item.TransactionCommit(lsTransactionKey)
					Case Else
						Item.TransactionRollback(lsTransactionKey)
				End Select
				Return loResults
			End If

			loCommand = CreateCommand(Item, Descriptor)
			Select Case Command
				Case RemoteDataSourceCommand.ExecuteNonQuery
					loResults.RecordsAffected = loCommand.ExecuteNonQuery
				Case RemoteDataSourceCommand.ExecuteScalar
					loResults.ReturnValue = loCommand.ExecuteScalar
				Case Else
					Dim loAdapter As DbDataAdapter = Item.CreateBlankDbDataAdapter
					loAdapter.SelectCommand = loCommand
					loResults.ReturnSet = New DataSet
					loAdapter.Fill(loResults.ReturnSet)
			End Select

			For Each loParameter As DbParameter In loCommand.Parameters
				If loParameter.Direction <> ParameterDirection.Input Then loResults.GetOutputParameters.Add(New DbParameterDescriptor(loParameter, Item))
			Next
		Catch loEx As Exception
			loResults.ExceptionObject = loEx
		Finally
			If loCommand IsNot Nothing AndAlso Not Descriptor.IsTransactional Then loCommand.Connection.Close()
		End Try
		Return loResults
	End Function

	' Rebuilds the command with the item's dialect, on a new connection or in the item's transaction.
	Private Function CreateCommand(ByVal Item As NpgsqlDataSourceItem, ByVal Descriptor As DbCommandDescriptor) As DbCommand
		Dim loCommand As DbCommand = Item.CreateBlankDbCommand

		loCommand.CommandText = Descriptor.CommandText
		loCommand.CommandType = Descriptor.CommandType
		loCommand.CommandTimeout = Descriptor.CommandTimeout
		For Each loDescriptor In Descriptor.Parameters
			Dim loParameter As DbParameter = Item.CreateBlankDbParameter
			loParameter.ParameterName = loDescriptor.ParameterName
			loParameter.Direction = loDescriptor.Direction
			' A type that the caller never set stays unset: Npgsql takes it from the value
			If loDescriptor.NativeDbType <> NpgsqlTypes.NpgsqlDbType.Unknown Then Item.SetParameterNativeType(loParameter, loDescriptor.NativeDbType)
			loParameter.Value = loDescriptor.Value
			loCommand.Parameters.Add(loParameter)
		Next

		If Descriptor.IsTransactional Then
			loCommand.Transaction = Item.Transactions(Descriptor.TransactionKey)
			loCommand.Connection = loCommand.Transaction.Connection
		Else
			loCommand.Connection = Item.CreateBlankDbConnection
			loCommand.Connection.ConnectionString = Item.ConnectionString
			loCommand.Connection.Open()
		End If
		Return loCommand
	End Function

End Module
