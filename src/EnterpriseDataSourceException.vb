''' <summary>
''' An exception that the Enterprise Server caught while it ran a command; its message is kept.
''' </summary>
Public Class EnterpriseDataSourceException
	Inherits Exception

	Public Sub New(ByVal ExceptionObject As Exception)
		MyBase.New(ExceptionObject.Message, ExceptionObject)
	End Sub
End Class

''' <summary>
''' A message that the Enterprise Server sent in place of results.
''' </summary>
Public Class EnterpriseServerMessageException
	Inherits Exception

	Public Sub New(ByVal Message As String)
		MyBase.New(Message)
	End Sub
End Class
