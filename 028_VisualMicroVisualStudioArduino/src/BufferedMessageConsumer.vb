' Collects build, upload, status and disassembly messages from any thread and writes them to a
' Visual Studio output pane in batches. Each interface method formats its text, usually with a
' category prefix, and adds it to a shared concurrent queue. A timer fires on a thread-pool thread
' every 100 ms and starts a joinable task. That task switches to the UI thread, drains the queue
' and writes everything in one OutputString call. Dispose stops the timer.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.VisualStudio.Threading

Imports EnvDTE
Imports Visual.Micro.TorneZaAPI.debug

Public Class BufferedMessageConsumer
    Implements IdeMessageConsumer, IDisposable

    ''' <summary>
    ''' Producers may enqueue from any thread, and only the flush removes items, so messages reach
    ''' the pane in first-in, first-out order.
    ''' </summary>
    Private ReadOnly _queue As New ConcurrentQueue(Of String)()
    Private ReadOnly _pane As OutputWindowPane
    Private ReadOnly _timer As System.Threading.Timer

    Public Sub New(pane As OutputWindowPane)
        _pane = pane
        ' A due time of 0 makes the first flush immediate. After that, the pane is written at most
        ' about ten times a second, however many messages arrive.
        _timer = New System.Threading.Timer(AddressOf FlushCallback, Nothing, 0, 100)
    End Sub

    Private Sub Enqueue(msg As String)
        _queue.Enqueue(msg)
    End Sub

    Public Sub compilerMessage(s As String) Implements IdeMessageConsumer.compilerMessage
        Enqueue(s)
    End Sub

    Public Sub compilerFileMessage(s As String) Implements IdeMessageConsumer.compilerFileMessage
        Enqueue(s)
    End Sub

    ''' <summary>
    ''' The file path is accepted but not included in the queued text.
    ''' </summary>
    Public Sub compilerFileMessage(s As String, filePath As String) Implements IdeMessageConsumer.compilerFileMessage
        Enqueue(s)
    End Sub

    Public Sub compilerFileExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.compilerFileExceptionMessage
        ' If re is Nothing, the null-conditional yields an empty message, for example
        ' "CompilerFileException: x ()".
        Enqueue($"CompilerFileException: {s} ({re?.Message})")
    End Sub

    Public Sub statusMessage(s As String) Implements IdeMessageConsumer.statusMessage
        Enqueue($"Status: {s}")
    End Sub

    Public Sub statusMessage(msg As String, highlight As Boolean) Implements IdeMessageConsumer.statusMessage
        Enqueue($"Status: {msg} (Highlight={highlight})")
    End Sub

    Public Sub statusMessage(msg As String, highlight As Boolean, progressState As Boolean) Implements IdeMessageConsumer.statusMessage
        Enqueue($"Status: {msg} (Highlight={highlight}, Progress={progressState})")
    End Sub

    Public Sub statusMessage(msg As String, highlight As Boolean, progressState As Boolean, progressLabel As String, progressAmount As Short, progressTotal As Short) Implements IdeMessageConsumer.statusMessage
        ' For example, ("Uploading", True, False, "Flash", 3, 10) queues "Status: Uploading
        ' (Highlight=True, Progress=False, Flash: 3/10)".
        Enqueue($"Status: {msg} (Highlight={highlight}, Progress={progressState}, {progressLabel}: {progressAmount}/{progressTotal})")
    End Sub

    Public Sub builderMessage(s As String) Implements IdeMessageConsumer.builderMessage
        Enqueue($"Builder: {s}")
    End Sub

    Public Sub builderFolderMessage(s As String, pn As String) Implements IdeMessageConsumer.builderFolderMessage
        Enqueue($"BuilderFolder: {pn}: {s}")
    End Sub

    Public Sub builderFileMessage(s As String, fn As String) Implements IdeMessageConsumer.builderFileMessage
        Enqueue($"BuilderFile: {fn}: {s}")
    End Sub

    Public Sub builderFileExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.builderFileExceptionMessage
        Enqueue($"BuilderFileException: {s} ({re?.Message})")
    End Sub

    Public Sub uploaderMessage(s As String) Implements IdeMessageConsumer.uploaderMessage
        Enqueue($"Uploader: {s}")
    End Sub

    Public Sub uploaderExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.uploaderExceptionMessage
        Enqueue($"UploaderException: {s} ({re?.Message})")
    End Sub

    Public Sub disassemblyViewResult(s As String) Implements IdeMessageConsumer.disassemblyViewResult
        Enqueue($"Disassembly: {s}")
    End Sub

    Public Sub disassemblyViewResult(s As String, fileOrpath As String) Implements IdeMessageConsumer.disassemblyViewResult
        Enqueue($"Disassembly: {fileOrpath}: {s}")
    End Sub

    Private Async Function FlushAsync() As Task
        ' OutputString is called only after this switch to the UI thread. No await follows it, so
        ' each drain-and-write finishes without interleaving with another flush.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        Dim sb As New Text.StringBuilder()
        Dim msg As String = Nothing

        ' Keeps dequeuing until the queue is empty, so messages added during the loop join this
        ' batch.
        While _queue.TryDequeue(msg)
            sb.AppendLine(msg)
        End While

        ' Ticks with nothing queued write nothing to the pane.
        If sb.Length > 0 Then _pane.OutputString(sb.ToString())
    End Function

    Private Sub FlushCallback(state As Object)
        ' The timer callback cannot await, so it hands the flush to the joinable task factory,
        ' which then performs the switch to the UI thread.
        Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.RunAsync(Async Function()
                                                                                   Await FlushAsync()
                                                                               End Function)
    End Sub

    ''' <summary>
    ''' Stops the flush timer so the consumer and its pane can be released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A callback already running when the timer is disposed may still complete one more flush.
        _timer.Dispose()
    End Sub
End Class
