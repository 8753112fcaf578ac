' Wraps two playback engines, libZPlay and the Windows Media Player control, behind one shared
' static player that raises state, position and buffering events. Play sends a local file to one
' engine or the other by its extension, and sends every other URL to WMP. PlayUrls gives a list to
' WMP, and the WMP state handler moves to the next URL when one stops before it ever played. All
' state lives in shared fields, and m_playerType decides which engine gets each control call and
' which engine's events count. Init must run first: the play and version calls run it when needed,
' and the other members never call it.
Imports System.IO
Imports System.Timers

Public Class Player

    Private Shared m_volume As Integer = 100
    Private Shared m_mute As Boolean = False
    Private Shared m_duration As Double = 0
    Private Shared m_lastErrorDesc As String = String.Empty
    Private Shared m_lastErrorCode As enumPlayerErrorCode = enumPlayerErrorCode.ERR_NO_ERROR
    Private Shared m_playerWMP As AxWMPLib.AxWindowsMediaPlayer = Nothing
    Private Shared m_playerZPlay As libZPlay.ZPlay = Nothing
    Private Shared m_playingUrl As String = String.Empty

    ''' <summary>
    ''' Candidate URLs for the current request, used by the WMP handler to move to the next entry;
    ''' Play replaces it with a one-item list.
    ''' </summary>
    Private Shared m_urls As List(Of String) = Nothing
    Private Shared m_currentPlayIndex As Integer = 0
    ''' <summary>
    ''' Stays False until WMP reports playing for the current URL, so a stop before that counts as a
    ''' failed URL rather than the end of playback.
    ''' </summary>
    Private Shared m_playSuccess As Boolean = False
    Private Shared m_stoppedByUser As Boolean = False

    Private Shared m_isInited As Boolean = False
    Private Shared m_playingStream As Integer = Int32.MinValue
    Private Shared m_dspHandle As Integer = Int32.MinValue
    ''' <summary>
    ''' Selects which engine the control calls, volume settings, the WMP handler and the timer act
    ''' on; PlayWithZPlay and PlayWithWMP switch it.
    ''' </summary>
    Private Shared m_playerType As enumPlayerType = enumPlayerType.PLAYER_ZPLAY
    Private Shared m_playerState As enumPlayerState = enumPlayerState.STATE_NONE
    Private Shared m_timer As System.Timers.Timer = Nothing
    ''' <summary>
    ''' The last state reported through onPlayStateChanged, kept so that a repeated state raises no
    ''' second event.
    ''' </summary>
    Private Shared m_last_state As enumPlayerState = enumPlayerState.STATE_NONE

    Public Shared Function GetError() As String
        Return m_lastErrorDesc
    End Function

    Public Shared ReadOnly Property Urls() As String()
        Get
            If m_urls IsNot Nothing Then
                Return m_urls.ToArray()
            End If

            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property PlayingUrl() As String
        Get
            Return m_playingUrl
        End Get
    End Property

#Region "Event Define"
    Public Shared Event onPlayStateChanged(ByVal state As enumPlayerState, ByVal errCode As enumPlayerErrorCode, ByVal errDesc As String)
    Public Shared Event onPlayPositionChanged(ByVal currentPosition As Double, ByVal totalDuration As Double)
    Public Shared Event onBufferingProgressChanged(ByVal bufferingProgress As Integer)

