' Extends the shared configuration with this audio player's version string and the path of its log
' file.
Imports System.IO

Public Class Config
    Inherits Zenvitor.CommUtilities.Config

    Public Const Version As String = "20150710"

    Public Shared ReadOnly Property LogFile() As String
        Get
            Return Path.Combine(Zenvitor.CommUtilities.Config.UserAppLogDir, "Zenvitor.AudioPlayer.log")
        End Get
    End Property

End Class
