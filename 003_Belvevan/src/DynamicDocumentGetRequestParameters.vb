''' <summary>
''' The request to run a dynamic document: the values given to its variables, by keyword.
''' </summary>
Public Class DynamicDocumentGetRequestParameters

    Public ReadOnly Property Variables As New Dictionary(Of String, String)

    ''' <summary>Sets the variable, replacing a value given before.</summary>
    Public Sub SetVariableValue(key As String, value As String)
        Variables(key) = value
    End Sub

End Class
