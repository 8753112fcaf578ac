' Replacement for Zenvitor.CommUtilities, the maker's own shared library, which cannot be had here.
' It holds only the members that this library calls, and writes the log for real.
Namespace Zenvitor.CommUtilities

    Public Class Config

        ''' <summary>
        ''' The current user's folder for application logs.
        ''' </summary>
        Public Shared ReadOnly Property UserAppLogDir() As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenvitor", "Logs")
            End Get
        End Property

    End Class

    Public Class Log
        Private ReadOnly m_file As String
        Private ReadOnly m_version As String

        Public Sub New(ByVal file As String, ByVal version As String)
            m_file = file
            m_version = version
        End Sub

        ''' <summary>
        ''' Makes the folder of the log file exist.
        ''' </summary>
        Public Sub Check()
            Directory.CreateDirectory(Path.GetDirectoryName(m_file))
        End Sub

        Public Sub i(ByVal text As String)
            Write("INFO", text)
        End Sub

        Public Sub e(ByVal ex As Exception)
            Write("ERROR", ex.ToString())
        End Sub

        Public Sub e(ByVal text As String)
            Write("ERROR", text)
        End Sub

        Private Sub Write(ByVal level As String, ByVal text As String)
            SyncLock Me
                File.AppendAllText(m_file, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}: {3}{4}", Date.Now, level, m_version, text, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

End Namespace
