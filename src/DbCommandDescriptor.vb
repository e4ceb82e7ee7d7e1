''' <summary>
''' Describes a command so that the Enterprise Server can rebuild it: its text, type, timeout, transaction and
''' parameters.
''' </summary>
Public Class DbCommandDescriptor

#Region "Constructors"
	''' <summary>
	''' Text, type and timeout are copied from the command, and each parameter is described through
	''' the data source, which supplies its native type code. The DbCommand itself is not kept.
	''' </summary>
	Public Sub New(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String, ByVal DataSource As DbDataSourceItem)
		CommandText = Command.CommandText
		CommandType = Command.CommandType
		CommandTimeout = Command.CommandTimeout
		Me.IsTransactional = IsTransactional
		Me.TransactionKey = TransactionKey

		For Each loParameter As DbParameter In Command.Parameters
			Parameters.Add(New DbParameterDescriptor(loParameter, DataSource))
		Next
	End Sub

	''' <summary>
	''' An empty command without a timeout, as a request that runs no command carries.
	''' </summary>
	Public Sub New()
	End Sub
#End Region

#Region "Public Properties"
	Public Property CommandText As String = String.Empty
	Public Property CommandType As CommandType = CommandType.Text
	''' <summary>
	''' The default is zero, which is what the parameterless constructor leaves for a request that
	''' runs no command.
	''' </summary>
	Public Property CommandTimeout As Integer
	Public Property IsTransactional As Boolean
	Public Property TransactionKey As String = String.Empty
	Public ReadOnly Property Parameters As New List(Of DbParameterDescriptor)
#End Region

#Region "Methods"
	Friend Sub WriteDataToStream(ByVal Writer As BinaryWriter)
		Writer.Write(CommandText)
		Writer.Write(CInt(CommandType))
		Writer.Write(CommandTimeout)
		Writer.Write(IsTransactional)
		Writer.Write(TransactionKey)
		' The count comes before the parameters so that CreateFromStream can loop that many times.
		' The fields are written in exactly the order it reads them.
		Writer.Write(Parameters.Count)

		For Each loParameter In Parameters
			loParameter.WriteDataToStream(Writer)
		Next
	End Sub

	Friend Shared Function CreateFromStream(ByVal Reader As BinaryReader) As DbCommandDescriptor
		' Object initializer members are assigned in the order listed, so these reads follow the
		' write order. CommandType is converted implicitly from the Int32 that is read.
		Dim loDescriptor As New DbCommandDescriptor With {.CommandText = Reader.ReadString, .CommandType = Reader.ReadInt32, .CommandTimeout = Reader.ReadInt32, .IsTransactional = Reader.ReadBoolean, .TransactionKey = Reader.ReadString}

		For liIndex As Integer = 1 To Reader.ReadInt32
			loDescriptor.Parameters.Add(DbParameterDescriptor.CreateFromStream(Reader))
		Next
		Return loDescriptor
	End Function
#End Region

End Class
