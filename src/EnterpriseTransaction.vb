#Region ".NET Namespace Imports"
Imports System.Data
Imports System.Data.Common
#End Region

#Region "Namespace Imports"
#Region "StrataFrame Imports"

#End Region
#End Region

Public Class EnterpriseTransaction
	Inherits System.Data.Common.DbTransaction

#Region "Module Variables"
	Private _IsoLevel As IsolationLevel
	Private _Parent As EnterpriseDataSourceItem
	Private _ParentConnection As EnterpriseConnection
	''' <summary>
	''' Key that identifies this transaction to the server. It is sent with Begin, Commit and
	''' Rollback, so all three act on the same remote transaction.
	''' </summary>
	Private _TransactionKey As String
#End Region

#Region "Constructors"
	Friend Sub New(ByVal parent As EnterpriseDataSourceItem, ByVal parentConnection As EnterpriseConnection, ByVal transKey As String, ByVal isoLevel As IsolationLevel)
		_Parent = parent
		_ParentConnection = parentConnection
		_TransactionKey = transKey
		_IsoLevel = isoLevel
	End Sub
#End Region

#Region "Public Methods"
#Region "Properties"
	''' <summary>
	''' Returns the EnterpriseConnection created alongside this transaction, whose only state is its
	''' open flag.
	''' </summary>
	Protected Overrides ReadOnly Property DbConnection() As System.Data.Common.DbConnection
		Get
			Return _ParentConnection
		End Get
	End Property

       Public Overrides ReadOnly Property IsolationLevel() As System.Data.IsolationLevel
           Get
               Return _IsoLevel
           End Get
       End Property


#End Region

#Region "Methods"
	''' <summary>
	''' Called by the data source item right after construction. It sends a Begin action with the
	''' isolation level chosen at creation and turns an error reported by the server into an
	''' EnterpriseDataSourceException.
	''' </summary>
	Friend Sub TransactionBegin()
           Try
               Dim loParams = New TransactionActionParams(_Parent.RemoteDataSourceKey, _TransactionKey, TransactionAction.Begin, _IsoLevel)
               Dim loResults = CType(_Parent.SendRequest(loParams, RemoteDataSourceCommand.TransactionAction), TransactionActionResults)

               If loResults.ExceptionThrown Then Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
           Catch ex As Exception
               ' Rethrows the exception unchanged, keeping the original stack trace.
               Throw
           End Try
       End Sub

       Public Overrides Sub Commit()
           Try
               ' Commit and Rollback send Unspecified as the isolation level, since only Begin
               ' uses it. IsolationLevel still reports the level given at construction.
               Dim loParams = New TransactionActionParams(_Parent.RemoteDataSourceKey, _TransactionKey, TransactionAction.Commit, System.Data.IsolationLevel.Unspecified)
               Dim loResults = CType(_Parent.SendRequest(loParams, RemoteDataSourceCommand.TransactionAction), TransactionActionResults)

               ' The server reports a failed commit inside the results, so it is raised here as an
               ' exception rather than returning quietly.
               If loResults.ExceptionThrown Then Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
           Catch ex As Exception
               Throw
           End Try
       End Sub

       Public Overrides Sub Rollback()
           Try
               Dim loParams = New TransactionActionParams(_Parent.RemoteDataSourceKey, _TransactionKey, TransactionAction.Rollback, System.Data.IsolationLevel.Unspecified)
               Dim loResults = CType(_Parent.SendRequest(loParams, RemoteDataSourceCommand.TransactionAction), TransactionActionResults)

               If loResults.ExceptionThrown Then Throw New EnterpriseDataSourceException(loResults.ExceptionObject)
           Catch ex As Exception
               Throw
           End Try
       End Sub
#End Region
#End Region
End Class
