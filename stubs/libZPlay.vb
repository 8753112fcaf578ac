' Stand-in for libZPlay, a Windows-only native audio library that cannot be had here. Its sound output,
' a device, is not rebuilt: the stream's length is read from the file with TagLibSharp and the stream
' plays on a clock. Only the members that Player calls are here.
Namespace libZPlay

    Public Enum TStreamFormat
        sfAutodetect
    End Enum

    Public Enum TSeekMethod
        smFromBeginning
    End Enum

    Public Enum TTimeFormat
        tfSecond
    End Enum

    Public Structure TStreamTime
        Public sec As UInteger
    End Structure

    Public Structure TStreamInfo
        Public Length As TStreamTime
    End Structure

    Public Structure TStreamStatus
        Public fPlay As Boolean
        Public fPause As Boolean
    End Structure

    Public Class ZPlay
        Private m_length As Double = -1 ' seconds; -1 while no file is open
        Private m_offset As Double ' seconds played before m_started
        Private m_started As Date
        Private m_playing As Boolean
        Private m_paused As Boolean
        Private m_error As String = String.Empty
        Private m_playerVolume As Integer() = {100, 100}
        Private m_masterVolume As Integer() = {100, 100}

        Private ReadOnly Property Position() As Double
            Get
                If m_playing AndAlso Not m_paused Then
                    Return Math.Min(m_offset + (Date.UtcNow - m_started).TotalSeconds, m_length)
                End If
                Return m_offset
            End Get
        End Property

        ''' <summary>
        ''' The format argument is ignored. A file is accepted when TagLibSharp reads at least one
        ''' audio channel from it, whereas libZPlay decodes the stream itself.
        ''' </summary>
        Public Function OpenFile(ByVal fileName As String, ByVal format As TStreamFormat) As Boolean
            Close()
            Try
                Using media As TagLib.File = TagLib.File.Create(fileName)
                    If media.Properties Is Nothing OrElse media.Properties.AudioChannels = 0 Then
                        m_error = "No audio stream found"
                        Return False
                    End If
                    m_length = media.Properties.Duration.TotalSeconds
                End Using
                Return True
            Catch ex As Exception
                m_error = ex.Message
                Return False
            End Try
        End Function

        Public Function GetStreamInfo(ByRef info As TStreamInfo) As Boolean
            info.Length.sec = CUInt(Math.Floor(Math.Max(m_length, 0)))
            Return m_length >= 0
        End Function

        Public Function StartPlayback() As Boolean
            If m_length < 0 Then
                Return False
            End If
            m_started = Date.UtcNow
            m_playing = True
            m_paused = False
            Return True
        End Function

        Public Function GetError() As String
            Return m_error
        End Function

        Public Function PausePlayback() As Boolean
            If m_playing AndAlso Not m_paused Then
                m_offset = Position
                m_paused = True
            End If
            Return m_paused
        End Function

        Public Function ResumePlayback() As Boolean
            If m_paused Then
                m_started = Date.UtcNow
                m_paused = False
            End If
            Return m_playing
        End Function

        Public Function StopPlayback() As Boolean
            m_playing = False
            m_paused = False
            m_offset = 0
            Return True
        End Function

        Public Function Close() As Boolean
            StopPlayback()
            m_length = -1
            Return True
        End Function

        Public Function Seek(ByVal format As TTimeFormat, ByRef time As TStreamTime, ByVal method As TSeekMethod) As Boolean
            If m_length < 0 Then
                Return False
            End If
            m_offset = Math.Min(time.sec, m_length)
            m_started = Date.UtcNow
            Return True
        End Function

        Public Sub GetStatus(ByRef status As TStreamStatus)
            If m_playing AndAlso Not m_paused AndAlso Position >= m_length Then
                StopPlayback()
            End If
            status.fPlay = m_playing AndAlso Not m_paused
            status.fPause = m_paused
        End Sub

        Public Sub GetPosition(ByRef time As TStreamTime)
            time.sec = CUInt(Math.Floor(Position))
        End Sub

        Public Function SetPlayerVolume(ByVal left As Integer, ByVal right As Integer) As Boolean
            m_playerVolume = {left, right}
            Return True
        End Function

        ''' <summary>
        ''' Only stores the pair, whereas in libZPlay this call sets the wave output volume of the
        ''' sound device.
        ''' </summary>
        Public Function SetMasterVolume(ByVal left As Integer, ByVal right As Integer) As Boolean
            m_masterVolume = {left, right}
            Return True
        End Function
    End Class

End Namespace
