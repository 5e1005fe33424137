''' <summary>
''' The state of a run, written by the transfer and shown by the window. Each value is held once;
''' the other names that the pieces of DownloadForm use for it read and write the same value.
''' </summary>
Public NotInheritable Class DownloadState
	Public Property NameText As String = String.Empty
	Public Property CountText As String = String.Empty
	Public Property StatusText As String = String.Empty
	Public Property DetailText As String = String.Empty
	Public Property CurrentText As String = String.Empty
	Public Property TotalText As String = String.Empty
	Public Property SpeedText As String = String.Empty
	Public Property RemainingText As String = String.Empty
	Public Property LastMessage As String = String.Empty
	Public Property FileProgress As Integer
	Public Property TotalProgress As Integer
	Public Property IsCancelled As Boolean
	Public Property IsStarted As Boolean
	Public Property ProgressValue As Long
	Public Property ImageISODownload As Boolean
	Public Property ImageISODownloadProcess As Boolean
	Public Property TaskMessage As String = String.Empty
	Public ReadOnly bjx As New System.Net.WebClient()

	Public Property TaskStatus As String
		Get
			Return NameText
		End Get
		Set(ByVal value As String)
			NameText = value
		End Set
	End Property

	Public Property StatusLabel As String
		Get
			Return CountText
		End Get
		Set(ByVal value As String)
			CountText = value
		End Set
	End Property

	Public Property CurrentProcess As String
		Get
			Return StatusText
		End Get
		Set(ByVal value As String)
			StatusText = value
		End Set
	End Property

	Public Property TaskCompleteCaption As String
		Get
			Return DetailText
		End Get
		Set(ByVal value As String)
			DetailText = value
		End Set
	End Property

	Public Property FileOfTotalFiles As String
		Get
			Return CurrentText
		End Get
		Set(ByVal value As String)
			CurrentText = value
		End Set
	End Property

	Public Property BytesOfTotalGBs As String
		Get
			Return TotalText
		End Get
		Set(ByVal value As String)
			TotalText = value
		End Set
	End Property

	Public Property Speed As String
		Get
			Return SpeedText
		End Get
		Set(ByVal value As String)
			SpeedText = value
		End Set
	End Property

	Public Property StatusCaption As String
		Get
			Return RemainingText
		End Get
		Set(ByVal value As String)
			RemainingText = value
		End Set
	End Property

	Public Property FileResult As String
		Get
			Return LastMessage
		End Get
		Set(ByVal value As String)
			LastMessage = value
		End Set
	End Property

	Public Property PercentageComplete As Integer
		Get
			Return FileProgress
		End Get
		Set(ByVal value As Integer)
			FileProgress = value
		End Set
	End Property

	Public Property TaskComplete As Integer
		Get
			Return TotalProgress
		End Get
		Set(ByVal value As Integer)
			TotalProgress = value
		End Set
	End Property

	Public Property CancelPending As Boolean
		Get
			Return IsCancelled
		End Get
		Set(ByVal value As Boolean)
			IsCancelled = value
		End Set
	End Property

	Public Property ShowCancel As Boolean
		Get
			Return IsCancelled
		End Get
		Set(ByVal value As Boolean)
			IsCancelled = value
		End Set
	End Property

	Public Property bjw As Boolean
		Get
			Return IsCancelled
		End Get
		Set(ByVal value As Boolean)
			IsCancelled = value
		End Set
	End Property

	Public Property TaskCompleteFile As Boolean
		Get
			Return IsStarted
		End Get
		Set(ByVal value As Boolean)
			IsStarted = value
		End Set
	End Property

	Public Property bka As Boolean
		Get
			Return IsStarted
		End Get
		Set(ByVal value As Boolean)
			IsStarted = value
		End Set
	End Property

	Public Property bjy As Long
		Get
			Return ProgressValue
		End Get
		Set(ByVal value As Long)
			ProgressValue = value
		End Set
	End Property

	Public Property bkc As Boolean
		Get
			Return ImageISODownload
		End Get
		Set(ByVal value As Boolean)
			ImageISODownload = value
		End Set
	End Property

	Public Property bkb As Boolean
		Get
			Return ImageISODownloadProcess
		End Get
		Set(ByVal value As Boolean)
			ImageISODownloadProcess = value
		End Set
	End Property

	Public Sub akt(ByVal value As Boolean)
		IsCancelled = value
	End Sub

	Public Sub akt(ByVal value As Long)
		ProgressValue = value
	End Sub

	Public Sub akx(ByVal value As String)
		RemainingText = value
	End Sub

	Public Sub alb(ByVal value As String)
		DetailText = value
	End Sub

	Public Sub ald(ByVal value As String)
		StatusText = value
	End Sub
End Class
