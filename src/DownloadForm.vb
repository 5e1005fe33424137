<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class DownloadForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

    Friend WithEvents _scanWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents _refreshTimer As System.Windows.Forms.Timer
    Friend WithEvents _statusLabel As System.Windows.Forms.Label
    Friend WithEvents _itemListBox As System.Windows.Forms.ListBox
    Friend WithEvents _sizeLabel As System.Windows.Forms.Label
    Friend WithEvents _countLabel As System.Windows.Forms.Label
    Friend WithEvents _progressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents _totalProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents _speedLabel As System.Windows.Forms.Label
    Friend WithEvents _elapsedLabel As System.Windows.Forms.Label
    Friend WithEvents _remainingLabel As System.Windows.Forms.Label
    Friend WithEvents _pathLabel As System.Windows.Forms.Label
    Friend WithEvents _bucketLabel As System.Windows.Forms.Label
    Friend WithEvents _regionLabel As System.Windows.Forms.Label
    Friend WithEvents _keyLabel As System.Windows.Forms.Label
    Friend WithEvents _filesLabel As System.Windows.Forms.Label
    Friend WithEvents _bytesLabel As System.Windows.Forms.Label
    Friend WithEvents _errorLabel As System.Windows.Forms.Label
    Friend WithEvents _etaLabel As System.Windows.Forms.Label
    Friend WithEvents _titleLabel As System.Windows.Forms.Label
    Friend WithEvents _pulseTimer As System.Windows.Forms.Timer
    Friend WithEvents _downloadItem As DownloadItem
    Friend WithEvents _settingsStore As SettingsStore
    Friend WithEvents _leftButton As ProgressSink
    Friend WithEvents _rightButton As ProgressSink
    Friend WithEvents _cancelButton As ProgressSink
    Friend WithEvents _itemPanel As System.Windows.Forms.Panel
    Friend WithEvents _fileListView As System.Windows.Forms.ListView
    Friend WithEvents _nameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents _sizeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents _hintLabel As System.Windows.Forms.Label
    Friend WithEvents _folderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents _toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _uiTimer As System.Windows.Forms.Timer
    Friend WithEvents _logoBox As System.Windows.Forms.PictureBox
    Friend WithEvents _iconBox As System.Windows.Forms.PictureBox
    Friend WithEvents _spinnerBox As System.Windows.Forms.PictureBox
    Friend WithEvents _listWorker As System.ComponentModel.BackgroundWorker

    Private Resources As Localizer
    Private _dragOffset As Point
    ''' <summary>
    ''' This keeps only the first character of the startup path, e.g. "C" from "C:\Tools". A UNC
    ''' startup path yields "\" instead.
    ''' </summary>
    Private _rootDrive As String = System.Windows.Forms.Application.StartupPath.Substring(0, 1)
    Private _currentBucket As BucketInfo
    Private _currentPrefix As String
    Private _currentKey As String
    Private _fileCount As Integer
    Private TotalBytes As Long = 0
    Private CompletedCount As Integer = 0
    Private ElapsedSeconds As Double = 0.0
    Private _bytesDownloaded As Long = 0
    Private _completedFiles As Integer = 0
    Private RetryCount As Integer = 0
    Private LastSpeed As Double = 0.0
    Private LastElapsed As Double = 0.0
    ''' <summary>
    ''' This field is distinct from ElapsedSeconds; updating one leaves the other unchanged.
    ''' </summary>
    Private _elapsedSeconds As Double = 0.0
    Private _bucketName As String = String.Empty
    Private _regionName As String = String.Empty
    Private _accessKey As String = String.Empty
    Private _pageIndex As Integer = 0
    Private ErrorCount As Integer = 0
    Private SkippedCount As Integer = 0
    Private _isPaused As Boolean = False
    Private SelectedItems As List(Of DownloadItem2) = New List(Of DownloadItem2)
    Private SelectedCount As Integer = 0
    Private CurrentIndex As Integer = 0
    ''' <summary>
    ''' This is built from the startup path, so downloads land under the folder the program runs
    ''' from.
    ''' </summary>
    Private _downloadFolder As String = System.Windows.Forms.Application.StartupPath & StringTable.fg(1123871536)
    Private _lastBytes As Long = 0
    Private _lastBytesSample As Long = 0
    Private SpeedTotal As Double = 0.0
    Private PreviousTotal As Double = 0.0
    Private _startTime As DateTime
    Private _logger As Logger
    Private IsRunning As Boolean = False
    Private CurrentName As String = String.Empty
    Private _speedSamples As List(Of Double) = New List(Of Double)
    Private _hasEstimate As Boolean = False
    ''' <summary>
    ''' The VB bound is the upper index, so this holds 14 slots, indices 0 to 13.
    ''' </summary>
    Private BytesPerFile(13) As Long
    Friend WithEvents _restClient As SprightlySoftAWS.REST
    Friend WithEvents _listBucket As SprightlySoftAWS.S3.ListBucket
    Private SizeByName As Hashtable = New Hashtable
    ''' <summary>
    ''' Assigning a new object to a WithEvents field unhooks its Handles methods from the old object
    ''' and hooks them to the new one. Handlers follow whichever instance the field currently holds.
    ''' </summary>
    Friend WithEvents _downloadEstimate As SprightlySoftAWS.S3.DownloadEstimate = New SprightlySoftAWS.S3.DownloadEstimate()
    Private _isCancelled As Boolean = False
    Private LastResult As Boolean = False
    Private _onStartHandler As StartCallback
    Private _onProgressHandler As ProgressCallback
    Private _onFinishHandler As FinishCallback
    Private _onErrorHandler As ErrorCallback
    Private _onItemHandler As ThrottleCallback
    Private _hideLogCallback As HideLogCallback
    Private _throttle As TimeoutWebClient = New TimeoutWebClient(600000)
    Private ProgressPending As Boolean = False
    Private ProgressView As DownloadState
    Private _syncLock As Object = New Object()
    Private _maxParallel As Integer = 2
    Private _isStopping As Boolean = False
    Private CacheEntries As List(Of BucketEntry2)
    Private _hasActiveEntries As Boolean = False
    Private _headerMap As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' This is a separate dictionary, unrelated to the Integer _pageIndex despite the similar name.
    ''' </summary>
    Private PageIndex As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private _autoRetry As Boolean = True
    Private _retryLimit As Integer = 1
    Private _isMinimized As Boolean = False
    Private _limitKBps As Single = 15000.0F
    Private _buckets As List(Of BucketEntry)
    Private _currentBucket2 As BucketEntry
    Private ResumeOffset As Long = 0
    Private _remoteFileSize As Long = 0
    ''' <summary>
    ''' This lock is set once in the constructor and is Nothing until then.
    ''' </summary>
    Private [SyncLock] As Object
    Private _isEmbedded As Boolean
    Private _keepOpen As Boolean = False
    Private _confirmOverwrite As Boolean = True
    Private _useCache As Boolean = False
    Private _baseText As String = StringTable.fg(1123837813)
    Private CurrentFile As String = String.Empty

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
    <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="GetDiskFreeSpaceEx")>
    Private Shared Function GetDiskFreeSpaceEx(
                              ByVal lpszDrive As String, ByRef lpFreeBytesAvailableToCaller As Long,
                                    ByRef lpTotalNumberOfBytes As Long,
                                    ByRef lpTotalNumberOfFreeBytes As Long) As Long
    End Function

#End Region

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
        ' The lists are reference types, so the form shares the caller's instances rather than
        ' copies. Changes made on either side are visible to both.
        CacheEntries = entries
        _buckets = buckets
        _currentBucket2 = bucket
        ' SyncLock is a keyword, so the field needs brackets. This lock comes from the caller and
        ' is separate from _syncLock, so it only serializes work with code that holds the same
        ' object.
        Me.[SyncLock] = lockObject
        _isEmbedded = embedded
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' _components stays Nothing when the designer created no components. When disposing is
            ' False (finalizer path), managed components are left alone.
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
