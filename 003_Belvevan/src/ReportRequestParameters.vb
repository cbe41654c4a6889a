''' <summary>
''' The request for one page of a report: which report, the page and its size, the search text,
''' filters (all must hold), order, the report's variables and what to include in the reply.
''' </summary>
Public Class ReportRequestParameters

    Public Property ID As String
    ''' <summary>0 asks for the page size defined on the report.</summary>
    Public Property ResultsPerPage As Integer
    Public Property CurrentPage As Integer = 1
    Public Property QuerySearch As String = ""
    Public Property IsIniCache As Boolean
    Public Property AdminMode As Boolean
    Public Property ColumnasGuid As Boolean
    Public Property IncludeFiles As Boolean
    Public Property IncludeFieldsDetails As Boolean
    ''' <summary>Field to order by, and True for ascending, False for descending.</summary>
    Public Property Order As Dictionary(Of String, Boolean)
    Public Property Expresion As List(Of FilterCondition)
    ''' <summary>Variable name in the report's query, and the value given to it.</summary>
    Public Property Variables As Dictionary(Of String, String)

    Public Sub New(id As String, resultsPerPage As Integer)
        Me.ID = id
        Me.ResultsPerPage = resultsPerPage
    End Sub

    ''' <summary>A copy whose filters, order and variables can change without touching the original.</summary>
    Public Sub New(other As ReportRequestParameters)
        ID = other.ID
        ResultsPerPage = other.ResultsPerPage
        CurrentPage = other.CurrentPage
        QuerySearch = other.QuerySearch
        IsIniCache = other.IsIniCache
        AdminMode = other.AdminMode
        ColumnasGuid = other.ColumnasGuid
        IncludeFiles = other.IncludeFiles
        IncludeFieldsDetails = other.IncludeFieldsDetails
        If other.Order IsNot Nothing Then Order = New Dictionary(Of String, Boolean)(other.Order)
        If other.Expresion IsNot Nothing Then Expresion = New List(Of FilterCondition)(other.Expresion)
        If other.Variables IsNot Nothing Then Variables = New Dictionary(Of String, String)(other.Variables)
    End Sub

    ''' <summary>Sets the variable, replacing a value given before.</summary>
    Public Sub AddVariable(key As String, value As String)
        If Variables Is Nothing Then Variables = New Dictionary(Of String, String)
        Variables(key) = value
    End Sub

    Private Sub Add(condition As FilterCondition)
        If Expresion Is Nothing Then Expresion = New List(Of FilterCondition)
        Expresion.Add(condition)
    End Sub

    Public Sub AddFilter(key As String, op As String, value As String)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As Date)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As Decimal)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As Integer)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As Boolean)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As Guid)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As DateOnly)
        Add(New FilterCondition(key, op, value))
    End Sub

    Public Sub AddFilter(key As String, op As String, value As TimeOnly)
        Add(New FilterCondition(key, op, value))
    End Sub

    ''' <summary>One "=" filter per value, as the other AddFilterIn forms of a report do.</summary>
    Public Sub AddFilter(key As String, values As String())
        For Each v In values
            AddFilter(key, "=", v)
        Next
    End Sub

    Public Function ContainsFilter(key As String) As Boolean
        Return Expresion IsNot Nothing AndAlso Expresion.Any(Function(f) f.Field = key)
    End Function

    ''' <summary>Orders by the field, descending when <paramref name="desc"/> (stored as Order's "ascending" flag).</summary>
    Public Sub AddOrder(key As String, desc As Boolean)
        If Order Is Nothing Then Order = New Dictionary(Of String, Boolean)
        Order(key) = Not desc
    End Sub

    ''' <summary>
    ''' Takes a grid's load request: Top is the page size and Skip picks the page, Sorts replace
    ''' the order, and each of Filters adds its condition (and its second one when joined with And;
    ''' an Or pair keeps only the first, filters here must all hold). Nothing leaves the request as
    ''' it is. The operators go as "=", "&lt;&gt;", "&lt;", "&lt;=", "&gt;", "&gt;=", "*" (contains),
    ''' "=*" (starts with), "*=" (ends with); IsEmpty and IsNotEmpty compare with ""; DoesNotContain
    ''' has no operator here and is left out.
    ''' </summary>
    Public Sub ApplyLoadingConfiguration(cfg As LoadDataReportC)
        If cfg Is Nothing Then Return
        If cfg.Top.HasValue AndAlso cfg.Top.Value > 0 Then ResultsPerPage = cfg.Top.Value
        If cfg.Skip.HasValue AndAlso ResultsPerPage > 0 Then CurrentPage = cfg.Skip.Value \ ResultsPerPage + 1
        If cfg.Sorts IsNot Nothing AndAlso cfg.Sorts.Any() Then
            Order = New Dictionary(Of String, Boolean)
            For Each s In cfg.Sorts
                AddOrder(s.Property, s.ModoDeOrdenado.GetValueOrDefault() = OrderModeE.Descendiente)
            Next
        End If
        If cfg.Filters IsNot Nothing Then
            For Each f In cfg.Filters
                AddDescriptor(f.Property, f.FilterOperator, f.FilterValue)
                If f.LogicalFilterOperator = LogicalOperatorE.And AndAlso f.SecondFilterValue IsNot Nothing Then
                    AddDescriptor(f.Property, f.SecondFilterOperator, f.SecondFilterValue)
                End If
            Next
        End If
    End Sub

    Private Sub AddDescriptor(field As String, fn As FilterFunctionE, value As Object)
        Dim op As String
        Select Case fn
            Case FilterFunctionE.Equals : op = "="
            Case FilterFunctionE.NotEquals : op = "<>"
            Case FilterFunctionE.LessThan : op = "<"
            Case FilterFunctionE.LessThanOrEqualTo : op = "<="
            Case FilterFunctionE.GreaterThan : op = ">"
            Case FilterFunctionE.GreaterThanOrEqualTo : op = ">="
            Case FilterFunctionE.Contains : op = "*"
            Case FilterFunctionE.StartsWith : op = "=*"
            Case FilterFunctionE.EndsWith : op = "*="
            Case FilterFunctionE.IsEmpty
                AddFilter(field, "=", "")
                Return
            Case FilterFunctionE.IsNotEmpty
                AddFilter(field, "<>", "")
                Return
            Case Else
                Return
        End Select
        If value Is Nothing Then Return
        Select Case True
            Case TypeOf value Is Date : AddFilter(field, op, CDate(value))
            Case TypeOf value Is DateOnly : AddFilter(field, op, DirectCast(value, DateOnly))
            Case TypeOf value Is TimeOnly : AddFilter(field, op, DirectCast(value, TimeOnly))
            Case TypeOf value Is Boolean : AddFilter(field, op, CBool(value))
            Case TypeOf value Is Integer : AddFilter(field, op, CInt(value))
            Case TypeOf value Is Decimal, TypeOf value Is Double, TypeOf value Is Single, TypeOf value Is Long : AddFilter(field, op, CDec(value))
            Case TypeOf value Is Guid : AddFilter(field, op, DirectCast(value, Guid))
            Case Else : AddFilter(field, op, value.ToString())
        End Select
    End Sub

End Class
