''' <summary>
''' Describes a parameter of a command so that the Enterprise Server can rebuild it, and carries the values of
''' the output parameters back.
''' </summary>
Public Class DbParameterDescriptor

#Region "Constructors"
	Public Sub New(ByVal Parameter As DbParameter, ByVal DataSource As DbDataSourceItem)
		ParameterName = Parameter.ParameterName
		Direction = Parameter.Direction
		NativeDbType = DataSource.GetNativeDbType(Parameter)
		Value = Parameter.Value
	End Sub

	Private Sub New()
	End Sub
#End Region

#Region "Public Properties"
	Public Property ParameterName As String
	Public Property Direction As ParameterDirection
	Public Property NativeDbType As Integer
	Public Property Value As Object
#End Region

#Region "Methods"
	Friend Sub WriteDataToStream(ByVal Writer As BinaryWriter)
		Writer.Write(ParameterName)
		Writer.Write(CInt(Direction))
		Writer.Write(NativeDbType)
		WriteValue(Writer, Value)
	End Sub

	Friend Shared Function CreateFromStream(ByVal Reader As BinaryReader) As DbParameterDescriptor
		Return New DbParameterDescriptor With {.ParameterName = Reader.ReadString, .Direction = Reader.ReadInt32, .NativeDbType = Reader.ReadInt32, .Value = ReadValue(Reader)}
	End Function

	''' <summary>
	''' Writes a value with its type: DBNull, a byte array, a DateTime, or any other value as invariant text.
	''' </summary>
	Friend Shared Sub WriteValue(ByVal Writer As BinaryWriter, ByVal Value As Object)
		Dim liCode As TypeCode = Convert.GetTypeCode(Value)

		If liCode = TypeCode.Object AndAlso Not TypeOf Value Is Byte() Then liCode = TypeCode.String
		Writer.Write(CByte(liCode))

		Select Case liCode
			Case TypeCode.Empty, TypeCode.DBNull
			Case TypeCode.Object
				Writer.Write(CType(Value, Byte()).Length)
				Writer.Write(CType(Value, Byte()))
			Case TypeCode.DateTime
				Writer.Write(CDate(Value).ToBinary)
			Case Else
				Writer.Write(Convert.ToString(Value, CultureInfo.InvariantCulture))
		End Select
	End Sub

	Friend Shared Function ReadValue(ByVal Reader As BinaryReader) As Object
		Dim liCode As TypeCode = Reader.ReadByte

		Select Case liCode
			Case TypeCode.Empty
				Return Nothing
			Case TypeCode.DBNull
				Return DBNull.Value
			Case TypeCode.Object
				Return Reader.ReadBytes(Reader.ReadInt32)
			Case TypeCode.DateTime
				Return DateTime.FromBinary(Reader.ReadInt64)
			Case Else
				Return Convert.ChangeType(Reader.ReadString, liCode, CultureInfo.InvariantCulture)
		End Select
	End Function
#End Region

End Class
