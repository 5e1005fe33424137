' Downloads a file from S3 buckets with retries and a fallback to other buckets, and copies
' progress from a shared ProgressView object onto the form. DownloadWithRetries resumes a partial
' local file: it asks the bucket for the remote size, then sends a Range header for the missing
' bytes. When a fallback bucket succeeds, it makes that bucket _currentBucket, so later calls
' start from it. OnDownloadProgressChanged writes percentages, sizes and texts into ProgressView.
' UpdateLabels, UpdateProgressBars and RefreshFileList copy ProgressView onto the controls, using
' Invoke when called off the UI thread. RefreshFileList consumes ProgressView.LastMessage and
' clears it once the message has been handled.
Imports Newtonsoft.Json
Imports System.IO
Imports System.IO.Compression
Imports System.Management
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

Partial Public NotInheritable Class DownloadForm
    Inherits Form

    ''' <summary>
    ''' Passed to ListBucket, right after the console/win prefix, when DownloadWithRetries runs in
    ''' listing mode.
    ''' </summary>
    Private getLibraryName As String

    ''' <summary>
    ''' Downloads s3Abs into outFile and returns whether it worked. When reDownload is True it only
    ''' lists the bucket. The bucket whose name matches _currentBucket gets three attempts first,
    ''' then the other buckets in _buckets get three attempts each. _currentBucket must match an
    ''' entry of _buckets by name. If it does not, or if _buckets is empty, no branch makes an
    ''' attempt or sets bucketsLeft, and the Do loop keeps running.
    ''' </summary>
    Private Function DownloadWithRetries(s3Abs As String, outFile As String, reDownload As Boolean) As Boolean
        ' Holds the result of the latest attempt only. It is reset at the start of each attempt
        ' and is the value the function returns.
        Dim download_success = False
        Dim getUrl As String = Nothing
        Dim getMethod As String = "GET"
        Dim getHeaders As Dictionary(Of String, String)
        Dim getAuth As String
        ' Gates the Range header and is also passed to DownloadFile. Every path of an attempt sets
        ' it before the download call, so no value carries over from an earlier attempt.
        Dim replace_file = False
        Dim existingFile As FileInfo
        Dim headerRange As String = Nothing
        Dim request_success As Boolean

        ' Turns True only after a full fallback pass over the other buckets, which lets the Do
        ' loop end once the current For Each finishes.
        Dim bucketsLeft As Boolean = False
        Dim getPrefix As String = "console/win"

        ' Once True, the bucket named by _currentBucket is not tried again in this call, and outer
        ' items are routed to the fallback branch.
        Dim downloadFail = False

        ' The pause is applied after each failed or thrown attempt, in both the current-bucket and
        ' fallback passes.
        Dim pauseMilliseconds = 3000

        ' Besides bucketsLeft, the loop is left by Exit Do, either on a success or after a cancel
        ' in download mode.
        Do Until bucketsLeft = True
            For Each item In _buckets
                ' The current bucket is tried when the outer loop reaches it in _buckets order. On
                ' the first pass, items listed before it fall through with nothing done because
                ' downloadFail is still False.
                If item.Name = _currentBucket.Name AndAlso downloadFail = False Then
                    Try
                        For t = 1 To 3
                            ' ServicePointManager is process-wide, so this allows TLS 1.0, 1.1 and
                            ' 1.2 for every later connection in the process, not just this
                            ' download.
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                            ' Fresh client objects are built for each attempt, so the error text,
                            ' status code and log data read in the failure log all belong to this
                            ' attempt.
                            downloader = New SprightlySoftAWS.S3.DownloadEstimate
                            downloader.LimitKBpsSpeed = _limitKBps
                            downloader.TimeoutSeconds = 60
                            downloader.AbortIfNoProgressChangedSeconds = 80
                            downloader.IgnoreSSLCertificateErrors = False
                            bucketLister = New SprightlySoftAWS.S3.ListBucket
                            restS3 = New SprightlySoftAWS.REST
                            Try
                                download_success = False
                                ' Stays 0 unless a local file exists, so a missing file means a
                                ' download from the start.
                                ResumeOffset = 0
                                getHeaders = New Dictionary(Of String, String)
                                headerRange = String.Empty
                                If reDownload = False Then
                                    If File.Exists(outFile) Then
                                        'get existing file size
                                        Try
                                            ' The local file's length is the resume point, which
                                            ' is also stored in ResumeOffset.
                                            existingFile = New FileInfo(outFile)
                                            ResumeOffset = existingFile.Length
                                            Try
                                                restS3 = New SprightlySoftAWS.REST
                                                'get header information
                                                getUrl = restS3.BuildS3RequestURL(True, StringTable.GetString(1123874909), item.Name, s3Abs, String.Empty)
                                                getMethod = StringTable.GetString(1123834613)
                                                getHeaders = New Dictionary(Of String, String)
                                                ' The Date header must already be in the dictionary
                                                ' when GetS3AuthorizationValue receives it;
                                                ' Authorization is added only after the value is
                                                ' computed. The "R" format gives an RFC 1123 date.
                                                getHeaders.Add("Date", DateTime.UtcNow.ToString("R"))
                                                getAuth = restS3.GetS3AuthorizationValue(getUrl, getMethod, getHeaders, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                                getHeaders.Add("Authorization", getAuth)
                                                request_success = restS3.MakeRequest(getUrl, getMethod, getHeaders, String.Empty)
                                                If request_success = True Then
                                                    ' The Content-Length header text is turned into a
                                                    ' whole number, for example "1048576" becomes
                                                    ' 1048576.
                                                    _remoteFileSize = CLng(CDbl(restS3.ResponseHeaders("Content-Length")))
                                                    ' VB compares the header string to the Long
                                                    ' numerically. For example, with a 400-byte local
                                                    ' file and a 1000-byte remote file, the range is
                                                    ' "bytes=400-999", that is, the 600 missing bytes.
                                                    If restS3.ResponseHeaders("Content-Length") > existingFile.Length Then
                                                        headerRange = "bytes=" & existingFile.Length & "-" & (restS3.ResponseHeaders("Content-Length") - 1)

                                                        ' Set only when the remote file is larger than the
                                                        ' local one. An equal or smaller remote size leaves
                                                        ' replace_file False and no Range header is sent.
                                                        replace_file = True
                                                        AppHost.Current.getLogger.Log("Required Bytes: " & existingFile.Length & "-" & (restS3.ResponseHeaders("Content-Length") - 1))
                                                    Else
                                                        'do we want to replace the existing file with the one in the cloud
                                                        replace_file = False 'go onto next item
                                                    End If
                                                Else
                                                    'Error with listing bucket
                                                    AppHost.Current.getLogger.Log("Error reading bucket   ERROR: " & restS3.ErrorDescription)
                                                    ' If the size request fails, the attempt still goes
                                                    ' ahead with a plain GET and no Range header.
                                                    replace_file = False
                                                End If
                                            Catch ex As Exception
                                                AppHost.Current.getLogger.Log("Error obtaining header information       ERROR: " & ex.ToString.Trim)
                                                replace_file = False
                                            End Try
                                        Catch ex As Exception
                                            AppHost.Current.getLogger.Log("Error checking for files         ERROR: " & ex.ToString.Trim)
                                            replace_file = False
                                        End Try
                                    Else
                                        ' With no local file, the whole object is fetched with
                                        ' replace_file False.
                                        replace_file = False
                                    End If
                                    '******************************************************************************************
                                    ' Download file from aws 
                                    '******************************************************************************************
                                    getUrl = downloader.BuildS3RequestURL(True, StringTable.GetString(1123874909), item.Name, s3Abs, String.Empty)
                                    getMethod = "GET"
                                    getHeaders = New Dictionary(Of String, String)
                                    getHeaders.Add("Date", DateTime.UtcNow.ToString("R"))
                                    getAuth = downloader.GetS3AuthorizationValue(getUrl, getMethod, getHeaders, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                    getHeaders.Add("Authorization", getAuth)
                                    ' Range is added after Authorization, so it is not among the
                                    ' headers passed to the signing call. It is sent only when a
                                    ' partial file was found.
                                    If replace_file = True AndAlso headerRange <> String.Empty Then getHeaders.Add("Range", headerRange)
                                    download_success = downloader.DownloadFile(getUrl, getMethod, getHeaders, outFile, replace_file)
                                Else
                                    ' In listing mode nothing is downloaded; the result of listing
                                    ' under the console/win prefix stands in for success.
                                    download_success = bucketLister.ListBucket(True, StringTable.GetString(1123874909), item.Name, getPrefix, getLibraryName, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                End If
                                ' Exit Do leaves both the attempt loop and the bucket loops in one
                                ' step.
                                If download_success = True Then
                                    Exit Do
                                End If
                                ' Failure details are logged only when the user has not cancelled
                                ' and the call is downloading, not listing.
                                If ProgressView.IsCancelled = False AndAlso reDownload = False Then
                                    AppHost.Current.getLogger.Log("Count: " & t.ToString & " " & item.Comment & " " & s3Abs & vbCrLf & downloader.LogData.Trim & " - Error: " & downloader.ErrorDescription.Trim & " - Response Status Code Error Value: " & downloader.ResponseStatusCode.ToString & " - Response description: " & downloader.ResponseStatusDescription.Trim)
                                    Select Case downloader.ResponseStatusCode
                                        Case System.Net.HttpStatusCode.InternalServerError
                                    End Select
                                Else
                                    ' Exit For leaves only the attempt loop, so listing gets a
                                    ' single try per bucket and skips the pause.
                                    If reDownload = True Then
                                        Exit For
                                    Else
                                        ' After a cancel in download mode, the function returns
                                        ' False at once.
                                        Exit Do
                                    End If
                                End If
                            Catch ex As Exception
                                ' A thrown attempt is logged with its attempt number, then the
                                ' loop pauses and moves on to the next attempt.
                                AppHost.Current.getLogger.Log("Count: " & t.ToString & " " & item.Comment & " " & s3Abs & vbCrLf & ex.ToString)
                            End Try

                            ' This also runs after the third failed attempt, so moving to the next
                            ' bucket is delayed by the same 3 seconds.
                            Threading.Thread.Sleep(pauseMilliseconds) 'sleep for 3 seconds

                        Next t
                        If download_success = True Then
                            Exit Do
                        End If
                        ' Reached after three failed attempts, or after one failed listing. From
                        ' here on, outer items take the fallback branch.
                        downloadFail = True
                    Catch ex As Exception
                        AppHost.Current.getLogger.Log(StringTable.GetString(1123834693) & item.Comment & " " & s3Abs & vbCrLf & ex.ToString)
                    End Try
                Else
                    ' This pass runs once for each later outer item that reaches this branch while
                    ' downloadFail is True. Items after the current bucket can therefore repeat
                    ' the fallback pass.
                    If downloadFail = True Then
                        For Each entry In _buckets
                            ' Buckets are matched by name only, so an entry sharing the current
                            ' bucket's name is skipped as well.
                            If entry.Name <> _currentBucket.Name Then
                                Try
                                    For t = 1 To 3  'retry downloading file 3 times
                                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                                        downloader = New SprightlySoftAWS.S3.DownloadEstimate
                                        downloader.LimitKBpsSpeed = _limitKBps
                                        downloader.TimeoutSeconds = 60
                                        downloader.AbortIfNoProgressChangedSeconds = 80
                                        downloader.IgnoreSSLCertificateErrors = False
                                        bucketLister = New SprightlySoftAWS.S3.ListBucket
                                        restS3 = New SprightlySoftAWS.REST
                                        Try
                                            download_success = False
                                            ResumeOffset = 0
                                            getHeaders = New Dictionary(Of String, String)
                                            headerRange = String.Empty
                                            If reDownload = False Then
                                                If File.Exists(outFile) Then
                                                    'get existing file size
                                                    Try
                                                        existingFile = New FileInfo(outFile)
                                                        ResumeOffset = existingFile.Length
                                                        Try
                                                            restS3 = New SprightlySoftAWS.REST
                                                            'get header information
                                                            getUrl = restS3.BuildS3RequestURL(True, StringTable.GetString(1123874909), entry.Name, s3Abs, String.Empty)
                                                            getMethod = StringTable.GetString(1123834613)
                                                            getHeaders = New Dictionary(Of String, String)
                                                            getHeaders.Add("Date", DateTime.UtcNow.ToString("R"))
                                                            ' The keys still come from _currentBucket, not from
                                                            ' entry, so every fallback bucket must accept the
                                                            ' same keys.
                                                            getAuth = restS3.GetS3AuthorizationValue(getUrl, getMethod, getHeaders, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                                            getHeaders.Add("Authorization", getAuth)
                                                            request_success = restS3.MakeRequest(getUrl, getMethod, getHeaders, String.Empty)
                                                            If request_success = True Then
                                                                ' Here the header goes through FormatNumber with no
                                                                ' decimals before CLng, while the current-bucket
                                                                ' pass converts through CDbl instead.
                                                                _remoteFileSize = CLng(FormatNumber(restS3.ResponseHeaders("Content-Length"), 0))
                                                                If restS3.ResponseHeaders("Content-Length") > existingFile.Length Then
                                                                    headerRange = "bytes=" & existingFile.Length & "-" & (restS3.ResponseHeaders("Content-Length") - 1)

                                                                    replace_file = True
                                                                    AppHost.Current.getLogger.Log("Required Bytes: " & existingFile.Length & "-" & (restS3.ResponseHeaders("Content-Length") - 1))
                                                                Else
                                                                    'do we want to replace the existing file with the one in the cloud
                                                                    replace_file = False 'go onto next item
                                                                End If
                                                            Else
                                                                'Error with listing bucket
                                                                AppHost.Current.getLogger.Log("Error reading bucket   ERROR: " & restS3.ErrorDescription)
                                                                replace_file = False
                                                            End If
                                                        Catch ex As Exception
                                                            AppHost.Current.getLogger.Log("Error obtaining header information       ERROR: " & ex.ToString.Trim)
                                                            replace_file = False
                                                        End Try
                                                    Catch ex As Exception
                                                        AppHost.Current.getLogger.Log("Error checking for files         ERROR: " & ex.ToString.Trim)
                                                        replace_file = False
                                                    End Try
                                                Else
                                                    replace_file = False
                                                End If
                                                '******************************************************************************************
                                                ' Download file from aws 
                                                '******************************************************************************************
                                                getUrl = downloader.BuildS3RequestURL(True, StringTable.GetString(1123874909), entry.Name, s3Abs, String.Empty)
                                                getMethod = "GET"
                                                getHeaders = New Dictionary(Of String, String)
                                                getHeaders.Add("Date", DateTime.UtcNow.ToString("R"))
                                                getAuth = downloader.GetS3AuthorizationValue(getUrl, getMethod, getHeaders, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                                getHeaders.Add("Authorization", getAuth)
                                                If replace_file = True AndAlso headerRange <> String.Empty Then getHeaders.Add("Range", headerRange)
                                                download_success = downloader.DownloadFile(getUrl, getMethod, getHeaders, outFile, replace_file)
                                            Else
                                                download_success = bucketLister.ListBucket(True, StringTable.GetString(1123874909), entry.Name, getPrefix, getLibraryName, _currentBucket.AccessKey, _currentBucket.SecretKey)
                                            End If
                                            If download_success = True Then
                                                ' The switch stays in place after this call returns,
                                                ' so the next file starts with this bucket and its
                                                ' entry acts as current from then on.
                                                _currentBucket = entry
                                                AppHost.Current.getLogger.Log("Switching file sources to: " & entry.Comment)
                                                Exit Do
                                            End If
                                            If ProgressView.IsCancelled = False AndAlso reDownload = False Then
                                                AppHost.Current.getLogger.Log("Count: " & t.ToString & " " & entry.Comment & " " & s3Abs & vbCrLf & downloader.LogData.Trim & " - Error: " & downloader.ErrorDescription.Trim & " - Response Status Code Error Value: " & downloader.ResponseStatusCode.ToString & " - Response description: " & downloader.ResponseStatusDescription.Trim)
                                                Select Case downloader.ResponseStatusCode
                                                    Case System.Net.HttpStatusCode.InternalServerError
                                                End Select
                                            Else
                                                If reDownload = True Then
                                                    ' In listing mode a failed list goes straight
                                                    ' to the next bucket.
                                                    Exit For
                                                Else
                                                    ' After a cancel no other bucket is tried.
                                                    Exit Do
                                                End If
                                            End If
                                        Catch ex As Exception
                                            AppHost.Current.getLogger.Log("Count: " & t.ToString & " " & entry.Comment & " " & s3Abs & vbCrLf & ex.ToString)
                                        End Try

                                        Threading.Thread.Sleep(pauseMilliseconds) 'sleep for 3 seconds

                                    Next t
                                    If download_success = True Then
                                        Exit Do
                                    End If
                                    ' A fallback bucket that fails all three attempts leaves
                                    ' downloadFail True, and the inner loop moves on to the next
                                    ' entry.
                                    downloadFail = True
                                Catch ex As Exception
                                    AppHost.Current.getLogger.Log(StringTable.GetString(1123834266) & entry.Comment & " " & s3Abs & vbCrLf & ex.ToString)
                                End Try
                            End If
                        Next
                        ' Set even when every fallback failed, so the Do loop ends after this For
                        ' Each, and the function returns False.
                        bucketsLeft = True
                    End If
                End If
            Next
        Loop

        ' The result is whatever the last attempt left in download_success.
        If download_success = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the ProgressView texts and fixed resource texts onto the labels. When called from a
    ''' worker thread, it runs on the UI thread through _updateLabelsCallback instead.
    ''' </summary>
    Private Sub UpdateLabels()
        Try
            If Me.InvokeRequired Then
                ' When called off the UI thread, the work is handed to _updateLabelsCallback
                ' through Invoke, which blocks until the UI thread runs it. The callback must be set
                ' before any worker thread calls this.
                Me.Invoke(_updateLabelsCallback)
            Else
                LabelFileName.Text = ProgressView.NameText
                LabelCount.Text = ProgressView.CountText
                LabelStatus.Text = ProgressView.StatusText
                LabelDetail.Text = ProgressView.DetailText
                LabelCurrent.Text = ProgressView.CurrentText
                LabelTotal.Text = ProgressView.TotalText
                LabelSpeed.Text = ProgressView.SpeedText
                LabelRemaining.Text = ProgressView.RemainingText
                ' These resource texts are rewritten on every call, whatever the progress state.
                LabelTitle.Text = Resources.GetEntry(117).Text
                LabelSubtitle.Text = Resources.GetEntry(116).Text
                LabelNote.Text = Resources.GetEntry(125).Text
                LabelInfo.Text = Resources.GetEntry(112).Text
                ' _autoRetry picks which pair of resource texts fills the mode and hint labels.
                If _autoRetry Then
                    LabelMode.Text = Resources.GetEntry(129).Text
                    LabelHint.Text = Resources.GetEntry(114).Text
                Else
                    LabelMode.Text = Resources.GetEntry(110).Text
                    LabelHint.Text = Resources.GetEntry(130).Text
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a failed Invoke, is logged and not rethrown.
            _logger.Log("EventQueue - TimerEventDeviceInfo - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the single message in ProgressView.LastMessage: it adds a line to the log list and,
    ''' for messages that do not carry the marker, unchecks or removes the matching file row. Off
    ''' the UI thread, it calls itself again through Invoke.
    ''' </summary>
    Private Sub RefreshFileList()
        Try
            Dim fileItem As ListViewItem
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf RefreshFileList))
            Else
                ' Drawing of PanelMain is held until ResumeRedrawAndRefresh below, so the list changes show
                ' as one redraw.
                ControlRedrawHelper.SuspendRedraw(PanelMain)
                ' An empty message clears the whole log list. Because handled messages are reset
                ' to empty below, a second call with no new message also clears the log.
                If ProgressView.LastMessage = String.Empty Then
                    ListBoxLog.Items.Clear()
                ElseIf ProgressView.LastMessage = "-" Then
                    ' The "-" message adds its resource line but does not clear LastMessage, so
                    ' each further call adds the line again.
                    ListBoxLog.Items.Add(Resources.GetEntry(128).Text)
                Else
                    ' The marker is the text of resource entry 126 before its first colon,
                    ' trimmed; for example "Abc : def" gives "Abc". Messages without the marker
                    ' get the entry 127 text as a prefix.
                    If Not ProgressView.LastMessage.Contains(Resources.GetEntry(126).Text.Split(":"c)(0).Trim()) Then
                        ListBoxLog.Items.Add(Resources.GetEntry(127).Text & ProgressView.LastMessage)
                    Else
                        ListBoxLog.Items.Add(ProgressView.LastMessage)
                    End If
                    ' This test lowercases the message but not the marker. A marker containing
                    ' capitals is therefore not found here, even when the earlier test found it.
                    If Not ProgressView.LastMessage.ToLower().Contains(Resources.GetEntry(126).Text.Split(":"c)(0).Trim()) Then
                        Try
                            For Each fileItem In ListViewFiles.Items
                                ' Only the row whose first column is the name is unchecked.
                                If fileItem.SubItems(0).Text.Trim() = ProgressView.LastMessage.Trim() Then
                                    If fileItem.Checked Then
                                        fileItem.Checked = False
                                    End If
                                End If
                            Next
                            ' Removal from OrderList and from the list view happens only when both
                            ' _hasActiveEntries and _autoRetry are set. Otherwise the row just
                            ' stays unchecked.
                            If _hasActiveEntries AndAlso _autoRetry Then
                                Try
                                    OrderList.Remove(ProgressView.LastMessage.Trim())
                                Catch ex As Exception
                                    _logger.Log(StringTable.GetString(1123834159) & ex.ToString)
                                End Try
                                Try
                                    ' FindItemWithText matches the first item whose whole text is
                                    ' the message, so at most one row is removed.
                                    ListViewFiles.Items.Remove(ListViewFiles.FindItemWithText(ProgressView.LastMessage.Trim(), False, 0, False))
                                Catch ex As Exception
                                    _logger.Log(StringTable.GetString(1123834120) & ex.ToString)
                                End Try
                            End If
                        Catch ex As Exception
                            _logger.Log(StringTable.GetString(1123835625) & ex.ToString)
                        End Try
                    End If
                    ' Clearing the message marks it handled, so the next call does not log it
                    ' twice or uncheck the row again.
                    ProgressView.LastMessage = String.Empty
                End If
                ' The horizontal extent is recomputed after every change to the log list, while
                ' drawing is still held back.
                UpdateHorizontalExtent()
                ControlRedrawHelper.ResumeRedrawAndRefresh(PanelMain)
            End If
        Catch ex As Exception
            _logger.Log(StringTable.GetString(1123835594) & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the two progress values onto the bars, using _updateProgressBarsCallback through
    ''' Invoke when called off the UI thread.
    ''' </summary>
    Private Sub UpdateProgressBars()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(_updateProgressBarsCallback)
            Else
                ' ProgressBar.Value throws when a value falls outside the bar's Minimum to Maximum
                ' range. That error is caught and logged below, and the bar keeps its old value.
                ProgressBarFile.Value = ProgressView.FileProgress
                ProgressBarTotal.Value = ProgressView.TotalProgress
            End If
        Catch ex As Exception
            _logger.Log("EventQueue - TimerEventProgress - Error - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns each download progress event into ProgressView values and texts, plus the byte
    ''' counters. Each step has its own Try with an empty Catch, so a failure in one step does not
    ''' stop the others.
    ''' </summary>
    Private Sub OnDownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ' Only the first event seen while ProgressPending is False marks the view as started
            ' and logs the file name.
            If ProgressPending = False Then
                ProgressPending = True
                Try
                    ProgressView.IsStarted = True
                Catch ex As Exception

                End Try
                _logger.Log("Downloading - " & CurrentFile)
            End If
            Try
                ' The value is zeroed before the percentage is written, so it reads 0 if writing
                ' the percentage throws.
                ProgressView.ProgressValue = 0L
            Catch ex As Exception

            End Try
            Try
                ProgressView.ProgressValue = e.ProgressPercentage
            Catch ex As Exception

            End Try
            Try
                ' Sizes use decimal megabytes rounded by CInt, so 123,456,789 bytes shows as
                ' 123MB. When the total is unknown, TotalBytesToReceive is -1, which shows as 0MB.
                ProgressView.CountText = e.ProgressPercentage & "% - In progress " & CInt(e.BytesReceived / 1000000).ToString & "MB of " & CInt(e.TotalBytesToReceive / 1000000).ToString & "MB"
            Catch ex As Exception

            End Try
            Try
                _bytesDownloaded = e.BytesReceived
            Catch ex As Exception

            End Try
            Try
                ' CurrentIndex is 1-based, so file 1 stores its count in slot 0. An index outside
                ' the array throws, and the error is swallowed.
                BytesPerFile(CurrentIndex - 1) = e.BytesReceived
            Catch ex As Exception

            End Try
            Try
                ProgressView.NameText = Resources.GetEntry(118).Text & CurrentFile
                ProgressView.CurrentText = Resources.GetEntry(119).Text & CurrentIndex.ToString & " of " & SelectedCount.ToString
                ' Dividing by 1073741824 gives binary gigabytes, rounded to one decimal with
                ' halves away from zero. For example, 1,234,567,890 bytes is 1.1498, which shows
                ' as 1.1GB.
                ProgressView.TotalText = Resources.GetEntry(121).Text & Math.Round(TotalBytes / 1073741824, 1, MidpointRounding.AwayFromZero) & "GB"
                ' AverageSpeed is not updated here, so the speed text shows whatever was last
                ' stored. For example, 2,345,678 gives 2.35MB.
                ProgressView.SpeedText = Resources.GetEntry(120).Text & FormatNumber(AverageSpeed / 1000000, 2) & "MB"
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

End Class
