' Stand-in for AxWMPLib, the Windows Media Player ActiveX control: a host program that cannot run here.
' It plays no sound. It opens the media (a local file, or an http(s) download whose progress is the
' buffering progress), reads its length with TagLibSharp and plays on a clock. Its state changes are
' raised in order from its own background thread, never inside the call that caused them.
' Only the members that WMPForm and Player use are here.
Namespace AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer

        Public Sub New(ByVal newState As Integer)
            Me.newState = newState
        End Sub
    End Class

    Public Class WMPSettings
        Public volume As Integer = 100
        Public mute As Boolean
    End Class

    Public Class WMPMedia
        Public duration As Double
    End Class

    Public Class WMPNetwork
        Public bufferingProgress As Integer
    End Class

    Public Class WMPErrorItem
        Public errorCode As Integer
        Public errorDescription As String
    End Class

    Public Class WMPError
        Private ReadOnly m_items As New List(Of WMPErrorItem)

        Public ReadOnly Property errorCount() As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As WMPErrorItem
            Get
                Return m_items(index)
            End Get
        End Property

        Friend Sub Add(ByVal ex As Exception)
            m_items.Add(New WMPErrorItem With {.errorCode = ex.HResult, .errorDescription = ex.Message})
        End Sub
    End Class

    Public Class WMPControls
        Private ReadOnly m_player As AxWindowsMediaPlayer
        Private m_offset As Double ' seconds played before m_started
        Private m_started As Date

        Friend Sub New(ByVal player As AxWindowsMediaPlayer)
            m_player = player
        End Sub

        Public Property currentPosition() As Double
            Get
                If m_player.PlayState = 3 Then
                    Return Math.Min(m_offset + (Date.UtcNow - m_started).TotalSeconds, m_player.currentMedia.duration)
                End If
                Return m_offset
            End Get
            Set(ByVal value As Double)
                If value < 0 Then
                    Throw New ArgumentOutOfRangeException("currentPosition", value, "The position cannot be negative.")
                End If
                m_offset = value
                m_started = Date.UtcNow
            End Set
        End Property

        ''' <summary>
        ''' Acts only from state 2, the state that pause sets. From stopped it does nothing in this
        ''' stub, unlike WMP, whose controls.play starts the current media again.
        ''' </summary>
        Public Sub play()
            If m_player.PlayState = 2 Then
                m_started = Date.UtcNow
                m_player.Report(3)
            End If
        End Sub

        Public Sub pause()
            If m_player.PlayState = 3 Then
                m_offset = currentPosition
                m_player.Report(2)
            End If
        End Sub

        Public Sub [stop]()
            If m_player.PlayState <> 1 Then
                m_offset = 0
                m_player.Report(1)
            End If
        End Sub
    End Class

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Public Event PlayStateChange(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent)

        Private ReadOnly m_jobs As New Queue(Of Action)
        Private m_url As String = String.Empty
        Private m_opening As Integer ' counts URLs and state changes; an older opening ends silently
        Friend PlayState As Integer = 1

        Public Property OcxState As AxHost.State
        ''' <summary>
        ''' A fixed string here, where WMP reports the version installed on the machine.
        ''' </summary>
        Public ReadOnly Property versionInfo As String = "12.0 (stand-in)"
        Public ReadOnly Property settings As New WMPSettings
        Public ReadOnly Property Ctlcontrols As WMPControls
        Public ReadOnly Property currentMedia As New WMPMedia
        Public ReadOnly Property network As New WMPNetwork
        Public ReadOnly Property [Error] As New WMPError

        Public Sub New()
            Ctlcontrols = New WMPControls(Me)
            Dim worker As New Thread(AddressOf Work)
            worker.IsBackground = True
            worker.Start()
        End Sub

        Public Property URL() As String
            Get
                Return m_url
            End Get
            Set(ByVal value As String)
                SyncLock m_jobs
                    m_url = value
                    m_opening += 1
                    PlayState = 9
                    Dim opening As Integer = m_opening
                    m_jobs.Enqueue(Sub() Open(value, opening))
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Takes the new state now and leaves its event to the worker thread.
        ''' </summary>
        Friend Sub Report(ByVal state As Integer)
            SyncLock m_jobs
                m_opening += 1
                PlayState = state
                m_jobs.Enqueue(Sub() RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(state)))
            End SyncLock
        End Sub

        Private Sub Work()
            Do
                Dim job As Action = Nothing
                SyncLock m_jobs
                    If m_jobs.Count > 0 Then
                        job = m_jobs.Dequeue()
                    End If
                End SyncLock

                If job IsNot Nothing Then
                    job()
                ElseIf PlayState = 3 AndAlso Ctlcontrols.currentPosition >= currentMedia.duration Then
                    Ctlcontrols.stop()
                Else
                    Thread.Sleep(20)
                End If
            Loop
        End Sub

        Private Sub Open(ByVal url As String, ByVal opening As Integer)
            Dim file As String = Nothing
            Try
                Raise(9, opening)
                Dim uri As New Uri(url)
                If uri.Scheme.StartsWith("http") Then
                    Raise(6, opening)
                    file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & Path.GetExtension(uri.AbsolutePath))
                    Using response As Net.WebResponse = Net.WebRequest.Create(uri).GetResponse(),
                          input As Stream = response.GetResponseStream(), output As Stream = IO.File.Create(file)
                        Dim buffer(4095) As Byte
                        Dim received As Long = 0
                        Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                        Do While count > 0 AndAlso opening = m_opening
                            output.Write(buffer, 0, count)
                            received += count
                            If response.ContentLength > 0 Then
                                network.bufferingProgress = CInt(received * 100 \ response.ContentLength)
                            End If
                            count = input.Read(buffer, 0, buffer.Length)
                        Loop
                    End Using
                End If
                Using media As TagLib.File = TagLib.File.Create(If(file, uri.LocalPath))
                    currentMedia.duration = media.Properties.Duration.TotalSeconds
                End Using
                Ctlcontrols.currentPosition = 0
                Raise(3, opening)
            Catch ex As Exception
                If opening = m_opening Then
                    [Error].Add(ex)
                    Raise(1, opening)
                End If
            Finally
                If file IsNot Nothing Then
                    IO.File.Delete(file)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Raises a state of the opening at once, unless a newer URL or state change has come since.
        ''' </summary>
        Private Sub Raise(ByVal state As Integer, ByVal opening As Integer)
            If opening = m_opening Then
                PlayState = state
                RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(state))
            End If
        End Sub

        ''' <summary>
        ''' Empty in this stub. In WMP's wrapper these members come from AxHost, whose EndInit can
        ''' create the underlying control.
        ''' </summary>
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
