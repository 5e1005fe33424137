' Shows a borderless download window: a checked list of file names, a log list, labels and two
' progress bars, all built in code inside one docked panel. The constructor keeps the caller's
' entry list, bucket list, bucket and lock, then points callbacks and the form's own events at its
' refresh methods. On Load, the list view is filled from the entries under the caller's lock, the
' texts are refreshed and a one-second timer starts. Clicks, panel dragging and timer ticks are
' wired when the form is built, and transfers run on a BackgroundWorker that reports progress and
' can be cancelled.
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class DownloadForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Created with progress reporting and cancellation switched on, and its DoWork and
    ''' RunWorkerCompleted handlers are hooked in InitializeComponent, so progress and cancel
    ''' requests must go through this worker.
    ''' </summary>
    Friend WithEvents backgroundWorker1 As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Ticks every 1000 ms, but only after FillImageList has started it at the end of Load.
    ''' </summary>
    Friend WithEvents _refreshTimer As System.Windows.Forms.Timer
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents ListBoxLog As System.Windows.Forms.ListBox
    Friend WithEvents LabelMode As System.Windows.Forms.Label
    Friend WithEvents LabelCount As System.Windows.Forms.Label
    Friend WithEvents ProgressBarFile As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBarTotal As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelSpeed As System.Windows.Forms.Label
    Friend WithEvents LabelDetail As System.Windows.Forms.Label
    Friend WithEvents LabelRemaining As System.Windows.Forms.Label
    Friend WithEvents LabelFileName As System.Windows.Forms.Label
    Friend WithEvents LabelSubtitle As System.Windows.Forms.Label
    Friend WithEvents LabelInfo As System.Windows.Forms.Label
    Friend WithEvents LabelNote As System.Windows.Forms.Label
    Friend WithEvents LabelCurrent As System.Windows.Forms.Label
    Friend WithEvents LabelTotal As System.Windows.Forms.Label
    Friend WithEvents _errorLabel As System.Windows.Forms.Label
    Friend WithEvents LabelCancel As System.Windows.Forms.Label
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents _pulseTimer As System.Windows.Forms.Timer
    Friend WithEvents _downloadItem As DownloadItem2
    Friend WithEvents _settingsStore As SettingsStore
    Friend WithEvents ButtonUseEmerg As System.Windows.Forms.Button
    Friend WithEvents ButtonStart As System.Windows.Forms.Button
    Friend WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents PanelMain As System.Windows.Forms.Panel
    Friend WithEvents ListViewFiles As System.Windows.Forms.ListView
    Friend WithEvents _nameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents _sizeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents LabelHint As System.Windows.Forms.Label
    Friend WithEvents _folderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents _toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _uiTimer As System.Windows.Forms.Timer
    Friend WithEvents PictureBoxInfo As System.Windows.Forms.PictureBox
    Friend WithEvents _iconBox As System.Windows.Forms.PictureBox
    Friend WithEvents _spinnerBox As System.Windows.Forms.PictureBox
    Friend WithEvents _listWorker As System.ComponentModel.BackgroundWorker

    Private Resources As Localizer
    Private _dragOffset As Point
    ''' <summary>
    ''' Keeps only the first character of the startup path, so a program started from "D:\Tools"
    ''' gives "D" with no colon or backslash.
    ''' </summary>
    Private _rootDrive As String = System.Windows.Forms.Application.StartupPath.Substring(0, 1)
    Private _currentPrefix As String
    Private _currentKey As String
    Private _fileCount As Integer
    Private TotalBytes As Long = 0
    Private CompletedCount As Integer = 0
    Private ElapsedSeconds As Double = 0.0
    Private _bytesDownloaded As Long = 0
    Private _completedFiles As Integer = 0
    Private TransferSeconds As Integer = 0
    Private LastSpeed As Double = 0.0
    Private BytesLeft As Double = 0.0
    ''' <summary>
    ''' Seconds left in the run, worked out each tick from the bytes left and the speed.
    ''' </summary>
    Private _secondsLeft As Double = 0.0
    Private _bucketName As String = String.Empty
    Private _regionName As String = String.Empty
    Private _accessKey As String = String.Empty
    Private _pageIndex As Integer = 0
    Private HoursLeft As Integer = 0
    Private MinutesLeft As Integer = 0
    Private _isPaused As Boolean = False
    Private SelectedItems As List(Of DownloadItem2) = New List(Of DownloadItem2)
    Private SelectedCount As Integer = 0
    Private CurrentIndex As Integer = 0
    ''' <summary>
    ''' The table text is appended directly to the startup path, so any path separator has to come
    ''' from that text.
    ''' </summary>
    Private _downloadFolder As String = System.Windows.Forms.Application.StartupPath & StringTable.GetString(1123871536)
    Private _lastBytes As Long = 0
    Private _lastBytesSample As Long = 0
    Private SpeedSample As Double = 0.0
    Private AverageSpeed As Double = 0.0
    Private _startTime As DateTime
    Private _logger As Logger
    Private IsRunning As Boolean = False
    Private CurrentName As String = String.Empty
    Private _speedSamples As List(Of Double) = New List(Of Double)
    Private _hasEstimate As Boolean = False
    ''' <summary>
    ''' A VB array bound of 13 gives 14 slots, indexes 0 through 13.
    ''' </summary>
    Private BytesPerFile(13) As Long
    Friend WithEvents restS3 As SprightlySoftAWS.REST
    Friend WithEvents bucketLister As SprightlySoftAWS.S3.ListBucket
    Private SizeByName As Hashtable = New Hashtable
    Friend WithEvents downloader As SprightlySoftAWS.S3.DownloadEstimate = New SprightlySoftAWS.S3.DownloadEstimate()
    Private _isCancelled As Boolean = False
    Private LastResult As Boolean = False
    Private _onStartHandler As StartCallback
    Private _updateProgressBarsCallback As ProgressCallback
    Private _updateLabelsCallback As FinishCallback
    Private _refreshStatusTextCallback As ErrorCallback
    Private _onItemHandler As ThrottleCallback
    Private _hideLogCallback As HideLogCallback
    Private _throttle As TimeoutWebClient = New TimeoutWebClient(600000)
    Private ProgressPending As Boolean = False
    Private ProgressView As DownloadState
    Private _syncLock As Object = New Object()
    Private _retriesLeft As Integer = 2
    Private _retryRequested As Boolean = False
    Private CacheEntries As List(Of BucketEntry2)
    Private _hasActiveEntries As Boolean = False
    Private _headerMap As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' The order list, by file name: a file is taken off it when its image has arrived.
    ''' </summary>
    Private OrderList As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private _autoRetry As Boolean = True
    Private _retryLimit As Integer = 1
    Private _isMinimized As Boolean = False
    Private _limitKBps As Single = 15000.0F
    Private _buckets As List(Of BucketEntry)
    Private _currentBucket As BucketEntry
    Private ResumeOffset As Long = 0
    Private _remoteFileSize As Long = 0
    ''' <summary>
    ''' Set only from the constructor argument; it must not be Nothing when Load runs, because
    ''' SyncLock on Nothing throws ArgumentNullException.
    ''' </summary>
    Private _entriesLock As Object
    Private _isEmbedded As Boolean
    Private _keepOpen As Boolean = False
    Private _confirmOverwrite As Boolean = True
    Private _useCache As Boolean = False
    Private _baseText As String = StringTable.GetString(1123837813)
    Private CurrentFile As String = String.Empty

    ''' <summary>
    ''' Of these events, the constructor hooks FileDoneHandler, StartedHandler, FinishedHandler,
    ''' _errorHandler and SyncHandler to this form's refresh methods, so raising one of them runs
    ''' that method.
    ''' </summary>
    Public Event StartedHandler As FailedHandler
    Public Event FileDoneHandler As FileDoneCallback
    Public Event FinishedHandler As CancelledHandler
    Public Event _errorHandler As ErrorHandlerDelegate
    Public Event _finishedHandler As FinishedHandler2
    Public Event SyncHandler As ClosedHandler
    Public Event _stalledHandler As StalledHandler
    Public Event _cancelHandler As CancelHandlerDelegate

