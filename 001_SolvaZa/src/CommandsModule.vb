' Routes the first command-line word to one of nine launcher commands that manage saved licenses,
' local program files, a Windows Defender exclusion and launcher updates. IsCommand checks a word
' against KnownCommands, and Dispatch maps the lowercased first argument to its handler; these two
' lists must stay in step. Each handler prints its own console output and returns True on every
' path, so True means the word was handled, not that the action succeeded. License changes go
' through LicenseService (Use, Find, Save, Forget, ForgetAll), and EnsureAlias then asks for a
' name when the stored license has none.
Imports System.IO

Imports Belvevan
Imports Belvevan.Auth

Namespace SolvaZa
    ''' <summary>
    '''     Gestor de los comandos del launcher.
    '''     
    '''     El launcher solo implementa unos pocos comandos
    '''     
    '''     ══╣  En el launcher
    '''     ──  dl                  Abre el programa con la licencia que haya activa
    '''     ──  dl help            Muestra tabla con todos los comandos
    '''     ──  dl login           Inicia sesión y pide el usuario y la clave de Belvevan
    '''     ──  dl list            Lista las licencias guardadas
    '''     ──  dl forget          Permite el olvido de una licencia guardada
    '''     ──  dl explorer        Abre la carpeta del programa
    '''     ──  dl connect <lic>   Conecta una licencia por su serie
    '''     ──  dl clean           Elimina los archivos descargados en local del programa
    '''     ──  dl defender        Añade una exclusión en Windows Defender
    '''     ──  dl update          Actualización del launcher
    ''' </summary>
    Public Module CommandsModule


        ''' <summary>
        '''     Lista de comandos del launcher. Si un comando no está en esta lista no
        '''     se considera un comando; pase lo que pase se intentará ejecutar la licencia
        '''     con el nombre que se proporcionó.
        ''' </summary>
        Private ReadOnly KnownCommands As String() =
                {
                    "help",
                    "login",
                    "connect",
                    "list",
                    "forget",
                    "explorer",
                    "clean",
                    "update",
                    "defender"
                }

        ''' <summary>
        ''' Lowercases with the invariant culture before the exact, case-sensitive array lookup, so
        ''' "HELP" and "Help" both count as commands; a Nothing argument throws at ToLowerInvariant.
        ''' A word listed here with no matching Case in Dispatch would reach Case Else and return
        ''' False.
        ''' </summary>
        Public Function IsCommand(arg As String) As Boolean
            Return KnownCommands.Contains(arg.ToLowerInvariant())
        End Function

