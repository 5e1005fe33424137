''' <summary>
''' The start of the program: reads the settings file, makes the logger and the localizer, and runs
''' DownloadForm.
''' </summary>
Public NotInheritable Class AppHost
	''' <summary>
	''' Current is Nothing until Main assigns it, and the download code logs through
	''' AppHost.Current.getLogger.
	''' </summary>
	Public Shared Current As AppHost
	Private ReadOnly _logger As Logger

	Public Sub New(ByVal logger As Logger)
		_logger = logger
	End Sub

	Public Function getLogger() As Logger
		Return _logger
	End Function

	Public Shared Sub Main()
		Application.EnableVisualStyles()
		Dim folder As String = Application.StartupPath
		Dim settings As SettingsStore = SettingsStore.Load(System.IO.Path.Combine(folder, "settings.json"))
		Dim logger As New Logger(settings.StoragePath)
		Dim localizer As New Localizer(System.IO.Path.Combine(folder, "language.json"))
		Dim entries As List(Of BucketEntry2) = settings.CacheEntries
		Dim buckets As List(Of BucketEntry) = settings.Buckets
		' Find returns Nothing when no bucket's Name equals CurrentBucket, and that Nothing is
		' passed on to DownloadForm.
		Dim bucket As BucketEntry = buckets.Find(Function(b) b.Name = settings.CurrentBucket)
		Dim lockObject As New Object()
		' This must run before Application.Run, so the form's download code finds Current already
		' set.
		Current = New AppHost(logger)
		logger.LogWindow.Show()
		Application.Run(New DownloadForm(logger, localizer, entries, buckets, bucket, lockObject, False))
	End Sub
End Class
