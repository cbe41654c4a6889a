' Holds a query result as a flat string array of rows and walks it with a cursor that counts from
' one. ReadNextRow moves CurrentPosition forward, and the name and index indexers read the row
' just before the cursor. Both indexers turn one-based column IDs into zero-based offsets and pass
' them to GetValue. Data, ResultCount, ColumnCount and ColumnMappings must be filled before any
' read.
Namespace Database.Definitions
Public Class PGResult

    Public SQLQuery As String
    'Número de resultados
    Public ResultCount As Integer
    'Número de Columnas de cada resultado
    Public ColumnCount As Integer
    ''Nombres de las columnas
    Public ColumnMappings As Dictionary(Of String, PGColumn)
    Public ColumnMappingsByID As Dictionary(Of Integer, PGColumn)

    'Posición del cursor para el método ReadNextRow
    Public CurrentPosition As Integer = 0
    ''' <summary>
    ''' Row-major layout: row r, column c is stored at ColumnCount*r + c, so with 3 columns row 1,
    ''' column 2 is Data(5).
    ''' </summary>
    Public Data() As String

    ''Resetea el cursor interno
    Public Sub ResetPosition()
        CurrentPosition = 0
    End Sub
    Public Function GetProgressPercentage() As Integer
        If Me.CurrentPosition = 0 OrElse Me.ResultCount = 0 Then
            Return 0
        Else
            ' Example: with the cursor at 3 of 4 rows, CInt(0.75*100) gives 75.
            Return CInt((Me.CurrentPosition / Me.ResultCount) * 100)
        End If
    End Function
    ''' <summary>
    ''' Position 0 means before the first row, so at most ResultCount calls return True before it
    ''' stops.
    ''' </summary>
    Public Function ReadNextRow() As Boolean
        If CurrentPosition < ResultCount Then
            CurrentPosition += 1
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsLastElement() As Boolean
        Return CurrentPosition = ResultCount
    End Function

    ''Acceso a los datos por el nombre de columna
    Default Public Property Item(ColumnName As String) As String
        Get
            If ColumnMappings.ContainsKey(ColumnName) Then
                ' A read by name before any ReadNextRow moves the cursor onto the first row, so
                ' the next ReadNextRow goes to the second row.
                If CurrentPosition = 0 Then ReadNextRow()
                Return GetValue(CurrentPosition - 1, ColumnMappings.Item(ColumnName).ID - 1)
            Else
                Throw New Exception("Column not found: [" & ColumnName & "]" & vbNewLine & vbNewLine & "Available Columns:" & vbNewLine & String.Join(vbNewLine, Me.ColumnMappings.Values.Select(Function(col) String.Format(" - [{0}]", col.ColumnName))) & vbNewLine & "SQL Query: " & Me.SQLQuery)
            End If
        End Get
        Set(value As String)
            GetValue(CurrentPosition - 1, ColumnMappings.Item(ColumnName).ID - 1) = value
        End Set
    End Property

    ''Acceso a los datos por el id de columna
    Default Public ReadOnly Property Item(ColumnIndex As Integer) As String
        Get
            ' Unlike the name indexer, this one does not advance from position 0.
            Return GetValue(CurrentPosition - 1, ColumnIndex - 1)
        End Get
    End Property

    'Accesores de bajo nivel a los datos
    Public Property GetValue(RowIndex As Integer, ColumnIndex As Integer) As String
        Get
            ' For row 0 the product is zero, so both branches give the same offset.
            If RowIndex = 0 Then
                Return Data(ColumnIndex)
            Else
                Return Data((ColumnCount * RowIndex) + ColumnIndex)
            End If
        End Get
        Set(value As String)
            If RowIndex = 0 Then
                Data(ColumnIndex) = value
            Else
                Data((ColumnCount * RowIndex) + ColumnIndex) = value
            End If
        End Set
    End Property

    ''Comprueba si una columna existe en el resultado de la consulta.
    Public Function ColumnExists(ColumnName As String) As Boolean
        Return Me.ColumnMappings.ContainsKey(ColumnName)
    End Function

    Public Function GetValueByColumnName(ColumnName As String) As String
        Return Me.Item(ColumnName)
    End Function

    Public Function ToDictionary() As Dictionary(Of String, String)
        Dim Registro As New Dictionary(Of String, String)
        If Me.ColumnMappings Is Nothing Then Return Registro
        For Each Column In Me.ColumnMappings
            ' Item advances a fresh result to its first row, so a call at position 0 returns that
            ' row.
            Registro(Column.Key) = Me.Item(Column.Key)
        Next
        Return Registro
    End Function


End Class
End Namespace
