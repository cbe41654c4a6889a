''' <summary>NtfyClientC against the ntfy stand-in (https://ntfy.example through the stand-in's proxy).</summary>
Public Class NtfyTests

    Private Const Server = "https://ntfy.example"

    ''' <summary>
    ''' Each test gets a topic of its own, so Messages sees only that test's messages and
    ''' Assert.Single is not upset by earlier runs.
    ''' </summary>
    Private Shared Function NewTopic() As String
        Return "avisos-" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>The topic's messages as the server keeps them (GET /{topic}/json).</summary>
    Private Shared Async Function Messages(topic As String) As Task(Of JsonElement())
        Using http As New HttpClient()
            ' The server answers with one JSON object per line. Splitting on line feeds and
            ' dropping empty entries discards the trailing newline before each line is parsed on
            ' its own.
            Dim lines = (Await http.GetStringAsync($"{Server}/{topic}/json")).Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
            Return lines.Select(Function(line) JsonDocument.Parse(line).RootElement).ToArray()
        End Using
    End Function

    <Fact>
    Public Async Function SendsAMessageWithItsPriorityAndActions() As Task
        Dim topic = NewTopic()
        Using ntfy As New NtfyClientC(Server)
            ' NtfyPriority.High is expected to arrive as 4. The view action carries no clear flag,
            ' so it should come back False, while the HTTP action was created with True.
            Dim result = Await ntfy.SendWithActionsAsync(topic, "Copia terminada", "Copias", NtfyPriority.High, {
                NtfyAction.CreateViewAction("Abrir", "https://panel.example/copias"),
                NtfyAction.CreateHttpAction("Repetir", "https://panel.example/api/copias", True)})
            Assert.True(result.IsSuccess, result.ErrorMessage)

            Dim sent = Assert.Single(Await Messages(topic))
            Assert.Equal(result.MessageId, sent.GetProperty("id").GetString())
            Assert.Equal("Copia terminada", sent.GetProperty("message").GetString())
            Assert.Equal("Copias", sent.GetProperty("title").GetString())
            Assert.Equal(4, sent.GetProperty("priority").GetInt32())
            ' Each action is flattened to "action label url clear", so both actions and their
            ' order are checked in one assertion.
            Assert.Equal({"view Abrir https://panel.example/copias False", "http Repetir https://panel.example/api/copias True"},
                         sent.GetProperty("actions").EnumerateArray().Select(Function(a) $"{a.GetProperty("action")} {a.GetProperty("label")} {a.GetProperty("url")} {a.GetProperty("clear").GetBoolean()}"))
        End Using
    End Function

    <Fact>
    Public Async Function SendsAFileAsAnAttachment() As Task
        Dim topic = NewTopic()
        Dim pdf = Encoding.UTF8.GetBytes("%PDF-1.4 informe de marzo")
        Using ntfy As New NtfyClientC(Server)
            Dim result = Await ntfy.SendWithAttachmentAsync(topic, "Informe de marzo", "Informes", pdf, "informe.pdf", "application/pdf", NtfyPriority.Low)
            Assert.True(result.IsSuccess, result.ErrorMessage)
        End Using

        Dim sent = Assert.Single(Await Messages(topic))
        Assert.Equal("Informe de marzo", sent.GetProperty("message").GetString())
        Assert.Equal("Informes", sent.GetProperty("title").GetString())
        ' NtfyPriority.Low is expected to arrive as 2.
        Assert.Equal(2, sent.GetProperty("priority").GetInt32())
        Dim attachment = sent.GetProperty("attachment")
        Assert.Equal("informe.pdf", attachment.GetProperty("name").GetString())
        Assert.Equal("application/pdf", attachment.GetProperty("type").GetString())
        Using http As New HttpClient()
            ' The attachment URL must give back exactly the bytes that were sent, while the
            ' message text stays the caption.
            Assert.Equal(pdf, Await http.GetByteArrayAsync(attachment.GetProperty("url").GetString()))
        End Using
    End Function

    <Fact>
    Public Async Function ReportsTheServersRefusal() As Task
        Using ntfy As New NtfyClientC(Server)
            ' The space in the topic name makes the server refuse it. The client returns a failed
            ' result carrying the status and the server's reason instead of throwing.
            Dim result = Await ntfy.SendAsync("tema no válido", "x")

            Assert.False(result.IsSuccess)
            Assert.StartsWith("HTTP 400: ", result.ErrorMessage)
            Assert.Contains("topic invalid", result.ErrorMessage)
        End Using
    End Function

    <Fact>
    Public Async Function ReportsAServerItCannotReach() As Task
        ' The test relies on nothing answering at this port. It only requires a failed result with
        ' some error message.
        Using ntfy As New NtfyClientC($"http://127.0.0.1:{ClosedPort()}")
            Dim result = Await ntfy.SendAsync(NewTopic(), "x")

            Assert.False(result.IsSuccess)
            Assert.False(String.IsNullOrEmpty(result.ErrorMessage))
        End Using
    End Function

End Class
