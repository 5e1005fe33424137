''' <summary>
''' The texts of the language file beside the program, by entry number.
''' </summary>
Public NotInheritable Class Localizer
	Private ReadOnly _entries As Dictionary(Of Integer, Entry)

	Public Sub New(ByVal path As String)
		_entries = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of Integer, Entry))(System.IO.File.ReadAllText(path))
	End Sub

	Public Function GetEntry(ByVal number As Integer) As Entry
		Return _entries(number)
	End Function

	Public NotInheritable Class Entry
		Public Property Text As String
		Public Property Caption As String
	End Class
End Class
