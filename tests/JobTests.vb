' One short test for each thing that the program does, then the branches that these rest on.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Every tray text starts with this; each state adds its own suffix in parentheses, and a mute
    ''' puts "MUTE IS ON - " in front.
    ''' </summary>
    Private Const Name As String = "Wee Tune Beastie V1.01/SBR"
    Private Const Playing As WMPPlayState = WMPPlayState.wmppsPlaying

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so each test ends with
    ''' the program exited before the next one calls Start.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        App.Finish()
    End Sub

    <Fact>
    Public Sub Start_ShowsTheIdleIconAndMenu()
        App.Start()
        Assert.True(App.Shows(Resources.Stopped))
        Assert.Equal(Name & " (Idle)", App.Tray().Text)
        ' EnabledItems drops separators and disabled items, so this is the whole idle menu, in
        ' order.
        Assert.Equal({"Connect to FS", "Play Radio Now", "Activate AutoMute", "About", "Exit"}, App.EnabledItems())
    End Sub

    <Fact>
    Public Sub About_ShowsTheNameAndCopyright()
        App.Start()
        ' Item 17 is About; BoxText makes the click from another thread because the message box
        ' blocks until it is closed.
        Dim text As String = App.BoxText(Sub() App.Click(17))
        Assert.Contains(Name, text)
        Assert.Contains("Copyright 2020 - D.W.Vellatra", text)
    End Sub

    <Fact>
    Public Sub Connect_WithoutTheSim_SaysFSIsNotRunning()
        App.Start()
        ' The click alone shows no error; the message comes from the next tick.
        App.Click(0)
        Assert.Contains("FS is not running", App.BoxText(AddressOf App.Tick))
        Assert.Equal(Name & " (Idle)", App.Tray().Text)
    End Sub

    <Fact>
    Public Sub Connect_WithTheSim_Monitors()
        ' COM2 reads 122.00 here, not the 123.45 that Tuned uses, so the program monitors without
        ' starting the stream.
        App.Start("3130 2200")
        ' The program's own timer makes the tick, and waits while a click holds the program's thread.
        Dim timer As Timers.Timer = App.Member("tmrRuntime_Cycle")
        Dim during As String = Nothing
        App.OnProgramThread(Sub()
                                App.Item(0).PerformClick()
                                timer.Interval = 10
                                timer.Start()
                                Thread.Sleep(300)
                                ' This is read before the invocation returns, so it shows the
                                ' state the click left, not what the waiting tick sets.
                                during = App.Member("strAppStatus")
                            End Sub)
        Assert.Equal("Halt", during)
        App.WaitFor(Function() App.Tray().Text = Name & " (Monitoring)")
        Assert.True(App.Shows(Resources.Paused))
        ' Once it is monitoring, the program puts the interval back to 500 ms, replacing the 10 ms
        ' set above.
        Assert.Equal(500.0, timer.Interval)
        Assert.True(App.Item(1).Enabled)
    End Sub

    <Fact>
    Public Sub TuneIn_PlaysTheStream_TuneOut_StopsIt()
        ' Dispose kills the station, so its port is free for the next test.
        Using New App.Station()
            App.Tuned()
            ' The armed buffer watch starts the stream.
            App.Tick()
            App.WaitFor(Function() App.Player().playState = Playing)
            App.Tick()
            Assert.True(App.Shows(Resources.Running))
            Assert.Equal(Name & " (Playing)", App.Tray().Text)
            Assert.Equal({"Disconnect", "Volume Max", "Volume 40%", "Volume 30%", "Volume 20%", "Volume 10%", "Mute",
                          "Activate AutoMute", "About", "Exit"}, App.EnabledItems())

            ' Moving COM2 off 123.45 is enough to tune out: the program monitors again and the
            ' player is stopped.
            App.Sim("3130 2200")
            App.Tick()
            Assert.Equal(Name & " (Monitoring)", App.Tray().Text)
            Assert.Equal(WMPPlayState.wmppsStopped, App.Player().playState)
        End Using
    End Sub

    <Fact>
    Public Sub AutoMute_MutesWhileTheSimIsBusy_OnlyWhenActivated()
        App.Tuned()
        ' Offset 264 at 1 is the busy sim of this test's name; with AutoMute off, the volume stays
        ' at the default 50.
        App.Sim("3130 2345" & vbLf & "264 1")
        App.Tick()
        Assert.Equal(50, App.Player().settings.volume)

        App.Click(14)
        ' Reload reads from the store, so this proves the click saved the setting and did not only
        ' change it in memory.
        App.Settings().Reload()
        Assert.True(App.Settings().settAutoMute)
        ' Items 14 and 15, Activate and Deactivate, are enabled one at a time, opposite each
        ' other.
        Assert.Equal({False, True}, {App.Item(14).Enabled, App.Item(15).Enabled})
        App.Tick()
        ' The mute is applied by the tick, not by the click.
        Assert.Equal(0, App.Player().settings.volume)
        Assert.Equal("MUTE IS ON - " & Name & " (Playing)", App.Tray().Text)
        Assert.True(App.Shows(Resources.R_MT))

        App.Sim("3130 2345")
        App.Tick()
        ' The restored level is the saved settVolumeSet, 50 by default.
        Assert.Equal(50, App.Player().settings.volume)
        Assert.Equal(Name & " (Playing)", App.Tray().Text)

        App.Click(15)
        App.Settings().Reload()
        Assert.False(App.Settings().settAutoMute)
        Assert.Equal({True, False}, {App.Item(14).Enabled, App.Item(15).Enabled})
    End Sub

    <Fact>
    Public Sub Disconnect_StopsTheStreamAndForgetsCom2()
        Using New App.Station()
            App.Tuned()
            App.Tick()
            App.WaitFor(Function() App.Player().playState = Playing)
            ' While connected, item 1 is Disconnect, as the menu list in the tune-in test shows.
            App.Click(1)
            Assert.Equal(Name & " (Idle)", App.Tray().Text)
            Assert.Equal(WMPPlayState.wmppsStopped, App.Player().playState)
            ' COM2 is cleared, so a later connection finds the frequency afresh.
            Assert.Equal("", App.Member("strCom2"))
        End Using
    End Sub

    <Fact>
    Public Sub SimClosed_DropsBackToIdle()
        App.Start("3130 2200")
        App.Click(0)
        App.Tick()
        App.Sim(Nothing)
        ' The lost sim (SENDMSG) closes the connection; the next tick meets the closed connection,
        ' an FSUIPC error of another kind.
        App.Tick()
        App.Tick()
        Assert.Equal(Name & " (Idle)", App.Tray().Text)
        Assert.True(App.Item(0).Enabled)
    End Sub

    <Fact>
    Public Sub PlayRadioNow_PlaysOffline_StopRadio_ReturnsToIdle()
        Using New App.Station()
            App.Start()
            ' Item 3 is Play Radio Now, which needs no connection to FS.
            App.Click(3)
            Assert.True(App.Shows(Resources.R_noFS))
            Assert.Equal(Name & " (Playing Offline)", App.Tray().Text)
            ' Connect stays available while playing offline, and item 4 stops the radio.
            Assert.True(App.Item(0).Enabled AndAlso App.Item(4).Enabled)
            App.WaitFor(Function() App.Player().playState = Playing)

            App.Click(4)
            Assert.Equal(Name & " (Idle)", App.Tray().Text)
            Assert.Equal(WMPPlayState.wmppsStopped, App.Player().playState)
        End Using
    End Sub

    <Fact>
    Public Sub VolumeItems_SetKeepAndMarkEachLevel()
        App.Start()
        App.Click(3)
        ' Items 6 to 12 set these levels in this order; the last, item 12, is Mute at 0.
        Dim levels As Integer() = {100, 50, 40, 30, 20, 10, 0}
        For chosen As Integer = 0 To 6
            App.Click(6 + chosen)
            Assert.Equal(levels(chosen), App.Player().settings.volume)
            Assert.Equal(levels(chosen), App.Settings().settVolumeSet)
            For other As Integer = 0 To 6
                ' Only the chosen level's item is disabled, which marks it as the current one.
                Assert.Equal(other <> chosen, App.Item(6 + other).Enabled)
            Next
        Next
        ' The last level chosen is 0, so the tray shows the mute.
        Assert.Equal("MUTE IS ON - " & Name & " (Playing)", App.Tray().Text)
        Assert.True(App.Shows(Resources.R_MT))
    End Sub

    <Fact>
    Public Sub StreamThatNeverPlays_TimesOutAfter35Seconds()
        App.Start()
        App.Click(3)
        ' The buffer check falls due 35 s after play; the one-second range allows for the time
        ' between the click and this read.
        Assert.InRange(CDbl(App.Member("dblBufferCheck")) - Microsoft.VisualBasic.Timer, 34.0, 35.0)
        ' With both deadlines a second in the past, the next tick both times out and is due to
        ' retry.
        App.SetField("dblBufferCheck", Microsoft.VisualBasic.Timer - 1)
        App.SetField("dblNotchElapse", Microsoft.VisualBasic.Timer - 1)
        Assert.Contains("Radio stream has timed out", App.BoxText(AddressOf App.Tick))
        Assert.Equal(Name & " (Idle)", App.Tray().Text)
        ' The retry, also due, does not start the stream again.
        Assert.Equal(WMPPlayState.wmppsStopped, App.Player().playState)
    End Sub

    <Fact>
    Public Sub Exit_RemovesTheIconClosesTheConnectionAndSavesTheVolume()
        App.Tuned()
        ' A level held in memory only is saved by Exit.
        App.Settings().settVolumeSet = 20
        Dim tray As NotifyIcon = App.Tray()
        App.Click(18)
        Assert.True(App.Ended())
        ' The icon is taken from the tray when the program exits.
        Assert.False(tray.Visible)
        Assert.Throws(Of FSUIPCException)(Sub() FSUIPCConnection.Process())
        App.Settings().Reload()
        Assert.Equal(20, App.Settings().settVolumeSet)
    End Sub

    <Fact>
    Public Sub Com2_KeepsTheLastFrequency_WhileTheSimIsBusy_OrTheValueIsShort()
        App.Tuned()
        ' With offset 3365 at 1, the sim counts as busy and the new COM2 value, 122.00, is
        ' ignored.
        App.Sim("3130 2200" & vbLf & "3365 1")
        App.Tick()
        Assert.Equal("123.45", App.Member("strCom2"))
        ' "999" has only three hex digits, the short value of this test's name, so 123.45 is kept.
        App.Sim("3130 999")
        App.Tick()
        Assert.Equal("123.45", App.Member("strCom2"))
        Assert.Equal(Name & " (Playing)", App.Tray().Text)
    End Sub

    <Fact>
    Public Sub BufferWatch_RetriesTheStreamEveryNineSeconds()
        App.Start()
        App.Click(3)
        App.WaitFor(Function() App.Player().playState = WMPPlayState.wmppsReady)
        Using New App.Station()
            App.Tick()
            ' A tick before the retry time does not restart play, even now that the station is up.
            Assert.Equal(WMPPlayState.wmppsReady, App.Player().playState)
            App.SetField("dblNotchElapse", Microsoft.VisualBasic.Timer - 1)
            App.Tick()
            ' The retry moves the next attempt about 9 s ahead, since Timer counts seconds.
            Assert.InRange(CDbl(App.Member("dblNotchElapse")) - Microsoft.VisualBasic.Timer, 8.0, 9.0)
            App.WaitFor(Function() App.Player().playState = Playing)
            App.Tick()
            ' Once the stream plays, the watch is disarmed, so no further retries are made.
            Assert.False(App.Member("blnArmBufferCheck"))
            Assert.Equal(Name & " (Playing Offline)", App.Tray().Text)
        End Using
    End Sub
End Class
