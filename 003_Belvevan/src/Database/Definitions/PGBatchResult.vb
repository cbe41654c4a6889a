' Reads a large query in pages through a PGClient by appending LIMIT/OFFSET to ReadQuery_Query.
' One unstarted task is queued per page, and only the head of the queue is started, so one page
' loads while the current page is read. InitializeBatches builds the queue lazily on the first
' ReadNextRow. MoveToNextBatch waits for each page and starts the next. Item and ToDictionary read
' the current row of the current page. The Stats_* properties and LogProgress report progress from
' Read_CurrentPosition.
Imports System.Diagnostics
Imports System.Threading.Tasks

Namespace Database.Definitions
  Public Class PGBatchResult

    ''' <summary>
    ''' Client, ReadQuery_Query, Read_ResultsPerBatch and Read_TotalResults must be set before the
    ''' first ReadNextRow, because InitializeBatches reads them once to build every page query.
    ''' </summary>
    Public Client As PGClient
    Public ReadQuery_Count As String
    Public ReadQuery_Query As String
    Public Read_ResultsPerBatch As Integer
    Public Read_TotalResults As Integer
    ''' <summary>
    ''' Paging starts at Read_CurrentPosition while Stats_TotalProcessed subtracts
    ''' Read_StartPosition; setting both to the same offset resumes there with the count starting at
    ''' zero.
    ''' </summary>
    Public Read_StartPosition As Integer
    Public Read_CurrentPosition As Integer

    Public Report_StartTime As DateTime
    Private logDate As DateTime
    Private logProcessed As Integer
    Private logStopwatch As New Stopwatch()


    Public ReadOnly Property Stats_TotalProcessed As Integer
      Get
        Return (Read_CurrentPosition - Read_StartPosition)
      End Get
    End Property

    Public ReadOnly Property Stats_CurrentPosition As Integer
      Get
        Return Read_CurrentPosition
      End Get
    End Property

    ''' <summary>
    ''' Example: position 250 of 1000 gives 25.00.
    ''' </summary>
    Public ReadOnly Property Stats_Percentage() As Decimal
      Get
        Return CDec(Math.Round((CDbl(Stats_CurrentPosition) / CDbl(Read_TotalResults)) * 100.0, 2))
      End Get
    End Property

    Public ReadOnly Property Stats_Speed() As String
      Get
        ' Empty until Report_StartTime is set; otherwise 1000 rows over 4 seconds reads "250
        ' rows/sec".
        If Me.Report_StartTime = Nothing Then Return ""
        Dim totalSeconds As Double = (DateTime.UtcNow - Me.Report_StartTime).TotalSeconds
        Return Math.Round((CDbl(Stats_TotalProcessed) / totalSeconds), 2) & " rows/sec"
      End Get
    End Property

    Private PendingBatchesQueue As Queue(Of Threading.Tasks.Task(Of PGResult))
    Private CurrentBatch As PGResult

    ''' <summary>
    ''' True only when no page is still queued and the current page is on its last row, or when no
    ''' page has been loaded yet.
    ''' </summary>
    Public Function IsLastElement() As Boolean

      If Me.PendingBatchesQueue.Count = 0 Then
        If Me.CurrentBatch IsNot Nothing Then
          Return Me.CurrentBatch.IsLastElement()
        Else
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' When the current page is exhausted it swaps in the next page and tries again, so empty pages
    ''' are skipped; it returns False only once the queue is empty.
    ''' </summary>
    Public Function ReadNextRow() As Boolean

      If Me.PendingBatchesQueue Is Nothing Then Me.InitializeBatches()

      If Me.CurrentBatch IsNot Nothing AndAlso Me.CurrentBatch.ReadNextRow() Then
        Me.Read_CurrentPosition += 1
        Return True
      End If

      If Not Me.MoveToNextBatch() Then Return False
      Return ReadNextRow()
    End Function

    ''' <summary>
    ''' Reads and writes go to the current page, so a prior ReadNextRow must have returned True.
    ''' </summary>
    Default Public Property Item(ByVal ColumnName As String) As String
      Get
        Return Me.CurrentBatch.Item(ColumnName)
      End Get
      Set(ByVal value As String)
        Me.CurrentBatch.Item(ColumnName) = value
      End Set
    End Property

    Public Function ToDictionary() As Dictionary(Of String, String)

      Dim results As New Dictionary(Of String, String)()
      For Each column As KeyValuePair(Of String, PGColumn) In Me.CurrentBatch.ColumnMappings
        results.TryAdd(column.Key, Me(column.Key))
      Next

      Return results
    End Function

    ''' <summary>
    ''' The first call gives only "processed of total"; later calls add rows and time since the
    ''' previous call, e.g. 500 rows in 1000 ms gives 2 ms/row. Every call resets that baseline.
    ''' </summary>
    Public Function LogProgress() As String
      Dim response As String

      If Me.logDate = Nothing Then
        response = Me.Stats_TotalProcessed.ToString() & " of " & Me.Read_TotalResults
      Else
        Dim logTotalMS As Long = Me.logStopwatch.ElapsedMilliseconds
        Dim logNumRows As Integer = Me.Read_CurrentPosition - Me.logProcessed

        If logNumRows > 0 Then
          Dim logMSPerRow As Double = Math.Round(logTotalMS / logNumRows, 2)
          response = "+" & logNumRows.ToString() & " | " & Me.Stats_Percentage & "% | " & Me.Stats_TotalProcessed.ToString() & " of " & Me.Read_TotalResults & " | " & logMSPerRow.ToString & " ms/row"
        Else
          response = Me.Stats_TotalProcessed.ToString() & " of " & Me.Read_TotalResults
        End If
      End If

      Me.logDate = DateTime.UtcNow
      Me.logProcessed = Me.Read_CurrentPosition
      Me.logStopwatch.Restart()

      Return response
    End Function

    Private Function MoveToNextBatch() As Boolean
      ' Blocks on the Result of the dequeued task, which was already started, then starts the
      ' following page so it loads while this one is read.
      Dim nextBatchTask As Threading.Tasks.Task(Of PGResult) = If(Me.PendingBatchesQueue IsNot Nothing AndAlso Me.PendingBatchesQueue.Count > 0, Me.PendingBatchesQueue.Dequeue(), Nothing)
      If nextBatchTask Is Nothing Then Return False

      Me.CurrentBatch = nextBatchTask.Result

      If Me.PendingBatchesQueue IsNot Nothing AndAlso Me.PendingBatchesQueue.Count > 0 Then
        Me.PendingBatchesQueue.Peek.Start()
      End If

      Return True
    End Function

    Private Sub InitializeBatches()
      PendingBatchesQueue = New Queue(Of Threading.Tasks.Task(Of PGResult))

      Dim pos As Integer = Me.Read_CurrentPosition
      Dim max As Integer = Me.Read_TotalResults
      ' One query per page from the start offset up to Read_TotalResults inclusive: 100 total at
      ' 50 per page gives offsets 0, 50 and 100.
      For n As Integer = pos To max Step Me.Read_ResultsPerBatch
        Dim query As String = Me.ReadQuery_Query & " LIMIT " & CStr(Me.Read_ResultsPerBatch) & " OFFSET " & n.ToString
        ' query is declared inside the loop, so each lambda keeps its own offset.
        Me.PendingBatchesQueue.Enqueue(New Task(Of PGResult)(Function() Me.Client.Read(query, True, False)))
      Next

      If Me.PendingBatchesQueue IsNot Nothing AndAlso Me.PendingBatchesQueue.Count > 0 Then
        Me.PendingBatchesQueue.Peek.Start()
      End If

    End Sub

  End Class
End Namespace
