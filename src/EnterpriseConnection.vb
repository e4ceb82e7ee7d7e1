#Region ".NET Namespace Imports"
Imports System.Data
Imports System.Data.Common
#End Region

#Region "Namespace Imports"
#Region "StrataFrame Imports"

#End Region
#End Region

''' <summary>
''' Represents a connection to Enterprise
''' </summary>
Public Class EnterpriseConnection
	Inherits System.Data.Common.DbConnection

#Region "Module Variables"
	Private _Parent As EnterpriseDataSourceItem
	''' <summary>
	''' The only state this connection keeps: Open sets it and Close clears it, and State reads it
	''' back. No network connection is opened or closed here.
	''' </summary>
	Private _IsOpen As Boolean
#End Region

#Region "Constructors"
	Friend Sub New(ByVal parent As EnterpriseDataSourceItem)
		_Parent = parent
	End Sub
#End Region

#Region "Public Methods"
#Region "Properties"
	''' <summary>
	''' Connection details live on the parent data source item, so this getter and setter throw
	''' NotSupportedException, as the other connection metadata members do.
	''' </summary>
	Public Overrides Property ConnectionString() As String
		Get
			Throw New NotSupportedException("This operation is not supported.")
		End Get
		Set(ByVal value As String)
			Throw New NotSupportedException("This operation is not supported.")
		End Set
	End Property

	''' <summary>
	''' Commands are not created from this connection. The data source item builds them from its
	''' wrapped source and sends them itself.
	''' </summary>
	Protected Overrides Function CreateDbCommand() As DbCommand
		Throw New NotSupportedException("This operation is not supported.")
	End Function

	Public Overrides ReadOnly Property Database() As String
		Get
			Throw New NotSupportedException("This operation is not supported.")
		End Get
	End Property

	Public Overrides ReadOnly Property DataSource() As String
		Get
			Throw New NotSupportedException("This operation is not supported.")
		End Get
	End Property

	Public Overrides ReadOnly Property ServerVersion() As String
		Get
			Throw New NotSupportedException("This operation is not supported.")
		End Get
	End Property

	''' <summary>
	''' Reports Open between Open and Close and Closed at every other time, including before Open is
	''' first called.
	''' </summary>
	Public Overrides ReadOnly Property State() As ConnectionState
		Get
			If _IsOpen Then
				Return ConnectionState.Open
			Else
				Return ConnectionState.Closed
			End If
		End Get
	End Property

	''' <summary>
	''' Transactions are started through the data source item, which builds an EnterpriseTransaction
	''' around this connection, not through BeginTransaction.
	''' </summary>
	Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
		Throw New NotSupportedException("This operation is not supported.")
	End Function

#End Region

#Region "Methods"
	Public Overrides Sub Close()
		_IsOpen = False
	End Sub

	Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
		Throw New NotSupportedException("This operation is not supported.")
	End Sub

	''' <summary>
	''' Only sets the flag. The parent creates and opens one of these connections for each
	''' transaction before it sends the Begin request.
	''' </summary>
	Public Overrides Sub Open()
		_IsOpen = True
	End Sub
#End Region
#End Region
End Class
