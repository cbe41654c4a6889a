' Wraps a paged server report. Filters, variables and sort order are built up in RequestParams.
' ExecuteQueryAsync sends RequestParams through a BelvevanClientC, checks and stores the
' ReportResponse, then calls the derived class's SetDataResponse before setting DataAvailable and
' raising DataUpdated. The SetResponse overloads follow the same path from JSON text, a
' JsonElement or gzip bytes instead of a network call. Paging and refresh read the page counters
' from Response.DataList and re-run the query with the client and session stored by the last
' ExecuteQueryAsync, so one query must have run first. Nothing here creates RequestParams, so it
' must be assigned before any filter or query call.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

''' <summary>
''' Base for a server report whose rows are of type TRow. It holds the request parameters, the last
''' response and the parsed rows, and raises DataUpdated each time new data has been loaded.
''' </summary>
Public MustInherit Class BelvevanReportBase(Of TRow)
    Implements IBelvevanReportBase

    ''' <summary>
    ''' Protected, so only derived report classes create instances; the constructor leaves
    ''' RequestParams unset.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Copied into RequestParams.IsIniCache on every ExecuteQueryAsync call, so a change takes
    ''' effect at the next query.
    ''' </summary>
    Public IsIniCache As Boolean
    ''' <summary>
    ''' Cleared when a query starts and set to the same message that is thrown when the response is
    ''' missing or not Ok, so after a failure it still holds the reason.
    ''' </summary>
    Public AError As String
    ''' <summary>
    ''' Stored by ExecuteQueryAsync and reused by refresh and paging calls.
    ''' </summary>
    Public Session As IUserSession

    Public ID As Guid

    ''' <summary>
    ''' Explicit interface member that exposes the public ID field, since a field cannot implement
    ''' an interface property itself.
    ''' </summary>
    Private ReadOnly Property IBelvevanReportBase_ID As Guid Implements IBelvevanReportBase.ID
        Get
            Return ID
        End Get
    End Property

    Public Title As String

    Public RequestParams As ReportRequestParameters

    ''' <summary>
    ''' Replaced by every query or SetResponse call; the paging properties and Files read from its
    ''' DataList.
    ''' </summary>
    Public Response As ReportResponse


    ''' <summary>
    ''' Raised only after SetDataResponse has run and DataAvailable is True, both from
    ''' ExecuteQueryAsync and from SetResponse, so handlers see the new data.
    ''' </summary>
    Public Event DataUpdated()


    ''' <summary>
    ''' UTC time taken just before the request was sent, assigned only after a successful response;
    ''' the elapsed-time refresh compares against it.
    ''' </summary>
    Public DateOfLastQuery As DateTime

    ''' <summary>
    ''' Set False while a query is in flight and stays False if the query throws.
    ''' </summary>
    Public DataAvailable As Boolean

    Public iscachecompatible As Boolean

    Public Rows As New List(Of TRow)


    Public Sub SetResponse(json As String)
        ' If the root has a "respuesta" property the report is read from inside it, otherwise the
        ' root itself must hold "informe" and "listado".
        Using document As JsonDocument = JsonDocument.Parse(json)
            If document.RootElement.ReadProperty("respuesta").IsNotNull() Then
                SetResponse(document.RootElement.ReadProperty("respuesta"))
            Else
                SetResponse(document.RootElement)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds the response locally from the "informe" and "listado" properties instead of asking
    ''' the client, so none of the HTTP checks of ExecuteQueryAsync run and DateOfLastQuery is left
    ''' unchanged.
    ''' </summary>
    Public Sub SetResponse(jsonDocument As JsonElement)

        Dim jsonInforme As JsonElement
        Dim jsonDatos As JsonElement

        jsonInforme = jsonDocument.ReadProperty("informe")
        jsonDatos = jsonDocument.ReadProperty("listado")
        Dim informe As New BelvevanReportDTO(jsonInforme)
        Dim lista As New BelvevanReportDataDTO(jsonDatos)

        Me.Response = New ReportResponse(Nothing) With {.Report = informe, .DataList = lista}

        ' Runs only after Response is assigned, so the override sees the new response.
        SetDataResponse()


        DataAvailable = True
        RaiseEvent DataUpdated()
    End Sub

    ''' <summary>
    ''' The bytes are gzip-compressed UTF-8 JSON; unlike the string overload this does not look for
    ''' "respuesta", so the root must hold "informe" and "listado" directly.
    ''' </summary>
    Public Sub SetResponseFromBytes(data() As Byte)
        Using document As JsonDocument = JsonDocument.Parse(System.Text.Encoding.UTF8.GetString(data.Gzip_Decompress()))
            SetResponse(document.RootElement)
        End Using
    End Sub

    Public MustOverride ReadOnly Property SectionID As String

    ''' <summary>
    ''' Called each time a new Response has been stored, before DataAvailable and DataUpdated.
    ''' </summary>
    Protected MustOverride Sub SetDataResponse()


    ''' <summary>
    ''' Blocking wrapper: runs the async next-page query on the thread pool and waits for it;
    ''' returns True whenever a next page existed, whether or not it had rows, and query exceptions
    ''' come out wrapped in an AggregateException from Wait.
    ''' </summary>
    Public Function ExecuteQuery_NextPage() As Boolean
        If Me.ExistNextPage Then
            Task.Run(Sub()
                         Me.ExecuteQuery_NextPage_Async().Wait()
                     End Sub).Wait()
            ExecuteQuery_NextPage = True
        Else
            ExecuteQuery_NextPage = False
        End If
    End Function


    ''' <summary>
    ''' All three paging properties return 0 when there is no response or DataList, so before the
    ''' first query ExistNextPage (0 &lt; 0) and ExistPreviousPage are both False.
    ''' </summary>
    Public ReadOnly Property TotalPages As Integer
        Get
            If Me.Response IsNot Nothing AndAlso Me.Response.DataList IsNot Nothing Then
                Return Me.Response.DataList.TotalPages
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property TotalResults As Integer
        Get
            If Me.Response IsNot Nothing AndAlso Me.Response.DataList IsNot Nothing Then
                Return Me.Response.DataList.TotalResults
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property CurrentPage As Integer
        Get
            If Me.Response IsNot Nothing AndAlso Me.Response.DataList IsNot Nothing Then
                Return Me.Response.DataList.CurrentPage
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Example: page 2 of 3 gives True; page 3 of 3 gives False.
    ''' </summary>
    Public ReadOnly Property ExistNextPage As Boolean
        Get
            Return Me.CurrentPage < Me.TotalPages
        End Get
    End Property

    Public ReadOnly Property ExistPreviousPage As Boolean
        Get
            Return Me.CurrentPage > 1
        End Get
    End Property

    ' ============================== Default Properties ================================

    Private _DefaultParameters As ReportRequestParameters
    ''' <summary>
    ''' Filled automatically by the first query while it is still Nothing.
    ''' </summary>
    Public Property DefaultParameters As ReportRequestParameters Implements IBelvevanReportBase.DefaultParameters
        Get
            Return _DefaultParameters
        End Get
        Set(value As ReportRequestParameters)
            _DefaultParameters = value
        End Set
    End Property

    Public Sub SaveCurrentConfigurationAsDefault() Implements IBelvevanReportBase.SaveCurrentConfigurationAsDefault
        ' Stores a new ReportRequestParameters built from RequestParams rather than the same
        ' reference.
        Me.DefaultParameters = New ReportRequestParameters(Me.RequestParams)
    End Sub

    ''' <summary>
    ''' Replaces RequestParams with a new object built from DefaultParameters, so anything added to
    ''' the previous RequestParams object is no longer used by later queries.
    ''' </summary>
    Public Sub LoadDefaultConfiguration() Implements IBelvevanReportBase.LoadDefaultConfiguration
        ' esto funcionará, pero hay que asegurarse de que no se "pierden" los datos actuales
        Me.RequestParams = New ReportRequestParameters(Me.DefaultParameters)
    End Sub

    ' ============================== QUERY Properties ================================

    ' FILTROS
    Public Sub AddVariable(_Key As String, _Value As DateOnly)
        ' Each typed overload turns the value into text before storing it: DateOnly with
        ' ToSQL_Date, Date with ToSQL, Decimal with ToJSON, the others with STR.
        Me.RequestParams.AddVariable(_Key, _Value.ToSQL_Date)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As Boolean)
        Me.RequestParams.AddVariable(_Key, _Value.STR)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As Decimal)
        Me.RequestParams.AddVariable(_Key, _Value.ToJSON)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As Integer)
        Me.RequestParams.AddVariable(_Key, _Value.STR)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As Date)
        Me.RequestParams.AddVariable(_Key, _Value.ToSQL)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As Guid)
        Me.RequestParams.AddVariable(_Key, _Value.STR)
    End Sub
    Public Sub AddVariable(_Key As String, _Value As String)
        Me.RequestParams.AddVariable(_Key, _Value)
    End Sub

    Public Function ContainsFilter(_Key As String) As Boolean
        Return Me.RequestParams.ContainsFilter(_Key)
    End Function

    ''' <summary>
    ''' Overlap test: a record spanning start to end overlaps the range when start &lt;= rangeEnd
    ''' and end &gt;= rangeStart. Example: a record from 5 to 10 March against 8 to 20 March passes
    ''' (5 &lt;= 20, 10 &gt;= 8); one from 1 to 4 March fails because 4 &lt; 8.
    ''' </summary>
    Public Sub AddFilterDateRangeOverlapFilter(startField As String, endField As String, rangeStart As DateOnly, rangeEnd As DateOnly)
        AddFilter(startField, "<=", rangeEnd)
        AddFilter(endField, ">=", rangeStart)
    End Sub

    ''' <summary>
    ''' Goes through AddFilter(DateTime), so both bounds must be UTC; if only rangeStart is not, the
    ''' startField filter is already added when the exception is thrown.
    ''' </summary>
    Public Sub AddFilterDateRangeOverlapFilter(startField As String, endField As String, rangeStart As DateTime, rangeEnd As DateTime)
        AddFilter(startField, "<=", rangeEnd)
        AddFilter(endField, ">=", rangeStart)
    End Sub

    Public Sub AddFilterDateRangeOverlapFilter(startField As String, endField As String, rangeStart As String, rangeEnd As String)
        AddFilter(startField, "<=", rangeEnd)
        AddFilter(endField, ">=", rangeStart)
    End Sub

    ''' <summary>
    ''' Equal bounds collapse to one "=" filter; otherwise two inclusive filters, e.g. 3 to 7 gives
    ''' field &lt;= 7 and field &gt;= 3. Bounds are not reordered, so a start above the end gives
    ''' filters no value satisfies.
    ''' </summary>
    Public Sub AddFilterBetween(field As String, rangeStart As String, rangeEnd As String)
        If rangeStart = rangeEnd Then
            AddFilter(field, "=", rangeStart)
        Else
            AddFilter(field, "<=", rangeEnd)
            AddFilter(field, ">=", rangeStart)
        End If
    End Sub

    Public Sub AddFilterBetween(field As String, rangeStart As Integer, rangeEnd As Integer)
        If rangeStart = rangeEnd Then
            AddFilter(field, "=", rangeStart)
        Else
            AddFilter(field, "<=", rangeEnd)
            AddFilter(field, ">=", rangeStart)
        End If
    End Sub

    Public Sub AddFilterBetween(field As String, rangeStart As Decimal, rangeEnd As Decimal)
        If rangeStart = rangeEnd Then
            AddFilter(field, "=", rangeStart)
        Else
            AddFilter(field, "<=", rangeEnd)
            AddFilter(field, ">=", rangeStart)
        End If
    End Sub

    ''' <summary>
    ''' Bounds are converted with ToSQL_Date and passed as strings, whereas the overlap overload
    ''' passes DateOnly values through unchanged.
    ''' </summary>
    Public Sub AddFilterBetween(field As String, rangeStart As DateOnly, rangeEnd As DateOnly)
        If rangeStart = rangeEnd Then
            AddFilter(field, "=", rangeStart.ToSQL_Date)
        Else
            AddFilter(field, "<=", rangeEnd.ToSQL_Date)
            AddFilter(field, ">=", rangeStart.ToSQL_Date)
        End If
    End Sub


    ''' <summary>
    ''' Passes ToSQL strings, so the UTC check of AddFilter(DateTime) does not run here.
    ''' </summary>
    Public Sub AddFilterBetween(field As String, rangeStart As DateTime, rangeEnd As DateTime)
        If rangeStart = rangeEnd Then
            AddFilter(field, "=", rangeStart.ToSQL)
        Else
            AddFilter(field, "<=", rangeEnd.ToSQL)
            AddFilter(field, ">=", rangeStart.ToSQL)
        End If
    End Sub

    ''' <summary>
    ''' Adds one "=" filter per value on the same key; how they combine is decided by RequestParams.
    ''' An empty array adds nothing.
    ''' </summary>
    Public Sub AddFilterIn(_Key As String, values As Guid())
        For ii As Integer = 0 To values.Length - 1
            Me.RequestParams.AddFilter(_Key, "=", values(ii))
        Next
    End Sub

    Public Sub AddFilterIn(_Key As String, values As Integer())
        For ii As Integer = 0 To values.Length - 1
            Me.RequestParams.AddFilter(_Key, "=", values(ii))
        Next
    End Sub

    ''' <summary>
    ''' String values go to the array overload of RequestParams in a single call rather than as one
    ''' filter each.
    ''' </summary>
    Public Sub AddFilterIn(_Key As String, values As String())
        Me.RequestParams.AddFilter(_Key, values)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, _Value As String)
        Me.RequestParams.AddFilter(_Key, _Operator, _Value)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, _Fecha As DateTime)
        ' Local and Unspecified kinds throw before anything is added.
        If _Fecha.Kind <> DateTimeKind.Utc Then
            Throw New ArgumentException("The provided date must be in UTC format.")
        End If
        Me.RequestParams.AddFilter(_Key, _Operator, _Fecha)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, _value As Decimal)
        Me.RequestParams.AddFilter(_Key, _Operator, _value)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, _value As Double)
        ' CDec throws OverflowException for values outside the Decimal range and for NaN or
        ' infinity.
        Me.RequestParams.AddFilter(_Key, _Operator, CDec(_value))
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, _value As Integer)
        Me.RequestParams.AddFilter(_Key, _Operator, _value)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, value As Boolean)
        Me.RequestParams.AddFilter(_Key, _Operator, value)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, ref As Guid)
        Me.RequestParams.AddFilter(_Key, _Operator, ref)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, ref As DateOnly)
        Me.RequestParams.AddFilter(_Key, _Operator, ref)
    End Sub

    Public Sub AddFilter(_Key As String, _Operator As String, ref As TimeOnly)
        Me.RequestParams.AddFilter(_Key, _Operator, ref)
    End Sub


    ' ORDENACION
    Public Sub AddOrder(_Key As String, _desc As Boolean)
        Me.RequestParams.AddOrder(_Key, _desc)
    End Sub

    Public Sub ApplyLoadingConfiguration(_CFG_Carga As LoadDataReportC) Implements IBelvevanReportBase.ApplyLoadingConfiguration
        Me.RequestParams.ApplyLoadingConfiguration(_CFG_Carga)
    End Sub

    'La prop interna utiliza si o si el dic, para que las consultas al modelo sean eficientes
    Public MaxFechaIA As Date
    Public RowsDic As New Dictionary(Of Guid, TRow)

    Public TokenChanges As Guid

    ''' <summary>
    ''' Every row must implement IReportRow, since DirectCast throws InvalidCastException otherwise;
    ''' an empty list is skipped.
    ''' </summary>
    Public Sub MakeAllStringIntern()
        If Me.Rows.IsNotEmpty Then
            For Each ele As Object In Me.Rows
                DirectCast(ele, IReportRow).MakeAllStringIntern()
            Next
        End If
    End Sub


    Private _belvevanClient As BelvevanClientC
    ''' <summary>
    ''' Shared: every report instance and every TRow gets this same dictionary object from Files
    ''' when its response has no files.
    ''' </summary>
    Private Shared emptyfiles As New Dictionary(Of String, BelvevanFileDTO)

    Public MustOverride Function GetColIDByProperty(prop As String) As String

    Public ReadOnly Property Files As Dictionary(Of String, BelvevanFileDTO)
        Get
            If Me.Response IsNot Nothing AndAlso Me.Response.DataList IsNot Nothing AndAlso Me.Response.DataList.Files IsNot Nothing Then
                Return Me.Response.DataList.Files
            Else
                Return emptyfiles
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same query, run with the client's DefaultSession.
    ''' </summary>
    Public Async Function ExecuteQueryAsync(belvevanClient As BelvevanClientC, page As Integer, Optional resultsPerPage As Integer = 2000, Optional querysearch As String = "", Optional adminMode As Boolean = False, Optional includeFiles As Boolean = False, Optional includeFieldsDetails As Boolean = False) As Task
        Await Me.ExecuteQueryAsync(belvevanClient, belvevanClient.DefaultSession, page, resultsPerPage, querysearch, adminMode, includeFiles, includeFieldsDetails)
    End Function
    ''' <summary>
    ''' Order matters: validate arguments, write paging and search options into RequestParams, clear
    ''' DataAvailable, store the session, snapshot defaults on the first run, send, check the
    ''' response, and only then fill rows, set DataAvailable and raise DataUpdated.
    ''' </summary>
    Public Async Function ExecuteQueryAsync(belvevanClient As BelvevanClientC, _Sesion As IUserSession, page As Integer, Optional resultsPerPage As Integer = 2000, Optional querysearch As String = "", Optional adminMode As Boolean = False, Optional includeFiles As Boolean = False, Optional includeFieldsDetails As Boolean = False) As Task
        ' Stored first, so later refresh and paging calls reuse this client.
        Me._belvevanClient = belvevanClient

        If _Sesion Is Nothing Then
            Throw New ArgumentException("Session argument cannot be null.")
        End If
        If belvevanClient Is Nothing Then
            Throw New ArgumentException("Session Client argument cannot be null.")
        End If
        If belvevanClient.IsConnected = False Then
            Throw New InvalidOperationException("The connection is not open.")
        End If
        If resultsPerPage <= 0 Then
            Throw New ArgumentException("Results per page must be greater than zero.")
        End If
        If page <= 0 Then
            Throw New ArgumentException("Page number must be greater than zero.")
        End If
        If resultsPerPage < 1 Then
            Throw New ArgumentException("Results per page must be greater than zero.")
        End If


        Me.AError = ""
        Me.RequestParams.ResultsPerPage = resultsPerPage
        Me.RequestParams.CurrentPage = page
        Me.RequestParams.IsIniCache = Me.IsIniCache
        Me.RequestParams.QuerySearch = querysearch
        Me.RequestParams.AdminMode = adminMode
        ' Always set True, whatever the caller passed.
        Me.RequestParams.ColumnasGuid = True
        Me.RequestParams.IncludeFiles = includeFiles
        Me.RequestParams.IncludeFieldsDetails = includeFieldsDetails

        Me.DataAvailable = False

        Me.Session = _Sesion

        ' The defaults are taken after this call's paging and search settings were written, so
        ' they include them.
        If Me.DefaultParameters Is Nothing Then
            Call SaveCurrentConfigurationAsDefault()
        End If

        ' Taken before the request, so DateOfLastQuery marks when the query was sent, not when it
        ' returned.
        Dim before As DateTime = DateTime.UtcNow()
        Me.Response = Await _belvevanClient.Report_GetAsync(Me.RequestParams)
        ' Each failure check sets AError and throws, leaving DataAvailable False and
        ' DateOfLastQuery unchanged, while Response keeps the failed response.
        If Me.Response Is Nothing Then
            Me.AError = "No se ha podido recuperar la información. Código de error (E-4227)"
            Throw New Exception(Me.AError)
        End If

        If Me.Response.httpResponseGeneric Is Nothing Then
            Me.AError = "No se ha podido recuperar la información. Código de error (E-4230)"
            Throw New Exception(Me.AError)
        End If

        If Me.Response.httpResponseGeneric.Ok = False Then
            Me.AError = "No se ha podido recuperar la información: " & Me.Response.httpResponseGeneric.Description & ". Código de error (E-44241227)"
            Throw New Exception(Me.AError)
        End If

        Me.DateOfLastQuery = before
        Me.SetDataResponse()
        Me.DataAvailable = True

        RaiseEvent DataUpdated()
        Await Task.CompletedTask
    End Function



    Public Async Function ExecuteUpdateDataAsync() As Task
        ' Re-runs the current page, page size, search and admin mode; Nothing for the two Boolean
        ' options becomes False, so files and field details are not requested.
        Await ExecuteQueryAsync(Me._belvevanClient, Me.Session, Me.RequestParams.CurrentPage, Me.RequestParams.ResultsPerPage, Me.RequestParams.QuerySearch, Me.RequestParams.AdminMode, Nothing, Nothing)
    End Function


    Public Async Function UpdateIfMoreThanXSecondsHaveElapsedAsync(Segundos As Double) As Task

        ' An unset DateOfLastQuery equals the default DateTime, so the data loads until a query
        ' succeeds. Example: with Segundos 30, a query 45 seconds ago triggers a refresh and one
        ' 10 seconds ago does not.
        If Me.DateOfLastQuery = Nothing Then
            Await Me.ExecuteUpdateDataAsync()
        Else
            Dim tiempo As TimeSpan = DateTime.UtcNow - Me.DateOfLastQuery
            If tiempo.TotalSeconds > Segundos Then
                Await Me.ExecuteUpdateDataAsync
            End If
        End If
    End Function

    ''' <summary>
    ''' With no next page it returns without querying; Task.Yield only keeps that return
    ''' asynchronous.
    ''' </summary>
    Public Async Function ExecuteQuery_NextPage_Async() As Task
        If Me.ExistNextPage = False Then
            Await Task.Yield()
            Return
        End If

        ' The page number is advanced before the query, so if the query throws, RequestParams
        ' stays on the new page while Response describes the failed call.
        Me.RequestParams.CurrentPage += 1
        ' Paging keeps the search text and turns off files and field details.
        Await Me.ExecuteQueryAsync(Me._belvevanClient, Me.Session, Me.RequestParams.CurrentPage, Me.RequestParams.ResultsPerPage, Me.RequestParams.QuerySearch, Me.RequestParams.AdminMode)
    End Function

    Public Async Function ExecuteQuery_PreviousPage_Async() As Task
        If Me.ExistPreviousPage = False Then
            Await Task.Yield()
            Return
        End If

        ' Reached only while the current page is above 1.
        Me.RequestParams.CurrentPage -= 1
        Await Me.ExecuteQueryAsync(Me._belvevanClient, Me.Session, Me.RequestParams.CurrentPage, Me.RequestParams.ResultsPerPage, Me.RequestParams.QuerySearch, Me.RequestParams.AdminMode)
    End Function


    ''' <summary>
    ''' True only when a next page existed and SetDataResponse left rows in Rows for it.
    ''' </summary>
    Public Async Function ExecuteQuery_NextPageAsync() As Task(Of Boolean)
        If Me.ExistNextPage Then
            Await Me.ExecuteQuery_NextPage_Async
            Return Me.Rows.IsNotEmpty
        Else
            Return False
        End If
    End Function

End Class
