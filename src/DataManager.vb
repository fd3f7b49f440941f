Imports System.Runtime.CompilerServices
Imports System.ComponentModel

#If ODBC Then
Imports System.Data.Odbc
#End If

''' <summary>
''' Base class for data manager.
''' </summary>
''' <remarks>Two classes can be derived from this class: one works
''' directly with Excel and the other with COM (used by VBA or VB6).</remarks>
Friend MustInherit Class DataManager

    ' False if all loads are stopped or true if at least one is active
    Private _IsRunning As Boolean = False

    ''' <summary>
    ''' True from the first dequeue until the queue drains or a cancel is processed. It stays
    ''' True between tasks, which keeps Add from starting a second task.
    ''' </summary>
    Friend Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Private Set(ByVal value As Boolean)
            _IsRunning = value
        End Set
    End Property

    ' If true, no more requests will be processes and all processing
    ' threads will quit once they are done with current requests
    Private IsCanceling As Boolean = False

    ' The delegate used to refresh the server's data
    Friend UpdateExcel As UpdateExcelDelegate

    ' The background worker that will handle all requests
    Private Worker As BackgroundWorker

    ' Load queue to keep track of topics that must be loaded but still are not processed
    Private LoadQueue As New Queue(Of RtdTable)

    ' Get cached data for a topic
    Friend MustOverride Sub LoadFromCache(ByVal row As RtdRow)

    ' Load the data for a whole table
    Friend MustOverride Sub DoLoad(ByVal table As RtdTable)

    Friend Sub New(ByVal UpdateExcel As UpdateExcelDelegate)

        Worker = New BackgroundWorker
        AddHandler Worker.DoWork, AddressOf Worker_DoWork
        AddHandler Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted

        Me.UpdateExcel = UpdateExcel
    End Sub

    ' Terminate all active and pending background tasks
    Friend Sub ServerTerminate()
        ' Only sets a flag, so a load already in progress runs to its end. Pending tables are
        ' dropped at the next RunNextTask. When nothing is running, no flag is set, so a later
        ' Add is not cancelled.
        If IsRunning Then IsCanceling = True
    End Sub

    ' Add a table to the queue
    Friend Sub Add(ByVal table As RtdTable)
        ' InQueue keeps a table from being queued twice, and a table with a nonzero LastError
        ' is never queued.
        If table.InQueue Then Exit Sub
        If table.LastError <> 0 Then Exit Sub

        If RtdConfiguration.TraceDownload Then
            RtdTrace.WriteLine("{0} added to download queue", table.TableName)
        End If

        table.InQueue = True
        LoadQueue.Enqueue(table)

        ' If worker is already performing some task, just return,
        ' RunNextTask will be invoked when this task completest
        ' If the worker is idle, invoke RunNextTask
        ' Note that the test must be done without interruption
        ' Following the interrupt RunNextTask() will call Worker.RunWorkerAsync, which changes the state
        If Worker.IsBusy Then Exit Sub
        ' BackgroundWorker clears IsBusy before it raises RunWorkerCompleted, so IsRunning is
        ' checked as well. A table added during that gap is left for the completion handler to
        ' dequeue.
        If IsRunning Then Exit Sub
        RunNextTask()

    End Sub

    ' Remove the task from the queue and send it to the worker
    Private Sub RunNextTask()

        ' Cancelling drops every pending table and clears both flags, so a later Add starts
        ' the queue fresh.
        If IsCanceling Then
            IsCanceling = False
            IsRunning = False
            LoadQueue.Clear()

            Exit Sub
        End If

        If LoadQueue.Count = 0 Then
            IsRunning = False
            Exit Sub
        End If

        IsRunning = True

        ' Get the next table from the wait queue
        Dim table As RtdTable = LoadQueue.Dequeue

        ' Do an asynchronous call to the worker thread
        Worker.RunWorkerAsync(table)
    End Sub

    ' Called by worker thread to process the data load request
    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' The table is passed back as the result to the completion handler.
        e.Result = e.Argument
        If e.Argument Is Nothing Then
            Exit Sub
        End If
        Dim table As RtdTable = CType(e.Argument, RtdTable)

        'Actually does the loading
        ' Cleared only after the load, so an Add for this table during its own load is
        ' ignored. A load that throws clears it too, so the table is queued again later.
        Try
            DoLoad(table)
        Finally
            table.InQueue = False
        End Try
        If IsCanceling Then
            ' Marks the result as cancelled, and RunNextTask then clears the queue.
            e.Cancel = True
            Exit Sub
        End If

    End Sub

    ' Called when worker thread terminates. Once a task is completed, it automatically
    ' moves to next task
    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' The next task starts whether this load failed or not.
        RunNextTask()
    End Sub

End Class
