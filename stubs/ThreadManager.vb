' Replacement for the maker's library (NorthernApex.Threading), written from SyvoMex's calls:
' the base class of LinkUSBiControl, which runs its ThreadMain on a background worker thread.
Imports System.Threading

Namespace Threading
    Public MustInherit Class ThreadManager
        ''' <summary>How long Disconnect waits for ThreadMain to end, so that a busy worker does
        ''' not hang the caller.</summary>
        Private Const StopTimeout_ms As Integer = 5000

        Protected ShutDownEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String
        Protected MustOverride Sub ThreadMain()

        Public Sub StartConnectionThread()
            ShutDownEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        ''' <summary>Asks ThreadMain to end and waits for it.</summary>
        Public Sub Disconnect()
            ShutDownEvent.Set()
            If mThread IsNot Nothing Then mThread.Join(StopTimeout_ms)
        End Sub

        Public Shared Sub DumpCallStack()
            Logger.LogMessage(Logger.LogLevel.Error, Environment.StackTrace)
        End Sub
    End Class
End Namespace
