''' <summary>
''' The command that a request asks of the Enterprise Server (written to the request as a Byte).
''' </summary>
Public Enum RemoteDataSourceCommand As Byte
	GetDataTable
	ExecuteNonQuery
	ExecuteReader
	ExecuteScalar
	TransactionAction
	GetDataSet
	ExecuteStreamingReader
End Enum

''' <summary>
''' What a TransactionAction request does to the transaction on the Enterprise Server.
''' </summary>
Public Enum TransactionAction As Byte
	Begin
	Commit
	Rollback
End Enum
