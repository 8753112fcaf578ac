''' <summary>
''' A host for the player: it reads one command a line from standard input and prints what the player reports.
''' </summary>
Module Program
    ''' <summary>
    ''' Holds the last whole second printed. Starting at -1 makes the first position event print,
    ''' even at 0.
    ''' </summary>
    Private m_second As Integer = -1

    Sub Main()
        AddHandler Player.onPlayStateChanged, Sub(state, errCode, errDesc) Console.WriteLine("state: {0} {1} {2}", state, errCode, errDesc)
        AddHandler Player.onBufferingProgressChanged, Sub(progress) Console.WriteLine("buffering: {0}%", progress)
        AddHandler Player.onPlayPositionChanged,
            Sub(position, duration)
                ' CInt rounds to the nearest whole number, so a line prints only when the rounded
                ' second changes: 0.6 rounds to 1 and prints, while a later 0.8 also rounds to 1
                ' and does not.
                If CInt(position) <> m_second Then
                    m_second = CInt(position)
                    Console.WriteLine("position: {0} / {1}", position, duration)
                End If
            End Sub

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
            ' Splitting into at most two parts keeps any spaces inside the argument, so a path
            ' with spaces reaches play whole.
            Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
            Dim arg As String = If(words.Length > 1, words(1).Trim(), String.Empty)
            Try
                Select Case words(0)
                    Case "play" : Player.Play(arg)
                    ' The argument is split again on spaces here, and the empty pieces left by
                    ' repeated spaces are dropped.
                    Case "urls" : Player.PlayUrls(arg.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
                    Case "pause" : Player.Pause()
                    Case "resume" : Player.Resume()
                    Case "seek" : Player.Seek(CInt(arg))
                    Case "stop" : Player.Stop()
                    Case "volume" : Player.Volume = CInt(arg)
                    Case "mute" : Player.Mute = (arg = "on")
                    Case "status" : Console.WriteLine("{0}, duration {1}, url {2}, error {3}", Player.Status, Player.Duration, Player.PlayingUrl, Player.GetError())
                    Case "formats" : Console.WriteLine(Player.IsSupportedFormat(arg))
                    Case "version" : Console.WriteLine(Player.GetWMPVersion())
                    Case ""
                    Case Else : Console.WriteLine("commands: play URL, urls URL URL ..., pause, resume, seek SECONDS, stop, volume N, mute on|off, status, formats FILE, version, quit")
                End Select
            Catch ex As Exception
                ' A bad number for seek or volume makes CInt throw. Its message is printed and the
                ' loop goes on reading.
                Console.WriteLine(ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub
End Module
