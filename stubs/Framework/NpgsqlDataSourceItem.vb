' Stand-in for the application framework's data source item of a database server: PostgreSQL through Npgsql
' stands in for it. It gives the SQL dialect (blank commands, parameters, native types).

Namespace Data

	Public Class NpgsqlDataSourceItem
		Inherits DbDataSourceItem

#Region "Constructors"
		Public Sub New(ByVal DataSourceKey As String, ByVal ConnectionString As String)
			MyBase.New(DataSourceKey, ConnectionString)
		End Sub
#End Region

#Region "Creators"
		Public Overrides Function CreateBlankDbCommand() As DbCommand
			Return New NpgsqlCommand
		End Function

		Public Overrides Function CreateBlankDbConnection() As DbConnection
			Return New NpgsqlConnection
		End Function

		Public Overrides Function CreateBlankDbDataAdapter() As DbDataAdapter
			Return New NpgsqlDataAdapter
		End Function

		Public Overrides Function CreateBlankDbParameter() As DbParameter
			Return New NpgsqlParameter
		End Function
#End Region

#Region "Methods"
		Public Overrides Function GetNativeDbType(ByVal Parameter As DbParameter) As Integer
			Return CType(Parameter, NpgsqlParameter).NpgsqlDbType
		End Function

		Public Overrides Sub SetParameterNativeType(ByVal Parameter As DbParameter, ByVal NativeDbType As Integer)
			CType(Parameter, NpgsqlParameter).NpgsqlDbType = CType(NativeDbType, NpgsqlTypes.NpgsqlDbType)
		End Sub
#End Region

	End Class

End Namespace
