Imports Belvevan
Imports Belvevan.Auth

''' <summary>
''' Inicio de sesión de la ventana del launcher: pide la licencia al servicio de
''' autenticación y, si la da, la deja guardada con sus datos TCP y como la actual.
''' Lo que salga mal vuelve como mensaje, para pintarlo en la pantalla.
''' </summary>
Public Module Auth

  ''' <summary>
  ''' One client for the whole process, so its limit on attempts counts every sign-in and not just
  ''' the last one.
  ''' </summary>
  Private ReadOnly Cliente As New BelvevanAuthClient()

  Public Async Function IniciarSesionAsync(usuario As String, clave As String) As Task(Of ResultadoLogin)
    Try
      Dim response = Await Cliente.LoginAsync(usuario, clave)
      ' Refused credentials and an account without a licence read the same, as in 'dl login'.
      If response Is Nothing OrElse response.LicSerie.IsEmpty Then
        Return New ResultadoLogin With {.Mensaje = "Usuario o clave incorrectos, o no hay licencia asociada a esta cuenta."}
      End If

      Dim serie = response.LicSerie.Trim()
      ' Use makes it the current licence (creating it if new); an alias given before is kept.
      Dim lic = LicenseService.Use(serie)
      lic.TcpDir = response.TcpDir
      lic.TcpPass = response.TcpPass
      LicenseService.Save(lic)

      Return New ResultadoLogin With {.Correcto = True, .Serie = serie}
    Catch ex As Exception
      ' Validation and the limit on attempts throw with a message meant for the user.
      Return New ResultadoLogin With {.Mensaje = ex.Message}
    End Try
  End Function
End Module
