Namespace Database.Definitions
  ''' <summary>
  ''' Column metadata holder; its fields stay at type defaults until set.
  ''' </summary>
  Public Class PGColumn
    Public ColumnName As String
    Public BaseColumnName As String
    Public Table As String
    Public ID As Integer
    Public DataType As PGColumnType
    Public ColumnSize As Integer
    Public IsUnique As Boolean = False
    Public AllowDBNull As Boolean

    Public Sub New()

    End Sub
  End Class
End Namespace
