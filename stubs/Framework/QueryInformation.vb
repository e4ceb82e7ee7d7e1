' Stand-in for the application framework's query description and the small types beside it: only what the
' library and its callers use.

Namespace Data

	Public Class QueryInformation
#Region "Public Properties"
		Public Property TableName As String
		Public Property PrimaryKeyField As String
		Public Property IsTransactional As Boolean
		Public Property TransactionKey As String = String.Empty
#End Region
	End Class

	Public Enum DbCommandExecutionType
		ExecuteNonQuery
		ExecuteScalar
		GetDataTable
	End Enum

	Public Delegate Sub ConcurrencyExceptionHandler(ByVal Row As DataRow)
	Public Delegate Sub AddRowErrorHandler(ByVal Row As DataRow, ByVal Message As String)

	''' <summary>
	''' A reader over the rows of a streamed command.
	''' </summary>
	Public Interface IExecuteStreamingReaderReader
		Inherits IDataReader
	End Interface

End Namespace
