''' <summary>
''' The request to run a dynamic document: which document, and the values given to its variables,
''' by keyword.
''' </summary>
Public Class DynamicDocumentGetRequestParameters

    Public Property ID As String
    Public ReadOnly Property Variables As New Dictionary(Of String, String)

    Public Sub New(id As String)
        Me.ID = id
    End Sub

    ''' <summary>Sets the variable, replacing a value given before.</summary>
    Public Sub SetVariableValue(key As String, value As String)
        Variables(key) = value
    End Sub

End Class