#Region " Comandos "

        ''' <summary>
        '''     defender
        '''     Trata de agregar una exclusión en Windows Defender
        ''' </summary>
        Private Function DefenderCommand() As Boolean
            ' Returns True whatever ForceReapply does, so the command always counts as handled.
            DefenderExclusion.ForceReapply()
            Return True
        End Function

        ''' <summary>
        '''     help
        '''     Ayuda
        ''' </summary>
        Private Sub ShowHelp()
            ConsoleUI.Section("CÓMO SE USA")
            ConsoleUI.Muted("dl <comando>           Ejecutar un comando")
            ConsoleUI.Muted("dl                     Abrir Belvevan con la licencia actual")
            ConsoleUI.Muted("dl <licencia>          Abrir Belvevan con una licencia concreta")

            ConsoleUI.Section("COMANDOS")
            WriteCommandRow("login", "Iniciar sesión con usuario y contraseña")
            WriteCommandRow("connect <lic>", "Guardar una licencia sin abrir Belvevan")
            WriteCommandRow("list", "Ver las licencias guardadas en este equipo")
            WriteCommandRow("forget", "Olvidar una licencia guardada")
            WriteCommandRow("explorer", "Abrir la carpeta donde vive Belvevan")
            WriteCommandRow("clean", "Borrar los archivos descargados y volver a instalar")
            WriteCommandRow("update", "Comprobar si hay una version nueva del launcher")
            WriteCommandRow("defender", "Excluir Belvevan de Windows Defender (pide admin)")
            WriteCommandRow("help", "Ver esta ayuda")

            ConsoleUI.Section("EJEMPLOS")
            ConsoleUI.Muted("dl login")
            ConsoleUI.Muted("dl connect AB1234")
            ConsoleUI.Muted("dl explorer")

            Console.WriteLine()
        End Sub

        ''' <summary>
        '''     WriteCommandRow
        '''     Formatea las líneas del comando help
        ''' </summary>
        Private Sub WriteCommandRow(name As String, desc As String)
            ' PadRight(18) pads only the plain name, before the colour codes are added, so the
            ' descriptions line up in one column; "connect <lic>" (13 characters) gets 5 spaces of
            ' padding. A name longer than 18 characters is not cut and pushes its description to
            ' the right.
            Console.WriteLine("  " + ConsoleUI.FgBrandCyan + name.PadRight(18) + ConsoleUI.Reset + " " + desc)
        End Sub

        ''' <summary>
        '''     ConnectLicense
        '''     Permite conectar una licencia sin necesidad de iniciar sesión
        ''' </summary>
        Private Function ConnectLicense(args As String()) As Boolean
            ' args(0) is the command word and args(1) the serial; OrElse short-circuits, so
            ' args(1) is never read when only the command was given. A missing serial prints an
            ' error but still returns True, because the command itself was recognised.
            If args.Length < 2 OrElse args(1).IsEmpty Then
                ConsoleUI.Section("GUARDAR LICENCIA")
                ConsoleUI.Danger("Te falta escribir la licencia. Ejemplo: dl connect AB1234")
                Return True
            End If
            ' Trimming means " AB1234 " is stored and reported as "AB1234".
            Dim serie = args(1).Trim()
            LicenseService.Use(serie)
            ConsoleUI.Section("GUARDAR LICENCIA")
            ConsoleUI.Success($"Licencia {serie} guardada")
            ' Runs after Use because EnsureAlias looks the serial up through Find and prompts only
            ' when that license exists and has no label.
            EnsureAlias(serie)
            ConsoleUI.Muted("Ya puedes abrir Belvevan con 'dl' sin poner la licencia.")
            Return True
        End Function

        ''' <summary>
        '''     ListLicenses
        '''     Permite listar las licencias conectadas en el programa
        ''' </summary>
        Private Function ListLicenses() As Boolean
            ConsoleUI.Section("TUS LICENCIAS")

            ' Current may be Nothing when no default is set; the loop below checks for that before
            ' comparing serials.
            Dim current = LicenseService.Current()
            Dim licenses = LicenseService.List()

            If licenses.Count = 0 Then
                ConsoleUI.Muted("Todavía no hay ninguna licencia guardada.")
                Console.WriteLine()
                ConsoleUI.Muted("Puedes usar:")
                ConsoleUI.Muted("  dl login            para iniciar sesión")
                ConsoleUI.Muted("  dl connect <lic>    para guardar una licencia que ya tengas")
                Return True
            End If

            ' Menú interactivo: muestra las licencias y permite elegir con el cursor
            ' cuál dejar como predeterminada en un solo paso.
            ConsoleUI.Muted("Usa ↑↓ para moverte y Enter para elegir cuál usar por defecto.")
            Console.WriteLine()

            Dim items As New List(Of ConsoleUI.MenuItem)()
            ' Starts the cursor on the first row when no license matches the current one.
            Dim currentDefaultIndex = 0
            For i = 0 To licenses.Count - 1
                Dim lic = licenses(i)
                Dim displayText = lic.Serie + "  " + ConsoleUI.FgGray + lic.Label + ConsoleUI.Reset
                Dim badge As String = Nothing
                ' Serials are compared without regard to case; if several entries matched, the
                ' last one would take the badge and the starting cursor.
                If current IsNot Nothing AndAlso String.Equals(lic.Serie, current.Serie, StringComparison.OrdinalIgnoreCase) Then
                    badge = "(actual)"
                    currentDefaultIndex = i
                End If
                items.Add(New ConsoleUI.MenuItem(displayText, badge))
            Next

            ' Items were added in the same order as licenses, so the returned index points
            ' directly into licenses; a negative index is treated as cancellation.
            Dim selectedIndex = ConsoleUI.SelectFromMenu("¿Cuál quieres usar por defecto?", items, currentDefaultIndex)
            If selectedIndex < 0 Then
                ConsoleUI.Muted("Cancelado.")
                Return True
            End If

            Dim selected = licenses(selectedIndex)
            ' Makes the chosen serial the default even when it already was, then offers an alias
            ' if it still has none.
            LicenseService.Use(selected.Serie)
            EnsureAlias(selected.Serie)
            ConsoleUI.Success($"Predeterminada: {selected.Serie} · {selected.Label}")
            ConsoleUI.Muted("Ejecuta 'dl' para abrir Belvevan con ella.")
            Return True
        End Function

        ''' <summary>
        '''     EnsureAlias
        '''     Permite asignar un alias cuando no se tiene y es una nueva licencia
        ''' </summary>
        Public Sub EnsureAlias(serie As String)
            ' Returns without prompting when the serial isn't found or already has a label, so a
            ' license that has a name is never asked again.
            Dim lic = LicenseService.Find(serie)
            If lic Is Nothing OrElse lic.HasLabel Then Return

            Console.WriteLine()
            ConsoleUI.Muted($"La licencia {serie} no tiene nombre. Ponle un alias para reconocerla.")
            Dim input = ConsoleUI.PromptLine("Alias:   ")

            ' Empty input saves nothing, so the license stays unnamed and the prompt appears again
            ' the next time EnsureAlias runs for it.
            If input.IsEmpty Then Return
            lic.Alias = input
            LicenseService.Save(lic)

            ConsoleUI.Success($"Guardado como '{input}'")
        End Sub

        ''' <summary>
        '''     ChangeAlias
        '''     Permite cambiar el alias de una licencia
        ''' </summary>
        Public Sub ChangeAlias(lic As License)
            If lic Is Nothing Then Return

            Console.WriteLine()
            ' Shows a dash when the license has no label, so the prompt line always has a value to
            ' display.
            Dim currentLabel = If(lic.HasLabel, lic.Alias, "—")
            ConsoleUI.Info($"Licencia {ConsoleUI.FgBrandCyan}{lic.Serie}{ConsoleUI.Reset} · Alias actual: {currentLabel}")
            Dim input = ConsoleUI.PromptLine("Nuevo alias:")

            If input.IsEmpty Then
                ConsoleUI.Muted("Sin cambios.")
                Console.WriteLine()
                Return
            End If

            lic.Alias = input
            LicenseService.Save(lic)
            ConsoleUI.Success($"Alias actualizado a '{input}'")
            Console.WriteLine()
        End Sub

        ''' <summary>
        '''     Borra del registro una licencia tras pedir confirmación
        ''' </summary>
        Public Function ConfirmAndForget(target As License, current As License) As Boolean
            ' Returns True only after Forget completes; a Nothing target, a declined confirmation
            ' or an exception from Forget all give False.
            If target Is Nothing Then Return False

            Console.WriteLine()
            Dim wasDefault = current IsNot Nothing AndAlso String.Equals(target.Serie, current.Serie, StringComparison.OrdinalIgnoreCase)
            ' The data directory and the default status are checked before anything is removed, so
            ' the warnings describe the state as it was before Forget runs.
            Dim orgDir As String = Paths.OrganizationDirectory(target.Serie)
            Dim hasData As Boolean = Directory.Exists(orgDir)

            ConsoleUI.Warn($"Vas a olvidar {target.Serie} ({target.Label})")
            If hasData Then ConsoleUI.Muted($"  Se borrarán también los datos locales en: {orgDir}")
            If wasDefault Then ConsoleUI.Muted("  Era la predeterminada (tendrás que elegir otra la próxima vez).")

            If Not ConsoleUI.Confirm("¿Seguro?") Then
                ConsoleUI.Muted("No se ha borrado nada.")
                Console.WriteLine()
                Return False
            End If

            Try
                LicenseService.Forget(target.Serie)
                ConsoleUI.Success($"Licencia {target.Serie} olvidada")
                Console.WriteLine()
                Return True
            Catch ex As Exception
                ConsoleUI.Danger($"No se ha podido olvidar: {ex.Message}")
                Console.WriteLine()
                Return False
            End Try
        End Function

        ''' <summary>
        '''     forget [serie]
        '''     Permite olvidar una licencia. Si no se especifica cuál, muestra el menú de flechas
        '''     para que el usuario elija; pide también una última confirmación explícita.
        ''' </summary>
        Private Function ForgetLicense(args As String()) As Boolean
            ConsoleUI.Section("OLVIDAR LICENCIA")

            Dim current = LicenseService.Current()
            Dim licenses = LicenseService.List()

            If licenses.Count = 0 Then
                ConsoleUI.Muted("No hay licencias guardadas.")
                Return True
            End If

            ' Apunta a objetivo
            Dim target As License
            ' With an explicit serial the menu is skipped; an unknown serial stops here and the
            ' user is pointed to 'dl list'.
            If args.Length >= 2 AndAlso args(1).IsNotEmpty Then
                Dim serie = args(1).Trim()
                target = LicenseService.Find(serie)
                If target Is Nothing Then
                    ConsoleUI.Danger($"No tengo guardada la licencia '{serie}'.")
                    ConsoleUI.Muted("Ejecuta 'dl list' para ver las que hay.")
                    Return True
                End If
            Else
                ConsoleUI.Muted("Usa ↑↓ para moverte y Enter para elegir cuál olvidar.")
                Console.WriteLine()

                Dim items As New List(Of ConsoleUI.MenuItem)()
                For Each lic In licenses
                    Dim displayText = lic.Serie + "  " + ConsoleUI.FgGray + lic.Label + ConsoleUI.Reset
                    items.Add(New ConsoleUI.MenuItem(displayText, Nothing))
                Next

                ' Unlike the list menu, the cursor always starts on the first row and no license
                ' is marked as the current one.
                Dim selectedIndex = ConsoleUI.SelectFromMenu("¿Cuál quieres olvidar?", items, 0)
                If selectedIndex < 0 Then
                    ConsoleUI.Muted("Cancelado.")
                    Return True
                End If
                target = licenses(selectedIndex)
            End If

            ' The True or False from ConfirmAndForget is not used; the command returns True either
            ' way.
            ConfirmAndForget(target, current)
            Return True
        End Function

        ''' <summary>
        '''     explorer
        '''     Permite ver la ruta del programa en el explorador de archivos
        ''' </summary>
        Private Function OpenExplorer() As Boolean
            ConsoleUI.Section("ABRIR CARPETA")
            Try
                ' Creates the folder first so Explorer always has an existing path to open.
                If Not Directory.Exists(Paths.DesktopRoot) Then Directory.CreateDirectory(Paths.DesktopRoot)
                ' The path is wrapped in quotes so a folder name containing spaces reaches
                ' explorer.exe as a single argument.
                Process.Start(New ProcessStartInfo("explorer.exe", $"""{Paths.DesktopRoot}""") With {.UseShellExecute = True})
                ConsoleUI.Success($"Se ha abierto: {Paths.DesktopRoot}")
            Catch ex As Exception
                ConsoleUI.Danger($"No se ha podido abrir la carpeta: {ex.Message}")
            End Try
            Return True
        End Function

        ''' <summary>
        '''     clean
        '''     Borra los archivos descargados del programa y olvida las licencias guardadas
        ''' </summary>
        Private Function CleanAll() As Boolean
            ConsoleUI.Section("BORRAR ARCHIVOS")

            ' Everything is measured before asking for confirmation, and a summary line is added
            ' only for the parts that exist.
            Dim hasFiles As Boolean = Directory.Exists(Paths.DesktopRoot)
            Dim hasOrganization As Boolean = Directory.Exists(Paths.OrganizationRoot)
            Dim licenseCount As Integer = LicenseService.List().Count

            Dim lines As New List(Of String)
            If hasFiles Then
                Dim sizeBytes = TotalSizeBytes(Paths.DesktopRoot)
                ' Each immediate subfolder of DesktopRoot is counted as one program version.
                Dim versions = Directory.EnumerateDirectories(Paths.DesktopRoot).Count()
                lines.Add($"{ConsoleUI.FgBrandYellow}Programa {ConsoleUI.Reset}{ConsoleUI.FgGray}{versions} versión(es) · {HumanBytes(sizeBytes)}{ConsoleUI.Reset}")
            End If
            If hasOrganization Then
                Dim sizeBytes = TotalSizeBytes(Paths.OrganizationRoot)
                Dim orgs = Directory.EnumerateDirectories(Paths.OrganizationRoot).Count()
                lines.Add($"{ConsoleUI.FgBrandYellow}Datos    {ConsoleUI.Reset}{ConsoleUI.FgGray}{orgs} licencia(s) · {HumanBytes(sizeBytes)}{ConsoleUI.Reset}")
            End If
            If licenseCount > 0 Then
                lines.Add($"{ConsoleUI.FgBrandYellow}Licencias{ConsoleUI.Reset} {ConsoleUI.FgGray}{licenseCount} guardada(s){ConsoleUI.Reset}")
            End If

            ' When nothing is found, the command returns before the confirmation prompt.
            If lines.Count = 0 Then
                ConsoleUI.Muted("No hay nada que borrar.")
                Return True
            End If

            ConsoleUI.Box(lines)
            ConsoleUI.Muted("Se borrará todo. La próxima vez tendrás que iniciar sesión otra vez.")
            Console.WriteLine()

            If Not ConsoleUI.Confirm("¿Seguro que quieres borrarlo?") Then
                ConsoleUI.Muted("No se ha borrado nada.")
                Return True
            End If

            Using sp = ConsoleUI.Spinner("Borrando archivos...")
                Try
                    ' Only DesktopRoot is deleted directly, and only when it existed at the
                    ' earlier check; ForgetAll runs after it in the same Try, so a failed delete
                    ' skips ForgetAll and the spinner shows the error instead.
                    If hasFiles Then Directory.Delete(Paths.DesktopRoot, True)
                    LicenseService.ForgetAll()
                    sp.Done("Listo, archivos borrados")
                Catch ex As Exception
                    sp.Fail($"No se han podido borrar: {ex.Message}")
                End Try
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Any exception while listing or measuring files makes the whole tree report 0 instead of
        ''' a partial total, so the size is only a rough guide for the summary box.
        ''' </summary>
        Private Function TotalSizeBytes(dir As String) As Long
            Try
                Return Directory.EnumerateFiles(dir, "*", SearchOption.AllDirectories).Sum(Function(f) (New FileInfo(f)).Length)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Uses 1024-based units with one decimal below a gigabyte and two from there up, for
        ''' example 1536 gives "1.5 KB", 1048576 gives "1 MB" because the "0.#" format drops a zero
        ''' decimal, and 5368709120 gives "5 GB".
        ''' </summary>
        Public Function HumanBytes(bytes As Long) As String
            If bytes < 1024 Then Return $"{bytes} B"
            If bytes < 1024 * 1024 Then Return $"{bytes / 1024.0:0.#} KB"
            If bytes < 1024 * 1024 * 1024 Then Return $"{bytes / (1024.0 * 1024):0.#} MB"
            Return $"{bytes / (1024.0 * 1024 * 1024):0.##} GB"
        End Function

#End Region

        ''' <summary>
        '''     login
        ''' </summary>
        Private Async Function LoginAsync() As Task(Of Boolean)
            ' The serial returned by the interactive login is discarded; the command reports True
            ' whether or not login worked.
            Await LoginInteractiveAsync()
            Return True
        End Function

        ''' <summary>
        '''     Pide alias, usuario y clave, llama al servidor y guarda la licencia
        '''     resultante.
        ''' </summary>
        ''' <returns>Número de serie si ha tenido éxito o cadena vacía en caso de fallo/cancelación.</returns>
        Public Async Function LoginInteractiveAsync() As Task(Of String)
            ConsoleUI.Section("INICIAR SESIÓN")
            ConsoleUI.Muted("Introduce tus datos de acceso a Belvevan.")
            Console.WriteLine()

            ' All three inputs are collected before any network call, and an empty answer at any
            ' step stops with an empty result without contacting the server.
            Dim [alias] = ConsoleUI.PromptLine("Alias:   ")
            If [alias].IsEmpty Then
                ConsoleUI.Danger("No has introducido un alias.")
                Return ""
            End If

            Dim user = ConsoleUI.PromptLine("Usuario: ")
            If user.IsEmpty Then
                ConsoleUI.Danger("No has introducido un usuario.")
                Return ""
            End If

            Dim pass = ConsoleUI.PromptPassword("Clave:   ")
            If pass.IsEmpty Then
                ConsoleUI.Danger("No has introducido una clave.")
                Return ""
            End If

            Console.WriteLine()
            Using sp = ConsoleUI.Spinner("Verificando credenciales...")
                Try
                    ' A new client is created for each attempt, and any exception from the call or
                    ' from saving ends in the spinner's failure message and an empty result.
                    Dim auth = New BelvevanAuthClient()
                    Dim response = Await auth.LoginAsync(user, pass)
                    ' A Nothing response and a response without a serial are both treated as bad
                    ' credentials or an account with no license.
                    If response Is Nothing OrElse response.LicSerie.IsEmpty Then
                        sp.Fail("Usuario o clave incorrectos, o no hay licencia asociada a esta cuenta")
                        Return ""
                    End If

                    Dim serie = response.LicSerie.Trim()
                    ' Use returns the license object for the serial; the alias and the TCP values
                    ' from the response are set on it, and Save is called only after all three
                    ' fields are assigned.
                    Dim lic = LicenseService.Use(serie)
                    lic.Alias = [alias]
                    lic.TcpDir = response.TcpDir
                    lic.TcpPass = response.TcpPass
                    LicenseService.Save(lic)

                    sp.Done($"Bienvenido {[alias]}")
                    ConsoleUI.Success($"Licencia {serie} guardada")

                    ' Returning from inside Using still disposes the spinner, after Done or Fail
                    ' has set its final message.
                    Return serie
                Catch ex As Exception
                    sp.Fail($"No se ha podido iniciar sesión: {ex.Message}")
                    Return ""
                End Try
            End Using
        End Function

        ''' <summary>
        '''     update
        ''' </summary>
        Private Async Function UpdateCommandAsync() As Task(Of Boolean)
            ' Settings are loaded fresh on every call, and the command counts as handled whatever
            ' the diagnosis finds.
            Await SelfUpdate.DiagnoseAsync(AppSettings.Load())
            Return True
        End Function

        ''' <summary>
        '''     Procesa los comandos reconocidos; true si se manejó sin error; false en caso contrario
        ''' </summary>
        Public Async Function Dispatch(args As String()) As Task(Of Boolean)
            ' args(0) must exist, so an empty array throws here; callers are expected to check the
            ' word with IsCommand first. The comparison uses the same invariant lowercasing as
            ' IsCommand.
            Select Case args(0).ToLowerInvariant()
                Case "help" : ShowHelp() : Return True
                Case "login" : Return Await LoginAsync()
                Case "connect" : Return ConnectLicense(args)
                Case "list" : Return ListLicenses()
                Case "forget" : Return ForgetLicense(args)
                Case "explorer" : Return OpenExplorer()
                Case "clean" : Return CleanAll()
                Case "update" : Return Await UpdateCommandAsync()
                Case "defender" : Return DefenderCommand()

                Case Else
                    ' This is the only path that returns False, which means the word is not a
                    ' launcher command.
                    Return False
            End Select
        End Function

    End Module
End Namespace
