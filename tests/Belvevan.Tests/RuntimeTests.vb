' Debouncer, SerialQueue, ExpirableValue(Async), BackgroundTaskQueue, the API call log (Logs over
' Serilog) and the ambient session.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.DependencyInjection
Imports Serilog
Imports Serilog.Events

Public Class QueueTests

    <Fact>
    Public Async Function DebouncerRunsOnceAfterTheLastCall() As Task
        ' The debounced action may run on another thread than the test body, so the count is
        ' raised with Interlocked.Increment.
        Dim runs = 0
        Using d As New Debouncer(Function()
                                     Threading.Interlocked.Increment(runs)
                                     Return Task.CompletedTask
                                 End Function, 500)
            ' Five calls 20 ms apart each arrive before the previous one could have fired, so they
            ' are expected to collapse into a single run; the 1200 ms wait that follows has to
            ' outlast the debounce delay of 500.
            For i = 1 To 5
                d.Debounce()
                Await Task.Delay(20)
            Next
            Await Task.Delay(1200)
            Assert.Equal(1, runs)
            ' One more call after the quiet period starts a fresh cycle, so runs goes from 1 to 2
            ' and the debouncer is shown to be reusable after it has fired.
            d.Debounce()
            Await Task.Delay(1200)
            Assert.Equal(2, runs)
        End Using
    End Function

    <Fact>
    Public Async Function SerialQueueRunsInOrderPastAFailure() As Task
        Dim q As New SerialQueue()
        Dim order As New List(Of Integer)
        ' The first item sleeps 100 ms, so if the queue ran items side by side the third would add
        ' 3 before 1; getting {1, 3} shows the third waited its turn.
        Dim first = q.Enqueue(Async Function()
                                  Await Task.Delay(100)
                                  order.Add(1)
                              End Function)
        ' A throwing item sits between the other two; the third still runs afterwards, and the
        ' exception comes out only through this item's own task (checked below).
        Dim failing = q.Enqueue(Sub() Throw New InvalidOperationException("boom"))
        Dim third = q.Enqueue(Function()
                                  order.Add(3)
                                  Return 3
                              End Function)
        ' Enqueue with a Func(Of T) hands the function's result back through the returned task,
        ' here 3.
        Assert.Equal(3, Await third)
        Assert.Equal({1, 3}, order.ToArray())
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() failing)
        Using cts As New Threading.CancellationTokenSource()
            cts.Cancel()
            ' With a token cancelled before Enqueue, the returned task ends in an
            ' OperationCanceledException (ThrowsAnyAsync also accepts derived types such as
            ' TaskCanceledException) and the work never runs, so 4 never reaches order.
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() q.Enqueue(Sub() order.Add(4), cts.Token))
        End Using
        Assert.DoesNotContain(4, order)
    End Function

    <Fact>
    Public Async Function SerialQueueKeepsOrderWhenAQueuedItemIsCancelled() As Task
        Dim q As New SerialQueue()
        Dim gate As New TaskCompletionSource()
        ' The gate keeps the first item running until the test releases it, which holds everything
        ' queued behind it.
        Dim first = q.Enqueue(Function() gate.Task)
        Using cts As New Threading.CancellationTokenSource()
            ' This item is queued with a token that is cancelled while it still waits behind the
            ' gated first item.
            Dim skipped = q.Enqueue(Sub()
                                    End Sub, cts.Token)
            cts.Cancel()
            Dim third = q.Enqueue(Sub()
                                  End Sub)
            ' The pause gives the queue time to go wrong: if cancelling the middle item let the
            ' third run past the still-running first, third would already be complete here.
            Await Task.Delay(100)
            Assert.False(third.IsCompleted)
            ' Once the first item finishes, the third runs and the cancelled item ends Canceled
            ' without running, so dropping it does not disturb the order.
            gate.SetResult()
            Await third
            Assert.True(skipped.IsCanceled)
        End Using
    End Function

    <Fact>
    Public Async Function ExpirableValuesReloadOnlyWhenExpiredOrEmpty() As Task
        Dim calls = 0
        ' The loader shares the calls counter with the second value below; with a lifetime of 60
        ' the second read reuses "v1" and calls stays 1.
        Dim cached As New ExpirableValue(Of String)(Function()
                                                        calls += 1
                                                        Return "v" & calls
                                                    End Function, 60)
        Assert.Equal("v1", cached.GetValue())
        Assert.Equal("v1", cached.GetValue())
        ' A lifetime of 0 makes every read find the value expired; the loader returns Nothing
        ' until calls passes 3.
        Dim expired As New ExpirableValue(Of String)(Function()
                                                         calls += 1
                                                         Return If(calls > 3, "v" & calls, Nothing)
                                                     End Function, 0)
        ' Trace: calls goes from 1 to 2 and then 3, giving Nothing twice, because a Nothing result
        ' is not kept and the next read loads again; then calls is 4 and the read gives "v4".
        Assert.Null(expired.GetValue())
        Assert.Null(expired.GetValue())
        Assert.Equal("v4", expired.GetValue())
        ' After 20 ms the zero-lifetime value is stale, so the next read runs the loader again and
        ' gets "v5".
        Await Task.Delay(20)
        Assert.Equal("v5", expired.GetValue())

        Dim asyncCalls = 0
        ' The async variant keeps the same rule: the second await within the lifetime returns the
        ' cached "a1", so the loader ran only once.
        Dim a As New ExpirableValueAsync(Of String)(Async Function()
                                                         Await Task.Yield()
                                                         asyncCalls += 1
                                                         Return "a" & asyncCalls
                                                     End Function, 60)
        Assert.Equal("a1", Await a.GetValueAsync())
        Assert.Equal("a1", Await a.GetValueAsync())
    End Function

    <Fact>
    Public Async Function BackgroundQueueHandsOutWorkInOrder() As Task
        ' Each item carries a label; ResumenCola counts the queued items per label.
        Dim q As New BackgroundTaskQueue()
        Dim done As New List(Of String)
        q.Enqueue(Function(ct)
                      done.Add("a")
                      Return Task.CompletedTask
                  End Function, "mail")
        q.Enqueue(Function(ct)
                      done.Add("b")
                      Return Task.CompletedTask
                  End Function, "mail")
        q.Enqueue(Function(ct) Task.CompletedTask, "pdf")
        ' Count and the summary reflect items that are enqueued and not yet dequeued: two under
        ' "mail" and one under "pdf".
        Assert.Equal(3, q.Count())
        Dim summary = q.ResumenCola()
        Assert.Equal(2, summary("mail"))
        Assert.Equal(1, summary("pdf"))
        ' DequeueAsync only hands items out; the test runs each refTask itself in dequeue order,
        ' so done shows first-in, first-out order.
        For i = 1 To 3
            Dim item = Await q.DequeueAsync(Threading.CancellationToken.None)
            Await item.refTask(Threading.CancellationToken.None)
        Next
        Assert.Equal({"a", "b"}, done.ToArray())
        ' On an empty queue DequeueAsync waits rather than returning, and the 100 ms token ends
        ' that wait with an OperationCanceledException.
        Using cts As New Threading.CancellationTokenSource(100)
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() q.DequeueAsync(cts.Token))
        End Using
    End Function

