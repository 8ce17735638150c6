' Runs a tray-icon radio player that watches a flight simulator through FSUIPC and streams an
' internet radio station while the simulator's COM2 active frequency equals a set value.
' strAppStatus ("Halt", "False", "True", "RadioOnly") drives the icon, tooltip, menu enables and
' poll rate, and one Windows Media Player object plays the stream. Menu clicks change settings or
' status and then call Refresh_All. A timer, marshalled to the program thread, calls RunProcess
' (connect, read offsets, react to the frequency) and then Refresh_All. Refresh_All also runs a
' buffering watchdog that retries the stream or gives up on it. Volume and AutoMute choices
' persist in My.Settings.
Imports System.Text
Imports System
Imports System.Timers
Imports FSUIPC

Public Module Main

    Private Const AppTitle As String = "Wee Tune Beastie v1.01/SBR"
    Private lngRunTimerIntvSet As Long
    ''' <summary>
    ''' Status values are "Halt" (idle), "False" (connected, watching COM2), "True" (connected on
    ''' the tune frequency) and "RadioOnly" (stream started from the menu without a simulator); they
    ''' are compared as literal strings in several methods, so the spelling must match everywhere.
    ''' </summary>
    Private strAppStatus As String
    ''' <summary>
    ''' Timer intervals in milliseconds: the wait cycle is used while halted and the runtime cycle
    ''' once connected; Refresh_All switches between them.
    ''' </summary>
    Private intWaitIntervalCycle As Integer
    Private intRuntimeIntervalCycle As Integer
    ''' <summary>
    ''' Compared as a string with strCom2, so it must be written exactly as Refresh_Data formats a
    ''' frequency: "1", two digits, a dot, two digits.
    ''' </summary>
    Private strTuneFrequency As String
    Private strTuneURL As String
    Private strVersion As String
    Private strBuild As String
    Private strAppName As String
    ''' <summary>
    ''' Set by the Connect menu item and consumed by the next tick, so the connection is opened from
    ''' the timer path rather than inside the click.
    ''' </summary>
    Private blnTryConnectionPlease As Boolean
    ''' <summary>
    ''' True while the simulator reports any of its busy flags and AutoMute is on; Refresh_Volume
    ''' then forces the player to 0 without touching the saved volume.
    ''' </summary>
    Private blnFSBusyMuteFlag As Boolean

    ''' <summary>
    ''' These presets are also the Select Case keys in Refresh_All that decide which volume item to
    ''' grey out, so they must stay distinct values within the player's 0 to 100 range.
    ''' </summary>
    Private intVolumePresetMax As Integer
    Private intVolumePreset50 As Integer
    Private intVolumePreset40 As Integer
    Private intVolumePreset30 As Integer
    Private intVolumePreset20 As Integer
    Private intVolumePreset10 As Integer

    Private dblGCTime As Double
    Private dblGCTimeExecute As Double
    ''' <summary>
    ''' Stream deadline in seconds since midnight, as returned by Microsoft.VisualBasic.Timer; set
    ''' to now plus intTimeoutInterval when a stream starts or playback is lost.
    ''' </summary>
    Private dblBufferCheck As Double
    ''' <summary>
    ''' Seconds a stream may take to reach playing before the watchdog gives up.
    ''' </summary>
    Private intTimeoutInterval As Integer
    ''' <summary>
    ''' Arms the watchdog in Refresh_All; set by PlayStream and by loss detection, cleared once
    ''' playing, on timeout, and whenever the status is "Halt" or "False".
    ''' </summary>
    Private blnArmBufferCheck As Boolean
    ''' <summary>
    ''' Earliest Timer value for the next retry while buffering. It starts at 0, so the first armed
    ''' tick before the deadline retries at once, and later retries come intNotchInterval seconds
    ''' apart.
    ''' </summary>
    Private dblNotchElapse As Double
    Private intNotchInterval As Integer

    ''' <summary>
    ''' Each FSUIPCConnection.Process call refreshes all of these offsets together; COM2 is read as
    ''' a Short whose hex digits form the frequency.
    ''' </summary>
    Private offCom2ActiveRead As New Offset(Of Short)(&H3130)
    Private offReadyToFly As New Offset(Of Byte)(&H3364)
    Private offMenuActivated As New Offset(Of Byte)(&H3365)
    Private offSimPaused As New Offset(Of Short)(&H264)
    ''' <summary>
    ''' Last decoded COM2 frequency. It is emptied on connect and disconnect, and it keeps its
    ''' previous value while the simulator is busy, because Refresh_Data skips the read then.
    ''' </summary>
    Private strCom2 As String
    ''' <summary>
    ''' One player for the whole run. Every start, stop and volume change goes through it, and its
    ''' playState feeds both PlayStream's guard and the watchdog.
    ''' </summary>
    Private WmpPlayer As WMPLib.WindowsMediaPlayer = New WMPLib.WindowsMediaPlayer

    Private mobNotifyIcon As NotifyIcon
    ''' <summary>
    ''' Refresh_All addresses the items by position, separators included, so the order built in
    ''' CreateMenu must be kept.
    ''' </summary>
    Private WithEvents mobContextMenu As ContextMenu
    ''' <summary>
    ''' WithEvents lets tmrRuntime_Cycle_Elapsed bind to it with Handles; SetUpTimer creates it.
    ''' </summary>
    Private WithEvents tmrRuntime_Cycle As Timers.Timer
    ' ----------------------------------- Main ---------------------------------------------------------
    Public Sub Main()
        ' Sets defaults, builds the tray icon and menu, starts the timer, applies the Halt view,
        ' then blocks in the message loop; an exception reaching the Catch ends the process with
        ' End.
        Try
            strAppStatus = "Halt"
            strAppName = "Wee Tune Beastie"
            strVersion = "V1.01/SBR"
            strBuild = ""
            dblGCTime = 0.2
            intTimeoutInterval = 35
            blnArmBufferCheck = False
            intNotchInterval = 9
            intVolumePresetMax = 100
            intVolumePreset50 = 50
            intVolumePreset40 = 40
            intVolumePreset30 = 30
            intVolumePreset20 = 20
            intVolumePreset10 = 10
            dblBufferCheck = 0.0
            strTuneFrequency = "123.45"
            ' A playlist address handed directly to the player's URL property.
            strTuneURL = "http://streaming.radio.co/s7198d9355/listen.m3u"
            blnTryConnectionPlease = False
            blnFSBusyMuteFlag = False

            ' Polls every 5 s while idle and every 0.5 s once connected.
            intWaitIntervalCycle = 5000
            intRuntimeIntervalCycle = 500
            ' Starts from a closed connection so that the "Halt" status set above matches the
            ' connection.
            FSUIPCConnection.Close()

            ' ini icon and menu
            mobNotifyIcon = New NotifyIcon
            ' Kept hidden until the menu, icon and timer exist, so the user cannot open a
            ' half-built menu.
            mobNotifyIcon.Visible = False

            mobContextMenu = New ContextMenu

            ' fill menu with current items
            CreateMenu()

            ' assign the menubar to notifyicon
            mobNotifyIcon.ContextMenu = mobContextMenu
            mobNotifyIcon.Icon = My.Resources.Stopped
            mobNotifyIcon.Text = strAppName & " " & strVersion & " (Idle)"

            ' ini timer
            SetUpTimer()

            ' start app
            mobNotifyIcon.Visible = True

            ' Applies the "Halt" view (menu enables, tooltip) and puts the saved volume on the
            ' player.
            Call Refresh_All()

            ' With no form, Application.Run only pumps messages; menu clicks and the marshalled
            ' timer ticks all run here until ExitController calls Application.Exit.
            Application.Run()
        Catch ex As Exception
            End
        End Try
    End Sub

    ''' <summary>
    ''' Creates the repeating poll timer at the idle interval; Refresh_All later changes Interval as
    ''' the status moves.
    ''' </summary>
    Private Sub SetUpTimer()
        Try
            ' Each tick is handed to this control's thread, the program's own, where the menu
            ' clicks also run, so a tick and a click never change the state, player or menu at once.
            Dim ctlProgramThread As New Control
            ' CreateControl makes the window handle now, on the startup thread; the tick cannot be
            ' marshalled to a control that has no handle.
            ctlProgramThread.CreateControl()
            tmrRuntime_Cycle = New System.Timers.Timer
            With tmrRuntime_Cycle
                .SynchronizingObject = ctlProgramThread
                .AutoReset = True
                .Interval = intWaitIntervalCycle
                .Start()
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Index order is Connect 0, Disconnect 1, Play 3, Stop 4, volume items 6 to 12, AutoMute 14
    ''' and 15, About 17, Exit 18; separators take 2, 5, 13 and 16. Inserting or moving an entry
    ''' shifts every index that Refresh_All uses.
    ''' </summary>
    Private Sub CreateMenu()
        Try
            mobContextMenu.MenuItems.Add(New MenuItem("Connect to FS", New EventHandler(AddressOf Connect)))
            mobContextMenu.MenuItems.Add(New MenuItem("Disconnect", New EventHandler(AddressOf Disconnect)))

            mobContextMenu.MenuItems.Add("-")

            mobContextMenu.MenuItems.Add(New MenuItem("Play Radio Now", New EventHandler(AddressOf PlayRadioNow)))
            mobContextMenu.MenuItems.Add(New MenuItem("Stop Radio", New EventHandler(AddressOf StopRadioNow)))

            mobContextMenu.MenuItems.Add("-")

            mobContextMenu.MenuItems.Add(New MenuItem("Volume Max", New EventHandler(AddressOf MaxVolume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Volume 50%", New EventHandler(AddressOf l50Volume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Volume 40%", New EventHandler(AddressOf l40Volume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Volume 30%", New EventHandler(AddressOf l30Volume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Volume 20%", New EventHandler(AddressOf l20Volume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Volume 10%", New EventHandler(AddressOf l10Volume)))
            mobContextMenu.MenuItems.Add(New MenuItem("Mute", New EventHandler(AddressOf Mute)))

            mobContextMenu.MenuItems.Add("-")

            mobContextMenu.MenuItems.Add(New MenuItem("Activate AutoMute", New EventHandler(AddressOf AutoMuteON)))
            mobContextMenu.MenuItems.Add(New MenuItem("Deactivate AutoMute", New EventHandler(AddressOf AutoMuteOFF)))

            mobContextMenu.MenuItems.Add("-")

            mobContextMenu.MenuItems.Add(New MenuItem("About", New EventHandler(AddressOf AboutBox)))
            mobContextMenu.MenuItems.Add(New MenuItem("Exit", New EventHandler(AddressOf ExitController)))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

   ''' <summary>
   ''' Saves AutoMute as on. Refresh_Data then raises the busy mute flag on the next busy reading.
   ''' </summary>
   Private Sub AutoMuteON(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settAutoMute = True
            My.Settings.Save()
            Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Saves AutoMute as off. A flag that is already raised stays until the simulator stops being
    ''' busy or the status returns to "Halt".
    ''' </summary>
    Private Sub AutoMuteOFF(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settAutoMute = False
            My.Settings.Save()
            Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Saves and applies volume 0. Refresh_All then sees volume 0, so it greys out Mute and shows
    ''' the muted icon.
    ''' </summary>
    Private Sub Mute(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = 0
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The preset handlers here and below share one pattern: save the preset, apply it, then call
    ''' Refresh_All. Its Refresh_Volume still forces 0 while busy mute is set, and it greys out the
    ''' item for the level now in effect.
    ''' </summary>
    Private Sub MaxVolume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePresetMax
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub l50Volume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePreset50
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub l40Volume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePreset40
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub l30Volume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePreset30
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub l20Volume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePreset20
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub l10Volume(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Settings.settVolumeSet = intVolumePreset10
            My.Settings.Save()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Stops the stream and returns to "Halt"; Refresh_All then clears the watchdog. The connection
    ''' is left alone, because this item is enabled only in "RadioOnly".
    ''' </summary>
    Private Sub StopRadioNow(ByVal sender As Object, ByVal e As EventArgs)
        Try
            WmpPlayer.controls.stop()

            strAppStatus = "Halt"
            Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Plays the tune sound and starts the stream without a simulator.
    ''' </summary>
    Private Sub PlayRadioNow(ByVal sender As Object, ByVal e As EventArgs)
        Try
            My.Computer.Audio.Play(My.Resources.TuneWav, AudioPlayMode.Background)
            PlayStream(strTuneURL)
            strAppStatus = "RadioOnly"
            ' PlayStream has already armed the watchdog, so this sets its deadline. Example:
            ' started at Timer 3600.0, the watchdog times out on a tick after 3635.0 if the player
            ' is still not playing.
            dblBufferCheck = Microsoft.VisualBasic.Timer + intTimeoutInterval
            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection and stops playback, the same steps as Force_Disconnect.
    ''' </summary>
    Private Sub Disconnect(ByVal sender As Object, ByVal e As EventArgs)
        Try
            FSUIPCConnection.Close()
            strAppStatus = "Halt"
            strCom2 = ""
            WmpPlayer.controls.stop()
            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Requests a connection rather than opening one. It resets to "Halt", stops playback and sets
    ''' the flag, and the next tick runs Open_FSUIPC through RunProcess, up to 5 s later at the idle
    ''' interval.
    ''' </summary>
    Private Sub Connect(ByVal sender As Object, ByVal e As EventArgs)
        Try
            strAppStatus = "Halt"
            strCom2 = ""
            WmpPlayer.controls.stop()

            blnTryConnectionPlease = True

            Call Refresh_All()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub AboutBox(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim infoText As New System.Text.StringBuilder

            With infoText
                .Append(strAppName & " " & strVersion & " " & strBuild)
                .Append(vbCrLf)
                .Append("Copyright 2020 - D.W.Vellatra")
                .Append(vbCrLf)
                MsgBox(.ToString, MsgBoxStyle.Information)
            End With

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Stops and disposes the timer first, so no tick touches disposed objects. It then removes the
    ''' tray icon, closes FSUIPC, saves the volume setting and ends Application.Run in Main.
    ''' </summary>
    Private Sub ExitController(ByVal sender As Object, ByVal e As EventArgs)
        Try
            tmrRuntime_Cycle.Stop()
            tmrRuntime_Cycle.Dispose()
            mobNotifyIcon.Visible = False
            mobNotifyIcon.Dispose()
            Call Close_FSUIPC()
            Call ChangeDefaultVolume(My.Settings.settVolumeSet)
            Application.Exit()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' RunProcess runs only when connected ("False" or "True") or when a connection is requested.
    ''' In "Halt" and "RadioOnly" a tick only refreshes the view and the watchdog. Refresh_All runs
    ''' after RunProcess, so a status change shows on the same tick.
    ''' </summary>
    Public Sub tmrRuntime_Cycle_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrRuntime_Cycle.Elapsed
        If strAppStatus = "False" Or strAppStatus = "True" Or blnTryConnectionPlease Then
            Call RunProcess()
        End If
        Refresh_All()
    End Sub
    ''' <summary>
    ''' On success the status becomes "False", and the tick's following Refresh_All switches to the
    ''' fast interval. On failure it shows a message, stays "Halt" and closes the connection again.
    ''' </summary>
    Private Sub Open_FSUIPC()
        Try
            FSUIPCConnection.Open()
            strAppStatus = "False"
        Catch ' if fs is not running
            strAppStatus = "Halt"
            MsgBox("FS is not running.  Please create a flight and try again.", MsgBoxStyle.Exclamation, strAppName & " " & strVersion)
            FSUIPCConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the three simulator flags and COM2 in one Process call. Any nonzero flag counts as
    ''' busy: COM2 is then skipped, and with AutoMute on the mute flag is raised. A send-message
    ''' error halts quietly; other FSUIPC errors halt and are rethrown to RunProcess, which swallows
    ''' them. Any other exception is ignored, leaving strCom2 unchanged.
    ''' </summary>
    Private Sub Refresh_Data()
        Try

            FSUIPCConnection.Process()

            Dim intReadyToFly As Integer = offReadyToFly.Value
            Dim intMenuActivated As Integer = offMenuActivated.Value
            Dim intSimPausedElement As Integer = offSimPaused.Value
            Debug.Print(Str(intReadyToFly))
            Debug.Print(Str(intMenuActivated))
            Debug.Print(Str(intSimPausedElement))

            If intReadyToFly > 0 Or intMenuActivated > 0 Or intSimPausedElement > 0 Then
                'Mute flag is set to true whe FS is busy and user wants automute
                If My.Settings.settAutoMute Then
                    blnFSBusyMuteFlag = True
                End If
            Else
                blnFSBusyMuteFlag = False
                ' Example: a COM2 value whose hex form is "2345" gives "1" + "23" + "." + "45" =
                ' "123.45". A value with fewer than four hex digits makes Substring throw, and the
                ' general Catch below swallows that.
                Dim strCom2Hex As String = offCom2ActiveRead.Value.ToString("X")
                strCom2 = "1" & strCom2Hex.Substring(0, 2) & "." & strCom2Hex.Substring(2, 2)
            End If

        Catch ex As FSUIPCException
            If ex.FSUIPCErrorCode = FSUIPCError.FSUIPC_ERR_SENDMSG Then
                FSUIPCConnection.Close()
                strAppStatus = "Halt"
                strCom2 = ""
            Else
                FSUIPCConnection.Close()
                strAppStatus = "Halt"
                strCom2 = ""
                Throw ex
            End If
        Catch exg As Exception   'disable error trapping
        End Try
    End Sub
    ''' <summary>
    ''' On the tune frequency, "False" becomes "True" and the tune sound plays; the stream starts on
    ''' a later tick in "True" if the player is idle and the watchdog is unarmed. Any other
    ''' frequency sets "False" and stops both the sound and the stream.
    ''' </summary>
    Private Sub EventProcess()

        Dim dblTimeSet As Double = Microsoft.VisualBasic.Timer()
        Debug.Print("25event@" & dblTimeSet)
        Debug.Print("Com2=" & strCom2.ToString)

        If strCom2 = strTuneFrequency Then
            If strAppStatus = "False" Then
                strAppStatus = "True"
                My.Computer.Audio.Play(My.Resources.TuneWav, AudioPlayMode.Background)
            Else
                ' Playing, transitioning or buffering means a start is already under way, so only
                ' a stopped or failed player is restarted; while the watchdog is armed,
                ' Refresh_All handles retries.
                If (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsPlaying) And (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsTransitioning) And (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsBuffering) Then
                    If Not blnArmBufferCheck Then
                        dblBufferCheck = Microsoft.VisualBasic.Timer + intTimeoutInterval
                        PlayStream(strTuneURL)
                    End If
                End If
            End If
        Else
            strAppStatus = "False"
            My.Computer.Audio.Stop()
            WmpPlayer.controls.stop()
        End If
    End Sub

    ''' <summary>
    ''' Sets the URL and plays only when the player is not already playing, transitioning or
    ''' buffering, so repeated calls do not restart a stream in progress. It then sets the volume
    ''' and arms the watchdog; callers set the deadline.
    ''' </summary>
    Private Sub PlayStream(ByVal SoundPath As String)
        Debug.Print(SoundPath)
        If (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsPlaying) And (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsTransitioning) And (WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsBuffering) Then
            WmpPlayer.URL = SoundPath
            WmpPlayer.controls.play()
            WmpPlayer.settings.volume = My.Settings.settVolumeSet
            Debug.Print(WmpPlayer.URL)
            blnArmBufferCheck = True
        End If
    End Sub
    ''' <summary>
    ''' Shows a message instead of throwing if the close fails.
    ''' </summary>
    Private Sub Close_FSUIPC()
        Try
            FSUIPCConnection.Close()
        Catch
            MsgBox("Could not disconnect from FS!", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, strAppName)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the given volume as the persisted default; at exit it receives the current setting, so
    ''' the same value is saved again.
    ''' </summary>
    Public Sub ChangeDefaultVolume(ByVal intNewVolume As Integer)
        My.Settings.settVolumeSet = intNewVolume
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' One polling step. A pending connection request is handled on its own; otherwise the offsets
    ''' are read and then acted on, in that order, because EventProcess uses the strCom2 that
    ''' Refresh_Data just set. Every exception is swallowed, so a failed read does not stop the
    ''' repeating timer.
    ''' </summary>
    Public Sub RunProcess()
        Try
            If blnTryConnectionPlease Then
                blnTryConnectionPlease = False
                Open_FSUIPC()
            Else
                Refresh_Data()
                EventProcess()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Runs after every click handler and every tick. It applies the volume, then sets the icon,
    ''' tooltip, menu enables and poll interval for the status. It then mirrors AutoMute into its
    ''' two items, checks buffering, and applies the volume once more at the end.
    ''' </summary>
    Public Sub Refresh_All()
        ' Applied first because the volume cases below read the player's volume, so busy muting
        ' shows up as volume 0.
        Refresh_Volume()
        Select Case strAppStatus
            Case Is = "Halt"
                ' Halting clears busy mute and the watchdog, so neither carries into the next
                ' session.
                blnFSBusyMuteFlag = False
                tmrRuntime_Cycle.Interval = intWaitIntervalCycle
                blnArmBufferCheck = False
                mobNotifyIcon.Icon = My.Resources.Stopped
                mobNotifyIcon.Text = strAppName & " " & strVersion & " (Idle)"
                ' These indexes follow CreateMenu's order, with separators counted.
                mobContextMenu.MenuItems(0).Enabled = True  'Connect to FS
                mobContextMenu.MenuItems(1).Enabled = False 'Disconnect
                mobContextMenu.MenuItems(3).Enabled = True  'Play Radio Now
                mobContextMenu.MenuItems(4).Enabled = False 'Stop Radio
                mobContextMenu.MenuItems(6).Enabled = False 'Volume Max
                mobContextMenu.MenuItems(7).Enabled = False 'Volume 50%
                mobContextMenu.MenuItems(8).Enabled = False 'Volume 40%
                mobContextMenu.MenuItems(9).Enabled = False 'Volume 30%
                mobContextMenu.MenuItems(10).Enabled = False 'Volume 20%
                mobContextMenu.MenuItems(11).Enabled = False 'Volume 10%
                mobContextMenu.MenuItems(12).Enabled = False 'MUTE
            Case Is = "False"
                ' Monitoring switches to the 0.5 s poll and disarms the watchdog.
                tmrRuntime_Cycle.Interval = intRuntimeIntervalCycle
                blnArmBufferCheck = False
                mobNotifyIcon.Icon = My.Resources.Paused
                mobNotifyIcon.Text = strAppName & " " & strVersion & " (Monitoring)"
                mobContextMenu.MenuItems(0).Enabled = False 'Connect to FS
                mobContextMenu.MenuItems(1).Enabled = True  'Disconnect
                mobContextMenu.MenuItems(3).Enabled = False 'Play Radio Now
                mobContextMenu.MenuItems(4).Enabled = False  'Stop Radio
                mobContextMenu.MenuItems(6).Enabled = False 'Volume Max
                mobContextMenu.MenuItems(7).Enabled = False 'Volume 50%
                mobContextMenu.MenuItems(8).Enabled = False 'Volume 40%
                mobContextMenu.MenuItems(9).Enabled = False 'Volume 30%
                mobContextMenu.MenuItems(10).Enabled = False 'Volume 20%
                mobContextMenu.MenuItems(11).Enabled = False 'Volume 10%
                mobContextMenu.MenuItems(12).Enabled = False 'MUTE
            ' The interval is not changed here: EventProcess enters "True" only from "False", so
            ' the 0.5 s poll is already in force.
            Case Is = "True"
                mobNotifyIcon.Icon = My.Resources.Running
                mobNotifyIcon.Text = strAppName & " " & strVersion & " (Playing)"
                mobContextMenu.MenuItems(0).Enabled = False 'Connect to FS
                mobContextMenu.MenuItems(1).Enabled = True  'Disconnect
                mobContextMenu.MenuItems(3).Enabled = False 'Play Radio Now
                mobContextMenu.MenuItems(4).Enabled = False 'Stop Radio
                ' Matches the player's current volume. Any value that is not a preset or 0 matches
                ' no case and leaves the volume items unchanged.
                Select Case WmpPlayer.settings.volume
                    Case Is = intVolumePresetMax
                        mobContextMenu.MenuItems(6).Enabled = False 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset50
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = False 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset40
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = False 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset30
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = False 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset20
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = False 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset10
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = False 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    ' Volume 0 comes from the Mute item or from busy mute; only this case greys
                    ' out Mute and shows the muted icon and tooltip.
                    Case Is = 0
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = False 'MUTE
                        mobNotifyIcon.Text = "MUTE IS ON - " & strAppName & " " & strVersion & " (Playing)"
                        mobNotifyIcon.Icon = My.Resources.R_MT
                End Select
            ' Connect stays available and Stop Radio is enabled. The poll interval is left
            ' unchanged, so it stays at the idle 5 s when the radio was started from "Halt".
            Case Is = "RadioOnly"
                mobNotifyIcon.Icon = My.Resources.R_noFS
                mobNotifyIcon.Text = strAppName & " " & strVersion & " (Playing Offline)"
                mobContextMenu.MenuItems(0).Enabled = True  'Connect to FS
                mobContextMenu.MenuItems(1).Enabled = False 'Disconnect
                mobContextMenu.MenuItems(3).Enabled = False 'Play Radio Now
                mobContextMenu.MenuItems(4).Enabled = True  'Stop Radio
                Select Case WmpPlayer.settings.volume
                    Case Is = intVolumePresetMax
                        mobContextMenu.MenuItems(6).Enabled = False 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset50
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = False 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset40
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = False 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset30
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = False 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset20
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = False 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = intVolumePreset10
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = False 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = True 'MUTE
                    Case Is = 0
                        mobContextMenu.MenuItems(6).Enabled = True 'Volume Max
                        mobContextMenu.MenuItems(7).Enabled = True 'Volume 50%
                        mobContextMenu.MenuItems(8).Enabled = True 'Volume 40%
                        mobContextMenu.MenuItems(9).Enabled = True 'Volume 30%
                        mobContextMenu.MenuItems(10).Enabled = True 'Volume 20%
                        mobContextMenu.MenuItems(11).Enabled = True 'Volume 10%
                        mobContextMenu.MenuItems(12).Enabled = False 'MUTE
                        mobNotifyIcon.Text = "MUTE IS ON - " & strAppName & " " & strVersion & " (Playing)"
                        mobNotifyIcon.Icon = My.Resources.R_MT
                End Select
        End Select


        ' Only the AutoMute item that would change the current setting is enabled.
        Select Case My.Settings.settAutoMute
            Case Is = False
                mobContextMenu.MenuItems(14).Enabled = True 'Activate menu item
                mobContextMenu.MenuItems(15).Enabled = False 'Deactivate menu item
            Case Is = True
                mobContextMenu.MenuItems(14).Enabled = False 'Activate menu item
                mobContextMenu.MenuItems(15).Enabled = True 'Deactivate menu item
        End Select
        'disconnect if buffering takes too long
        If blnArmBufferCheck Then
            ' Success disarms the watchdog. Past the deadline it disconnects and reports a
            ' timeout; otherwise PlayStream is retried at most once per intNotchInterval seconds.
            ' Example: armed with a deadline of 1035.0, a tick at 1036.0 that is still not playing
            ' times out.
            If WmpPlayer.playState = WMPLib.WMPPlayState.wmppsPlaying Then
                blnArmBufferCheck = False
            Else
                If dblBufferCheck < Microsoft.VisualBasic.Timer Then
                    blnArmBufferCheck = False
                    ' Force_Disconnect re-enters Refresh_All with "Halt", which restores the idle
                    ' view before the message appears.
                    Call Force_Disconnect()
                    MsgBox("Radio stream has timed out.  Please check your Internet connection.", MsgBoxStyle.Critical, strAppName & " " & strVersion)
                Else
                    If dblNotchElapse < Microsoft.VisualBasic.Timer Then
                        PlayStream(strTuneURL)
                        dblNotchElapse = Microsoft.VisualBasic.Timer + intNotchInterval
                    End If
                End If

            End If
        Else
            'check for a lost of the buffering state
            If strAppStatus = "True" Or strAppStatus = "RadioOnly" Then
                ' Playback is expected but not playing, so the watchdog re-arms with a fresh 35 s
                ' deadline; a dropped stream is then retried and timed out like a new one.
                If WmpPlayer.playState <> WMPLib.WMPPlayState.wmppsPlaying Then
                    blnArmBufferCheck = True
                    dblBufferCheck = Microsoft.VisualBasic.Timer + intTimeoutInterval
                End If
            End If
        End If

        'Refresh volume level
        Refresh_Volume()


        ' Debug.Print output is compiled only into debug builds.
        Debug.Print("Player 1 state =" & WmpPlayer.playState)
        Debug.Print("app status = " & strAppStatus)
        Debug.Print("arm buffer = " & Str(blnArmBufferCheck))
        Debug.Print(Str(dblBufferCheck))
        Debug.Print(Str(Microsoft.VisualBasic.Timer))
    End Sub
    ''' <summary>
    ''' The saved volume is left as it is; busy mute only overrides what the player uses, so the
    ''' chosen level returns once the flag clears.
    ''' </summary>
    Public Sub Refresh_Volume()
        If blnFSBusyMuteFlag Then
            WmpPlayer.settings.volume = 0
        Else
            WmpPlayer.settings.volume = My.Settings.settVolumeSet
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Disconnect menu item but callable from code; the watchdog uses it on
    ''' timeout.
    ''' </summary>
    Public Sub Force_Disconnect()
        FSUIPCConnection.Close()
        strAppStatus = "Halt"
        strCom2 = ""
        WmpPlayer.controls.stop()

        Call Refresh_All()

    End Sub
End Module
