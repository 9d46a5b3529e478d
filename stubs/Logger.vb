' Replacement for the maker's library (NorthernApex), written from SyvoMex's calls: Logger and
' AppKey. Once Initialize has run, each message at or above the set level is appended as one
' timestamped line to SyvoMex.log in the program's folder. SYVOMEX_LOG_LEVEL (DEBUGGING, Debug
' or Error) sets the level that AppKey.GetLogLevel returns.
Imports System.IO

Public Class Logger
    ''' <summary>From the most verbose to the most severe.</summary>
    Public Enum LogLevel
        DEBUGGING
        Debug
        [Error]
    End Enum

    Private Shared ReadOnly mLock As New Object
    Private Shared mLevel As LogLevel = LogLevel.DEBUGGING
    Private Shared mLogFile As String

    Public Shared Sub Initialize()
        mLogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyvoMex.log")
    End Sub

    Public Shared Sub SetLogLevel(Level As LogLevel)
        mLevel = Level
    End Sub

    Public Shared Sub Log(Level As LogLevel, Format As String, ParamArray Args() As Object)
        LogMessage(Level, String.Format(Format, Args))
    End Sub

    Public Shared Sub LogMessage(Level As LogLevel, Text As String)
        If mLogFile Is Nothing OrElse Level < mLevel Then Return
        SyncLock mLock
            File.AppendAllText(mLogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}{3}", DateTime.Now, Level, Text, Environment.NewLine))
        End SyncLock
    End Sub
End Class

Public Class AppKey
    ''' <summary>The level named by SYVOMEX_LOG_LEVEL, or DefaultLevel when it names none.</summary>
    Public Shared Function GetLogLevel(DefaultLevel As Logger.LogLevel) As Logger.LogLevel
        Dim level As Logger.LogLevel
        If [Enum].TryParse(Environment.GetEnvironmentVariable("SYVOMEX_LOG_LEVEL"), True, level) Then Return level
        Return DefaultLevel
    End Function
End Class
