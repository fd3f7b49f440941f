''' <summary>
''' Does Excel's part for RenlaLix: creates the server by its ProgId, connects each topic given on
''' the command line and prints its first value, then for the seconds given prints the topics that
''' change after each UpdateNotify, and at the end disconnects every topic and terminates.
''' Usage: RtdHost [--seconds N] topic...   A topic is the RTD strings joined by commas.
''' </summary>
Module Program
    Private ReadOnly Updated As New Threading.AutoResetEvent(False)

    Private Class UpdateEvent
        Implements IRTDUpdateEvent

        Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
            Updated.Set()
        End Sub
    End Class

    Function Main(ByVal args As String()) As Integer
        Dim seconds As Integer = 0
        Dim topics As New List(Of String)
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--seconds" AndAlso i + 1 < args.Length Then
                i += 1
                seconds = Integer.Parse(args(i), CultureInfo.InvariantCulture)
            Else
                topics.Add(args(i))
            End If
            i += 1
        End While

        Dim server As IRtdServer = CType(CreateObject("galtario.rtd"), IRtdServer)
        server.ServerStart(New UpdateEvent)
        For id As Integer = 0 To topics.Count - 1
            ' Excel hands over the strings as a one-dimensional Object array.
            Dim strings As Array = topics(id).Split(","c).Cast(Of Object).ToArray()
            Dim getNewValues As Boolean
            Show(topics(id), server.ConnectData(id, strings, getNewValues))
        Next

        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        While Date.Now < deadline
            If Updated.WaitOne(deadline - Date.Now) Then
                Dim count As Integer
                Dim data As Array = server.RefreshData(count)
                For n As Integer = 0 To count - 1
                    Show(topics(CInt(data.GetValue(0, n))), data.GetValue(1, n))
                Next
            End If
        End While

        For id As Integer = 0 To topics.Count - 1
            server.DisconnectData(id)
        Next
        server.ServerTerminate()
        Return 0
    End Function

    Private Sub Show(ByVal topic As String, ByVal value As Object)
        Console.WriteLine("{0} = {1}", topic, ExcelText(value))
    End Sub

    ''' <summary>
    ''' The text that Excel shows for a value, error values included.
    ''' </summary>
    Private Function ExcelText(ByVal value As Object) As String
        Dim errorValue = TryCast(value, Runtime.InteropServices.ErrorWrapper)
        If errorValue IsNot Nothing Then
            Select Case errorValue.ErrorCode And &HFFFF
                Case 2000 : Return "#NULL!"
                Case 2007 : Return "#DIV/0!"
                Case 2015 : Return "#VALUE!"
                Case 2023 : Return "#REF!"
                Case 2029 : Return "#NAME?"
                Case 2036 : Return "#NUM!"
                Case 2042 : Return "#N/A"
            End Select
        End If
        If TypeOf value Is Date Then
            Dim d As Date = CDate(value)
            Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
End Module
