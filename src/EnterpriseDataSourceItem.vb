#Region ".NET Namespace Imports"
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
#End Region

#Region "Namespace Imports"
#Region "Velmenex Imports"
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Tools
Imports VelmeNex.StrataFrame.Messaging
#End Region
#End Region

''' <summary>
''' Data source item that runs commands on a remote server over HTTP. Commands are built with the
''' wrapped local source and serialized along with the MAC address and a per-instance client ID.
''' They are optionally compressed and Triple DES encrypted, posted to the URL held in
''' ConnectionString, and the reply is decoded into a results object. Parameter typing, row updates
''' and the creation of provider objects are handed to the wrapped source.
''' </summary>
Public Class EnterpriseDataSourceItem
	Inherits DbDataSourceItem

#Region "Delegates"

#End Region

#Region "Module Variables"
	''' <summary>
	''' Built only once both the key and the vector are set, and shared by all requests. Encryptors
	''' and decryptors are therefore created under a lock on it.
	''' </summary>
	Private _CryptoProvider As SymmetricAlgorithm
	''' <summary>
	''' Local provider source used to create commands, parameters and adapters and to describe
	''' commands for the request. The creators below throw when it is Nothing.
	''' </summary>
	Private _DataSource As DbDataSourceItem
	Private _EncryptionKey() As Byte
	Private _EncryptionVector() As Byte
	''' <summary>
	''' Random ID generated per instance and sent as 16 bytes in every request, right after the MAC
	''' address.
	''' </summary>
	Private _ID As Guid = Guid.NewGuid
	Private _IsCompressed As Boolean
	Private _IsEncrypted As Boolean
       ''' <summary>
       ''' Set only after a valid adapter is found, so a failed lookup runs again on the next
       ''' request.
       ''' </summary>
       Private _IsMacAddressEvaluated As Boolean = False
	Private _MacAddress() As Byte
	Private _Proxy As IWebProxy
	''' <summary>
	''' Key of the data source on the server. Each Execute method passes its current value into the
	''' params, and GetDatabaseName reports it.
	''' </summary>
	Private _RemoteDataSourceKey As String = String.Empty
#End Region

#Region "Constructors"
	Public Sub New(ByVal DataSourceKey As String, ByVal RemoteHostName As String, ByVal RemotePortNumber As Integer, ByVal RemoteDataSourceKey As String, ByVal InternalDataSource As DbDataSourceItem)
		MyBase.New(DataSourceKey, String.Empty)

		' Set Module Variables
           MyBase.ConnectionString = Me.CreateUrl(RemoteHostName, RemotePortNumber)
           _RemoteDataSourceKey = RemoteDataSourceKey
           _DataSource = InternalDataSource

		' Set Delegates
           MyBase.SetInternalExecuteNonQuery(_DataSource, AddressOf Me.ExecuteNonQueryInternal)
           MyBase.SetInternalExecuteReader(_DataSource, AddressOf Me.ExecuteReaderInternal)
           MyBase.SetInternalExecuteScalar(_DataSource, AddressOf Me.ExecuteScalarInternal)
	End Sub
#End Region

#Region "Private Methods"
	''' <summary>
	''' Called from both the key setter and the vector setter, so the provider is built by whichever
	''' of the two is set last. Until both are non-null no provider is built, and encrypted requests
	''' fail with InvalidOperationException.
	''' </summary>
	Private Sub CreateCryptoProvider()
		If _EncryptionKey IsNot Nothing AndAlso _EncryptionVector IsNot Nothing Then
			_CryptoProvider = New TripleDESCryptoServiceProvider
			_CryptoProvider.Key = _EncryptionKey
			_CryptoProvider.IV = _EncryptionVector
		End If
	End Sub

	''' <summary>
	''' Builds the read chain in the reverse order of CreateStreamWriter: bytes are decrypted first
	''' and then inflated. This matches data that was compressed before it was encrypted.
	''' </summary>
	Private Function CreateStreamReader(ByVal Stream As MemoryStream) As BinaryReader
		Dim loStream As Stream

		loStream = Stream

		If _IsEncrypted Then
               If _CryptoProvider Is Nothing Then
                   Throw New InvalidOperationException("The EncryptionKey and EncryptionVector must be set before the encryption can be used when IsEncrypted=True.")
               Else
                   ' The lock serializes decryptor creation on the single shared provider when
                   ' requests run concurrently.
                   SyncLock _CryptoProvider
                       loStream = New CryptoStream(loStream, _CryptoProvider.CreateDecryptor, CryptoStreamMode.Read)
                   End SyncLock
               End If
		End If

		If _IsCompressed Then
               loStream = New DeflateStream(loStream, CompressionMode.Decompress)
		End If

		Return New BinaryReader(loStream)
	End Function

	''' <summary>
	''' Builds the write chain writer → DeflateStream → CryptoStream → MemoryStream, so data is
	''' compressed before it is encrypted. With neither flag set, the writer writes straight to the
	''' memory stream.
	''' </summary>
	Private Function CreateStreamWriter(ByVal Stream As MemoryStream) As BinaryWriter
		Dim loStream As Stream

		loStream = Stream

		If _IsEncrypted Then
               If _CryptoProvider Is Nothing Then
                   Throw New InvalidOperationException("The EncryptionKey and EncryptionVector must be set before the encryption can be used when IsEncrypted=True.")
               Else
                   SyncLock _CryptoProvider
                       loStream = New CryptoStream(loStream, _CryptoProvider.CreateEncryptor, CryptoStreamMode.Write)
                   End SyncLock
               End If
		End If

		If _IsCompressed Then
               ' leaveOpen is True, so closing the DeflateStream in FlushWriter leaves the
               ' CryptoStream beneath it open for its final block.
               loStream = New DeflateStream(loStream, CompressionMode.Compress, True)
		End If

		Return New BinaryWriter(loStream)
	End Function

	Private Function CreateUrl(ByVal HostName As String, ByVal PortNumber As Integer) As String
           Dim loUrlBuilder As UriBuilder

           loUrlBuilder = New UriBuilder("http://" & HostName & "/RemoteDataSource.ashx")
           loUrlBuilder.Port = PortNumber

           Return loUrlBuilder.ToString
       End Function

	''' <summary>
	''' Sends a non-query command and returns the affected-row count from the server. Output
	''' parameter values are first copied back onto Command, so callers read outputs from their own
	''' parameter objects.
	''' </summary>
	Private Function ExecuteNonQueryInternal(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As Integer
		Dim loCommandDescriptor As DbCommandDescriptor
		Dim loResults As ExecuteNonQueryResults

		Try
               DebugCommand(Command)

               ' A transactional call needs its key already registered in the base Transactions
               ' table. Otherwise it fails here, before any request is sent.
               If IsTransactional AndAlso Not Transactions.ContainsKey(TransactionKey) Then
                   Throw New InvalidOperationException("A transaction has not been started for the specified TransactionKey.")
               End If

               ' The descriptor is built from the command with the wrapped source, together with
               ' the transaction flag and key.
               loCommandDescriptor = New DbCommandDescriptor(Command, IsTransactional, TransactionKey, _DataSource)
			loResults = Me.SendRequest(New ExecuteNonQueryParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.ExecuteNonQuery)

			' Server-side failures arrive as data inside the results rather than as HTTP errors.
			' They are raised locally, wrapped in EnterpriseDataSourceException.
			If loResults.ExceptionThrown Then
				Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
			Else
				Me.RetrieveOutputValues(loResults, Command)
				Return loResults.RecordsAffected
			End If

		Catch loEx As Exception
			' Rethrows the exception unchanged, keeping the original stack trace.
			Throw
		End Try
	End Function

	''' <summary>
	''' Same flow as ExecuteNonQueryInternal. The returned reader comes from the deserialized
	''' results rather than from an open connection, and output values are copied back before it is
	''' handed out.
	''' </summary>
	Private Function ExecuteReaderInternal(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As IDataReader
		Dim loCommandDescriptor As DbCommandDescriptor
           Dim loResults As ExecuteReaderResults

		Try
               DebugCommand(Command)

               If IsTransactional AndAlso Not Transactions.ContainsKey(TransactionKey) Then
                   Throw New InvalidOperationException("A transaction has not been started for the specified TransactionKey.")
               End If

               loCommandDescriptor = New DbCommandDescriptor(Command, IsTransactional, TransactionKey, _DataSource)
               loResults = Me.SendRequest(New ExecuteReaderParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.ExecuteReader)

			If loResults.ExceptionThrown Then
				Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
			Else
				Me.RetrieveOutputValues(loResults, Command)
                   Return loResults.ReturnReader
			End If

		Catch loEx As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Same flow again, returning the single value carried in the results.
	''' </summary>
	Private Function ExecuteScalarInternal(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As Object
		Dim loCommandDescriptor As DbCommandDescriptor
		Dim loResults As ExecuteScalarResults

		Try
               DebugCommand(Command)

               If IsTransactional AndAlso Not Transactions.ContainsKey(TransactionKey) Then
                   Throw New InvalidOperationException("A transaction has not been started for the specified TransactionKey.")
               End If

               loCommandDescriptor = New DbCommandDescriptor(Command, IsTransactional, TransactionKey, _DataSource)
			loResults = Me.SendRequest(New ExecuteScalarParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.ExecuteScalar)

			If loResults.ExceptionThrown Then
				Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
			Else
				Me.RetrieveOutputValues(loResults, Command)
				Return loResults.ReturnValue
			End If

		Catch loEx As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Finishes the chain built by CreateStreamWriter, working from the outside in. The
	''' DeflateStream is the writer's base stream, and the CryptoStream sits beneath it, or directly
	''' under the writer when compression is off. The flags are read again here, so they must match
	''' the values used when the writer was created or the casts fail. Nothing is done when neither
	''' flag is set.
	''' </summary>
	Private Sub FlushWriter(ByVal Writer As BinaryWriter)
		Dim loCryptoStream As CryptoStream = Nothing
		Dim loZipStream As DeflateStream = Nothing

		' Close the streams
		If _IsCompressed Then
			loZipStream = CType(Writer.BaseStream, DeflateStream)

			If _IsEncrypted Then
				loCryptoStream = CType(loZipStream.BaseStream, CryptoStream)
			End If
		ElseIf _IsEncrypted Then
			loCryptoStream = CType(Writer.BaseStream, CryptoStream)
		End If

		' The deflate stream needs to be closed or it is missing the last block of data.
           If _IsCompressed Then loZipStream.Close()

		If _IsEncrypted Then
			' The CryptoStream needs both the flush and flush block.
			loCryptoStream.Flush()
			' FlushFinalBlock writes the padded last cipher block. Without it, the encrypted body
			' ends short of its final bytes.
			loCryptoStream.FlushFinalBlock()
		End If
	End Sub

	''' <summary>
	''' Same request flow for a DataSet result. It backs GetDataSet, which always passes no
	''' transaction.
	''' </summary>
	Private Function GetDataSetInternal(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As DataSet
		Dim loCommandDescriptor As DbCommandDescriptor
		Dim loResults As ExecuteDataSetResults

           Try
               DebugCommand(Command)

               loCommandDescriptor = New DbCommandDescriptor(Command, IsTransactional, TransactionKey, _DataSource)
               loResults = Me.SendRequest(New ExecuteDataSetParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.GetDataSet)

               If loResults.ExceptionThrown Then
                   Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
               Else
                   Me.RetrieveOutputValues(loResults, Command)
                   Return loResults.ReturnSet
               End If

           Catch loEx As Exception
               Throw
           End Try
       End Function

       ''' <summary>
       ''' Uses the same request path, but always runs without a transaction and with an empty key.
       ''' Unlike the other execution methods, it copies no output parameter values back.
       ''' </summary>
       Public Overrides Function GetStreamingReader(ByVal command As DbCommand) As IExecuteStreamingReaderReader
           Dim loCommandDescriptor As DbCommandDescriptor
           Dim loResults As ExecuteStreamingReaderResults

           Try
               DebugCommand(command)

               loCommandDescriptor = New DbCommandDescriptor(command, False, String.Empty, _DataSource)
               loResults = Me.SendRequest(New ExecuteStreamingReaderParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.ExecuteStreamingReader)

               If loResults.ExceptionThrown Then
                   Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
               Else
                   Return loResults.ReturnData
               End If

           Catch loEx As Exception
               Throw
           End Try
       End Function

       ''' <summary>
       ''' Same request flow returning a DataTable. It backs the GetDataTable overloads and the
       ''' GetDataTable case of ExecuteStoredProcedure.
       ''' </summary>
       Private Function GetDataTableInternal(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As DataTable
		Dim loCommandDescriptor As DbCommandDescriptor
		Dim loResults As ExecuteDataTableResults

		Try
               DebugCommand(Command)

               loCommandDescriptor = New DbCommandDescriptor(Command, IsTransactional, TransactionKey, _DataSource)
			loResults = Me.SendRequest(New ExecuteDataTableParams(loCommandDescriptor, _RemoteDataSourceKey), RemoteDataSourceCommand.GetDataTable)

			If loResults.ExceptionThrown Then
				Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
			Else
				Me.RetrieveOutputValues(loResults, Command)
                   Return loResults.ReturnTable
			End If

		Catch loEx As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Returns the address bytes of the first adapter that IsValidInterfaceType accepts and caches
	''' them for the life of this instance. When several adapters qualify, the enumeration order of
	''' GetAllNetworkInterfaces decides which one is used.
	''' </summary>
	Private Function GetMacAddress() As Byte()
           If _IsMacAddressEvaluated Then
               Return _MacAddress
           Else
               ' Find the first physical address
               For Each loInterface In NetworkInterface.GetAllNetworkInterfaces
                   If Global.VelmeNex.StrataFrame.Tools.Common.IsValidInterfaceType(loInterface) Then
                       _MacAddress = loInterface.GetPhysicalAddress.GetAddressBytes
                       _IsMacAddressEvaluated = True
                       Return _MacAddress
                   End If
               Next

               ' Reached only when no adapter qualifies. Since nothing is cached, the search runs
               ' again on the next request.
               Throw New Exception("A valid network adapter was not found to retrieve the MAC address for communication with the Enterprise Server.")
           End If
	End Function

	''' <summary>
	''' Matches each output parameter returned by the server to the parameter of the same name on
	''' Command and overwrites its Value. Parameters that were not returned keep their values.
	''' </summary>
	Private Sub RetrieveOutputValues(ByVal Results As BaseResults, ByVal Command As DbCommand)
		For Each loParam As DbParameterDescriptor In Results.GetOutputParameters
			Command.Parameters.Item(loParam.ParameterName).Value = loParam.Value
		Next
       End Sub
#End Region

#Region "Protected Methods"
       ''' <summary>
       ''' Supplies the base class with a paired connection and transaction. The connection is only
       ''' flagged as open, while the transaction sends a Begin request at once, so a server-side
       ''' failure surfaces here as an exception.
       ''' </summary>
       Protected Overrides Sub CreateTransactionAndConnection(ByRef Transaction As System.Data.Common.DbTransaction, ByRef Connection As System.Data.Common.DbConnection, ByVal TransactionKey As String, ByVal IsoLevel As System.Data.IsolationLevel)
           Connection = New EnterpriseConnection(Me)
           Connection.Open()

           Transaction = New EnterpriseTransaction(Me, CType(Connection, EnterpriseConnection), TransactionKey, IsoLevel)
           CType(Transaction, EnterpriseTransaction).TransactionBegin()
       End Sub

	''' <summary>
	''' Builds one request message, posts it with retries, reads the whole reply into memory and
	''' decodes it by command type. The message starts with a Boolean and the remote data source key
	''' in plain form. Then, through the optional compress and encrypt chain, come the MAC address
	''' bytes, the 16-byte client ID, the local time in ticks, the command as one byte, and the
	''' params.
	''' </summary>
	Protected Overridable Function SendRequestCore(ByVal Params As BaseParams, ByVal Command As RemoteDataSourceCommand, ByVal requestDataSourceKey As String) As BaseResults
		Dim loRequest As HttpWebRequest = Nothing
		Dim loResponse As HttpWebResponse = Nothing
		Dim loOutStream As New MemoryStream
           Dim loWriter As BinaryWriter
           ' Retry budget. Starting at 5, a request is attempted up to six times (the first try
           ' plus five retries) before a non-timeout WebException is rethrown.
           Dim liTries As Integer = 5

		Dim lbBuffer() As Byte
		Dim liTotalBytesRead As Integer = 0
		Dim liBytesRead As Integer

		' These two header values go through a plain writer on the same memory stream before the
		' compress and encrypt chain is added, so they are never compressed or encrypted.
		loWriter = New BinaryWriter(loOutStream)

		loWriter.Write(False) ' Always uncompressed so it can be read

		' Write the remote data source
		loWriter.Write(Params.RemoteDataSource)

		' Create the appropriate stream writer
		loWriter = Me.CreateStreamWriter(loOutStream)

		' Write the mac address, client ID, ticks, and command to the stream.
		loWriter.Write(Me.GetMacAddress)
           loWriter.Write(_ID.ToByteArray)
           ' Uses local DateTime.Now ticks, not UTC.
           loWriter.Write(System.DateTime.Now.Ticks)
		' The command's enum value must fit in one byte for this cast.
		loWriter.Write(CType(Command, Byte))

		' Write the params passed in to the stream.
           Params.WriteDataToStream(loWriter, requestDataSourceKey)

		' Flush and close the writer.
           Me.FlushWriter(loWriter)

		' Create the web request and open a connection to the remote server.
		Do
			Try
                   ' Each attempt needs a new HttpWebRequest. The body is copied from loOutStream,
                   ' which FlushWriter has already completed, so every attempt sends identical
                   ' bytes.
                   loRequest = CType(WebRequest.Create(Me.ConnectionString), HttpWebRequest)
				If _Proxy IsNot Nothing Then
					loRequest.Proxy = _Proxy
                   End If

                   ' See if a timeout value was specified or if we need to use the defualt timeout of -1 (never timeout)
                   If Params.Command.CommandTimeout = 0 Then
                       loRequest.Timeout = System.Threading.Timeout.Infinite
                   Else
                       ' CommandTimeout also needs to be passed as a value in miliseconds for the web request
                       loRequest.Timeout = Params.Command.CommandTimeout * 1000
                   End If
                   loRequest.Method = "POST"
				loRequest.ContentType = "application/octet-stream"
				' Must equal the number of bytes written below, which is the whole memory stream.
				loRequest.ContentLength = loOutStream.Length
                   Using loRequestStream As Stream = loRequest.GetRequestStream
                       loRequestStream.Write(loOutStream.ToArray, 0, CType(loOutStream.Length, Integer))
                   End Using

                   ' Get the response from the remote server.
                   loResponse = CType(loRequest.GetResponse(), HttpWebResponse)
                   Exit Do
               Catch ltEx As WebException
                   ' If this is a timeout, then we do not want to try again; otherwise retry the call up
                   ' to five times, then give up and throw the exception.
                   If ltEx.Status = WebExceptionStatus.Timeout OrElse liTries <= 0 Then
                       Throw
                   Else
                       liTries -= 1
                       Continue Do
                   End If
               End Try
           Loop

		' Read the response from the stream
           loOutStream = New MemoryStream
		' Reads in 8192-byte chunks until ContentLength bytes have arrived, or until the stream
		' ends when the length is unknown (negative). For example, a 20000-byte reply is read as
		' 8192, 8192 and 3616 bytes.
		Do While liTotalBytesRead < loResponse.ContentLength OrElse loResponse.ContentLength < 0
			ReDim lbBuffer(8191)
               liBytesRead = loResponse.GetResponseStream.Read(lbBuffer, 0, lbBuffer.Length)
               ' A zero-byte read means the stream has ended, which stops the loop even if fewer
               ' than ContentLength bytes arrived.
               If liBytesRead = 0 Then Exit Do
               loOutStream.Write(lbBuffer, 0, liBytesRead)
			liTotalBytesRead += liBytesRead
		Loop
           loResponse.Close()
           ' Rewinds so decoding starts at the first reply byte. The reply is decoded with the
           ' current compression and encryption flags, the same ones used to build the request.
           loOutStream.Seek(0, SeekOrigin.Begin)

		' Create the stream reader.
           Dim reader = Me.CreateStreamReader(loOutStream)

		' Grab the appropriate results based up the command initiated.
           Try
               ' Each command type maps to its own results parser, which is given this item's
               ' DataSourceKey. A command with no mapping yields Nothing.
               Select Case Command
                   Case RemoteDataSourceCommand.GetDataTable
                       Return ExecuteDataTableResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.ExecuteNonQuery
                       Return ExecuteNonQueryResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.ExecuteReader
                       Return ExecuteReaderResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.ExecuteScalar
                       Return ExecuteScalarResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.TransactionAction
                       Return TransactionActionResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.GetDataSet
                       Return ExecuteDataSetResults.CreateFromStream(reader, DataSourceKey)
                   Case RemoteDataSourceCommand.ExecuteStreamingReader
                       Return ExecuteStreamingReaderResults.CreateFromStream(reader, DataSourceKey)
                   Case Else
                       Return Nothing
               End Select
           Catch ex As EnterpriseServerMessageException
               ' A message exception from the server is shown to the user in an HTML error box,
               ' then rethrown so the caller still receives it.
               MessageForm.ShowMessage(New MessageItem() With {
                   .IsHTML = True,
                   .MessageIcon = MessagingIcon.Error,
                   .Title = "Enterprise Server Error",
                   .Text = "<html><body>The Enterprise Server responded:<br><br>" & ex.Message & "</body></html>"
               })
               Throw
           End Try
       End Function

       ''' <summary>
       ''' Passes this item's own DataSourceKey as the request key written with the params. Derived
       ''' classes can override SendRequestCore to change how a request is sent.
       ''' </summary>
       Friend Function SendRequest(ByVal Params As BaseParams, ByVal Command As RemoteDataSourceCommand) As BaseResults
           Return SendRequestCore(Params, Command, Me.DataSourceKey)
       End Function

#Region "Creators"
       ''' <summary>
       ''' Commands and other provider objects come from the wrapped source, so they match its
       ''' provider. Without a wrapped source, these creators throw ArgumentNullException.
       ''' </summary>
       Public Overrides Function CreateBlankDbCommand() As DbCommand
           If _DataSource IsNot Nothing Then
               Return _DataSource.CreateBlankDbCommand
           Else
               Throw New ArgumentNullException("The DataSource property must be set in order to call the CreateBlankDbCommand() method.")
           End If
       End Function

       Public Overrides Function CreateBlankDbConnection() As DbConnection
           If _DataSource IsNot Nothing Then
               Return _DataSource.CreateBlankDbConnection
           Else
               Throw New ArgumentNullException("The DataSource property must be set in order to call the CreateBlankDbConnection() method.")
           End If
       End Function

       Public Overrides Function CreateBlankDbDataAdapter() As DbDataAdapter
           If _DataSource IsNot Nothing Then
               Return _DataSource.CreateBlankDbDataAdapter
           Else
               Throw New ArgumentNullException("The DataSource property must be set in order to call the CreateBlankDbDataAdapter() method.")
           End If
       End Function

       Public Overrides Function CreateBlankDbParameter() As DbParameter
           If _DataSource IsNot Nothing Then
               Return _DataSource.CreateBlankDbParameter
           Else
               Throw New ArgumentNullException("The DataSource property must be set in order to call the CreateBlankDbParameter() method.")
           End If
       End Function

       Public Overrides Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As DbCommand
           If _DataSource IsNot Nothing Then
               Return _DataSource.CreateDbCommand(QueryInfo)
           Else
               Throw New ArgumentNullException("The DataSource property must be set in order to call the CreateDbCommand(QueryInfo) method.")
           End If
       End Function
#End Region

#Region "Methods"
       ''' <summary>
       ''' Handed straight to the wrapped source.
       ''' </summary>
       Public Overrides Sub EndUpdateCommandCaching(ByVal UpdatingTable As DataTable, ByVal Transactional As Boolean)
           _DataSource.EndUpdateCommandCaching(UpdatingTable, Transactional)
       End Sub

       ''' <summary>
       ''' The QueryInformation overloads carry their own transaction flag and key. The statement
       ''' and command overloads always run outside any transaction.
       ''' </summary>
       Public Overrides Function ExecuteNonQuery(ByVal QueryInfo As QueryInformation) As Integer
           Dim loCommand As DbCommand = Me.CreateDbCommand(QueryInfo)
           Return Me.ExecuteNonQueryInternal(loCommand, QueryInfo.IsTransactional, QueryInfo.TransactionKey)
       End Function

       Public Overrides Function ExecuteNonQuery(ByVal Statement As String) As Integer
           Dim loCommand As DbCommand = Me.CreateBlankDbCommand
           loCommand.CommandText = Statement
           Return Me.ExecuteNonQueryInternal(loCommand, False, String.Empty)
       End Function

       Public Overrides Function ExecuteNonQuery(ByVal Command As DbCommand) As Integer
           Return Me.ExecuteNonQueryInternal(Command, False, String.Empty)
       End Function

       Public Overrides Function ExecuteScalar(ByVal QueryInfo As QueryInformation) As Object
           Dim loCommand As DbCommand = Me.CreateDbCommand(QueryInfo)
           Return Me.ExecuteScalarInternal(loCommand, QueryInfo.IsTransactional, QueryInfo.TransactionKey)
       End Function

       Public Overrides Function ExecuteScalar(ByVal Statement As String) As Object
           Dim loCommand As DbCommand = Me.CreateBlankDbCommand
           loCommand.CommandText = Statement
           Return Me.ExecuteScalarInternal(loCommand, False, String.Empty)
       End Function

       Public Overrides Function ExecuteScalar(ByVal Command As DbCommand) As Object
           Return Me.ExecuteScalarInternal(Command, False, String.Empty)
       End Function

	''' <summary>
	''' Builds a stored-procedure command from the wrapped source and dispatches on ExecutionType.
	''' The non-query path returns the affected-row count boxed as Object, the scalar path returns
	''' its value, and GetDataTable returns a DataTable. Any other type throws.
	''' </summary>
	Public Overrides Function ExecuteStoredProcedure(ByVal SprocName As String, ByVal ExecutionType As DbCommandExecutionType, ByVal ParamArray Parameters() As DbParameter) As Object
		Dim loCommand As DbCommand

		' Create the command
		loCommand = Me.CreateBlankDbCommand
		loCommand.CommandText = SprocName
		loCommand.CommandType = CommandType.StoredProcedure
		' A Nothing parameter array leaves the command with no parameters.
		If Parameters IsNot Nothing Then loCommand.Parameters.AddRange(Parameters)

		Select Case ExecutionType
			Case DbCommandExecutionType.ExecuteNonQuery
				Return Me.ExecuteNonQueryInternal(loCommand, False, String.Empty)
			Case DbCommandExecutionType.ExecuteScalar
				Return Me.ExecuteScalarInternal(loCommand, False, String.Empty)
			Case DbCommandExecutionType.GetDataTable
				Return Me.GetDataTableInternal(loCommand, False, String.Empty)
			Case Else
				Throw New Exception("The selected ExecutionType is not supported.")
		End Select
	End Function

       Public Overrides Function GetDataSet(ByVal Command As DbCommand) As DataSet
           Return Me.GetDataSetInternal(Command, False, String.Empty)
       End Function

	Public Overrides Function GetDataTable(ByVal QueryInfo As QueryInformation, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
		Dim loCommand As DbCommand = Me.CreateDbCommand(QueryInfo)
		Return Me.GetDataTableInternal(loCommand, QueryInfo.IsTransactional, QueryInfo.TransactionKey)
	End Function

	Public Overrides Function GetDataTable(ByVal Statement As String, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
		Dim loCommand As DbCommand = Me.CreateBlankDbCommand
		loCommand.CommandText = Statement
		Return Me.GetDataTableInternal(loCommand, False, String.Empty)
	End Function

       Public Overrides Function GetDataTable(ByVal Command As DbCommand, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
           Return Me.GetDataTableInternal(Command, False, String.Empty)
       End Function

	''' <summary>
	''' Reports the remote data source key, not a database name read from a connection.
	''' </summary>
	Public Overrides Function GetDatabaseName() As String
		Return _RemoteDataSourceKey
       End Function

       Public Overrides Function GetNativeDbType(ByVal Parameter As DbParameter) As Integer
           Return _DataSource.GetNativeDbType(Parameter)
       End Function

	''' <summary>
	''' Row updates are handed to the wrapped source, passing QueryInfo and both handlers through.
	''' </summary>
	Protected Overrides Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler, ByVal RecreateCommand As Boolean) As Integer
		Return _DataSource.UpdateRow(QueryInfo, RowToUpdate, ConcurrencyHandler, RowErrorHandler)
	End Function

	Public Overrides Sub SetParameterNativeType(ByVal Parameter As DbParameter, ByVal NativeDbType As Integer)
		_DataSource.SetParameterNativeType(Parameter, NativeDbType)
       End Sub
#End Region
#End Region

#Region "Public Properties"
       Public ReadOnly Property DataSource() As DbDataSourceItem
           Get
               Return _DataSource
           End Get
       End Property

       ''' <summary>
       ''' Must be exactly 24 bytes for Triple DES: 24 bytes are accepted and 16 are rejected.
       ''' Nothing is allowed and clears the stored key.
       ''' </summary>
       Public Property EncryptionKey() As Byte()
           Get
               Return _EncryptionKey
           End Get
           Set(ByVal Value() As Byte)
               If (Value IsNot Nothing) AndAlso (Value.Length <> 24) Then
                   Throw New InvalidOperationException("The EncryptionKey must have a length of 24.")
               Else
                   _EncryptionKey = Value
               End If
               Me.CreateCryptoProvider()
           End Set
       End Property

       ''' <summary>
       ''' Must be exactly 8 bytes, the Triple DES block size. Nothing is accepted.
       ''' </summary>
       Public Property EncryptionVector() As Byte()
           Get
               Return _EncryptionVector
           End Get
           Set(ByVal Value() As Byte)
               If (Value IsNot Nothing) AndAlso (Value.Length <> 8) Then
                   Throw New InvalidOperationException("The EncryptionVector must have a length of 8.")
               Else
                   _EncryptionVector = Value
               End If
               Me.CreateCryptoProvider()
           End Set
       End Property

       ''' <summary>
       ''' Read separately when the writer is built, when it is flushed and when the reply is read,
       ''' so change it only between requests.
       ''' </summary>
       Public Property IsCompressed() As Boolean
           Get
               Return _IsCompressed
           End Get
           Set(ByVal Value As Boolean)
               _IsCompressed = Value
           End Set
       End Property

	''' <summary>
	''' When True, EncryptionKey and EncryptionVector must both be set first, or every request fails
	''' with InvalidOperationException before anything is sent.
	''' </summary>
	Public Property IsEncrypted() As Boolean
		Get
			Return _IsEncrypted
		End Get
		Set(ByVal Value As Boolean)
			_IsEncrypted = Value
		End Set
       End Property

	''' <summary>
	''' Applied to each request attempt when non-null. Otherwise HttpWebRequest uses its default
	''' proxy handling.
	''' </summary>
	Public Property Proxy() As IWebProxy
		Get
			Return _Proxy
		End Get
		Set(ByVal Value As IWebProxy)
			_Proxy = Value
		End Set
	End Property

	''' <summary>
	''' Affects only params built after the change, since each Execute method reads the current
	''' value.
	''' </summary>
	Public Property RemoteDataSourceKey() As String
		Get
			Return _RemoteDataSourceKey
		End Get
		Set(ByVal Value As String)
			_RemoteDataSourceKey = Value
		End Set
	End Property

       Public Overrides ReadOnly Property SupportsIncrementalBlobRetrieval() As Boolean
           Get
               Return True
           End Get
       End Property
#End Region
End Class
