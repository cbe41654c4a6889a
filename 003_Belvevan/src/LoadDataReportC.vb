''' <summary>
''' Plain request objects for loading report data, with paging through nullable Skip and Top and
''' with ordering and filtering either as raw strings or as descriptor lists. Each FilterDescriptorC
''' holds up to two value and operator pairs joined by a logical operator. Each OrdenDescriptorC
''' names a property with an optional sort mode.
''' </summary>
Public Class LoadDataReportC
    Public Skip As Integer?
    Public Top As Integer?
    Public OrderBy As String
    Public Filter As String
    Public Filters As IEnumerable(Of FilterDescriptorC)
    Public Sorts As IEnumerable(Of OrdenDescriptorC)
End Class
Public Class FilterDescriptorC

    Public Property [Property] As String
    Public Property FilterValue As Object
    Public Property FilterOperator As FilterFunctionE
    Public Property SecondFilterValue As Object
    Public Property SecondFilterOperator As FilterFunctionE
    Public Property LogicalFilterOperator As LogicalOperatorE
    Public Sub New(_property As String, _filterValue As Object, _filterOperator As FilterFunctionE, _secondFilterValue As Object, _secondFilterOperator As FilterFunctionE, _logicalFilterOperator As LogicalOperatorE)
        ' When the property name contains a [" marker, only what ParseBetween extracts between ["
        ' and "] is kept, and an empty name skips the check.
        If _property <> "" AndAlso _property.Contains("[""") Then _property = ParseBetween(_property, "[""", """]")
        Me.[Property] = _property
        Me.FilterValue = _filterValue
        Me.FilterOperator = _filterOperator
        Me.SecondFilterValue = _secondFilterValue
        Me.SecondFilterOperator = _secondFilterOperator
        Me.LogicalFilterOperator = _logicalFilterOperator
    End Sub
End Class
Public Class OrdenDescriptorC
    Public Property [Property] As String
    Public Property ModoDeOrdenado As OrderModeE?


    Public Sub New()
    End Sub

    Public Sub New([property] As String, modoDeOrdenado As OrderModeE?)
        Me.[Property] = [property]
        Me.ModoDeOrdenado = modoDeOrdenado
    End Sub


End Class
