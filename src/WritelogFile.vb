Imports System.IO

Module WritelogFile

    Private oStream As FileStream
    Private oListener As TextWriterTraceListener
    Private oStopwatch As New System.Diagnostics.Stopwatch
    Private bEnableTrace As Boolean

    Public Property EnableTrace() As Boolean
        Get
            Return bEnableTrace
        End Get
        Set(ByVal value As Boolean)
            bEnableTrace = value
        End Set
    End Property
    Public Sub StartTrace()
        ' A second StartTrace while the file is open does nothing, so no duplicate listener is
        ' added.
        If oStream Is Nothing Then
            ' OpenOrCreate does not truncate, and writing begins at the start of an existing file.
            oStream = New FileStream(App_Path() & "Data" & slash & "zalreVex" & slash & "zalreVex Debug.txt", FileMode.OpenOrCreate)
            oListener = New TextWriterTraceListener(oStream)
            Trace.Listeners.Add(oListener)
            oStopwatch.Start()
        End If
    End Sub

    Public Sub StopTrace()
        If oStream Is Nothing Then Exit Sub
        Trace.Flush()
        Trace.Listeners.Remove(oListener)
        oStream.Close()
        oStream = Nothing
        ' Reset stops the stopwatch and zeroes it, so a later StartTrace counts from 0 again.
        oStopwatch.Reset()
    End Sub

    Public Sub WriteTrace(ByVal sData As String)
        ' Each line holds the local time, the milliseconds since StartTrace and the text,
        ' separated by tabs. Flushing after every line puts it in the file at once.
        Trace.WriteLine(CStr(Now) & vbTab & CStr(oStopwatch.ElapsedMilliseconds) & vbTab & "| " & sData)
        Trace.Flush()
    End Sub

    Private Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
End Module
