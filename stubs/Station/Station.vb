' Stand-in for the internet radio station behind strTuneURL. It listens on 127.0.0.1 at the port
' given as its argument (default 8123) and answers every HTTP GET, proxy-form requests with a
' full URL included: a path ending in .m3u gets a one-line playlist naming the station's own
' stream, any other path gets silence at a steady pace until the client closes.
Module Station
    Private port As Integer = 8123

    Sub Main(ByVal args As String())
        If args.Length > 0 Then port = CInt(args(0))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Station on http://127.0.0.1:" & port & "/")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Answer(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Answer(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim path As String = reader.ReadLine().Split(" "c)(1).Split("?"c)(0)
                Do While reader.ReadLine() <> ""
                Loop
                If path.EndsWith(".m3u") Then
                    Dim playlist As String = "http://127.0.0.1:" & port & "/listen" & vbCrLf
                    Send(stream, "Content-Type: audio/x-mpegurl" & vbCrLf & "Content-Length: " & playlist.Length & vbCrLf & vbCrLf & playlist)
                Else
                    Send(stream, "Content-Type: audio/mpeg" & vbCrLf & vbCrLf)
                    ' A tenth of a second of a 128 kbit/s stream, ten times a second.
                    Dim silence(1599) As Byte
                    Do
                        stream.Write(silence, 0, silence.Length)
                        Thread.Sleep(100)
                    Loop
                End If
            End Using
        Catch ex As Exception
            ' The client closed, or sent no request.
        End Try
    End Sub

    Private Sub Send(ByVal stream As Stream, ByVal headers As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & headers)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
