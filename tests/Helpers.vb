''' <summary>
''' Records what Player reports, so that a test can wait for it. Disposing stops the player.
''' </summary>
Friend Class Recorder
    Implements IDisposable

    Public ReadOnly States As New ConcurrentQueue(Of enumPlayerState)
    Public ReadOnly Errors As New ConcurrentQueue(Of enumPlayerErrorCode)
    Public ReadOnly Positions As New ConcurrentQueue(Of Double()) ' {position, duration}
    Public ReadOnly Buffering As New ConcurrentQueue(Of Integer)

    Public Sub New()
        AddHandler Player.onPlayStateChanged, AddressOf OnState
        AddHandler Player.onPlayPositionChanged, AddressOf OnPosition
        AddHandler Player.onBufferingProgressChanged, AddressOf Buffering.Enqueue
    End Sub

    Private Sub OnState(ByVal state As enumPlayerState, ByVal errCode As enumPlayerErrorCode, ByVal errDesc As String)
        Errors.Enqueue(errCode)
        States.Enqueue(state)
    End Sub

    Private Sub OnPosition(ByVal position As Double, ByVal duration As Double)
        Positions.Enqueue({position, duration})
    End Sub

    Public Function LastState() As enumPlayerState
        Return States.LastOrDefault()
    End Function

    Public Function LastPosition() As Double
        Return If(Positions.LastOrDefault(), {-1.0})(0)
    End Function

    ''' <summary>
    ''' Waits at most ten seconds for the condition.
    ''' </summary>
    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        Do Until condition()
            Assert.True(Date.UtcNow < deadline, "timed out waiting for " & what)
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub WaitFor(ByVal state As enumPlayerState)
        WaitUntil(Function() LastState() = state, state.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Player.Stop()
        Thread.Sleep(200) ' lets the stop's own events pass before the next test listens
        RemoveHandler Player.onPlayStateChanged, AddressOf OnState
        RemoveHandler Player.onPlayPositionChanged, AddressOf OnPosition
        RemoveHandler Player.onBufferingProgressChanged, AddressOf Buffering.Enqueue
    End Sub
End Class

''' <summary>
''' Makes the short, silent media files that the tests play, and reads what Player keeps to itself.
''' </summary>
Friend Module Media

    Public Function TempFile(ByVal extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
    End Function

    ''' <summary>
    ''' 8 kHz, 8-bit, mono PCM.
    ''' </summary>
    Public Function MakeWav(ByVal seconds As Integer) As String
        Dim file As String = TempFile(".wav")
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + 8000 * seconds) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write("data".ToCharArray()) : w.Write(8000 * seconds) : w.Write(Enumerable.Repeat(CByte(128), 8000 * seconds).ToArray())
        End Using
        Return file
    End Function

    ''' <summary>
    ''' MPEG-1 Layer III frames of 417 bytes, at 128 kbit/s and 44.1 kHz.
    ''' </summary>
    Public Function MakeMp3(ByVal seconds As Integer) As String
        Dim file As String = TempFile(".mp3")
        Dim frame(416) As Byte
        frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90 : frame(3) = &HC4
        Using s As Stream = IO.File.Create(file)
            For i As Integer = 0 To seconds * 16000 \ 417
                s.Write(frame, 0, frame.Length)
            Next
        End Using
        Return file
    End Function

    Public Function PlayerField(ByVal name As String) As Object
        Return GetType(Player).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
    End Function

    Public Function PrivateField(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(owner)
    End Function
End Module