#Region " Hard disk space API call. "

    ' The variables in the order they are listed are:
    '   [a] Root directory of the disk (i.e. "C:\" but can be other drives).
    '   [b] A long integer that will get the number of Free Bytes available to the user.
    '   [c] A long integer that will get the total number of Bytes on the disk.
    '   [d] A long integer that will get the total number of Free Bytes on the disk.
    ''' <summary>
    ''' This returns nonzero on success and fills the three ByRef values in bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="GetDiskFreeSpaceEx")>
    Private Shared Function GetDiskFreeSpaceEx(
                              ByVal lpszDrive As String, ByRef lpFreeBytesAvailableToCaller As Long,
                                    ByRef lpTotalNumberOfBytes As Long,
                                    ByRef lpTotalNumberOfFreeBytes As Long) As Integer
    End Function

#End Region

    ''' <summary>
    ''' The reference arguments are only read, and the fields keep the same list and lock objects as
    ''' the caller, so changes the caller makes to those lists are visible here.
    ''' </summary>
    Public Sub New(ByRef logger As Logger,
                   ByRef localizer As Localizer,
                   ByRef entries As List(Of BucketEntry2),
                   ByRef buckets As List(Of BucketEntry),
                   ByRef bucket As BucketEntry,
                   ByRef lockObject As Object,
                   ByVal embedded As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _logger = logger
        Resources = localizer
        CacheEntries = entries
        _buckets = buckets
        _currentBucket = bucket
        ' This lock comes from the caller and is separate from _syncLock, so it only serializes work
        ' with code that holds the same object.
        Me._entriesLock = lockObject
        _isEmbedded = embedded
        ' Each form gets its own DownloadState, so two windows never share this progress view.
        ProgressView = New DownloadState()
        ' Worker threads reach the window's refresh methods through these callbacks and events.
        _updateLabelsCallback = AddressOf UpdateLabels
        _updateProgressBarsCallback = AddressOf UpdateProgressBars
        _refreshStatusTextCallback = AddressOf RefreshStatusText
        _hideLogCallback = AddressOf HideLogWindow
        ' Each AddHandler adds one more subscription; running this wiring twice would call each
        ' refresh method twice per event.
        AddHandler FileDoneHandler, AddressOf RefreshFileList
        AddHandler StartedHandler, AddressOf UpdateLabels
        AddHandler FinishedHandler, AddressOf UpdateProgressBars
        AddHandler _errorHandler, AddressOf RefreshStatusText
        AddHandler SyncHandler, AddressOf HideLogWindow
    End Sub

    ''' <summary>
    ''' Fills the image list with one row per cache entry, shows the texts and starts the timer.
    ''' </summary>
    Private Sub FillImageList(sender As Object, e As EventArgs)
        ' The lock covers only the enumeration, so code holding the same object can't change
        ' CacheEntries mid-loop, which would make the For Each throw InvalidOperationException.
        SyncLock Me._entriesLock
            For Each entry As BucketEntry2 In CacheEntries
                ' Only the name goes in; the Size column stays empty for these rows, and an empty
                ' CacheEntries leaves the list blank.
                ListViewFiles.Items.Add(entry.FileName)
            Next
        End SyncLock
        ' Texts are refreshed after the rows exist, and the timer starts last, so its first tick
        ' comes about one second after Load.
        UpdateLabels()
        RefreshStatusText()
        _refreshTimer.Start()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Form still disposes even if disposing the container
        ' throws.
        Try
            If disposing AndAlso _components IsNot Nothing Then
                ' The container holds the three timers and the tooltip, which were created with
                ' it; the controls are disposed by the base Form through its Controls collection.
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        _components = New System.ComponentModel.Container()
        backgroundWorker1 = New System.ComponentModel.BackgroundWorker() With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        _listWorker = New System.ComponentModel.BackgroundWorker()
        _refreshTimer = New System.Windows.Forms.Timer(_components) With {.Interval = 1000}
        _pulseTimer = New System.Windows.Forms.Timer(_components)
        _uiTimer = New System.Windows.Forms.Timer(_components)
        _toolTip = New System.Windows.Forms.ToolTip(_components)
        _folderDialog = New System.Windows.Forms.FolderBrowserDialog()
        _downloadItem = New DownloadItem2()
        _settingsStore = New SettingsStore()
        PanelMain = New System.Windows.Forms.Panel() With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle}
        LabelTitle = New System.Windows.Forms.Label() With {.Location = New Point(12, 8), .AutoSize = True, .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
        LabelSubtitle = New System.Windows.Forms.Label() With {.Location = New Point(12, 34), .AutoSize = True}
        PictureBoxInfo = New System.Windows.Forms.PictureBox() With {.Location = New Point(690, 8), .Size = New Size(20, 20)}
        _spinnerBox = New System.Windows.Forms.PictureBox() With {.Location = New Point(718, 8), .Size = New Size(20, 20), .BackColor = Color.SteelBlue, .Cursor = Cursors.Hand}
        _iconBox = New System.Windows.Forms.PictureBox() With {.Location = New Point(746, 8), .Size = New Size(20, 20), .BackColor = Color.IndianRed, .Cursor = Cursors.Hand}
        ListViewFiles = New System.Windows.Forms.ListView() With {.Location = New Point(12, 60), .Size = New Size(360, 220), .CheckBoxes = True, .View = View.Details, .FullRowSelect = True}
        _nameColumn = New System.Windows.Forms.ColumnHeader() With {.Text = "Image", .Width = 250}
        _sizeColumn = New System.Windows.Forms.ColumnHeader() With {.Text = "Size", .Width = 90}
        ListViewFiles.Columns.AddRange({_nameColumn, _sizeColumn})
        ListBoxLog = New System.Windows.Forms.ListBox() With {.Location = New Point(384, 60), .Size = New Size(384, 220)}
        LabelFileName = New System.Windows.Forms.Label() With {.Location = New Point(12, 290), .AutoSize = True}
        LabelCount = New System.Windows.Forms.Label() With {.Location = New Point(12, 310), .AutoSize = True}
        LabelStatus = New System.Windows.Forms.Label() With {.Location = New Point(12, 330), .AutoSize = True}
        LabelDetail = New System.Windows.Forms.Label() With {.Location = New Point(12, 350), .AutoSize = True}
        LabelCurrent = New System.Windows.Forms.Label() With {.Location = New Point(400, 290), .AutoSize = True}
        LabelTotal = New System.Windows.Forms.Label() With {.Location = New Point(400, 310), .AutoSize = True}
        LabelSpeed = New System.Windows.Forms.Label() With {.Location = New Point(400, 330), .AutoSize = True}
        LabelRemaining = New System.Windows.Forms.Label() With {.Location = New Point(400, 350), .AutoSize = True}
        ProgressBarFile = New System.Windows.Forms.ProgressBar() With {.Location = New Point(12, 375), .Size = New Size(756, 18)}
        ProgressBarTotal = New System.Windows.Forms.ProgressBar() With {.Location = New Point(12, 398), .Size = New Size(756, 18)}
        LabelNote = New System.Windows.Forms.Label() With {.Location = New Point(12, 425), .AutoSize = True}
        LabelInfo = New System.Windows.Forms.Label() With {.Location = New Point(12, 445), .AutoSize = True}
        LabelMode = New System.Windows.Forms.Label() With {.Location = New Point(12, 465), .AutoSize = True}
        LabelHint = New System.Windows.Forms.Label() With {.Location = New Point(12, 485), .AutoSize = True}
        _errorLabel = New System.Windows.Forms.Label() With {.Location = New Point(400, 425), .AutoSize = True}
        ButtonUseEmerg = New System.Windows.Forms.Button() With {.Location = New Point(12, 515), .Size = New Size(120, 30)}
        buttonCancel = New System.Windows.Forms.Button() With {.Location = New Point(140, 515), .Size = New Size(120, 30)}
        LabelCancel = New System.Windows.Forms.Label() With {.Location = New Point(520, 515), .Size = New Size(120, 30), .Text = "Cancel", .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .Cursor = Cursors.Hand, .Visible = False}
        ButtonStart = New System.Windows.Forms.Button() With {.Location = New Point(648, 515), .Size = New Size(120, 30), .Text = "Start"}
        _toolTip.SetToolTip(_spinnerBox, "Minimize")
        _toolTip.SetToolTip(_iconBox, "Exit")
        PanelMain.Controls.AddRange(New Control() {LabelTitle, LabelSubtitle, PictureBoxInfo, _spinnerBox, _iconBox, ListViewFiles, ListBoxLog,
            LabelFileName, LabelCount, LabelStatus, LabelDetail, LabelCurrent, LabelTotal, LabelSpeed, LabelRemaining, ProgressBarFile, ProgressBarTotal,
            LabelNote, LabelInfo, LabelMode, LabelHint, _errorLabel, ButtonUseEmerg, buttonCancel, LabelCancel, ButtonStart})
        Controls.Add(PanelMain)
        FormBorderStyle = FormBorderStyle.None
        ClientSize = New Size(780, 560)
        StartPosition = FormStartPosition.CenterScreen
        AddHandler Load, AddressOf FillImageList
        AddHandler ButtonStart.Click, AddressOf OnStartClicked
        AddHandler LabelCancel.Click, AddressOf ConfirmAndCancel
        AddHandler _iconBox.Click, AddressOf OnExitClick
        AddHandler _spinnerBox.Click, AddressOf OnMinimize
        AddHandler PanelMain.MouseDown, AddressOf OnMouseDown
        AddHandler PanelMain.MouseMove, AddressOf OnMouseMove
        AddHandler _refreshTimer.Tick, AddressOf OnTimerTick
        AddHandler backgroundWorker1.DoWork, AddressOf RunTransfers
        AddHandler backgroundWorker1.RunWorkerCompleted, AddressOf OnDownloadCompleted
    End Sub
End Class
