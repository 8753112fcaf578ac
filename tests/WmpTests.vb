Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' What Player plays on the WMP engine: local .wav files, http URLs and URL lists.
''' </summary>
Public Class WmpTests

    <Fact>
    Public Sub PlaysAWavToItsEnd()
        Dim file As String = MakeWav(2)
        Using r As New Recorder()
            Player.Play(file)
            r.WaitFor(enumPlayerState.STATE_STOPPED)

            ' Expects exactly three states in this order: connecting while the file opens,
            ' playing, then stopped at the end of the two seconds.
            Assert.Equal({enumPlayerState.STATE_CONNECTION, enumPlayerState.STATE_PLAYING, enumPlayerState.STATE_STOPPED}, r.States.ToArray())
            Assert.Equal(2.0, Player.Duration)
            ' Needs a position event of exactly 1.0 among those reported while playing.
            Assert.Contains(1.0, r.Positions.Select(Function(p) p(0)))
            Dim log As String = IO.File.ReadAllText(Config.LogFile)
            Assert.Contains("Play with WMP: " & file, log)
            Assert.Contains("Playing: " & file & " # 2", log)
        End Using
    End Sub

    <Fact>
    Public Sub BuffersAnHttpStream()
        Dim body As Byte() = IO.File.ReadAllBytes(MakeWav(2))
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint to
        ' build the URL.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(
            Sub()
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    ' Reads the request once and ignores it, since the reply does not depend on
                    ' it.
                    stream.Read(New Byte(4095) {}, 0, 4096)
                    Dim header As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf)
                    stream.Write(header, 0, header.Length)
                    For i As Integer = 0 To 9 ' ten pieces, a second in all
                        ' Integer division cuts the body into ten pieces that meet exactly. For
                        ' the 16044-byte two-second wav, piece 0 is bytes 0 to 1603, and piece 9
                        ' runs from 14439 to the end, 1605 bytes.
                        stream.Write(body, i * body.Length \ 10, (i + 1) * body.Length \ 10 - i * body.Length \ 10)
                        Thread.Sleep(100)
                    Next
                End Using
                listener.Stop()
            End Sub)
        server.Start()

        Using r As New Recorder()
            Player.Play("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/a.wav")
            r.WaitFor(enumPlayerState.STATE_PLAYING)

            ' The wait ends at playing, so no stopped state is expected, and buffering must come
            ' between connecting and playing.
            Assert.Equal({enumPlayerState.STATE_CONNECTION, enumPlayerState.STATE_BUFFERING, enumPlayerState.STATE_PLAYING}, r.States.ToArray())
            Assert.Contains(r.Buffering, Function(p) p > 0 AndAlso p <= 100)
            Assert.Equal(2.0, Player.Duration)
        End Using
    End Sub

    <Fact>
    Public Sub AListFallsBackToTheNextUrl()
        ' Only a path: TempFile creates no file, so this entry fails to open.
        Dim missing As String = TempFile(".wav")
        Dim good As String = MakeWav(2)
        Using r As New Recorder()
            Player.PlayUrls({missing, good})
            r.WaitFor(enumPlayerState.STATE_PLAYING)

            Assert.Equal(good, Player.PlayingUrl)
            Assert.Equal({missing, good}, Player.Urls)
            ' The failed first URL must not show up as a stopped state before the good one plays.
            Assert.DoesNotContain(enumPlayerState.STATE_STOPPED, r.States)
        End Using

        ' An empty entry ends the list.
        Using r As New Recorder()
            ' With an empty entry after the failing one, the player ends up stopped and never
            ' reports playing, though the good file comes later in the list.
            Player.PlayUrls({missing, "", good})
            r.WaitFor(enumPlayerState.STATE_STOPPED)
            Assert.DoesNotContain(enumPlayerState.STATE_PLAYING, r.States)
        End Using
    End Sub

    <Fact>
    Public Sub ControlsWork()
        ZPlayTests.CheckControls(MakeWav(6))
    End Sub

End Class
