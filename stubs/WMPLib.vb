' Stand-in for Windows Media Player (WMPLib). It is a renderer, so no sound is output: play()
' opens URL over HTTP in the background (System.Net, which honours http_proxy), follows a
' playlist answer to its stream, and is playing only while stream bytes arrive, which it drops.
Namespace WMPLib

    Public Enum WMPPlayState
        wmppsStopped = 1
        wmppsPlaying = 3
        wmppsBuffering = 6
        wmppsTransitioning = 9
        wmppsReady = 10
    End Enum

    Public Class WindowsMediaPlayer
        Public Property URL As String
        Public ReadOnly Property settings As New WMPSettings
        Public ReadOnly Property controls As WMPControls

        Private state As WMPPlayState = WMPPlayState.wmppsReady
        ' Each play() or stop() starts a new session; a download of an older one ends.
        Private session As Integer

        Public Sub New()
            controls = New WMPControls(Me)
        End Sub

        Public ReadOnly Property playState As WMPPlayState
            Get
                Return state
            End Get
        End Property

        Friend Sub Play()
            Dim address As String = URL
            Dim current As Integer = NewSession(WMPPlayState.wmppsTransitioning)
            Dim worker As New Thread(Sub() Download(address, current))
            worker.IsBackground = True
            worker.Start()
        End Sub

        Friend Function NewSession(ByVal value As WMPPlayState) As Integer
            SyncLock Me
                session += 1
                state = value
                Return session
            End SyncLock
        End Function

        ' Sets the state while the session is still the current one, and says whether it is.
        Private Function Enter(ByVal current As Integer, ByVal value As WMPPlayState) As Boolean
            SyncLock Me
                If current <> session Then Return False
                state = value
                Return True
            End SyncLock
        End Function

        Private Sub Download(ByVal address As String, ByVal current As Integer)
            Dim final As WMPPlayState = WMPPlayState.wmppsStopped
            Try
                Enter(current, WMPPlayState.wmppsBuffering)
                Dim response As WebResponse = WebRequest.Create(address).GetResponse()
                If response.ContentType.Contains("mpegurl") Then
                    Using reader As New StreamReader(response.GetResponseStream())
                        Do
                            address = reader.ReadLine().Trim()
                        Loop While address = "" OrElse address.StartsWith("#")
                    End Using
                    response.Close()
                    response = WebRequest.Create(address).GetResponse()
                End If
                Using response
                    Dim stream As Stream = response.GetResponseStream()
                    Dim buffer(4095) As Byte
                    Do While stream.Read(buffer, 0, buffer.Length) > 0 AndAlso Enter(current, WMPPlayState.wmppsPlaying)
                    Loop
                End Using
            Catch ex As Exception
                ' The stream could not be opened or broke off.
                final = WMPPlayState.wmppsReady
            End Try
            Enter(current, final)
        End Sub
    End Class

    Public Class WMPControls
        Private ReadOnly player As WindowsMediaPlayer

        Friend Sub New(ByVal player As WindowsMediaPlayer)
            Me.player = player
        End Sub

        Public Sub play()
            player.Play()
        End Sub

        Public Sub [stop]()
            player.NewSession(WMPPlayState.wmppsStopped)
        End Sub
    End Class

    Public Class WMPSettings
        Public Property volume As Integer
    End Class
End Namespace
