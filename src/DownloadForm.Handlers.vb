Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class DownloadForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs when the transfer worker finishes. Detaches the download handlers, retries when a log entry matches and attempts remain, otherwise restores the controls and reports the result.
    ''' </summary>
    Private Sub OnDownloadCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

        Dim hasMatch = False

        Try
            ' The download events are detached before anything else, so no further progress or
            ' completion callbacks from WebClient reach this form while it resets. A failure to detach
            ' is ignored and does not stop the rest of the handler.
            RemoveHandler Me.ProgressView.WebClient.DownloadFileCompleted, AddressOf OnDownloadFileCompleted
            RemoveHandler Me.ProgressView.WebClient.DownloadProgressChanged, AddressOf OnDownloadProgressChanged
        Catch
        End Try

        Try
            Me._logger.Log(StringTable.GetString(1123830303) + Me._errorLabel.Text.Trim())
        Catch

        End Try

        ' When IsCancelled is set, the log is not inspected and no retry is queued. The controls are
        ' restored and message 108 is shown instead of 107.
        If Not Me.ProgressView.IsCancelled Then

            'Checks the log entries for a matching line
            For Each item As Object In Me.ListBoxLog.Items

                ' The comparison is made on upper-cased, trimmed text. One matching entry anywhere
                ' in the list is enough, and the loop still visits every entry.
                If item.ToString().ToUpper().Trim().Contains(StringTable.GetString(1123830783)) Then

                    hasMatch = True

                End If

            Next

            If hasMatch Then

                ' Each failed run that still has attempts left only lowers _retriesLeft and sets
                ' _retryRequested. The new attempt starts on the next OnTimerTick, not here. The
                ' buttons stay disabled and no result message is shown in the meantime.
                If Me._retriesLeft > 0 Then

                    Me._retriesLeft -= 1

                    Me.ProgressView.StatusText = StringTable.GetString(1123834538)

                    Me._logger.Log(StringTable.GetString(1123830733))

                    Me._retryRequested = True

                Else

                    Me._logger.Log(StringTable.GetString(1123830662))

                    Try
                        Me.ButtonStart.Enabled = True
                    Catch
                    End Try

                    Try
                        Me.ButtonStart.Image = ResourceStrings.BitmapResource06
                    Catch
                    End Try

                    Try
                        Me.LabelHint.Enabled = True
                    Catch
                    End Try


                    Try
                        Me.LabelCancel.Visible = False
                        Me.LabelCancel.Enabled = True
                        Me.LabelCancel.Image = ResourceStrings.BitmapResource06
                    Catch
                    End Try

                    Try
                        Me.ButtonUseEmerg.Enabled = True
                        Me.ListViewFiles.Enabled = True
                        Me.IsRunning = False
                    Catch
                    End Try

                    ControlRedrawHelper.SuspendRedraw(Me.PanelMain)

                    RaiseEvent _errorHandler()

                    RaiseEvent _finishedHandler()

                    RaiseEvent SyncHandler()

                    ControlRedrawHelper.ResumeRedrawAndRefresh(Me.PanelMain)

                    Me.PanelMain.Cursor = Cursors.Default

                    Try
                        ' This resets the attempt budget for the next run. From 2, a failing run
                        ' is retried at 2→1 and 1→0, and the third failure reaches this branch, so
                        ' there are three runs in all.
                        Me._retriesLeft = 2
                    Catch
                    End Try

                    MessageBoxHelper.Show(Me.Resources.GetEntry(107).Text,
                                      Me.Resources.GetEntry(107).Caption,
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Information,
                                      MessageBoxDefaultButton.Button1)

                End If


            Else


                Try
                    Me.ButtonStart.Enabled = True
                    Me.ButtonStart.Image = ResourceStrings.BitmapResource06
                Catch
                End Try

                Try
                    Me.LabelCancel.Visible = False
                    Me.LabelCancel.Enabled = True
                    Me.LabelCancel.Image = ResourceStrings.BitmapResource06
                Catch
                End Try

                Me.ButtonUseEmerg.Enabled = True
                Me.LabelHint.Enabled = True
                Me.ListViewFiles.Enabled = True
                Me.IsRunning = False

                ControlRedrawHelper.SuspendRedraw(Me.PanelMain)

                RaiseEvent _errorHandler()

                RaiseEvent _finishedHandler()

                RaiseEvent SyncHandler()

                ControlRedrawHelper.ResumeRedrawAndRefresh(Me.PanelMain)

                Me.PanelMain.Cursor = Cursors.Default

                ' Each event is raised in its own Try, so an exception from a StartedHandler
                ' subscriber is logged and FinishedHandler is still raised.
                Try
                    RaiseEvent StartedHandler()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123830598) + ex.ToString())
                End Try

                Try
                    RaiseEvent FinishedHandler()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123830572) + ex.ToString())
                End Try

                Try
                    Me._retriesLeft = 2
                Catch
                End Try

                MessageBoxHelper.Show(Me.Resources.GetEntry(107).Text,
                                      Me.Resources.GetEntry(107).Caption,
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Information,
                                      MessageBoxDefaultButton.Button1)

            End If


        Else

            Try
                RaiseEvent StartedHandler()
            Catch ex As Exception
                Me._logger.Log(StringTable.GetString(1123830598) + ex.ToString())
            End Try

            Try
                RaiseEvent FinishedHandler()
            Catch ex As Exception
                Me._logger.Log(StringTable.GetString(1123830572) + ex.ToString())
            End Try

            Try
                Me._retriesLeft = 2
            Catch
            End Try

            MessageBoxHelper.Show(Me.Resources.GetEntry(108).Text,
                                  Me.Resources.GetEntry(108).Caption,
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Information,
                                  MessageBoxDefaultButton.Button1)

            Me.LabelHint.Enabled = True

            Me.ButtonStart.Enabled = True

            Try
                Me.ButtonStart.Image = ResourceStrings.BitmapResource06
            Catch
            End Try

            Try
                Me.LabelCancel.Visible = False
                Me.LabelCancel.Enabled = True
                Me.LabelCancel.Image = ResourceStrings.BitmapResource06
            Catch
            End Try

            Me.ButtonUseEmerg.Enabled = True
            Me.ListViewFiles.Enabled = True
            Me.IsRunning = False

            ControlRedrawHelper.SuspendRedraw(Me.PanelMain)

            RaiseEvent _errorHandler()

            RaiseEvent _finishedHandler()

            RaiseEvent SyncHandler()

            ControlRedrawHelper.ResumeRedrawAndRefresh(Me.PanelMain)

            Me.PanelMain.Cursor = Cursors.Default

        End If

    End Sub


    Private Sub IgnoreEvent(sender As Object, e As EventArgs)


    End Sub

    Private Sub ConfirmAndCancel()

        Dim answer As MsgBoxResult

        answer = MessageBoxHelper.Show(Me.Resources.GetEntry(109).Text,
                           Me.Resources.GetEntry(109).Caption,
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button1)

        'User has confirmed they want to cancel downloading
        Try

            If answer = MsgBoxResult.Yes Then

                'Lock's the window to prevent other commands being called while process is finishing
                ControlRedrawHelper.SuspendRedraw(Me.PanelMain)

                Try
                    ' The cancel control is disabled first, so it cannot be used again while the
                    ' abort is in progress.
                    Me.LabelCancel.Enabled = False
                    Me.LabelCancel.Image = ResourceStrings.BitmapResource03
                Catch
                End Try

                Me.ProgressView.IsCancelled = True

                Try
                    ' The catch is local, so ResumeRedrawAndRefresh below still runs after a failed
                    ' Abort and the window does not stay locked.
                    Me.downloader.Abort()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123830586) + ex.ToString())
                End Try

                ControlRedrawHelper.ResumeRedrawAndRefresh(Me.PanelMain)

            End If

        Catch ex As Exception
            Me._logger.Log(StringTable.GetString(1123830533) + ex.ToString())
        End Try

    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)

        'Is called every second to send updates of the download size etc

        Try

            'Because timings are a constrctued display element of a progress bar, not an actual download status element
            'it cannot be relied upon to detect when all data has been received and the actual operation is completed
            'instead, unlike all other filesize checks, we manually add a certain amount of bytes to simulate (actual) completion
            'just in case we need to break outa timings loop

            If Me.ProgressView.ImageISODownloadProcess = True Then

                Try

                    Me.ProgressView.ProgressValue += 1000

                Catch
                End Try

            End If

            'Updates the speed and remaining time while downloading
            If Me.ProgressView.IsStarted = True Then

                Try
                    Me.TransferSeconds = Me.downloader.SecondsElapsed
                Catch
                End Try


                Try

                    ' These shift the previous sample into _lastBytes, so SpeedSample is the bytes
                    ' gained since the last tick. For example, 1,500,000 then 2,000,000 gives
                    ' 500,000.
                    Me._lastBytes = Me._lastBytesSample
                    Me._lastBytesSample = Me._bytesDownloaded
                    Me.SpeedSample = Me._lastBytesSample - Me._lastBytes

                    If Regex.IsMatch(Me.SpeedSample.ToString, StringTable.GetString(1123830544)) = True Then
                        ' This keeps a sliding window of at most 10 samples by dropping the
                        ' oldest. A value whose text fails the pattern is discarded and does not
                        ' push an older sample out.
                        If Me._speedSamples.Count < 10 Then
                            Try
                                Me._speedSamples.Add(Me.SpeedSample)
                            Catch
                            End Try
                        Else
                            Try
                                Me._speedSamples.RemoveAt(0)
                                Me._speedSamples.Add(Me.SpeedSample)
                            Catch
                            End Try
                        End If
                    End If

                    Try
                        ' Average throws on an empty list. While no sample has been accepted, the
                        ' catch leaves AverageSpeed at its last value.
                        Me.AverageSpeed = Me._speedSamples.Average
                    Catch
                    End Try

                Catch
                End Try

                Try
                    'Speed in bytes per second
                    Me.LastSpeed = Me.downloader.CurrentKBpsSpeed * 1000

                    'Bytes remaining
                    Me.BytesLeft = Me.TotalBytes - Me.BytesPerFile.Sum

                    'Seconds remaining
                    Me._secondsLeft = Me.BytesLeft / Me.LastSpeed

                    ' When LastSpeed is 0 the quotient is not a finite number. The CInt
                    ' conversions below then throw OverflowException, and the outer Catch leaves
                    ' the remaining-time text as it was for this tick.
                    If Me._secondsLeft > 60 Then

                        If Me._secondsLeft > 3600 Then
                            Me.HoursLeft = CInt(Fix(Me._secondsLeft / 3600))
                        Else
                            Me.HoursLeft = 0
                        End If

                        ' The hours are whole hours, and CInt rounds the minutes left to the nearest
                        ' integer. For example, 4000 s gives 4000 / 3600 = 1.11 → 1 hour, then
                        ' (4000 − 3600) / 60 = 6.67 → 7 minutes, and 5400 s gives 1 hour 30 minutes.
                        Me.MinutesLeft = CInt(((Me._secondsLeft - (Me.HoursLeft * 3600)) / 60))

                    Else
                        Me.HoursLeft = 0
                        Me.MinutesLeft = 0
                    End If

                    ' Under a minute, only whole seconds are shown. Otherwise the hours and
                    ' minutes are shown.
                    If Me.HoursLeft = 0 AndAlso Me.MinutesLeft = 0 Then
                        If Regex.IsMatch(CInt(Me._secondsLeft).ToString, StringTable.GetString(1123830544)) = True Then
                            Me.ProgressView.RemainingText = Me.Resources.GetEntry(122).Text & CInt(Me._secondsLeft) & StringTable.GetString(1123829984)
                        End If
                    Else

                        If Regex.IsMatch(Me.MinutesLeft.ToString, StringTable.GetString(1123830544)) = True AndAlso Regex.IsMatch(Me.HoursLeft.ToString, StringTable.GetString(1123830544)) = True Then
                            Me.ProgressView.RemainingText = Me.Resources.GetEntry(122).Text & Me.HoursLeft & StringTable.GetString(1123830011) & Me.MinutesLeft & StringTable.GetString(1123829966)
                        End If

                    End If

                Catch
                End Try

            End If

            'Has file completed the download and saving process?
            If Me.ProgressView.ImageISODownload = True Then

                Try
                    Dim elapsed As TimeSpan = DateTime.Now.Subtract(Me._startTime)
                    ' TimeSpan.Hours is only the 0–23 part, so Days must be tested first.
                    ' Otherwise a run longer than a day would drop the whole days from the text.
                    If elapsed.Days > 0 Then
                        Me.ProgressView.DetailText = Me.Resources.GetEntry(124).Text & String.Format(StringTable.GetString(1123829953), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
                    Else
                        If elapsed.Hours > 0 Then
                            Me.ProgressView.DetailText = Me.Resources.GetEntry(124).Text & String.Format(StringTable.GetString(1123829931), elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
                        Else
                            Me.ProgressView.DetailText = Me.Resources.GetEntry(124).Text & String.Format(StringTable.GetString(1123829936), elapsed.Minutes, elapsed.Seconds)
                        End If
                    End If
                Catch
                End Try

                Try
                    RaiseEvent StartedHandler()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123830598) + ex.ToString())
                End Try

                Try
                    RaiseEvent FinishedHandler()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123830572) + ex.ToString())
                End Try

            End If

            'Has another attempt been requested?
            If Me._retryRequested Then

                'Clear the request before starting again
                Me._retryRequested = False

                ' _retryRequested is already cleared at this point. A StartTransfer that throws is
                ' therefore swallowed and not tried again on the following ticks.
                Try
                    Me.StartTransfer()
                Catch
                End Try
            End If

            If Me._downloadStalled Then
                Me.EndDownload(False)
                RaiseEvent _stalledHandler()
            End If

        Catch
        End Try


    End Sub

    Private Sub UpdateHorizontalExtent()

        'Widens the horizontal scroll range to fit the last entry
        If Me.ListBoxLog.Items.Count - 1 <> -1 Then

            ' This runs only when the list has at least one entry. The extent is taken from the
            ' width of the newest entry.
            Try
                Me.ListBoxLog.HorizontalScrollbar = True
                Using g As Graphics = Me.ListBoxLog.CreateGraphics()
                    Dim textWidth As Integer = g.MeasureString(Me.ListBoxLog.Items((Me.ListBoxLog.Items.Count - 1)).ToString(), Me.ListBoxLog.Font).Width
                    Me.ListBoxLog.HorizontalExtent = textWidth
                End Using
            Catch ex As Exception
                Me._logger.Log(StringTable.GetString(1123829888) + ex.ToString())
            End Try

        End If


    End Sub


    Public Function GetFreeSpaceText(ByVal path As String) As String


        Dim result As Long = 0
        Dim freeBytesAvailable As Long
        Dim totalNumberOfBytes As Long
        Dim totalNumberOfFreeBytes As Long
        Try
            result = GetDiskFreeSpaceEx(path, freeBytesAvailable, totalNumberOfBytes, totalNumberOfFreeBytes)
        Catch ex As Exception
            Me._logger.Log(StringTable.GetString(1123829883) + path + StringTable.GetString(1123876584) + ex.ToString())
        End Try


        ' Any zero result, or an exception from the call, leaves result at 0, and the fallback
        ' text is returned.
        If result > 0 Then
            Return CStr(Me.BytesToMegabytes(totalNumberOfFreeBytes))
        Else
            Return StringTable.GetString(1123829846)
        End If


    End Function

    Private Function BytesToMegabytes(ByVal bytes As Long) As Long

        Try

            ' For example, 5,368,709,120 bytes / 1024 / 1024 = 5120 megabytes. If this fails, the
            ' Catch falls through and the function returns 0.
            Dim megabytes As Double = bytes / 1024 / 1024

            Return Format(megabytes, StringTable.GetString(1123874582))

        Catch
        End Try


    End Function

    Private Sub OnExitClick(sender As Object, e As EventArgs)

        Try

            ' While a run is active the click is ignored without any message.
            If Me.IsRunning = False Then

                Try
                    Me._logger.IsOpen = False
                    Me._logger.Close()
                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123829806) + ex.ToString())
                End Try


                Me.Close()
            End If

        Catch

        End Try

    End Sub

    Private Sub HideLogWindow()

        Try

            ' This can run off the UI thread. Control work is done only on the UI thread, reached
            ' through _hideLogCallback.
            If Me.InvokeRequired Then
                Me.Invoke(Me._hideLogCallback)
            Else

                Try

                    Dim allInactive = True

                    ' CacheEntries is read only under _entriesLock. Any code that changes the list
                    ' must take the same lock, or For Each throws when the list changes during the
                    ' loop.
                    SyncLock Me._entriesLock

                        For Each entry As BucketEntry2 In Me.CacheEntries

                            If entry.Active Then
                                allInactive = False
                            End If

                        Next

                    End SyncLock

                    ' An empty CacheEntries counts as all inactive, so the log window is hidden in
                    ' that case too.
                    If allInactive Then
                        Try

                            SyncLock Me._logger.LogLock
                                Try
                                    Me._logger.LogWindow.Visible = False
                                Catch
                                End Try
                            End SyncLock

                        Catch

                        End Try
                    End If

                Catch ex As Exception
                    Me._logger.Log(StringTable.GetString(1123829772) + ex.ToString())
                End Try


            End If

        Catch ex As Exception
            Me._logger.Log(StringTable.GetString(1123830242) + ex.ToString())
        End Try

    End Sub

    Private Sub OnMinimize(sender As Object, e As EventArgs)

        Try
            Me._isMinimized = True

            Me.Opacity = 0
            Me.WindowState = FormWindowState.Minimized

        Catch

        End Try


    End Sub

    Private Sub OnMouseDown(sender As Object, e As MouseEventArgs)

        Try
            ' This stores the negated click point within the control. Adding it to the screen
            ' cursor position keeps that point under the cursor while dragging.
            Me._dragOffset = New Point(0 - e.X, 0 - e.Y)
        Catch
        End Try

    End Sub

    Private Sub OnMouseMove(sender As Object, e As MouseEventArgs)

        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim position = MousePosition
                ' For example, a click at (30, 10) with the cursor at (500, 300) places the form
                ' at (470, 290).
                position.Offset(Me._dragOffset.X, Me._dragOffset.Y)
                MyBase.Location = position
            End If
        Catch
        End Try

    End Sub

    Private Sub RefreshStatusText()


        Try

            ' This is marshalled to the UI thread through _refreshStatusTextCallback before any
            ' control is touched.
            If Me.InvokeRequired Then
                Me.Invoke(Me._refreshStatusTextCallback)
            Else

                ' The flag is cleared before the scan, so it reflects only this pass. The first
                ' active entry decides the texts, and the loop stops there.
                Me._hasActiveEntries = False

                SyncLock Me._entriesLock

                    For Each entry As BucketEntry2 In Me.CacheEntries
                        Try
                            If entry.Active Then
                                Me.LabelMode.Text = Me.Resources.GetEntry(129).Text
                                Me.LabelHint.Text = Me.Resources.GetEntry(114).Text
                                Me.LabelHint.Visible = True
                                Me._hasActiveEntries = True
                                Exit For
                            End If
                        Catch ex As Exception
                            Me._logger.Log(StringTable.GetString(1123830224) + ex.ToString())
                        End Try

                    Next

                End SyncLock

                ' With no active entry, including an empty list, LabelHint is hidden and _autoRetry is
                ' switched off.
                If Not Me._hasActiveEntries Then
                    Try

                        Me.LabelMode.Text = Me.Resources.GetEntry(110).Text
                        Me.LabelHint.Text = Me.Resources.GetEntry(130).Text

                        Me.LabelHint.Visible = False

                        Me._autoRetry = False

                    Catch ex As Exception
                        Me._logger.Log(StringTable.GetString(1123830195) + ex.ToString())
                    End Try

                End If

            End If

        Catch ex As Exception
            Me._logger.Log(StringTable.GetString(1123830126) + ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Set while a download of ProgressView.WebClient has stalled; OnTimerTick then ends it with EndDownload(False).
    ''' </summary>
    Private _downloadStalled As Boolean = False

    Private Sub OnDownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Me.EndDownload(e.Error Is Nothing AndAlso Not e.Cancelled)
    End Sub

    ''' <summary>
    ''' Ends a download of ProgressView.WebClient with its result and clears the stall.
    ''' </summary>
    Private Sub EndDownload(ByVal completed As Boolean)
        Me._downloadStalled = False
        Me.LastResult = completed
    End Sub

#Region "Properties"

#End Region

End Class
