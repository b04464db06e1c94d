' Holds the debug switch and the log file path that SaveDebugInfo checks and writes to. The
' constructor sets the path, and entries are written only while IsDebugMode is True.
Partial Public Class CommSMS
#Region "Other"
    Private Property IsDebugMode() As Boolean
        Get
            Return m_IsDebugMode
        End Get
        Set(ByVal value As Boolean)
            m_IsDebugMode = value
        End Set
    End Property
    Private m_IsDebugMode As Boolean

    Private ReadOnly Property DebugLogFilePath() As String
        Get
            Return m_DebugLogFilePath
        End Get
    End Property
    Private m_DebugLogFilePath As String

#End Region

End Class
