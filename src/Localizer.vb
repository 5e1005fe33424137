''' <summary>
''' The texts of the language file beside the program, by entry number. aqc, aub and auc are other
''' names for GetEntry, Text and Caption.
''' </summary>
Public NotInheritable Class Localizer
	Private ReadOnly _entries As Dictionary(Of Integer, Entry)

	Public Sub New(ByVal path As String)
		_entries = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of Integer, Entry))(System.IO.File.ReadAllText(path))
	End Sub

	Public Function GetEntry(ByVal number As Integer) As Entry
		Return _entries(number)
	End Function

	Public Function aqc(ByVal number As Integer) As Entry
		Return GetEntry(number)
	End Function

	Public NotInheritable Class Entry
		Public Property Text As String
		Public Property Caption As String

		Public ReadOnly Property aub As String
			Get
				Return Text
			End Get
		End Property

		Public ReadOnly Property auc As String
			Get
				Return Caption
			End Get
		End Property
	End Class
End Class
