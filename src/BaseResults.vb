''' <summary>
''' The Enterprise Server's reply: the exception that it caught, or the output parameters and the results.
''' </summary>
Public MustInherit Class BaseResults

#Region "Module Variables"
	''' <summary>
	''' ReadFromStream fills this list. GetOutputParameters hands out this same list, not a copy, so
	''' the server side adds to it directly.
	''' </summary>
	Private _OutputParameters As New List(Of DbParameterDescriptor)
#End Region

#Region "Public Properties"
	''' <summary>
	''' A non-null value makes WriteDataToStream send only the type name and message, leaving out
	''' the output parameters and the result.
	''' </summary>
	Public Property ExceptionObject As Exception

	Public ReadOnly Property ExceptionThrown As Boolean
		Get
			Return ExceptionObject IsNot Nothing
		End Get
	End Property
#End Region

#Region "Methods"
	Public Function GetOutputParameters() As List(Of DbParameterDescriptor)
		Return _OutputParameters
	End Function

	''' <summary>
	''' Writes the reply as CreateFromStream reads it (the Enterprise Server's side).
	''' </summary>
	Friend Sub WriteDataToStream(ByVal Writer As BinaryWriter)
		' Results, not a message from the server
		Writer.Write(False)
		' The second flag is True when only the exception's type name and message follow, so its
		' stack trace and inner exception are not sent.
		Writer.Write(ExceptionThrown)

		If ExceptionThrown Then
			Writer.Write(ExceptionObject.GetType.FullName)
			Writer.Write(ExceptionObject.Message)
		Else
			' The count goes first, so ReadFromStream knows how many parameter descriptors to read
			' before it hands the rest to ReadResult.
			Writer.Write(_OutputParameters.Count)
			For Each loParameter In _OutputParameters
				loParameter.WriteDataToStream(Writer)
			Next
			' Subclasses append their result last. The base writes nothing here, so a
			' TransactionActionResults reply ends after the parameter list.
			Me.WriteResult(Writer)
		End If
	End Sub

	Protected Overridable Sub WriteResult(ByVal Writer As BinaryWriter)
	End Sub

	Protected Overridable Sub ReadResult(ByVal Reader As BinaryReader)
	End Sub

	''' <summary>
	''' This mirrors WriteDataToStream: a message flag, an exception flag, then either the type name
	''' and message, or the parameter count, the parameters and the subclass's result. Any change in
	''' order shifts every read that follows.
	''' </summary>
	Protected Shared Function ReadFromStream(Of T As {BaseResults, New})(ByVal Reader As BinaryReader) As T
		' The new object is held as BaseResults, and through that the private list and the
		' protected ReadResult are reached on it.
		Dim loResults As BaseResults = New T

		' A True first flag means the server sent a message instead of results, as it does for an
		' undefined remote data source key; the message is thrown at once, not stored in
		' ExceptionObject.
		If Reader.ReadBoolean Then Throw New EnterpriseServerMessageException(Reader.ReadString)

		If Reader.ReadBoolean Then
			loResults.ExceptionObject = CreateException(Reader.ReadString, Reader.ReadString)
		Else
			' The upper bound is read from the stream once, when the loop starts; a count of 0
			' runs no iterations.
			For liIndex As Integer = 1 To Reader.ReadInt32
				loResults._OutputParameters.Add(DbParameterDescriptor.CreateFromStream(Reader))
			Next
			loResults.ReadResult(Reader)
		End If
		' The cast cannot fail, because the object was created as T.
		Return CType(loResults, T)
	End Function

	' Rebuilds the server's exception from its type name and message, as a plain Exception where that type
	' can't be made here.
	Private Shared Function CreateException(ByVal TypeName As String, ByVal Message As String) As Exception
		Try
			' System.InvalidOperationException comes back as that type. A name that Type.GetType
			' cannot resolve without an assembly qualifier gives Nothing, and a type with no
			' String constructor has no matching constructor; in both cases CreateInstance throws,
			' and the Catch returns a plain Exception with the same message.
			Return CType(Activator.CreateInstance(Type.GetType(TypeName), Message), Exception)
		Catch
			Return New Exception(Message)
		End Try
	End Function
#End Region

End Class

Public Class ExecuteNonQueryResults
	Inherits BaseResults

	Public Property RecordsAffected As Integer

	''' <summary>
	''' None of the CreateFromStream methods use DataSourceKey.
	''' </summary>
	Public Shared Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteNonQueryResults
		Return ReadFromStream(Of ExecuteNonQueryResults)(Reader)
	End Function

	Protected Overrides Sub WriteResult(ByVal Writer As BinaryWriter)
		Writer.Write(RecordsAffected)
	End Sub

	Protected Overrides Sub ReadResult(ByVal Reader As BinaryReader)
		RecordsAffected = Reader.ReadInt32
	End Sub
