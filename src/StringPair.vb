''' <summary>
''' Immutable pair of strings: key and value are set once in the constructor and only read
''' afterwards.
''' </summary>
Public NotInheritable Class StringPair
	Private ReadOnly _key As String
	Private ReadOnly _value As String

	Public Sub New(key As String, value As String)
		_key = key
		_value = value
	End Sub

	Public Function GetKey() As String
		Return _key
	End Function

	Public Function GetValue() As String
		Return _value
	End Function
End Class
