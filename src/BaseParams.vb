''' <summary>
''' What a request carries to the Enterprise Server after its header: the requesting data source key and the
''' command to run on the remote data source.
''' </summary>
Public MustInherit Class BaseParams

#Region "Constructors"
	''' <summary>
	''' The six Execute subclasses below only forward to this constructor, so they differ from one
	''' another by type alone.
	''' </summary>
	Protected Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		Me.Command = Command
		Me.RemoteDataSource = RemoteDataSource
	End Sub
#End Region

#Region "Public Properties"
	Public ReadOnly Property Command As DbCommandDescriptor
	''' <summary>
	''' WriteDataToStream does not write this key; only the requesting key and the command go into
	''' the stream.
	''' </summary>
	Public ReadOnly Property RemoteDataSource As String
#End Region

#Region "Methods"
	''' <summary>
	''' The order is fixed: the requesting key as a length-prefixed string, then the command's
	''' fields. The server reads them in this order, skipping the requesting key before it rebuilds
	''' the command with DbCommandDescriptor.CreateFromStream.
	''' </summary>
	Public Overridable Sub WriteDataToStream(ByVal Writer As BinaryWriter, ByVal requestDataSourceKey As String)
		Writer.Write(requestDataSourceKey)
		Command.WriteDataToStream(Writer)
	End Sub
#End Region

End Class

Public Class ExecuteNonQueryParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

Public Class ExecuteReaderParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

Public Class ExecuteScalarParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

Public Class ExecuteDataTableParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

Public Class ExecuteDataSetParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

Public Class ExecuteStreamingReaderParams
	Inherits BaseParams

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSource As String)
		MyBase.New(Command, RemoteDataSource)
	End Sub
End Class

''' <summary>
''' Begins, commits or rolls back a transaction on the Enterprise Server; it runs no command, so its command is
''' empty and has no timeout.
''' </summary>
Public Class TransactionActionParams
	Inherits BaseParams

#Region "Module Variables"
	Private _TransactionKey As String
	Private _Action As TransactionAction
	Private _IsoLevel As IsolationLevel
#End Region

#Region "Constructors"
	Public Sub New(ByVal RemoteDataSource As String, ByVal TransactionKey As String, ByVal Action As TransactionAction, ByVal IsoLevel As IsolationLevel)
		' The empty descriptor still writes a full command: empty text, CommandType Text, timeout
		' 0, not transactional and zero parameters. The transaction fields then follow at a fixed
		' place after it.
		MyBase.New(New DbCommandDescriptor, RemoteDataSource)
		_TransactionKey = TransactionKey
		_Action = Action
		_IsoLevel = IsoLevel
	End Sub
#End Region

#Region "Methods"
	Public Overrides Sub WriteDataToStream(ByVal Writer As BinaryWriter, ByVal requestDataSourceKey As String)
		' The base part comes first, so the transaction key, action and isolation level follow the
		' command, and the server reads them in that order once the command is read.
		MyBase.WriteDataToStream(Writer, requestDataSourceKey)
		Writer.Write(_TransactionKey)
		' The action is written as one byte, matching TransactionAction As Byte. The isolation
		' level is written as an Int32, which the server reads only for Begin.
		Writer.Write(CByte(_Action))
		Writer.Write(CInt(_IsoLevel))
	End Sub
#End Region

End Class
