Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Threading

' The tests share AppUtil's keys and one thread, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test bodies on one thread, whose dispatcher AppUtil's timers belong to, and reads the key
''' events that the user32 stand-in (stubs/user32.c) writes to USER32_KEY_LOG.
''' </summary>
Friend Module KeyLog
    Private ReadOnly LogPath As String = Path.Combine(Path.GetTempPath(), "user32-keys-" & Process.GetCurrentProcess().Id & ".log")
    Private ReadOnly Work As BlockingCollection(Of Action) = StartWorker()

    Private Function StartWorker() As BlockingCollection(Of Action)
        Environment.SetEnvironmentVariable("USER32_KEY_LOG", LogPath)
        Dim queue As New BlockingCollection(Of Action)()
        Dim worker As New Thread(Sub()
                                     For Each body In queue.GetConsumingEnumerable()
                                         body()
                                     Next
                                 End Sub) With {.IsBackground = True}
        worker.Start()
        Return queue
    End Function

    ''' <summary>Runs body on the test thread, starting from an empty log.</summary>
    Sub OnDispatcher(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             File.Delete(LogPath)
                             body()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         End Try
                         done.Set()
                     End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>The events logged so far, such as "down 16" and "up 16".</summary>
    Function Events() As String()
        If Not File.Exists(LogPath) Then Return New String() {}
        Return File.ReadAllLines(LogPath)
    End Function

    Function Presses(key As SendKey.VirtualKeys) As Integer
        Return Events().Count(Function(line) line = "down " & CInt(key))
    End Function

    ''' <summary>Lets the dispatcher run its timers for the given time.</summary>
    Sub Pump(milliseconds As Integer)
        Dim frame As New DispatcherFrame()
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(milliseconds)}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   frame.Continue = False
                               End Sub
        timer.Start()
        Dispatcher.PushFrame(frame)
    End Sub
End Module
