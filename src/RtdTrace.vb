' Writes timestamped lines tagged with the thread to System.Diagnostics Trace, flushing after each
' line. One shared lock serializes the writers. Each line holds the local time to the millisecond,
' the managed thread ID right-aligned in three characters, and then the message.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Threading

Public Class RtdTrace

    Private Shared WriteLock As New Object

    Friend Shared Sub WriteLine(ByVal message As Object)
        SyncLock WriteLock
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message))
            Trace.Flush()
        End SyncLock
    End Sub

    Friend Shared Sub WriteLine(ByVal message As String)
        SyncLock WriteLock
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message))
            Trace.Flush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Formats with the invariant culture and then passes the result to the String overload.
    ''' </summary>
    Friend Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args As Object())
        RtdTrace.WriteLine(String.Format(CultureInfo.InvariantCulture, format, args))
    End Sub

End Class
