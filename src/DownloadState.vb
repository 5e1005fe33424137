''' <summary>
''' The state of a run, written by the transfer and shown by the window.
''' </summary>
Public NotInheritable Class DownloadState
	''' <summary>
	''' Each text starts as an empty string rather than Nothing and stays so until the transfer
	''' writes it.
	''' </summary>
	Public Property NameText As String = String.Empty
	Public Property CountText As String = String.Empty
	Public Property StatusText As String = String.Empty
	Public Property DetailText As String = String.Empty
	Public Property CurrentText As String = String.Empty
	Public Property TotalText As String = String.Empty
	Public Property SpeedText As String = String.Empty
	Public Property RemainingText As String = String.Empty
	Public Property LastMessage As String = String.Empty
	''' <summary>
	''' The counters and flags below start at their type defaults, zero and False, until written.
	''' </summary>
	Public Property FileProgress As Integer
	Public Property TotalProgress As Integer
	Public Property IsCancelled As Boolean
	Public Property IsStarted As Boolean
	Public Property ProgressValue As Long
	Public Property ImageISODownload As Boolean
	Public Property ImageISODownloadProcess As Boolean
	Public Property TaskMessage As String = String.Empty
	''' <summary>
	''' The client is made once with each state object, and as a ReadOnly field it remains that same
	''' client for the state's whole life.
	''' </summary>
	Public ReadOnly WebClient As New System.Net.WebClient()
End Class
