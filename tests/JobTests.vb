Imports System.IO

''' <summary>
''' What the window does, each through DownloadForm as AppHost.Main builds it.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub Start_ShowsTheSettingsImagesAndTheLanguageTexts()
        Using h As New Harness()
            ' The rows must match the settings' cache entries one for one and in the same order.
            Assert.Equal(h.Settings.CacheEntries.Select(Function(e) e.FileName), h.Form.ListViewFiles.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
            Assert.Equal(h.Localizer.GetEntry(117).Text, h.Form.LabelTitle.Text)
            Assert.Equal(h.Localizer.GetEntry(125).Text, h.Form.LabelNote.Text)
            Assert.True(h.Logger.LogWindow.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Start_NeedsACheckedImageAStorageFolderAndAnIdleWorker()
        Using h As New Harness()
            ' With no row checked, the first start shows only the box captioned by entry 106.
            h.Form.ButtonStart.PerformClick()
            Assert.Equal({h.Caption(106)}, h.Captions)

            h.Check(0)
            ' A storage path that does not exist turns the next start into box 105. The path is
            ' restored before the busy-worker check.
            h.Logger.StoragePath = Path.Combine(h.Folder, "missing")
            h.Form.ButtonStart.PerformClick()
            Assert.Equal({h.Caption(106), h.Caption(105)}, h.Captions)

            h.Logger.StoragePath = h.Folder
            ' The worker waits on the log's lock, so the second start finds it busy.
            SyncLock h.Logger.LogLock
                h.Form.ButtonStart.PerformClick()
                ' Both starts happen while the lock is held, so the first run cannot get past its
                ' log write. After release, the third box is 107 and the marker line appears once,
                ' which shows that only one run reached the log.
                h.CallPrivate("StartTransfer")
            End SyncLock
            h.PumpUntil(Function() h.Captions.Count = 3)
            Assert.Equal(h.Caption(107), h.Captions(2))
            Assert.Equal(1, h.LogLines(StringTable.GetString(1123830416)))
        End Using
    End Sub

    <Fact>
    Public Sub Download_RunsEachCheckedImageToOneLogLineThenFinishes()
        Using h As New Harness()
            h.Check(0, 2)
            ' The button is disabled and the cancel label shown at once, before the worker has
            ' done anything.
            h.Form.ButtonStart.PerformClick()
            Assert.False(h.Form.ButtonStart.Enabled)
            Assert.True(h.Form.LabelCancel.Visible)

            h.PumpUntil(Function() h.Captions.Count = 1)
            Assert.Equal(h.Caption(107), h.Captions(0))
            ' SelectedItems holds the checked entries in row order, here rows 0 and 2.
            Dim picked = CType(h.Field("SelectedItems"), List(Of DownloadItem2)).Select(Function(i) i.FileName)
            Assert.Equal({h.Settings.CacheEntries(0).FileName, h.Settings.CacheEntries(2).FileName}, picked)
            ' StringTable keeps the size format hidden, so the free-space check fails each image.
            Dim lines = h.Form.ListBoxLog.Items.Cast(Of String)().ToList()
            ' One log line per checked image, each starting with entry 126's text followed by the
            ' file name.
            Assert.Equal(2, lines.Count)
            Assert.StartsWith(h.Localizer.GetEntry(126).Text & h.Settings.CacheEntries(0).FileName, lines(0))
            Assert.StartsWith(h.Localizer.GetEntry(126).Text & h.Settings.CacheEntries(2).FileName, lines(1))
            ' When the run ends, every control is given back and the cancel label hidden again.
            Assert.True(h.Form.ButtonStart.Enabled)
            Assert.True(h.Form.ButtonUseEmerg.Enabled)
            Assert.True(h.Form.ListViewFiles.Enabled)
            Assert.False(h.Form.LabelCancel.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_AskedAndAnsweredYes_EndsTheRunCancelled_AndTheNextRunIsNot()
        Using h As New Harness()
            h.Check(0)
            ' The lock keeps the run from ending before the cancel click. The confirmation box
            ' (109) is answered with the default "Yes", and the run then ends with box 108.
            SyncLock h.Logger.LogLock
                h.Form.ButtonStart.PerformClick()
                Harness.Raise(h.Form.LabelCancel, "OnClick", EventArgs.Empty)
            End SyncLock
            h.PumpUntil(Function() h.Captions.Count = 2)
            Assert.Equal({h.Caption(109), h.Caption(108)}, h.Captions)

            ' The following run ends with 107, so the cancelled state does not carry over to it.
            h.Form.ButtonStart.PerformClick()
            h.PumpUntil(Function() h.Captions.Count = 3)
            Assert.Equal(h.Caption(107), h.Captions(2))
        End Using
    End Sub

    <Fact>
    Public Sub Retry_ARunWhoseLogShowsTheErrorMarker_RunsTwiceMore()
        ' The first entry's file name is built from a StringTable text so that its run leads to
        ' retries.
        Using h As New Harness(Sub(s) s.CacheEntries(0).FileName = StringTable.GetString(1123830783) & ".wim")
            h.Check(0)
            h.Form.ButtonStart.PerformClick()
            h.PumpUntil(Function() h.Captions.Count = 1)
            Assert.Equal({h.Caption(107)}, h.Captions)
            ' Three marker lines: the first attempt and two retries. _retriesLeft reads 2
            ' afterwards.
            Assert.Equal(3, h.LogLines(StringTable.GetString(1123830416)))
            Assert.Equal(2, h.Field("_retriesLeft"))
        End Using
    End Sub

    <Fact>
    Public Sub Timer_EverySecond_ShowsTimeLeftAndTimeTaken()
        Using h As New Harness()
            ' The refresh timer runs from construction. The test only sets private state and waits
            ' for the next tick to use it.
            Assert.True(h.Form._refreshTimer.Enabled)
            h.State.IsStarted = True
            h.State.ImageISODownload = True
            h.SetField("TotalBytes", 5400000000L)
            h.SetField("_startTime", DateTime.Now.AddHours(-2))
            GetType(SprightlySoftAWS.S3.DownloadEstimate).GetField("_CurrentKBpsSpeed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(h.Form.downloader, 1000.0)

            ' At most three seconds, about three ticks, for the tick to fill DetailText.
            h.PumpUntil(Function() h.State.DetailText <> String.Empty, 3)
            ' 5,400,000,000 bytes at 1,000,000 bytes a second: 1 hour 30 minutes left.
            Assert.Equal(1, h.Field("HoursLeft"))
            Assert.Equal(30, h.Field("MinutesLeft"))
            ' Time taken is shown as entry 124's text followed by a StringTable text for the
            ' two-hour run.
            Assert.Equal(h.Localizer.GetEntry(124).Text & StringTable.GetString(1123829931), h.State.DetailText)
            ' LabelDetail is copied from the state on a later tick, so it may lag one tick behind.
            h.PumpUntil(Function() h.Form.LabelDetail.Text = h.State.DetailText, 3)
        End Using
    End Sub

    <Fact>
    Public Sub Window_ExitIsIgnoredDuringARun_MinimizeAndDragWork()
        Using h As New Harness()
            ' Grabbed at (30, 10) within the panel. After the move, the form sits so that point
            ' stays under the cursor: location = mouse position minus (30, 10).
            Harness.Raise(h.Form.PanelMain, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 30, 10, 0))
            Harness.Raise(h.Form.PanelMain, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 40, 20, 0))
            Assert.Equal(New Point(Control.MousePosition.X - 30, Control.MousePosition.Y - 10), h.Form.Location)

            ' While IsRunning is true, the exit icon's click leaves the form alive.
            h.SetField("IsRunning", True)
            Harness.Raise(h.Form._iconBox, "OnClick", EventArgs.Empty)
            Assert.False(h.Form.IsDisposed)

            Harness.Raise(h.Form._spinnerBox, "OnClick", EventArgs.Empty)
            ' Xvfb has no window manager to iconify the window; the window is made see-through first.
            Assert.Equal(0.0, h.Form.Opacity)

            h.SetField("IsRunning", False)
            ' Once idle, the same click closes both the form and the log window.
            Harness.Raise(h.Form._iconBox, "OnClick", EventArgs.Empty)
            Assert.True(h.Form.IsDisposed)
            Assert.True(h.Logger.LogWindow.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub RunEnd_StatusTextsAndLogWindowFollowTheActiveEntries()
        Using h As New Harness()
            h.Check(1)
            h.Form.ButtonStart.PerformClick()
            h.PumpUntil(Function() h.Captions.Count = 1)
            ' While entry 0 is active, a finished run leaves entry 129 in LabelMode and keeps the
            ' hint and log window visible.
            Assert.Equal(h.Localizer.GetEntry(129).Text, h.Form.LabelMode.Text)
            Assert.True(h.Form.LabelHint.Visible)
            Assert.True(h.Logger.LogWindow.Visible)

            ' The rest of the program ends the active entry while the next run goes.
            h.Settings.CacheEntries(0).Active = False
            h.Form.ButtonStart.PerformClick()
            h.PumpUntil(Function() h.Captions.Count = 2)
            ' With entry 0 inactive, the next run ends with entry 110, and the hint and log window
            ' are hidden.
            Assert.Equal(h.Localizer.GetEntry(110).Text, h.Form.LabelMode.Text)
            Assert.False(h.Form.LabelHint.Visible)
            Assert.False(h.Logger.LogWindow.Visible)
        End Using
    End Sub

End Class
