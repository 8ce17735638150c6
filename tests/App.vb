' Starts the program through its own Sub Main and works it as a user does: the menu items, and
' the tick handler, called by hand with the program's own timer stopped or made by that timer.
' The simulator file of the FSUIPC stand-in and the station stand-in give the input.
Friend Module App
    Private ReadOnly SimFile As String = Path.Combine(Path.GetTempPath(), "WeeTuneBeastie-sim.txt")
    Private Const StationPort As String = "8124"
    Private ReadOnly Program As Type = GetType(WeeTuneBeastie.Main)
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
    ' A control on the program's own thread, through which the tests click as a user does.
    Private uiControl As Control
    Private ReadOnly starting As New AutoResetEvent(False)
    Private ReadOnly stopped As New ManualResetEvent(True)

    Sub New()
        Environment.SetEnvironmentVariable("FSUIPC_SIM", SimFile)
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & StationPort)
        ' Keeps the settings of the tests apart from the user's.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "WeeTuneBeastie-tests"))
        Dim ui As New Thread(AddressOf RunProgram)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
    End Sub

    ' Mono's Windows Forms sends the Exit of every run to the thread that first used it, so each
    ' start of Sub Main runs on this one thread.
    Private Sub RunProgram()
        uiControl = New Control()
        uiControl.CreateControl()
        Do
            starting.WaitOne()
            WeeTuneBeastie.Main.Main()
            stopped.Set()
        Loop
    End Sub

    Friend Function Settings() As WeeTuneBeastie.My.MySettings
        Return WeeTuneBeastie.My.MySettings.Default
    End Function

    Friend Function Member(ByVal name As String) As Object
        Dim field As FieldInfo = Program.GetField(name, Hidden)
        If field IsNot Nothing Then Return field.GetValue(Nothing)
        Return Program.GetProperty(name, Hidden).GetValue(Nothing)
    End Function

    Friend Sub SetField(ByVal name As String, ByVal value As Object)
        Program.GetField(name, Hidden).SetValue(Nothing, value)
    End Sub

    Friend Function Player() As WMPLib.WindowsMediaPlayer
        Return Member("WmpPlayer")
    End Function

    Friend Function Tray() As NotifyIcon
        Return Member("mobNotifyIcon")
    End Function

    Private Function MenuItems() As Menu.MenuItemCollection
        Return CType(Member("mobContextMenu"), ContextMenu).MenuItems
    End Function

    Friend Function Item(ByVal index As Integer) As MenuItem
        Return MenuItems()(index)
    End Function

    Friend Function EnabledItems() As String()
        Return MenuItems().Cast(Of MenuItem)().
            Where(Function(i) i.Enabled AndAlso i.Text <> "-").Select(Function(i) i.Text).ToArray()
    End Function

    ' Each icon of the program is one colour of its own.
    Friend Function Shows(ByVal expected As Icon) As Boolean
        Return Tray().Icon.ToBitmap().GetPixel(8, 8) = expected.ToBitmap().GetPixel(8, 8)
    End Function

    ' Writes the simulator's file, or deletes it (the simulator is closed) when lines is Nothing.
    Friend Sub Sim(ByVal lines As String)
        If lines Is Nothing Then File.Delete(SimFile) Else File.WriteAllText(SimFile, lines)
    End Sub

    ' Starts the program with its default settings, as a new user would, on a thread of its own.
    Friend Sub Start(Optional ByVal lines As String = Nothing)
        Sim(lines)
        Settings.Reset()
        Player().controls.stop()
        ' What Sub Main leaves to a new process.
        SetField("dblNotchElapse", 0.0)
        SetField("strCom2", "")
        Program.GetProperty("tmrRuntime_Cycle", Hidden).SetValue(Nothing, Nothing)
        stopped.Reset()
        starting.Set()
        ' The AutoMute items are the last that Refresh_All sets before the message loop starts.
        WaitFor(Function() Member("tmrRuntime_Cycle") IsNot Nothing AndAlso (Item(14).Enabled Xor Item(15).Enabled))
        CType(Member("tmrRuntime_Cycle"), Timers.Timer).Stop()
    End Sub

    ' Starts the program connected to a simulator tuned to 123.45: Connect, then the tick that
    ' opens the connection and the tick that finds the frequency.
    Friend Sub Tuned()
        Start("3130 2345")
        Click(0)
        Tick()
        Tick()
    End Sub

    Friend Sub OnProgramThread(ByVal action As Action)
        uiControl.Invoke(action)
    End Sub

    Friend Sub Click(ByVal index As Integer)
        OnProgramThread(AddressOf Item(index).PerformClick)
    End Sub

    ' Mono's tray icon paints on the program's thread, so the tick changes it there too.
    Friend Sub Tick()
        OnProgramThread(Sub() WeeTuneBeastie.Main.tmrRuntime_Cycle_Elapsed(Nothing, Nothing))
    End Sub

    Friend Function Ended() As Boolean
        Return stopped.WaitOne(10000)
    End Function

    Friend Sub Finish()
        If Not stopped.WaitOne(0) Then
            Click(18)
            Ended()
        End If
    End Sub

    ' Runs an action that shows a message box, closes the box and returns its text.
    Friend Function BoxText(ByVal action As Action) As String
        Dim worker As New Thread(Sub() action())
        worker.Start()
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault()
                    Return box IsNot Nothing AndAlso box.IsHandleCreated
                End Function)
        Dim text As String = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        Assert.True(worker.Join(10000))
        Return text
    End Function

    Friend Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(watch.ElapsedMilliseconds < 10000, "waited 10 s in vain")
            Thread.Sleep(20)
        Loop
    End Sub

    ' The station stand-in, running for as long as the test uses it.
    Friend Class Station
        Implements IDisposable
        Private ReadOnly server As Process

        Public Sub New()
            server = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Station.exe") & " " & StationPort)
            WaitFor(Function()
                        Try
                            Using client As New Net.Sockets.TcpClient("127.0.0.1", CInt(StationPort))
                                Return True
                            End Using
                        Catch ex As Net.Sockets.SocketException
                            Return False
                        End Try
                    End Function)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            server.Kill()
            server.WaitForExit()
        End Sub
    End Class
End Module
