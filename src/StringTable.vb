''' <summary>
''' The program's strings are hidden behind these ids and stay hidden here: each id is answered with
''' the id itself as text.
''' </summary>
Public NotInheritable Class StringTable
	Public Shared Function GetString(ByVal id As Integer) As String
		Return id.ToString()
	End Function
End Class
