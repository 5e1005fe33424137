''' <summary>
''' Holds the details of one release behind Get/Set method pairs: name, version, download URL,
''' notes, size and a mandatory flag. The constructor takes size as a Double and stores it through
''' CLng, which rounds half to even, so 1.5 becomes 2 and 2.5 also becomes 2. Notes default to an
''' empty string and size to zero. The mandatory flag starts False and changes only through
''' SetIsMandatory.
''' </summary>
Public NotInheritable Class ReleaseInfo
	Private _name As String
	Private _version As System.Version
	Private _downloadUrl As String
	Private _notes As String
	Private _size As Long
	Private _isMandatory As Boolean = False

	Public Sub New(ByVal name As String, ByVal version As System.Version, ByVal downloadUrl As String, Optional ByVal notes As String = "", Optional ByVal size As Double = 0)
		_name = name
		_version = version
		_downloadUrl = downloadUrl
		_notes = notes
		_size = CLng(size)
	End Sub

	Public Function GetName() As String
		Return _name
	End Function

	Public Sub SetName(ByVal value As String)
		_name = value
	End Sub

	Public Function GetVersion() As System.Version
		Return _version
	End Function

	Public Sub SetVersion(ByVal value As System.Version)
		_version = value
	End Sub

	Public Function GetDownloadUrl() As String
		Return _downloadUrl
	End Function

	Public Sub SetDownloadUrl(ByVal value As String)
		_downloadUrl = value
	End Sub

	Public Function GetNotes() As String
		Return _notes
	End Function

	Public Sub SetNotes(ByVal value As String)
		_notes = value
	End Sub

	Public Function GetIsMandatory() As Boolean
		Return _isMandatory
	End Function

	Public Sub SetIsMandatory(ByVal value As Boolean)
		_isMandatory = value
	End Sub

	Public Function GetSize() As Long
		Return _size
	End Function

	Public Sub SetSize(ByVal value As Long)
		_size = value
	End Sub
End Class
