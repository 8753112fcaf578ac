''' <summary>
''' Local files that Player plays on the ZPlay engine.
''' </summary>
Public Class ZPlayTests

    ''' <summary>
    ''' Seek, then pause for a while, resume, seek while paused and stop; the same on both engines.
    ''' </summary>
    Friend Shared Sub CheckControls(ByVal file As String)
        Using r As New Recorder()
            Player.Play(file)
            r.WaitFor(enumPlayerState.STATE_PLAYING)
            Player.Seek(3)
            ' Positions come only from the player's events, so this waits until one at 3 seconds
            ' or beyond is reported.
            r.WaitUntil(Function() r.LastPosition() >= 3, "position 3")

            Player.Pause()
            r.WaitFor(enumPlayerState.STATE_PAUSED)
            ' Waits 1.2 seconds while paused. The check after resuming shows that this time did
            ' not count as played.
            Thread.Sleep(1200)
            ' A negative seek made while paused must leave the state paused.
            Player.Seek(-1)
            Assert.Equal(enumPlayerState.STATE_PAUSED, Player.Status)
            Dim count As Integer = r.Positions.Count
            Player.Resume()
            r.WaitUntil(Function() r.Positions.Count > count, "a position after resuming")
            ' The position reported after resuming must still be 3.0, so neither the paused time
            ' nor the seek to -1 moved it.
            Assert.Equal(3.0, r.LastPosition())

            Player.Pause()
            r.WaitFor(enumPlayerState.STATE_PAUSED)
            ' A seek to 1 made while paused keeps the pause. After resuming, the position must
            ' reach 2, so playing went on from the seek.
            Player.Seek(1)
            Assert.Equal(enumPlayerState.STATE_PAUSED, Player.Status)
            Player.Resume()
            r.WaitUntil(Function() r.LastPosition() = 2, "playing on from a seek while paused")

            Player.Stop()
            r.WaitFor(enumPlayerState.STATE_STOPPED)
            Assert.Equal(String.Empty, Player.PlayingUrl)
            ' After a stop, the last position event gives 0 for both position and duration.
            Assert.Equal({0.0, 0.0}, r.Positions.Last())
        End Using
    End Sub

    <Fact>
    Public Sub PlaysAnMp3ToItsEnd()
        Dim file As String = MakeMp3(2)
        Using r As New Recorder()
            Player.Play(file)
            ' Unlike in the wav tests, the URL, the list and the duration are already set when
            ' Play returns, before any state is waited for.
            Assert.Equal(file, Player.PlayingUrl)
            Assert.Equal({file}, Player.Urls)
            Assert.Equal(2.0, Player.Duration)
            r.WaitFor(enumPlayerState.STATE_STOPPED)

            ' There is no connecting state here: the mp3 goes straight to playing and then to
            ' stopped.
            Assert.Equal({enumPlayerState.STATE_PLAYING, enumPlayerState.STATE_STOPPED}, r.States.ToArray())
            ' Leaves out the final {0, 0} from the stop and requires the remaining positions to be
            ' in rising order.
            Dim played As Double() = r.Positions.Take(r.Positions.Count - 1).Select(Function(p) p(0)).ToArray()
            Assert.Equal(played.OrderBy(Function(p) p), played)
            Assert.Contains(1.0, played)
            Assert.Equal({0.0, 0.0}, r.Positions.Last())
        End Using
    End Sub

    <Fact>
    Public Sub ControlsWork()
        CheckControls(MakeMp3(6))
    End Sub

    <Fact>
    Public Sub VolumeAndMuteReachTheEngineInUse()
        Using r As New Recorder()
            Player.Play(MakeMp3(2))
            ' Reads Player's private shared field m_playerZPlay by reflection, so that the levels
            ' stored on that object can be checked.
            Dim zplay As Object = PlayerField("m_playerZPlay")
            Player.Mute = True
            Assert.Equal({0, 0}, PrivateField(zplay, "m_masterVolume"))
            ' Setting the volume turns mute off: master goes back to 100 on each channel, and the
            ' player volume takes 40 on both.
            Player.Volume = 40
            Assert.False(Player.Mute)
            Assert.Equal({100, 100}, PrivateField(zplay, "m_masterVolume"))
            Assert.Equal({40, 40}, PrivateField(zplay, "m_playerVolume"))

            ' Switching to WMP takes the mute along.
            Player.Mute = True
            Player.Play(MakeWav(2))
            Dim wmp As Object = PlayerField("m_playerWMP")
            Assert.True(wmp.settings.mute)
            Player.Volume = 60
            Assert.False(wmp.settings.mute)
            Assert.Equal(60, wmp.settings.volume)

            ' Switching back to ZPlay takes them along too.
            Player.Play(MakeMp3(2))
            Assert.Equal({100, 100}, PrivateField(zplay, "m_masterVolume"))
            Assert.Equal({60, 60}, PrivateField(zplay, "m_playerVolume"))
        End Using
        ' Restores full volume for later tests. As shown above, setting the volume also clears the
        ' mute.
        Player.Volume = 100
    End Sub

    <Fact>
    Public Sub PlayStopsTheOtherEngine()
        Using r As New Recorder()
            Player.Play(MakeMp3(3))
            Player.Play(MakeWav(2))
            Assert.False(PrivateField(PlayerField("m_playerZPlay"), "m_playing"))
            ' Waits until three states have been recorded, and counts that as the wav playing.
            r.WaitUntil(Function() r.States.Count = 3, "the wav playing")

            Player.Play(MakeMp3(3))
            Thread.Sleep(300)
            ' A WMP position of 0 after switching back to an mp3 shows that the wav was stopped.
            Assert.Equal(0.0, PlayerField("m_playerWMP").Ctlcontrols.currentPosition)
            Assert.Equal(enumPlayerState.STATE_PLAYING, Player.Status)
        End Using
    End Sub

    <Fact>
    Public Sub BadInputsReportTheirErrors()
        Dim text As String = TempFile(".mp3")
        File.WriteAllText(text, "no audio here")
        Using r As New Recorder()
            Player.Play(TempFile(".mp3"))
            ' Checked right after Play without waiting, so the error must already be reported when
            ' Play returns.
            Assert.Equal(enumPlayerErrorCode.ERR_FILE_DOES_NOT_EXIST, r.Errors.Last())
            Assert.Equal("File doesn't exist", Player.GetError())

            Player.Play(text)
            Assert.Equal(enumPlayerErrorCode.ERR_INVALID_FORMAT, r.Errors.Last())
            Assert.StartsWith("Invalid format", Player.GetError())

            Player.Play("not a uri")
            Assert.Equal(enumPlayerErrorCode.ERR_EXCEPTION, r.Errors.Last())
            ' Each of the three bad inputs must give exactly one error state and nothing else.
            Assert.Equal(Enumerable.Repeat(enumPlayerState.STATE_ERROR, 3), r.States)
        End Using
    End Sub

End Class
