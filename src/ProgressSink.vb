''' <summary>
''' The buttons of DownloadForm.
''' </summary>
Public Class ProgressSink
	Inherits Button
End Class