#End Region


    ''' <summary>
    ''' 检查文件是否支持播放
    ''' </summary>
    Public Shared Function IsSupportedFormat(ByVal File As String) As Boolean

        ' For "song.MP3" the extension ".MP3" becomes "mp3", which is found at index 1, so the
        ' result is True; a name with no extension gives an empty string, which is not in the
        ' list.
        Dim extension As String = Path.GetExtension(File).Replace(".", "").ToLower()

        If Array.IndexOf(SupportFormats, extension) >= 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' 获取支持播放格式
    ''' </summary>
    Public Shared ReadOnly Property SupportFormats() As String()
        Get
            ' A new array is built on each read, so callers can change the returned array without
            ' affecting later checks.
            Dim formats(11) As String

            formats(0) = "mp2"
            formats(1) = "mp3"
            formats(2) = "m4a"
            formats(3) = "mp4"
            formats(4) = "flac"
            formats(5) = "wma"
            formats(6) = "wav"
            formats(7) = "aac"
            formats(8) = "ac3"
            formats(9) = "weba"
            formats(10) = "ogg"
            formats(11) = "oga"

            Return formats
        End Get
    End Property

    ''' <summary>
    ''' 当前播放状态
    ''' </summary>
    Public Shared ReadOnly Property Status() As enumPlayerState
        Get
            Return m_playerState
        End Get
    End Property

    ''' <summary>
    ''' 音量大小, 0~100
    ''' </summary>
    Public Shared Property Volume() As Integer
        Get
            Return m_volume
        End Get
        Set(ByVal value As Integer)
            ' The value is stored before it is applied, so a failure in the engine call still
            ' leaves it in place for the next engine switch.
            m_volume = value
            ' Setting a volume always unmutes first. For ZPlay, unmuting sets the master volume
            ' back to 100.
            If Mute Then
                Mute = False
            End If

            Try
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_ZPLAY
                        ' Only the engine that is currently selected gets the value, and
                        ' PlayWithZPlay and PlayWithWMP apply it again when they switch.
                        m_playerZPlay.SetPlayerVolume(m_volume, m_volume)

                    Case enumPlayerType.PLAYER_WMP
                        m_playerWMP.settings.volume = m_volume
                End Select
            Catch ex As Exception
                Logger.Log.e(ex)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' 当前是否处于静音状态
    ''' </summary>
    Public Shared Property Mute() As Boolean
        Get
            Return m_mute
        End Get
        Set(ByVal value As Boolean)
            m_mute = value

            Try
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_ZPLAY
                        ' Example: with Volume at 40, muting sets the master volume to 0 and
                        ' unmuting sets it to 100, while the player volume stays at 40.
                        Dim vol As Integer = 0
                        If Not m_mute Then
                            vol = 100
                        End If

                        ' The ZPlay mute sets the master volume to 0, and unmuting sets it back to
                        ' 100, as the player volume already holds the stored volume.
                        m_playerZPlay.SetMasterVolume(vol, vol)

                    Case enumPlayerType.PLAYER_WMP
                        m_playerWMP.settings.mute = value
                End Select
            Catch ex As Exception
                Logger.Log.e(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' 音频总长度(秒)
    ''' </summary>
    Public Shared ReadOnly Property Duration() As Double
        Get
            Return m_duration
        End Get
    End Property

    ''' <summary>
    ''' 获取WMP控件版本号
    ''' </summary>
    Public Shared Function GetWMPVersion() As String
        Try
            ' Any failure, in Init or when reading the version, falls through to the empty string.
            If Not m_isInited Then
                Init()
            End If
            Return m_playerWMP.versionInfo
        Catch
        End Try

        Return String.Empty
    End Function

#Region "播放控制"

    ''' <summary>
    ''' 初始化
    ''' </summary>
    Public Shared Sub Init()

        ' 更新当前播放位置定时器
        m_timer = New System.Timers.Timer()
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so position, buffering and
        ' end-of-ZPlay events reach subscribers off the caller's thread.
        m_timer.Interval = 100
        AddHandler m_timer.Elapsed, AddressOf UpdatePlayPosition
        m_timer.Start()

        ' 初始化播放控件
        Try
            m_playerZPlay = New libZPlay.ZPlay()
            ' Failures here are only logged, and m_isInited is still set afterwards, so Init is
            ' not tried again and later calls on a missing engine end up in their own catch
            ' blocks.
            m_playerWMP = WMPForm.getMediaPlayer()

            Logger.Log.i(String.Format("Windows Media Player version: {0}", m_playerWMP.versionInfo))

            AddHandler m_playerWMP.PlayStateChange, AddressOf onMediaPlayer_PlayStateChange

        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' This applies 100 to the engine that is selected by default, ZPlay, and clears any mute
        ' through the setter.
        Volume = 100
        m_isInited = True
    End Sub

    ''' <summary>
    ''' 播放URL列表
    ''' </summary>
    ''' <param name="urls"></param>
    Public Shared Sub PlayUrls(ByVal urls As String())
        If Not m_isInited Then
            Init()
        End If

        ' An empty or missing list leaves the current playback and list untouched.
        If urls Is Nothing OrElse urls.Count() <= 0 Then
            Return
        End If

        m_urls = New List(Of String)()
        m_urls.AddRange(urls)
        m_currentPlayIndex = 0

        ' Every list entry goes through WMP, whatever its scheme; falling through to later entries
        ' happens in onMediaPlayer_PlayStateChange.
        PlayWithWMP(m_urls(0))
    End Sub


    ''' <summary>
    ''' 播放指定的音频
    ''' </summary>
    ''' <param name="url"></param>
    Public Shared Sub Play(ByVal url As String)
        ' An impossible value makes the next UpdatePlayState raise onPlayStateChanged even when
        ' the new state equals the previous one, for example PLAYING after PLAYING when a second
        ' file starts.
        m_last_state = CType(-1, enumPlayerState)

        Try
            ' A null or empty URL does nothing else, and the current playback goes on.
            If Not String.IsNullOrEmpty(url) Then
                m_urls = New List(Of String)()
                m_playerState = enumPlayerState.STATE_STOPPED
                ' A relative path makes the Uri constructor throw, which the catch below reports
                ' as STATE_ERROR with ERR_EXCEPTION; an absolute Windows path parses with the
                ' "file" scheme.
                Dim playUri As New Uri(url)

                If Not m_isInited Then
                    Init()
                End If

                m_urls.Add(url)

                If playUri.Scheme.ToLower().Trim() = "file" Then
                    Select Case Path.GetExtension(url).ToLower()
                        ' Local files with these extensions go to WMP and all other local files go
                        ' to ZPlay; ".webm" is routed here even though it is not in
                        ' SupportFormats.
                        Case ".wma", ".wav", ".flac", ".weba", ".webm", ".m4a"
                            ' .wma: 使用libZPlay播放会时长信息不正确
                            ' .wav: libZplay暂不支持播放wav格式
                            PlayWithWMP(url)
                        Case Else
                            PlayWithZPlay(url)
                    End Select
                Else
                    ' Non-file schemes such as http always go to WMP, as only it handles network
                    ' streams here.
                    PlayWithWMP(url)
                End If
            End If

        Catch ex As Exception
            m_lastErrorCode = enumPlayerErrorCode.ERR_EXCEPTION
            m_lastErrorDesc = ex.Message
            UpdatePlayState(enumPlayerState.STATE_ERROR)
            Logger.Log.e(ex)
        End Try
    End Sub


    ''' <summary>
    ''' 使用ZPlay播放文件
    ''' </summary>
    ''' <param name="fileName"></param>
    Private Shared Sub PlayWithZPlay(ByVal fileName As String)
        Try
            If File.Exists(fileName) Then
                m_playingUrl = fileName

                ' 设置文件
                m_playerType = enumPlayerType.PLAYER_ZPLAY
                m_playerWMP.Ctlcontrols.stop()
                ' This re-applies the stored volume and mute to ZPlay after switching engines.
                m_playerZPlay.SetPlayerVolume(m_volume, m_volume)
                ' The Mute setter pushes the stored mute state to ZPlay's master volume, since the
                ' previous engine may have been WMP.
                Mute = Mute
                m_playerZPlay.OpenFile(fileName, libZPlay.TStreamFormat.sfAutodetect)

                Dim info As New libZPlay.TStreamInfo()
                m_playerZPlay.GetStreamInfo(info)
                ' Only the whole-second part of the stream length is taken, so a ZPlay duration
                ' has no fractional seconds.
                m_duration = info.Length.sec

                ' 开始播放
                If m_playerZPlay.StartPlayback() Then
                    UpdatePlayState(enumPlayerState.STATE_PLAYING)
                Else
                    m_lastErrorCode = enumPlayerErrorCode.ERR_INVALID_FORMAT
                    m_lastErrorDesc = "Invalid format" & vbCrLf & m_playerZPlay.GetError()
                    UpdatePlayState(enumPlayerState.STATE_ERROR)
                End If
            Else
                m_lastErrorCode = enumPlayerErrorCode.ERR_FILE_DOES_NOT_EXIST
                m_lastErrorDesc = "File doesn't exist"
                UpdatePlayState(enumPlayerState.STATE_ERROR)
            End If
        Catch ex As Exception
            m_lastErrorCode = enumPlayerErrorCode.ERR_EXCEPTION
            m_lastErrorDesc = ex.Message
            UpdatePlayState(enumPlayerState.STATE_ERROR)
            Logger.Log.e(ex)
        End Try
    End Sub


    ''' <summary>
    ''' 使用WindowsMediaPlayer播放
    ''' </summary>
    ''' <param name="url"></param>
    Private Shared Sub PlayWithWMP(ByVal url As String)
        Try
            Logger.Log.i("Play with WMP: " + url)
            m_playingUrl = url
            ' The flags are reset for each URL, so that the fallback to the next URL and the
            ' user-stop guard apply to this URL alone.
            m_playSuccess = False
            m_stoppedByUser = False
            ' 设置url
            m_playerState = enumPlayerState.STATE_CONNECTION
            m_playerZPlay.StopPlayback()
            m_playerType = enumPlayerType.PLAYER_WMP
            m_playerWMP.URL = url
            ' Start has no effect on a timer that is already running.
            m_timer.Start()

            ' The mute path is chosen when muted because assigning Volume would unmute.
            If Mute Then
                Mute = Mute
            Else
                Volume = Volume
            End If

        Catch ex As Exception
            m_lastErrorCode = enumPlayerErrorCode.ERR_EXCEPTION
            m_lastErrorDesc = ex.Message
            UpdatePlayState(enumPlayerState.STATE_ERROR)
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 暂停
    ''' </summary>
    Public Shared Sub Pause()
        Try
            Select Case m_playerType
                Case enumPlayerType.PLAYER_WMP
                    ' For WMP, the paused state arrives later through
                    ' onMediaPlayer_PlayStateChange; ZPlay has no such event, so its state is set
                    ' directly.
                    m_playerWMP.Ctlcontrols.pause()

                Case enumPlayerType.PLAYER_ZPLAY
                    m_playerZPlay.PausePlayback()
                    UpdatePlayState(enumPlayerState.STATE_PAUSED)
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 恢复播放
    ''' </summary>
    Public Shared Sub [Resume]()
        Try
            ' Resume does nothing unless the player state is paused.
            If m_playerState = enumPlayerState.STATE_PAUSED Then
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_WMP
                        m_playerWMP.Ctlcontrols.play()

                    Case enumPlayerType.PLAYER_ZPLAY
                        m_playerZPlay.ResumePlayback()
                        UpdatePlayState(enumPlayerState.STATE_PLAYING)
                End Select
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 停止播放
    ''' </summary>
    Public Shared Sub [Stop]()
        ' This stops the WMP handler from moving on to the next URL, also when WMP raises its stop
        ' event inside the stop call. PlayWithWMP clears it again.
        m_stoppedByUser = True

        Try
            ' The URL is cleared even when nothing is playing; the engines are only touched when
            ' the state is not already stopped.
            m_playingUrl = String.Empty

            If m_playerState <> enumPlayerState.STATE_STOPPED Then
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_WMP
                        m_playerWMP.Ctlcontrols.stop()

                    Case enumPlayerType.PLAYER_ZPLAY
                        m_playerZPlay.StopPlayback()
                        ' Close releases the ZPlay file, so a later Resume or Seek has nothing to
                        ' act on until Play opens a file again.
                        m_playerZPlay.Close()
                        UpdatePlayState(enumPlayerState.STATE_STOPPED)
                End Select

            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 跳转到指定的位置
    ''' </summary>
    ''' <param name="toSecond"></param>
    Public Shared Sub Seek(ByVal toSecond As Integer)
        Try
            ' Seeking is ignored while connecting, buffering, stopped or in error.
            If m_playerState = enumPlayerState.STATE_PAUSED OrElse m_playerState = enumPlayerState.STATE_PLAYING Then
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_WMP
                        m_playerWMP.Ctlcontrols.currentPosition = toSecond

                    Case enumPlayerType.PLAYER_ZPLAY
                        Dim pos As New libZPlay.TStreamTime()
                        ' A negative value makes CUInt throw, which the catch records as
                        ' ERR_EXCEPTION without changing the state.
                        pos.sec = CUInt(toSecond)

                        m_playerZPlay.Seek(libZPlay.TTimeFormat.tfSecond, pos, libZPlay.TSeekMethod.smFromBeginning)
                End Select

                ' 更新播放位置
                UpdatePlayState(m_playerState)
            End If
        Catch ex As Exception
            m_lastErrorCode = enumPlayerErrorCode.ERR_EXCEPTION
            m_lastErrorDesc = ex.Message
            Logger.Log.e(ex)
        End Try
    End Sub

#End Region

#Region "内部事件处理"

    ''' <summary>
    ''' Windows Media Player播放状态改变事件
    ''' </summary>
    Private Shared Sub onMediaPlayer_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent)
        ' While ZPlay plays, WMP events are stale, such as the stop that PlayWithZPlay asks for.
        If m_playerType <> enumPlayerType.PLAYER_WMP Then
            Return
        End If

        Try
            Select Case e.newState
                ' Each WMP state number is mapped to this player's state; 1 and 10 are both
                ' treated as stopped, and any other number leaves the state as it was.
                Case 9
                    ' 正在连接到音频文件
                    m_playerState = enumPlayerState.STATE_CONNECTION

                Case 6
                    ' 正在缓冲
                    m_playerState = enumPlayerState.STATE_BUFFERING

                Case 3
                    ' 正在播放
                    If Not m_playSuccess Then
                        ' The URL and duration are logged only the first time each URL reaches
                        ' playing, not after every pause and resume.
                        Logger.Log.i(String.Format("Playing: {0} # {1}", m_playerWMP.URL, m_playerWMP.currentMedia.duration))
                    End If

                    m_playSuccess = True
                    m_playerState = enumPlayerState.STATE_PLAYING
                    ' 设置文件总长度
                    m_duration = m_playerWMP.currentMedia.duration

                Case 2
                    ' 暂停
                    m_playerState = enumPlayerState.STATE_PAUSED

                Case 1, 10
                    ' 停止
                    If e.newState = 1 AndAlso Not m_stoppedByUser AndAlso Not m_playSuccess AndAlso m_urls.Count > 1 AndAlso m_currentPlayIndex < m_urls.Count - 1 Then
                        ' 开始播放url中的第一个没有播放失败的url
                        m_currentPlayIndex += 1
                        Dim url As String = m_urls(m_currentPlayIndex)
                        ' An empty entry ends the fallback, and playback is reported as stopped.
                        If Not String.IsNullOrEmpty(url) Then
                            PlayWithWMP(url)
                            ' Returning skips UpdatePlayState, so subscribers see no stop between
                            ' one URL and the next; PlayWithWMP has already set the state to
                            ' connecting.
                            Return
                        End If

                    End If

                    m_playerState = enumPlayerState.STATE_STOPPED

                Case Else
                    ' do nothing
            End Select

            ' Only the first WMP error is logged; it does not change the state or the stored
            ' error.
            If m_playerWMP.Error.errorCount > 0 Then
                Logger.Log.e(String.Format("{0}: {1}", m_playerWMP.Error(0).errorCode, m_playerWMP.Error(0).errorDescription))
            End If

        Catch ex As Exception
            m_playerState = enumPlayerState.STATE_ERROR
            Logger.Log.e(ex)
        End Try

        ' Runs after both the normal path and the catch, so every handled WMP event ends in a
        ' single state update.
        UpdatePlayState(m_playerState)
    End Sub

