' Sends the ASCII query ":Q#" over TCP to a host on one port, or two, reads the replies, and keeps
' a lock-guarded safe/unsafe verdict with the raw text and errors from the latest poll. Start
' launches a background loop that calls TestOnceAsync, waits the poll interval, and repeats until
' Stop cancels it. Each TestOnceAsync queries the primary port, then the secondary port if
' enabled, both through QueryPortAsync. It combines the per-port outcomes with Merge, where Rain
' outranks Safe and Safe outranks Unknown, and then stores the result under _syncRoot. Dispose
' simply calls Stop.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Friend NotInheritable Class RainSensorClient
    Implements IDisposable

    Friend Enum QueryResult
        Unknown
        Safe
        Rain
    End Enum

    Friend Structure TestResult
        Public IsConnected As Boolean
        Public IsSafe As Boolean
        Public RawResponse As String
        Public ErrorText As String
    End Structure

    ''' <summary>
    ''' Being a structure, a Settings value is copied into _settings by the constructor, so changing
    ''' the caller's variable afterwards has no effect on a running client.
    ''' </summary>
    Friend Structure Settings
        Public Host As String
        Public PrimaryPort As Integer
        Public SecondaryPort As Integer
        Public UseSecondaryPort As Boolean
        Public PollIntervalMs As Integer
        Public ConnectTimeoutMs As Integer
        Public ReadTimeoutMs As Integer
    End Structure

    Private ReadOnly _settings As Settings
    ''' <summary>
    ''' Guards the four fields below, which TestOnceAsync writes (on the polling thread when run
    ''' from Start) and the properties read.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    Private _cts As CancellationTokenSource
    Private _pollTask As Task
    ''' <summary>
    ''' Starts False, so the client reports unsafe until a poll yields a Safe verdict.
    ''' </summary>
    Private _isSafe As Boolean = False
    Private _lastRawResponse As String = String.Empty
    Private _lastError As String = "Not connected."
    ''' <summary>
    ''' Date.MinValue means no poll has finished yet.
    ''' </summary>
    Private _lastUpdateUtc As Date = Date.MinValue

    Public Sub New(settings As Settings)
        _settings = settings
    End Sub

    Public ReadOnly Property IsSafe As Boolean
        Get
            SyncLock _syncRoot
                Return _isSafe
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LastRawResponse As String
        Get
            SyncLock _syncRoot
                Return _lastRawResponse
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            SyncLock _syncRoot
                Return _lastError
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LastUpdateUtc As Date
        Get
            SyncLock _syncRoot
                Return _lastUpdateUtc
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        ' A second Start while the loop is running is ignored.
        If _cts IsNot Nothing Then Exit Sub

        _cts = New CancellationTokenSource()
        _pollTask = Task.Run(Function() PollLoopAsync(_cts.Token), _cts.Token)
    End Sub

    Public Sub [Stop]()
        If _cts Is Nothing Then Exit Sub

        ' Cancelling ends the delay between polls, but TestOnceAsync queries with
        ' CancellationToken.None, so a query already in flight runs until its own timeouts expire.
        _cts.Cancel()

        Try
            ' Waits at most 2000 ms and swallows whatever the wait throws; if the loop is still
            ' busy, Stop clears the fields anyway.
            _pollTask?.Wait(2000)
        Catch
        End Try

        _cts.Dispose()
        _cts = Nothing
        _pollTask = Nothing
    End Sub

    ''' <summary>
    ''' Rain wins over everything, then Safe, else Unknown: Safe with Rain gives Rain, Unknown with
    ''' Safe gives Safe, Unknown with Unknown gives Unknown.
    ''' </summary>
    Private Shared Function Merge(currentResult As QueryResult, newResult As QueryResult) As QueryResult
        If currentResult = QueryResult.Rain OrElse newResult = QueryResult.Rain Then Return QueryResult.Rain
        If currentResult = QueryResult.Safe OrElse newResult = QueryResult.Safe Then Return QueryResult.Safe
        Return QueryResult.Unknown
    End Function

    ''' <summary>
    ''' Strips whitespace and control characters and upper-cases the rest, so " :r# " followed by CR
    ''' LF becomes ":R#" and yields Rain. Rain markers are checked first, so a reply holding both
    ''' "#R:" and "#C:" counts as Rain; the C and O markers both mean Safe.
    ''' </summary>
    Private Shared Function ParseReply(raw As String) As QueryResult
        If String.IsNullOrWhiteSpace(raw) Then Return QueryResult.Unknown

        Dim sb As New StringBuilder()
        For Each ch As Char In raw
            If Char.IsControl(ch) OrElse Char.IsWhiteSpace(ch) Then Continue For
            sb.Append(ch)
        Next

        Dim compact = sb.ToString().ToUpperInvariant()

        If compact.Contains("#R:") OrElse compact.Contains(":R#") Then Return QueryResult.Rain
        If compact.Contains("#C:") OrElse compact.Contains(":C#") Then Return QueryResult.Safe
        If compact.Contains("#O:") OrElse compact.Contains(":O#") Then Return QueryResult.Safe

        Return QueryResult.Unknown
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Public Async Function TestOnceAsync() As Task(Of TestResult)
        Dim combinedResult As QueryResult = QueryResult.Unknown
        Dim rawParts As New List(Of String)
        Dim errors As New List(Of String)

        ' CancellationToken.None means Stop never interrupts this query.
        Dim primaryResult = Await QueryPortAsync(_settings.Host, _settings.PrimaryPort, _settings.ConnectTimeoutMs, _settings.ReadTimeoutMs, CancellationToken.None).ConfigureAwait(False)
        Dim secondaryConnected As Boolean = False

        combinedResult = Merge(combinedResult, primaryResult.Result)
        ' Each raw part is tagged with "P" and its port number, so the joined text shows which
        ' port answered what.
        rawParts.Add($"P{_settings.PrimaryPort}:{primaryResult.RawText}")
        If primaryResult.ErrorText <> String.Empty Then errors.Add($"P{_settings.PrimaryPort}:{primaryResult.ErrorText}")

        If _settings.UseSecondaryPort Then
            Dim secondaryResult = Await QueryPortAsync(_settings.Host, _settings.SecondaryPort, _settings.ConnectTimeoutMs, _settings.ReadTimeoutMs, CancellationToken.None).ConfigureAwait(False)
            secondaryConnected = secondaryResult.Connected
            combinedResult = Merge(combinedResult, secondaryResult.Result)
            rawParts.Add($"P{_settings.SecondaryPort}:{secondaryResult.RawText}")
            If secondaryResult.ErrorText <> String.Empty Then errors.Add($"P{_settings.SecondaryPort}:{secondaryResult.ErrorText}")
        End If

        ' Only a merged Safe is safe; Rain and Unknown both count as unsafe. Primary Safe with
        ' secondary Unknown stays Safe, but primary Safe with secondary Rain becomes unsafe.
        Dim finalIsSafe As Boolean = (combinedResult = QueryResult.Safe)
        Dim finalError = If(errors.Count = 0, String.Empty, String.Join(" | ", errors))
        ' Connected if either queried port accepted the connection.
        Dim finalIsConnected = primaryResult.Connected OrElse (_settings.UseSecondaryPort AndAlso secondaryConnected)

        ' Each property takes the lock on its own, so two properties read one after another may
        ' come from different polls.
        SyncLock _syncRoot
            _isSafe = finalIsSafe
            _lastRawResponse = String.Join(" ; ", rawParts)
            _lastError = finalError
            _lastUpdateUtc = Date.UtcNow
        End SyncLock

        Return New TestResult With {
            .IsConnected = finalIsConnected,
            .IsSafe = finalIsSafe,
            .RawResponse = String.Join(" ; ", rawParts),
            .ErrorText = finalError
        }
    End Function

    Private Async Function PollLoopAsync(ct As CancellationToken) As Task
        While Not ct.IsCancellationRequested
            Await TestOnceAsync().ConfigureAwait(False)

            Try
                ' The delay is never under 250 ms: a PollIntervalMs of 100 or of 0 both wait 250
                ' ms.
                Await Task.Delay(Math.Max(250, _settings.PollIntervalMs), ct).ConfigureAwait(False)
            Catch ex As TaskCanceledException
                ' Cancellation during the delay is the normal way the loop ends.
                Exit While
            End Try
        End While
    End Function

    ''' <summary>
    ''' The error text is empty on success.
    ''' </summary>
    Private Shared Async Function QueryPortAsync(host As String, port As Integer, connectTimeoutMs As Integer, readTimeoutMs As Integer, ct As CancellationToken) As Task(Of (Connected As Boolean, Result As QueryResult, RawText As String, ErrorText As String))
        Dim client As New TcpClient()

        Try
            Dim connectTask = client.ConnectAsync(host, port)
            ' The connect attempt is raced against a timer rather than cancelled; when the timer
            ' wins, the Finally block closes the client.
            Dim timeoutTask = Task.Delay(connectTimeoutMs, ct)
            Dim completed = Await Task.WhenAny(connectTask, timeoutTask).ConfigureAwait(False)
            ' A connect that fails quickly, such as a refusal, ends with client.Connected False,
            ' so it is also reported as "connect timeout".
            If completed IsNot connectTask OrElse Not client.Connected Then
                Return (False, QueryResult.Unknown, String.Empty, "connect timeout")
            End If

            Using stream = client.GetStream()
                ' The read loop below does its own timing through DataAvailable and Stopwatch
                ' checks rather than relying on these stream timeouts.
                stream.ReadTimeout = readTimeoutMs
                stream.WriteTimeout = readTimeoutMs

                Dim raw As New StringBuilder()
                Dim finalResult As QueryResult = QueryResult.Unknown

                Dim buffer(255) As Byte
                ' Up to two queries are sent, and raw keeps accumulating, so the second parse sees
                ' the text of both replies.
                For attempt As Integer = 1 To 2
                    Dim queryBytes = Encoding.ASCII.GetBytes(":Q#")
                    Await stream.WriteAsync(queryBytes, 0, queryBytes.Length, ct).ConfigureAwait(False)
                    Await stream.FlushAsync(ct).ConfigureAwait(False)

                    Dim sawData As Boolean = False
                    Dim quietWatch As New Stopwatch()
                    quietWatch.Start()

                    ' Checks for data every 30 ms. Before any data arrives it gives up after
                    ' readTimeoutMs; once data has arrived it stops after 350 ms of silence. With
                    ' readTimeoutMs at 1000, no reply ends the wait after about 1000 ms, while
                    ' data at 100 ms and then nothing ends it at about 450 ms.
                    While Not ct.IsCancellationRequested
                        If stream.DataAvailable Then
                            Dim bytesRead = Await stream.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                            If bytesRead > 0 Then
                                raw.Append(Encoding.ASCII.GetString(buffer, 0, bytesRead))
                                sawData = True
                                quietWatch.Restart()
                            Else
                                ' A zero-byte read means the peer closed the connection.
                                Exit While
                            End If
                        Else
                            If sawData Then
                                If quietWatch.ElapsedMilliseconds >= 350 Then Exit While
                            Else
                                If quietWatch.ElapsedMilliseconds >= readTimeoutMs Then Exit While
                            End If
                            Await Task.Delay(30, ct).ConfigureAwait(False)
                        End If
                    End While

                    ' A recognised reply returns at once, so the second query is only sent when
                    ' the first answer could not be classified.
                    finalResult = ParseReply(raw.ToString())
                    If finalResult <> QueryResult.Unknown Then
                        Return (True, finalResult, raw.ToString(), String.Empty)
                    End If

                    If attempt = 1 Then
                        ' Pauses 200 ms before sending the second query.
                        Await Task.Delay(200, ct).ConfigureAwait(False)
                    End If
                Next

                Dim replyText = raw.ToString()
                finalResult = ParseReply(replyText)

                If finalResult <> QueryResult.Unknown Then
                    Return (True, finalResult, replyText, String.Empty)
                End If

                ' A connection with only whitespace or no text is reported as no reply; any other
                ' unrecognised text is kept and reported as unexpected.
                If String.IsNullOrWhiteSpace(replyText) Then
                    Return (True, QueryResult.Unknown, String.Empty, "connected / no reply")
                End If

                Return (True, QueryResult.Unknown, replyText, "connected / unexpected reply")
            End Using
        Catch ex As Exception
            ' Any exception, including cancellation or a failure after connecting, reports
            ' Connected as False with the exception message.
            Return (False, QueryResult.Unknown, String.Empty, ex.Message)
        Finally
            ' Runs on every path, including the timeout return, so the socket never outlives the
            ' call.
            client.Close()
            client.Dispose()
        End Try
    End Function
End Class
