' Stand-in for the application framework's DbDataSourceItem: only the members that the library calls, with
' the plainest bodies. An item's own executions run through its three delegates.

Namespace Data

	Public MustInherit Class DbDataSourceItem

#Region "Delegates"
		Public Delegate Function ExecuteNonQueryDelegate(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As Integer
		Public Delegate Function ExecuteReaderDelegate(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As IDataReader
		Public Delegate Function ExecuteScalarDelegate(ByVal Command As DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As Object
#End Region

#Region "Module Variables"
		Private _ExecuteNonQuery As ExecuteNonQueryDelegate
		Private _ExecuteReader As ExecuteReaderDelegate
		Private _ExecuteScalar As ExecuteScalarDelegate
#End Region

#Region "Constructors"
		Public Sub New(ByVal DataSourceKey As String, ByVal ConnectionString As String)
			Me.DataSourceKey = DataSourceKey
			Me.ConnectionString = ConnectionString
		End Sub
#End Region

#Region "Public Properties"
		Public Property ConnectionString As String
		Public ReadOnly Property DataSourceKey As String
		Public ReadOnly Property Transactions As New Dictionary(Of String, DbTransaction)

		Public Overridable ReadOnly Property SupportsIncrementalBlobRetrieval() As Boolean
			Get
				Return False
			End Get
		End Property
#End Region

#Region "Transactions"
		Public Sub TransactionBegin(ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
			Dim loTransaction As DbTransaction = Nothing
			Dim loConnection As DbConnection = Nothing

			Me.CreateTransactionAndConnection(loTransaction, loConnection, TransactionKey, IsoLevel)
			Transactions.Add(TransactionKey, loTransaction)
		End Sub

		Public Sub TransactionCommit(ByVal TransactionKey As String)
			Me.TransactionEnd(TransactionKey, True)
		End Sub

		Public Sub TransactionRollback(ByVal TransactionKey As String)
			Me.TransactionEnd(TransactionKey, False)
		End Sub

		Private Sub TransactionEnd(ByVal TransactionKey As String, ByVal Commit As Boolean)
			Dim loTransaction As DbTransaction = Transactions(TransactionKey)
			Dim loConnection As DbConnection = loTransaction.Connection

			If Commit Then loTransaction.Commit() Else loTransaction.Rollback()
			loConnection.Close()
			Transactions.Remove(TransactionKey)
		End Sub

		Protected Overridable Sub CreateTransactionAndConnection(ByRef Transaction As DbTransaction, ByRef Connection As DbConnection, ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
			Connection = Me.CreateBlankDbConnection
			Connection.ConnectionString = Me.ConnectionString
			Connection.Open()
			Transaction = Connection.BeginTransaction(IsoLevel)
		End Sub
#End Region

#Region "Protected Methods"
		Protected Sub SetInternalExecuteNonQuery(ByVal DataSource As DbDataSourceItem, ByVal Method As ExecuteNonQueryDelegate)
			If DataSource IsNot Nothing Then DataSource._ExecuteNonQuery = Method
		End Sub

		Protected Sub SetInternalExecuteReader(ByVal DataSource As DbDataSourceItem, ByVal Method As ExecuteReaderDelegate)
			If DataSource IsNot Nothing Then DataSource._ExecuteReader = Method
		End Sub

		Protected Sub SetInternalExecuteScalar(ByVal DataSource As DbDataSourceItem, ByVal Method As ExecuteScalarDelegate)
			If DataSource IsNot Nothing Then DataSource._ExecuteScalar = Method
		End Sub

		Protected Sub DebugCommand(ByVal Command As DbCommand)
			Debug.WriteLine(Command.CommandText)
		End Sub

		''' <summary>
		''' Saves the row by its RowState with an INSERT, UPDATE or DELETE keyed on the primary key field.
		''' </summary>
		Protected Overridable Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler, ByVal RecreateCommand As Boolean) As Integer
			Dim loCommand As DbCommand = Me.CreateBlankDbCommand
			Dim loColumns = RowToUpdate.Table.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> QueryInfo.PrimaryKeyField)
			Dim lsWhere As String = " WHERE " & QueryInfo.PrimaryKeyField & " = @pk"

			Select Case RowToUpdate.RowState
				Case DataRowState.Added
					loCommand.CommandText = "INSERT INTO " & QueryInfo.TableName & " (" & String.Join(", ", loColumns.Select(Function(c) c.ColumnName)) & ") VALUES (" & String.Join(", ", loColumns.Select(Function(c) "@" & c.ColumnName)) & ")"
				Case DataRowState.Modified
					loCommand.CommandText = "UPDATE " & QueryInfo.TableName & " SET " & String.Join(", ", loColumns.Select(Function(c) c.ColumnName & " = @" & c.ColumnName)) & lsWhere
				Case DataRowState.Deleted
					loCommand.CommandText = "DELETE FROM " & QueryInfo.TableName & lsWhere
				Case Else
					Return 0
			End Select

			If RowToUpdate.RowState <> DataRowState.Added Then Me.AddParameter(loCommand, "pk", RowToUpdate(QueryInfo.PrimaryKeyField, DataRowVersion.Original))
			If RowToUpdate.RowState <> DataRowState.Deleted Then
				For Each loColumn In loColumns
					Me.AddParameter(loCommand, loColumn.ColumnName, RowToUpdate(loColumn))
				Next
			End If

			Return _ExecuteNonQuery(loCommand, QueryInfo.IsTransactional, QueryInfo.TransactionKey)
		End Function

		Private Sub AddParameter(ByVal Command As DbCommand, ByVal Name As String, ByVal Value As Object)
			Dim loParameter As DbParameter = Me.CreateBlankDbParameter

			loParameter.ParameterName = Name
			loParameter.Value = Value
			Command.Parameters.Add(loParameter)
		End Sub
#End Region

#Region "Creators"
		Public MustOverride Function CreateBlankDbCommand() As DbCommand
		Public MustOverride Function CreateBlankDbConnection() As DbConnection
		Public MustOverride Function CreateBlankDbDataAdapter() As DbDataAdapter
		Public MustOverride Function CreateBlankDbParameter() As DbParameter

		Public Overridable Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As DbCommand
			Dim loCommand As DbCommand = Me.CreateBlankDbCommand

			loCommand.CommandText = "SELECT * FROM " & QueryInfo.TableName
			Return loCommand
		End Function

		Private Function CreateDbCommand(ByVal Statement As String) As DbCommand
			Dim loCommand As DbCommand = Me.CreateBlankDbCommand

			loCommand.CommandText = Statement
			Return loCommand
		End Function
#End Region

#Region "Methods"
		Public Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler) As Integer
			Return Me.UpdateRow(QueryInfo, RowToUpdate, ConcurrencyHandler, RowErrorHandler, False)
		End Function

		Public Function ExecuteReader(ByVal Command As DbCommand) As IDataReader
			Return _ExecuteReader(Command, False, String.Empty)
		End Function

		Public Overridable Function ExecuteNonQuery(ByVal QueryInfo As QueryInformation) As Integer
			Return _ExecuteNonQuery(Me.CreateDbCommand(QueryInfo), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
		End Function

		Public Overridable Function ExecuteNonQuery(ByVal Statement As String) As Integer
			Return Me.ExecuteNonQuery(Me.CreateDbCommand(Statement))
		End Function

		Public Overridable Function ExecuteNonQuery(ByVal Command As DbCommand) As Integer
			Return _ExecuteNonQuery(Command, False, String.Empty)
		End Function

		Public Overridable Function ExecuteScalar(ByVal QueryInfo As QueryInformation) As Object
			Return _ExecuteScalar(Me.CreateDbCommand(QueryInfo), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
		End Function

		Public Overridable Function ExecuteScalar(ByVal Statement As String) As Object
			Return Me.ExecuteScalar(Me.CreateDbCommand(Statement))
		End Function

		Public Overridable Function ExecuteScalar(ByVal Command As DbCommand) As Object
			Return _ExecuteScalar(Command, False, String.Empty)
		End Function

		Public Overridable Function ExecuteStoredProcedure(ByVal SprocName As String, ByVal ExecutionType As DbCommandExecutionType, ByVal ParamArray Parameters() As DbParameter) As Object
			Dim loCommand As DbCommand = Me.CreateDbCommand(SprocName)

			loCommand.CommandType = CommandType.StoredProcedure
			loCommand.Parameters.AddRange(Parameters)
			Select Case ExecutionType
				Case DbCommandExecutionType.ExecuteNonQuery
					Return Me.ExecuteNonQuery(loCommand)
				Case DbCommandExecutionType.ExecuteScalar
					Return Me.ExecuteScalar(loCommand)
				Case Else
					Return Me.GetDataTable(loCommand, Nothing)
			End Select
		End Function

		Public Overridable Function GetDataTable(ByVal QueryInfo As QueryInformation, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
			Return Me.LoadTable(_ExecuteReader(Me.CreateDbCommand(QueryInfo), QueryInfo.IsTransactional, QueryInfo.TransactionKey))
		End Function

		Public Overridable Function GetDataTable(ByVal Statement As String, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
			Return Me.GetDataTable(Me.CreateDbCommand(Statement), CallBack)
		End Function

		Public Overridable Function GetDataTable(ByVal Command As DbCommand, ByVal CallBack As Global.Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
			Return Me.LoadTable(Me.ExecuteReader(Command))
		End Function

		Public Overridable Function GetDataSet(ByVal Command As DbCommand) As DataSet
			Dim loSet As New DataSet

			loSet.Tables.Add(Me.GetDataTable(Command, Nothing))
			Return loSet
		End Function

		Public Overridable Function GetStreamingReader(ByVal Command As DbCommand) As IExecuteStreamingReaderReader
			Throw New NotSupportedException("This data source has no streaming reader.")
		End Function

		Public Overridable Function GetDatabaseName() As String
			Using loConnection As DbConnection = Me.CreateBlankDbConnection
				loConnection.ConnectionString = Me.ConnectionString
				Return loConnection.Database
			End Using
		End Function

		Public Overridable Function GetNativeDbType(ByVal Parameter As DbParameter) As Integer
			Return Parameter.DbType
		End Function

		Public Overridable Sub SetParameterNativeType(ByVal Parameter As DbParameter, ByVal NativeDbType As Integer)
			Parameter.DbType = CType(NativeDbType, DbType)
		End Sub

		Public Overridable Sub EndUpdateCommandCaching(ByVal UpdatingTable As DataTable, ByVal Transactional As Boolean)
		End Sub

		Private Function LoadTable(ByVal Reader As IDataReader) As DataTable
			Dim loTable As New DataTable

			loTable.Load(Reader)
			Return loTable
		End Function
#End Region

	End Class

End Namespace
