Imports System.IO

''' <summary>
''' The rules and branches that the window's work rests on.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub FileList_LogsFailuresAsTheyAre_PrefixesDoneFiles_AndTakesThemOffTheList()
        ' The first row's name begins with the done file's name.
        Using h As New Harness(Sub(s) s.CacheEntries(0).FileName = s.CacheEntries(1).FileName & ".old")
            ' The live item collection, so each later read sees what RefreshFileList wrote.
            Dim log = h.Form.ListBoxLog.Items
            ' With nothing checked, a "-" message makes RefreshFileList log entry 128's text and
            ' leaves LastMessage as it was.
            h.State.LastMessage = "-"
            h.CallPrivate("RefreshFileList")
            Assert.Equal(h.Localizer.GetEntry(128).Text, log(log.Count - 1))
            Assert.Equal("-", h.State.LastMessage)

            h.Check(0, 1)
            Dim failed = h.Localizer.GetEntry(126).Text & h.Settings.CacheEntries(1).FileName
            ' A failure message (entry 126 followed by a file name) is logged unchanged, and its
            ' row stays checked.
            h.State.LastMessage = failed
            h.CallPrivate("RefreshFileList")
            Assert.Equal(failed, log(log.Count - 1))
            Assert.True(h.Form.ListViewFiles.Items(1).Checked)

            ' An active entry and auto retry: the done file's row goes, and only that row.
            Dim done = h.Settings.CacheEntries(1).FileName
            ' A bare file name is logged behind entry 127's text. Only the row with exactly that
            ' name is removed, even though row 0's name starts with it. The row that was 0 stays
            ' checked.
            h.State.LastMessage = done
            h.CallPrivate("RefreshFileList")
            Assert.Equal(h.Localizer.GetEntry(127).Text & done, log(log.Count - 1))
            Assert.Equal({h.Settings.CacheEntries(0).FileName, h.Settings.CacheEntries(2).FileName}, h.Form.ListViewFiles.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
            Assert.True(h.Form.ListViewFiles.Items(0).Checked)

            ' A further refresh with no new message leaves the log box empty.
            h.CallPrivate("RefreshFileList")
            Assert.Equal(0, log.Count)
        End Using
        Using h As New Harness(Sub(s) s.CacheEntries.ForEach(Sub(e) e.Active = False))
            ' No active entry: the row stays, unchecked.
            h.Check(0)
            h.State.LastMessage = h.Settings.CacheEntries(0).FileName
            h.CallPrivate("RefreshFileList")
            Assert.Equal(3, h.Form.ListViewFiles.Items.Count)
            Assert.False(h.Form.ListViewFiles.Items(0).Checked)
        End Using
    End Sub

    <Theory>
    <InlineData(4000, 1, 7)>
    <InlineData(6000, 1, 40)>
    <InlineData(90, 0, 2)>
    <InlineData(30, 0, 0)>
    Public Sub TimerTick_SplitsTheTimeLeftIntoHoursAndMinutes(seconds As Long, hours As Integer, minutes As Integer)
        Using h As New Harness()
            h.State.IsStarted = True
            ' At 1000.0 through the private speed field, TotalBytes of n × 1,000,000 means n
            ' seconds left.
            GetType(SprightlySoftAWS.S3.DownloadEstimate).GetField("_CurrentKBpsSpeed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(h.Form.downloader, 1000.0)
            ' An earlier tick saw two hours left.
            h.SetField("TotalBytes", 7200L * 1000000L)
            h.CallPrivate("OnTimerTick", Nothing, EventArgs.Empty)
            ' Worked values: 4000 s is 66.67 min, so 1 h 7; 6000 s is 1 h 40; 90 s is 1.5 min, so
            ' 2; 30 s is 0.5 min, so 0. The half cases match rounding halves to the even number.
            h.SetField("TotalBytes", seconds * 1000000L)
            h.CallPrivate("OnTimerTick", Nothing, EventArgs.Empty)
            Assert.Equal(hours, h.Field("HoursLeft"))
            Assert.Equal(minutes, h.Field("MinutesLeft"))
        End Using
    End Sub

    <Fact>
    Public Sub TimerTick_TimeTakenCountsWholeDaysAndShortRuns()
        Using h As New Harness()
            ' With ImageISODownload set, each tick writes time taken into DetailText from
            ' _startTime. A two-day start and a five-minute start each give a different
            ' StringTable text behind entry 124.
            h.State.ImageISODownload = True
            h.SetField("_startTime", DateTime.Now.AddDays(-2))
            h.CallPrivate("OnTimerTick", Nothing, EventArgs.Empty)
            Assert.Equal(h.Localizer.GetEntry(124).Text & StringTable.GetString(1123829953), h.State.DetailText)

            h.SetField("_startTime", DateTime.Now.AddMinutes(-5))
            h.CallPrivate("OnTimerTick", Nothing, EventArgs.Empty)
            Assert.Equal(h.Localizer.GetEntry(124).Text & StringTable.GetString(1123829936), h.State.DetailText)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateProgress_CountsTheResumedPartOfAFile()
        Using h As New Harness(), server As New LoopbackServer(Sub(r)
                                                                   ' 600 bytes are sent in two writes, 100 then 500,
                                                                   ' 300 ms apart, so ProgressChanged fires between
                                                                   ' them.
                                                                   r.ContentLength64 = 600
                                                                   r.OutputStream.Write(New Byte(99) {}, 0, 100)
                                                                   r.OutputStream.Flush()
                                                                   Threading.Thread.Sleep(300)
                                                                   r.OutputStream.Write(New Byte(499) {}, 0, 500)
                                                               End Sub)
            ' 400 bytes are treated as already on disk for the file being fetched.
            h.SetField("ResumeOffset", 400L)
            h.SetField("CurrentIndex", 1)
            ' Each attempt of DownloadWithRetries makes a new download object.
            h.Form.downloader = New SprightlySoftAWS.S3.DownloadEstimate()
            Dim seen As New List(Of Integer)
            AddHandler h.Form.downloader.ProgressChanged, Sub() seen.Add(h.State.FileProgress)
            ' True as the last argument is passed with the request, and the call must return True
            ' once all 600 bytes arrive.
            Assert.True(h.Form.downloader.DownloadFile(server.Url, "GET", New Dictionary(Of String, String), Path.Combine(h.Folder, "part"), True))
            ' 100 of the 600 bytes left, with 400 already there: (100 + 400) / (600 + 400).
            Assert.Equal(50, seen.First())
            Assert.Equal(100, seen.Last())
            ' The first BytesPerFile element holds the full size, 600 + 400 = 1000 bytes.
            Assert.Equal(1000L, CType(h.Field("BytesPerFile"), Long())(0))
        End Using
    End Sub

End Class
