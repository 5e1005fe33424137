''' <summary>
''' The parts that the rest of the program uses beside the window.
''' </summary>
Public Class PartsTests

    <Fact>
    Public Sub FreeSpaceText_FallsBackWhenTheDiskCannotBeAsked()
        Using h As New Harness()
            ' This machine has no kernel32, so the call fails and the fallback text is returned.
            Assert.Equal(StringTable.GetString(1123829846), h.Form.GetFreeSpaceText("/"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenseConfiguration_CarriesAGivenKeyAsHardwareID()
        ' A given key becomes ExtendedOptions.HardwareID. Network info collection and the app name
        ' "Security" are set whether or not a key is given.
        Dim withKey = LicenseConfigFactory.CreateConfiguration("KEY-123")
        Assert.Equal("KEY-123", withKey.ExtendedOptions.HardwareID)
        Assert.True(withKey.ExtendedOptions.CollectNetworkInfo)
        Assert.Equal("Security", withKey.AppName)

        Dim withoutKey = LicenseConfigFactory.CreateConfiguration(Nothing)
        ' Without a key, HardwareID keeps whatever a fresh ExtendedOptions holds.
        Assert.Equal(New LicenseSpring.ExtendedOptions().HardwareID, withoutKey.ExtendedOptions.HardwareID)
        Assert.True(withoutKey.ExtendedOptions.CollectNetworkInfo)
    End Sub

    <Fact>
    Public Sub TimeoutWebClient_EndsARequestAfterTheTimeoutSetBeforeIt()
        ' The server waits three seconds before finishing its reply.
        Using server As New LoopbackServer(Sub(r) Threading.Thread.Sleep(3000))
            Dim client As New TimeoutWebClient()
            ' Set before the request. A 300 ms limit must end it with WebExceptionStatus.Timeout
            ' well under the server's three seconds; 2.5 s is the bound allowed.
            client.SetTimeout(300)
            Dim watch = Stopwatch.StartNew()
            Dim failure = Assert.Throws(Of Net.WebException)(Function() client.DownloadString(server.Url))
            Assert.Equal(Net.WebExceptionStatus.Timeout, failure.Status)
            Assert.InRange(watch.ElapsedMilliseconds, 0, 2500)
        End Using
    End Sub

End Class
