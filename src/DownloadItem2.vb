''' <summary>
''' An image picked for a run: its file name and, once known, its size in bytes.
''' </summary>
Public NotInheritable Class DownloadItem2
	Public Property FileName As String
	Public Property FileSize As Long
End Class
