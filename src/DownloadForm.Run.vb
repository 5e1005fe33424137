' Downloads a user-checked list of files in the background, one after another, and reports
' progress in ProgressView. StartTransfer checks the preconditions and resets the counters and UI.
' It fills SelectedItems through LoadSelectedItems and starts backgroundWorker1. RunTransfers,
' which takes DoWork arguments, sums the file sizes, empties a staging folder and downloads each
' item when there is enough disk space. After each success it queues the matching cache entry,
' waits on the completed collections, and then moves the file into the WimDownload folder.
' UpdateProgress handles downloader.ProgressChanged and reads the CurrentIndex, CurrentFile and
' ProgressPending values that RunTransfers writes.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Partial Public NotInheritable Class DownloadForm
    Inherits Form

    Private _sourceUrl As String

    Private Sub RunTransfers(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' This starting value is replaced for each item inside the download loop before it is
            ' used.
            Dim fileSource As String = StringTable.GetString(1123837813)
            Try
                Try
                    ' The first pass stores each item's size and adds it to TotalBytes. If
                    ' SizeByName or the Long conversion throws, the catch below ends the whole
                    ' pass. Items not reached yet keep FileSize 0, and the downloads still run.
                    For Each isoMedia In SelectedItems
                        Dim sizeText As String = String.Empty
                        sizeText = SizeByName(isoMedia.FileName).ToString

                        ' The size text is trimmed before conversion. For example, " 5000 "
                        ' becomes 5000, while non-numeric text throws and ends the size pass.
                        isoMedia.FileSize = CType(sizeText.Trim, Long)
                        Try
                            ' A Long overflow in the running total is caught here on its own, so
                            ' this item's FileSize is already set and the pass goes on to the next
                            ' item.
                            Me.TotalBytes += CType(sizeText.Trim, Long)
                        Catch ex As Exception
                            _logger.Log("File sizes overflowed" & ex.ToString)
                        End Try
                    Next
                Catch ex As Exception
                    _logger.Log("Unable to get source file list, continuing with local file information." & ex.ToString)
                End Try
                If Not Directory.Exists(_logger.StoragePath) Then
                    Directory.CreateDirectory(_logger.StoragePath)
                End If
                If Not Directory.Exists(_logger.StoragePath & StringTable.GetString(1123875492)) Then
                    Directory.CreateDirectory(_logger.StoragePath & StringTable.GetString(1123875492))
                End If
                If SelectedItems.Count > 0 Then
                    ' Every file left in the staging folder is deleted before any download starts.
                    ' A file that cannot be deleted is skipped silently and the loop goes on.
                    If Directory.GetFiles(_logger.StoragePath & StringTable.GetString(1123875492)).Count > 0 Then
                        Dim files As String() = Directory.GetFiles(_logger.StoragePath & StringTable.GetString(1123875492))
                        Dim index As Integer = 0
                        While index < files.Length
                            Dim filePath As String = files(index)
                            Try
                                File.Delete(filePath)
                            Catch
                            End Try
                            index = index + 1
                        End While
                    End If
                    ' Both bars are reset to zero so that the first item starts from an empty
                    ' display.
                    Try
                        ProgressView.FileProgress = 0
                        ProgressView.TotalProgress = 0
                    Catch
                    End Try
                    _startTime = System.DateTime.Now()
                    ProgressView.ImageISODownload = True
                    ' The drive root is the first character of StoragePath plus ":\", so "D:\Data"
                    ' gives "D:\". The same expression is used for the space check of each item.
                    _logger.Log(" Disk " & _logger.StoragePath.Substring(0, 1).Trim & "  FreespcB9 " & CStr(CDbl(GetFreeSpaceText(_logger.StoragePath.Substring(0, 1).Trim & ":\"))) & "   ")
                    For Each isoItem In SelectedItems
                        Dim Transferred = False
                        ' This staging path is the same one that the move into WimDownload uses as
                        ' its source after a successful download.
                        Dim destinationFile = _logger.StoragePath & StringTable.GetString(1123832231) & isoItem.FileName
                        ' CurrentIndex is incremented before the download, so UpdateProgress
                        ' writes this item's bytes to BytesPerFile(CurrentIndex - 1). The first
                        ' item uses slot 0.
                        CurrentIndex += 1
                        CurrentFile = isoItem.FileName
                        fileSource = _baseText & isoItem.FileName.Trim
                        ' The free space is compared with BytesToMegabytes of the file size,
                        ' keeping a margin of 1000. With 5000 free, a 3500 MB file goes ahead
                        ' (4000 >= 3500) and a 4200 MB file is skipped. An item whose FileSize
                        ' stayed 0 passes whenever more than 1000 is free.
                        If (CDbl(GetFreeSpaceText(_logger.StoragePath.Substring(0, 1).Trim & ":\")) - 1000.0) >= BytesToMegabytes(isoItem.FileSize) Then
                            CurrentName = isoItem.FileName
                            Try
                                ' If DownloadWithRetries throws, Transferred stays False and the
                                ' downloader's LogData is logged, so the item is treated as
                                ' failed.
                                Transferred = DownloadWithRetries(fileSource, destinationFile, False)
                            Catch ex As Exception
                                _logger.Log("Issue Transfering File" & ex.ToString & " LogData " & downloader.LogData.Trim)
                            End Try
                            If Not Transferred Then

                                Try

                                Catch
                                End Try
                                ' A failed item caused by the user's cancel asks the worker to
                                ' cancel, and the checks after the item then see that. Any other
                                ' failure logs the downloader's status code, error number and
                                ' description.
                                If ProgressView.IsCancelled Then

                                    Try
                                        backgroundWorker1.CancelAsync()
                                    Catch
                                    End Try
                                    Try
                                        _logger.Log(" Cancelation sent to Imaging Process due to user request.")
                                    Catch
                                    End Try
                                    Try
                                        ProgressView.TaskMessage = " Cancelation sent to Task Process due to user request."
                                    Catch
                                    End Try
                                Else
                                    ProgressView.TaskMessage = " Error Occurred in Task Process Req. " & downloader.ErrorNumber.ToString.Trim
                                    _logger.Log(StringTable.GetString(1123832149) & CurrentFile & ",  Response Status Code: " & downloader.ResponseStatusCode.ToString.Trim & ", " & downloader.ResponseStatusDescription.Trim & StringTable.GetString(1123833568) & downloader.ErrorNumber.ToString.Trim & StringTable.GetString(1123833542) & downloader.ErrorDescription.Trim & StringTable.GetString(1123833507) & Logger.CurrentTask.Trim)
                                End If
                            Else
                                ProgressView.TaskMessage = "WIM File Successfully downloaded"
                                ' This runs under _entriesLock. The first cache entry whose name
                                ' contains the downloaded file's base name (the text before the
                                ' first dot, compared in upper case) is reset to unprocessed,
                                ' removed from OrderList by its full file name, and queued with
                                ' AddImagingTask. For example, "Win10.wim" matches
                                ' "WIN10_X64.ISO". Exit For stops after that first match.
                                SyncLock _entriesLock
                                    For Each img In CacheEntries
                                        If img.FileName.ToUpper.Contains(CurrentFile.Split("."c)(0).ToUpper().Trim) Then
                                            img.Processed = False
                                            If OrderList.Keys.Contains(CurrentFile) Then
                                                Try
                                                    OrderList.Remove(CurrentFile)
                                                Catch ex As Exception
                                                    _logger.Log("Issue Removing from order list:" & ex.ToString)
                                                End Try

                                            End If
                                            _logger.AddImagingTask(img)
                                            Exit For
                                        End If

                                    Next
                                End SyncLock
                                ' Redraw of PanelMain is suspended while SyncHandler is raised, so
                                ' the handlers' changes appear in one refresh.
                                ControlRedrawHelper.SuspendRedraw(PanelMain)
                                RaiseEvent SyncHandler()
                                ControlRedrawHelper.ResumeRedrawAndRefresh(PanelMain)

                            End If
                            Try
                                CurrentName = String.Empty

                            Catch
                            End Try
                            ' UpdateProgress sets ProgressPending on the first progress event of a
                            ' download. Clearing it here after each attempted item lets the next
                            ' item's first event log its start again. This line is logged whenever
                            ' the flag was set, whatever the value of Transferred.
                            If ProgressPending Then

                                ProgressPending = False
                                _logger.Log("Fatal Issue while downloading Files " & CurrentFile & StringTable.GetString(1123835655) & ProgressView.TaskMessage)

                            End If

                        Else
                            ' An item skipped for lack of space counts as failed and goes through
                            ' the same failure reporting below.
                            _logger.Log(" NOT Enough Disk Space to download file ")
                            ProgressView.TaskMessage = StringTable.GetString(1123835014)
                            Transferred = False

                        End If
                        If Not backgroundWorker1.CancellationPending Then
                            ' The overall percent is CurrentIndex / SelectedCount. CInt rounds to
                            ' the nearest value (banker's rounding), so 2 of 3 gives 67 and 1 of 3
                            ' gives 33. When cancellation is pending, the display jumps to 100%.
                            ProgressView.StatusText = StringTable.GetString(1123833473) & CStr(CInt(CurrentIndex / SelectedCount * 100)) & "%"
                            ProgressView.TotalProgress = CInt(CurrentIndex / SelectedCount * 100)
                        Else
                            ProgressView.StatusText = "100%"
                            ProgressView.TotalProgress = 100
                        End If

                        ' The code waits only on the first completed collection that contains the
                        ' base name. It reports progress 1 every 5 seconds and ends only when that
                        ' name is no longer in that collection.
                        If Transferred Then
                            Try
                                If _logger.CompletedFallBackISOs.Contains(isoItem.FileName.Split("."c)(0)) Then
                                    While _logger.CompletedFallBackISOs.Contains(isoItem.FileName.Split("."c)(0))
                                        backgroundWorker1.ReportProgress(1)
                                        Thread.Sleep(5000)
                                    End While
                                ElseIf _logger.CompletedNonFallBackISOs.Contains(isoItem.FileName.Split("."c)(0)) Then
                                    While _logger.CompletedNonFallBackISOs.Contains(isoItem.FileName.Split("."c)(0))
                                        backgroundWorker1.ReportProgress(1)
                                        Thread.Sleep(5000)
                                    End While
                                End If
                            Catch ex As Exception
                                _logger.Log("Unable to Monitor SynchProcess for  " & isoItem.FileName & StringTable.GetString(1123833790) & _logger.CompletedFallBackISOs.ToString & StringTable.GetString(1123833751) & _logger.CompletedNonFallBackISOs.ToString & StringTable.GetString(1123833672) & ex.ToString)
                            End Try

                            ' ReportProgress(0) marks the end of the wait for this item, before
                            ' the file is moved.
                            backgroundWorker1.ReportProgress(0)
                            Try
                                Try
                                    ' Every file in WimDownload whose path contains the base name
                                    ' is deleted, so "Win10" also matches "Win10X.iso". After
                                    ' that, base name + ".wim" is deleted explicitly.
                                    Dim isofiles As String() = Directory.GetFiles(_logger.StoragePath & "\WimDownload\")
                                    Dim index As Integer = 0
                                    While index < isofiles.Length
                                        Dim isoFile As String = isofiles(index)
                                        If isoFile.Contains(isoItem.FileName.Split("."c)(0)) Then
                                            Try
                                                File.Delete(isoFile)
                                                _logger.Log("Deleted Foreground download" & isoFile.Trim)
                                            Catch ex As Exception
                                                _logger.Log("Issue Deleted Foreground download" & ex.ToString)
                                            End Try
                                        End If
                                        index = index + 1
                                    End While
                                    Try
                                        If File.Exists(_logger.StoragePath & "\WimDownload\" & isoItem.FileName.Split("."c)(0).Trim & ".wim") Then
                                            Try
                                                File.Delete(_logger.StoragePath & "\WimDownload\" & isoItem.FileName.Split("."c)(0).Trim & ".wim")
                                                _logger.Log("Deleted Foreground download" & _logger.StoragePath & "\WimDownload\" & isoItem.FileName.Split("."c)(0).Trim & ".wim")
                                            Catch ex As Exception
                                                _logger.Log("found background download and issue Removing it. " & _logger.StoragePath & "\WimDownload\" & isoItem.FileName.Split("."c)(0).Trim & StringTable.GetString(1123832961) & ex.ToString)
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        _logger.Log("Issue processing Deleting foreground downloaded ISO Image " & ex.ToString)
                                    End Try


                                Catch ex As Exception
                                    _logger.Log("Issue attempting to find and delete Foreground download " & ex.ToString)
                                End Try
                                ' The move overwrites a file with the same name. If it fails, only
                                ' a log entry is written, and the item is still reported as
                                ' successful below.
                                My.Computer.FileSystem.MoveFile(_logger.StoragePath & StringTable.GetString(1123832231) & isoItem.FileName, _logger.StoragePath & "\WimDownload\" & isoItem.FileName, True)
                            Catch ex As Exception
                                _logger.Log("Issue moving background ISO file to foreground" & isoItem.FileName & StringTable.GetString(1123833282) & ex.ToString)
                            End Try
                            ' LastResult and LastMessage are set before FileDoneHandler is raised,
                            ' so the handlers read this item's outcome.
                            Me.LastResult = True
                            ProgressView.LastMessage = isoItem.FileName
                            RaiseEvent FileDoneHandler()
                        Else
                            Me.LastResult = False
                            ' The failure text includes the current TaskMessage. It has to be
                            ' built here because TaskMessage is cleared right after.
                            ProgressView.LastMessage = Resources.GetEntry(126).Text & isoItem.FileName & StringTable.GetString(1123872761) & ProgressView.TaskMessage
                            RaiseEvent FileDoneHandler()
                        End If
                        ProgressView.TaskMessage = String.Empty

                        ' Cancellation is checked only after an item's bookkeeping has finished,
                        ' so the item in progress always gets its FileDoneHandler call before the
                        ' loop exits.
                        If backgroundWorker1.CancellationPending Then
                            _logger.Log("Cancellation Pending in Iso FIle DL")
                            Exit For
                        Else
                            Try
                            Catch ex As Exception
                                _logger.Log("Exception creating Directory" & ex.ToString)
                            End Try
                        End If

                    Next

                End If

                ' This runs after the loop, after a cancel, or when nothing was selected. It
                ' clears the progress flags and removes the staging folder recursively, ignoring
                ' any errors.
                ProgressView.ImageISODownload = False
                ProgressView.IsStarted = False
                ProgressView.ImageISODownloadProcess = False
                Try
                    Directory.Delete(_logger.StoragePath & StringTable.GetString(1123875492), True)
                Catch
                End Try
            Catch ex As Exception

                ' Only ImageISODownload is cleared on this path. IsStarted and
                ' ImageISODownloadProcess keep whatever values they had.
                ProgressView.ImageISODownload = False
                _logger.Log("Downloading ISO file faults" & ex.ToString)
            End Try
        Catch ex As Exception

            _logger.Log("Unable to get source file list, continuing with local file information." & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Downloader events can arrive off the UI thread. In that case the method calls itself again
    ''' through Invoke, which blocks until it finishes, and then returns, so the body below always
    ''' runs on the UI thread.
    ''' </summary>
    Private Sub UpdateProgress() Handles downloader.ProgressChanged
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf UpdateProgress))
                Exit Sub
            End If
            ' Events that arrive before the downloader knows the total size are ignored, which
            ' also prevents the percent calculation from dividing by zero.
            If downloader.BytesTotal > 0 Then
                ' Only the first event of each download sets ProgressPending and IsStarted and
                ' logs the start. RunTransfers clears the flag after the item.
                If Not Me.ProgressPending Then

                    Me.ProgressPending = True
                    Try
                        ProgressView.IsStarted = True
                        _logger.Log(StringTable.GetString(1123835520) & CurrentFile)
                    Catch ex As Exception
                        _logger.Log(StringTable.GetString(1123833116) & ex.ToString)
                    End Try
                End If
                Try
                    ' ResumeOffset is added to the transferred count, so a resumed file records
                    ' its whole received size. If this index is outside BytesPerFile, the
                    ' exception is logged and the display still updates.
                    BytesPerFile(CurrentIndex - 1) = downloader.BytesTransfered + ResumeOffset
                Catch ex As Exception
                    _logger.Log(StringTable.GetString(1123830504) & ex.ToString)
                End Try

                ' The offset is added to both the numerator and the denominator, so a resume shows
                ' progress against the whole file. For example, an offset of 400 MB with 100 of
                ' the remaining 600 received gives 500/1000 = 50%.
                Dim roundedPercent As Integer = CType((downloader.BytesTransfered + ResumeOffset) / (downloader.BytesTotal + ResumeOffset) * 100, Integer)
                Try
                    ' These megabyte figures divide by 1,000,000, while the total on the TotalText
                    ' line divides by 1073741824 and is rounded to one decimal.
                    ProgressView.CountText = roundedPercent & "% " & CType((downloader.BytesTransfered + ResumeOffset) / 1000000, Integer).ToString & " MB of " & CType((downloader.BytesTotal + ResumeOffset) / 1000000, Integer).ToString & "   "
                Catch ex As Exception
                    _logger.Log(StringTable.GetString(1123830516) & ex.ToString)
                End Try
                Try
                    ProgressView.FileProgress = roundedPercent
                Catch ex As Exception
                    _logger.Log(StringTable.GetString(1123830464) & ex.ToString)
                End Try
                Try
                    ProgressView.NameText = Resources.GetEntry(118).Text & CurrentFile
                    ProgressView.CurrentText = Resources.GetEntry(119).Text & CurrentIndex.ToString & " of " & SelectedCount.ToString
                    ProgressView.TotalText = Resources.GetEntry(121).Text & Math.Round(TotalBytes / 1073741824, 1, MidpointRounding.AwayFromZero) & StringTable.GetString(1123871938)
                    ' CurrentKBpsSpeed is divided by 1000 and shown with two decimals.
                    ProgressView.SpeedText = Resources.GetEntry(120).Text & FormatNumber(downloader.CurrentKBpsSpeed / 1000, 2) & StringTable.GetString(1123835456)
                Catch ex As Exception
                    _logger.Log(StringTable.GetString(1123830444) & ex.ToString)
                End Try
            End If
        Catch ex As Exception
            _logger.Log(StringTable.GetString(1123830404) & ex.ToString)
        End Try
    End Sub

    Private Sub OnExitClicked(sender As Object, e As EventArgs)
        Me.Close()
        Return
    End Sub

    ''' <summary>
    ''' Starting needs at least one checked row, an existing StoragePath and an idle worker. The
    ''' first two failures show a message box, and a busy worker makes the call do nothing.
    ''' </summary>
    Private Sub StartTransfer()
        If Me.ListViewFiles.CheckedItems.Count > 0 Then
            If System.IO.Directory.Exists(_logger.StoragePath) Then
                If Not Me.backgroundWorker1.IsBusy Then
                    ControlRedrawHelper.SuspendRedraw(PanelMain)
                    PanelMain.Cursor = Cursors.AppStarting
                    ' All counters are reset so that nothing from an earlier run carries over.
                    ' RunTransfers rebuilds TotalBytes.
                    LastSpeed = 0
                    BytesLeft = 0
                    TransferSeconds = 0
                    TotalBytes = 0
                    HoursLeft = 0
                    MinutesLeft = 0
                    ' ReDim with upper bound 13 gives BytesPerFile 14 slots, indices 0 to 13.
                    ReDim BytesPerFile(13)
                    _speedSamples = New List(Of Double)
                    SpeedSample = 0
                    AverageSpeed = 0
                    ProgressView.NameText = Resources.GetEntry(118).Text
                    ProgressView.CountText = StringTable.GetString(1123837076)
                    ProgressView.StatusText = Resources.GetEntry(123).Text & StringTable.GetString(1123837076)
                    ProgressView.RemainingText = Resources.GetEntry(122).Text
                    ProgressView.CurrentText = Resources.GetEntry(119).Text
                    ProgressView.TotalText = Resources.GetEntry(121).Text
                    ProgressView.SpeedText = Resources.GetEntry(120).Text
                    ProgressView.DetailText = Resources.GetEntry(124).Text
                    Me.ButtonUseEmerg.Enabled = False
                    ButtonStart.Enabled = False
                    ' SelectedItems and SelectedCount are emptied before LoadSelectedItems fills
                    ' them. CurrentIndex starts at 0, so the first item becomes 1.
                    SelectedItems = New List(Of DownloadItem2)
                    SelectedCount = 0
                    CurrentIndex = 0
                    ElapsedSeconds = 0
                    CompletedCount = 0
                    Me.PictureBoxInfo.Enabled = False
                    Try
                        Me.PictureBoxInfo.Image = ResourceStrings.BitmapResource03
                    Catch

                    End Try
                    Me.ButtonStart.Enabled = False
                    Try
                        Me.ButtonStart.Image = ResourceStrings.BitmapResource03
                    Catch

                    End Try
                    Me.LabelCancel.Enabled = True
                    Me.LabelCancel.Visible = True
                    Me.buttonCancel.Enabled = False
                    Me.ListViewFiles.Enabled = False
                    ' Both the cancel flag and ProgressPending are cleared, so an earlier run's
                    ' state cannot mark the first item as cancelled or as already started.
                    ProgressView.IsCancelled = False
                    ProgressPending = False
                    Try
                        ' FileDone, Started and Finished are raised in that order. Each one
                        ' swallows exceptions, so a failing handler does not stop the start.
                        RaiseEvent FileDoneHandler()
                    Catch
                    End Try
                    Try
                        RaiseEvent StartedHandler()
                    Catch
                    End Try
                    Try
                        RaiseEvent FinishedHandler()
                    Catch

                    End Try

                    IsRunning = True
                    ' The Boolean result is not checked. If it fails partway, the items added
                    ' before the failure stay in SelectedItems and the worker still runs them.
                    LoadSelectedItems()
                    AddHandler ProgressView.WebClient.DownloadFileCompleted, AddressOf OnDownloadFileCompleted
                    AddHandler ProgressView.WebClient.DownloadProgressChanged, AddressOf OnDownloadProgressChanged
                    ' The worker starts only after SelectedItems is filled, because RunTransfers
                    ' reads that list and SelectedCount.
                    backgroundWorker1.RunWorkerAsync()
                    _logger.Log(StringTable.GetString(1123830416))
                    ControlRedrawHelper.ResumeRedrawAndRefresh(PanelMain)
                End If
            Else
                MessageBoxHelper.Show(Resources.GetEntry(105).Text, Resources.GetEntry(105).Caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

            End If
        Else
            MessageBoxHelper.Show(Resources.GetEntry(106).Text, Resources.GetEntry(106).Caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Sub OnStartClicked(ByVal sender As Object, ByVal e As EventArgs)
        StartTransfer()
        Exit Sub

    End Sub

    ''' <summary>
    ''' One DownloadItem2 is built per checked row from the trimmed text of its first subitem, and
    ''' SelectedCount is counted alongside. The method returns False at the first failure, leaving
    ''' the items already added in place.
    ''' </summary>
    Private Function LoadSelectedItems() As Boolean
        Try
            Dim li As ListViewItem

            For Each li In Me.ListViewFiles.CheckedItems
                Dim img As DownloadItem2

                Try
                    img = New DownloadItem2
                    img.FileName = li.SubItems(0).Text.Trim
                    SelectedItems.Add(img)
                    SelectedCount += 1
                Catch ex As Exception
                    _logger.Log("Issue loadinging ISO Item to download list" & ex.ToString)
                    Return False
                End Try
            Next
            Return True
        Catch ex As Exception
            _logger.Log("Issue processing Image list" & ex.ToString)
            Return False

        End Try
    End Function

End Class
