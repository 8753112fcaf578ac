''' <summary>
''' Exposes the form's embedded Windows Media Player control, and gives a factory that returns the
''' control of a fresh form on each call.
''' </summary>
Friend Class WMPForm

    Public ReadOnly Property MediaPlayer() As AxWMPLib.AxWindowsMediaPlayer
        Get
            Return wmpPlayer
        End Get
    End Property

    Public Shared Function getMediaPlayer() As AxWMPLib.AxWindowsMediaPlayer
        Dim f As New WMPForm()
        Return f.MediaPlayer
    End Function
End Class