End Class

Public Class ExecuteScalarResults
	Inherits BaseResults

	Public Property ReturnValue As Object

	Public Shared Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteScalarResults
		Return ReadFromStream(Of ExecuteScalarResults)(Reader)
	End Function

	''' <summary>
	''' The scalar uses the same typed value encoding as parameter values. A query with no rows
	''' gives Nothing (TypeCode.Empty), and a SQL NULL gives DBNull.Value.
	''' </summary>
	Protected Overrides Sub WriteResult(ByVal Writer As BinaryWriter)
		DbParameterDescriptor.WriteValue(Writer, ReturnValue)
	End Sub

	Protected Overrides Sub ReadResult(ByVal Reader As BinaryReader)
		ReturnValue = DbParameterDescriptor.ReadValue(Reader)
	End Sub
End Class

Public Class TransactionActionResults
	Inherits BaseResults

	Public Shared Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As TransactionActionResults
		Return ReadFromStream(Of TransactionActionResults)(Reader)
	End Function
End Class

''' <summary>
''' The result sets of a command; they travel as XML with their schema.
''' </summary>
Public Class ExecuteDataSetResults
	Inherits BaseResults

	Public Property ReturnSet As DataSet

	Public Shared Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteDataSetResults
		Return ReadFromStream(Of ExecuteDataSetResults)(Reader)
	End Function

	Protected Overrides Sub WriteResult(ByVal Writer As BinaryWriter)
		Dim loXml As New StringWriter

		' WriteSchema embeds the column types, which ReadSchema on the reading side restores.
		' Writer.Write(String) length-prefixes the whole XML, so a single ReadString reads it
		' back.
		ReturnSet.WriteXml(loXml, XmlWriteMode.WriteSchema)
		Writer.Write(loXml.ToString)
	End Sub

	Protected Overrides Sub ReadResult(ByVal Reader As BinaryReader)
		ReturnSet = New DataSet
		ReturnSet.ReadXml(New StringReader(Reader.ReadString), XmlReadMode.ReadSchema)
		' AcceptChanges marks every loaded row Unchanged, so later change tracking starts from the
		' received data.
		ReturnSet.AcceptChanges()
	End Sub
End Class

Public Class ExecuteDataTableResults
	Inherits ExecuteDataSetResults

	Public ReadOnly Property ReturnTable As DataTable
		Get
			' Only the first result set is exposed; if the reply has no tables, Tables(0) throws.
			Return ReturnSet.Tables(0)
		End Get
	End Property

	Public Shared Shadows Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteDataTableResults
		Return ReadFromStream(Of ExecuteDataTableResults)(Reader)
	End Function
End Class

Public Class ExecuteReaderResults
	Inherits ExecuteDataSetResults

	Public ReadOnly Property ReturnReader As IDataReader
		Get
			' Each read of this property creates a new DataTableReader that starts again at the
			' first row of the first table.
			Return ReturnSet.CreateDataReader
		End Get
	End Property

	Public Shared Shadows Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteReaderResults
		Return ReadFromStream(Of ExecuteReaderResults)(Reader)
	End Function
End Class

Public Class ExecuteStreamingReaderResults
	Inherits ExecuteDataSetResults

	Public ReadOnly Property ReturnData As IExecuteStreamingReaderReader
		Get
			' DispatchProxy.Create builds an object that implements the interface and routes every
			' call to StreamingReader.Invoke. The cast through Object reaches that proxy's own
			' Reader field.
			Dim loReader = Reflection.DispatchProxy.Create(Of IExecuteStreamingReaderReader, StreamingReader)()

			' As with ReturnReader, each get makes a new proxy over a fresh reader.
			CType(CObj(loReader), StreamingReader).Reader = ReturnSet.CreateDataReader
			Return loReader
		End Get
	End Property

	Public Shared Shadows Function CreateFromStream(ByVal Reader As BinaryReader, ByVal DataSourceKey As String) As ExecuteStreamingReaderResults
		Return ReadFromStream(Of ExecuteStreamingReaderResults)(Reader)
	End Function

	''' <summary>
	''' Hands each call of the streaming reader on to a reader over the result sets.
	''' </summary>
	Private Class StreamingReader
		Inherits Reflection.DispatchProxy

		Friend Reader As IDataReader

		Protected Overrides Function Invoke(ByVal TargetMethod As Reflection.MethodInfo, ByVal Args() As Object) As Object
			Try
				' The interface's MethodInfo is invoked on the DataTableReader. This succeeds only
				' for methods that the reader's type has; otherwise Invoke throws.
				Return TargetMethod.Invoke(Reader, Args)
			Catch loEx As Reflection.TargetInvocationException
				' Rethrowing the inner exception gives the caller the reader's own exception
				' instead of the reflection wrapper.
				Throw loEx.InnerException
			End Try
		End Function
	End Class
End Class