End Class

' Not beside ApiClientTests: the events of their calls would reach the logger these tests set.
<Collection("API")>
Public Class ApiLogTests

    ''' <summary>
    ''' The sink keeps every Serilog event in memory so the test can check levels, templates and
    ''' properties directly.
    ''' </summary>
    Private Class ListSink
        Implements Core.ILogEventSink
        Public ReadOnly Events As New List(Of LogEvent)
        Public Sub Emit(e As LogEvent) Implements Core.ILogEventSink.Emit
            Events.Add(e)
        End Sub
    End Class

    <Fact>
    Public Sub LogsEachCallWithItsSecretsMasked()
        Dim sink As New ListSink()
        ' Log.Logger is the process-wide static logger, so the previous one is saved here and put
        ' back in Finally for the tests that run later.
        Dim before = Log.Logger
        ' The Verbose minimum keeps the Debug-level success event from being filtered out before
        ' it reaches the sink.
        Log.Logger = New LoggerConfiguration().MinimumLevel.Verbose().WriteTo.Sink(sink).CreateLogger()
        Try
            ' The send values mix one plain field with three secret-looking keys; the logged copy
            ' should keep the plain value and show five asterisks for each of the three secrets.
            Dim call1 As New BelvevanApiCallLogger.APICallEventC("corr-1") With {
                .StatusCode = 200, .APIFunction = "sesion/iniciar",
                .APISendValues = New Dictionary(Of String, String) From {{"email", "ana@example.com"}, {"UserPassword", "Lt4-secreta"}, {"X_BELVEVAN_APIKEY", "k-123"}, {"contraseña", "x"}}}
            call1.SaveSeriLog()
            ' A 404 with no send values takes the client-error path.
            Dim call2 As New BelvevanApiCallLogger.APICallEventC("corr-2") With {.StatusCode = 404, .APIFunction = "informe"}
            call2.SaveSeriLog()

            ' Single also proves that each SaveSeriLog call wrote only one event with this
            ' template.
            Dim ok = sink.Events.Single(Function(e) e.MessageTemplate.Text.StartsWith("API Call Successful"))
            Assert.Equal(LogEventLevel.Debug, ok.Level)
            ' Args holds the logged copy of the send values, rendered to text so that plain
            ' substring checks work.
            Dim text = ok.Properties("Args").ToString()
            Assert.Contains("ana@example.com", text)
            Assert.DoesNotContain("Lt4-secreta", text)
            Assert.DoesNotContain("k-123", text)
            ' Three matches of the mask pin masking to exactly the three secret keys; the email is
            ' not masked.
            Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches(text, "\*\*\*\*\*").Count)
            ' The caller's own values stay unmasked.
            Assert.Equal("Lt4-secreta", call1.APISendValues("UserPassword"))
            ' The 404 is logged at Error level, against Debug for the 200.
            Assert.Equal(LogEventLevel.Error, sink.Events.Single(Function(e) e.MessageTemplate.Text.Contains("Client Error")).Level)
            ' BeginMeasure times the block it wraps.
            Assert.Equal(2, sink.Events.Where(Function(e) e.Properties.ContainsKey("Measure")).Count())
        Finally
            Log.Logger = before
        End Try
    End Sub

    <Fact>
    Public Async Function TheLogFileHoldsEachEventsValuesAndItsRequestsId() As Task
        Dim before = Log.Logger
        ' A new folder name on every run keeps files from earlier runs out of the lines read back.
        Dim folder = "logs-" & Guid.NewGuid().ToString("N")
        Logs.Initialize(folder & "\log.txt")
        ' Debug level lets the successful call's Debug-level event reach the file.
        Logs.SetLoggingLevel(LogEventLevel.Debug)
        Try
            Await Api.Client().RowsGetAsync(Guid.Parse(SeccionFacturas), False, New RowsRequestParameters())
            ' The same key with a different secret gets a 401, which should be logged as a Client
            ' Error.
            Dim wrongSecret As New BelvevanClientC(New BelvevanClientSettings(EndPoint, Guid.Parse(ApiKey), "otro-secreto"))
            Await wrongSecret.RowsGetAsync(Guid.Parse(SeccionFacturas), False, New RowsRequestParameters())
            ' The anonymous object's property values are expected in the written line (checked at
            ' the end).
            Logs.Debug("texto", New With {.Cliente = "Talleres Norte", .Total = 90})
            ' A bare ApplicationBuilder runs the correlation-id middleware with no server; the
            ' handler logs from inside the request, so its line should carry the request's id
            ' "abc".
            Dim app As New ApplicationBuilder(New ServiceCollection().BuildServiceProvider())
            app.UseCorrelationId()
            app.Run(Function(c)
                        Logs.Warning("en la peticion")
                        Return Task.CompletedTask
                    End Function)
            Dim request As New DefaultHttpContext()
            request.Request.Headers(CorrelationIdMiddleware.HeaderName) = "abc"
            Await app.Build()(request)
        Finally
            ' CloseAndFlush pushes buffered writes to disk before the files are read, and
            ' resetting the level stops Debug output from reaching other tests.
            Log.CloseAndFlush()
            Log.Logger = before
            Logs.SetLoggingLevel(LogEventLevel.Information)
        End Try

        ' Every file in the folder is read, so the lines are found whatever file names the sink
        ' used.
        Dim lines = IO.Directory.GetFiles(IO.Path.Combine(AppContext.BaseDirectory, folder)).SelectMany(AddressOf IO.File.ReadLines).ToList()
        ' Other tests may log at the same time: each line is looked for by what it holds.
        Assert.Contains(lines, Function(l) l.Contains("API Call Successful") AndAlso l.Contains(EndPoint) AndAlso l.Contains("""StatusCode"":200"))
        Assert.Contains(lines, Function(l) l.Contains("Client Error") AndAlso l.Contains(EndPoint) AndAlso l.Contains("""StatusCode"":401"))
        Assert.Contains(lines, Function(l) l.Contains("texto") AndAlso l.Contains("Talleres Norte"))
        Assert.Contains(lines, Function(l) l.Contains("en la peticion") AndAlso l.Contains("abc"))
    End Function

    <Fact>
    Public Sub SessionScopesNestAndReachTheReplies()
        ' Two distinct ids let the nested scope's user be told apart from the outer one.
        Dim ana = Guid.NewGuid(), luis = Guid.NewGuid()
        Assert.Null(BelvevanContext.CurrentSession)
        ' WithUser returns a disposable scope; the inner scope replaces the user while it lives,
        ' and disposing it brings back the outer session.
        Using BelvevanContext.WithUser(ana, "10.0.0.1", Nothing)
            Using BelvevanContext.WithUser(luis)
                Assert.Equal(luis, BelvevanContext.CurrentSession.UserId)
            End Using
            Dim s = BelvevanContext.CurrentSession
            Assert.Equal(ana, s.UserId)
            Assert.Equal("10.0.0.1", s.IP)
            ' A Nothing user agent is read back as an empty string.
            Assert.Equal("", s.UserAgent)
            ' A reply created inside the scope picks up the ambient session; Assert.Same shows it
            ' is the same object, not a copy.
            Dim reply As New HttpResponseGeneric("ping", "{""estado"":{},""respuesta"":{}}", Net.HttpStatusCode.OK, 0)
            Assert.Same(s, reply.Session)
        End Using
        ' Leaving the outer scope clears the session back to Nothing.
        Assert.Null(BelvevanContext.CurrentSession)
    End Sub

End Class
