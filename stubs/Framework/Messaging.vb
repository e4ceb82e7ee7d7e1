' Stand-in for the application framework's message window: it writes the title and text to the console's
' error stream.

Namespace Messaging

	Public Enum MessagingIcon
		Information
		[Error]
	End Enum

	Public Class MessageItem
#Region "Public Properties"
		Public Property IsHTML As Boolean
		Public Property MessageIcon As MessagingIcon
		Public Property Title As String
		Public Property Text As String
#End Region
	End Class

	Public Class MessageForm
		Public Shared Sub ShowMessage(ByVal Item As MessageItem)
			Console.Error.WriteLine(Item.Title & ": " & Item.Text)
		End Sub
	End Class

End Namespace