#End Region

#Region "内部更新通知"

    ''' <summary>
    ''' 更新播放状态
    ''' </summary>
    ''' <param name="state"></param>
    Private Shared Sub UpdatePlayState(ByVal state As enumPlayerState)
        m_playerState = state
        If m_playerState = enumPlayerState.STATE_STOPPED Then
            ' Position (0, 0) is raised on every stop, even when the stop state is unchanged, so
            ' listeners can reset their position display.
            RaiseEvent onPlayPositionChanged(0, 0)
        End If

        If m_last_state <> state Then
            m_last_state = state
            ' The error code and description are the last recorded values, which are passed along
            ' with every state change.
            RaiseEvent onPlayStateChanged(m_playerState, m_lastErrorCode, m_lastErrorDesc)
        End If
    End Sub

    ''' <summary>
    ''' 更新播放位置
    ''' </summary>
    Private Shared Sub UpdatePlayPosition(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            ' Buffering progress is read from WMP only, as ZPlay never enters the buffering state.
            If m_playerState = enumPlayerState.STATE_BUFFERING Then
                RaiseEvent onBufferingProgressChanged(m_playerWMP.network.bufferingProgress)
            End If

            If m_playerState = enumPlayerState.STATE_PLAYING Then
                Dim streamStatus As New libZPlay.TStreamStatus()

                If m_playerType = enumPlayerType.PLAYER_ZPLAY Then
                    m_playerZPlay.GetStatus(streamStatus)
                    ' ZPlay raises no end event, so the end of playback is found here when the
                    ' stream is neither playing nor paused; the position update for that tick is
                    ' skipped.
                    If Not streamStatus.fPlay AndAlso Not streamStatus.fPause Then
                        ' 已播放完成...
                        UpdatePlayState(enumPlayerState.STATE_STOPPED)
                        Return
                    End If
                End If

                ' 播放中
                Dim current As Integer = 0
                Select Case m_playerType
                    Case enumPlayerType.PLAYER_ZPLAY
                        Dim pos As New libZPlay.TStreamTime()
                        m_playerZPlay.GetPosition(pos)
                        current = CInt(pos.sec)

                    Case enumPlayerType.PLAYER_WMP
                        ' 更新总时长
                        m_duration = Math.Round(m_playerWMP.currentMedia.duration, 2)
                        ' 设置当前播放位置
                        current = CInt(m_playerWMP.Ctlcontrols.currentPosition)
                End Select

                RaiseEvent onPlayPositionChanged(current, m_duration)
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

#End Region


End Class
