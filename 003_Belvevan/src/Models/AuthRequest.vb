Namespace Models


  ''' <summary>
  ''' Petición de autenticación.
  ''' </summary>
  Public Class AuthRequest

    ''' <summary>
    ''' Both fields default to empty strings, so an unset value is never Nothing.
    ''' </summary>
    Public Property Email As String = ""


    Public Property Password As String = ""


  End Class
End Namespace
