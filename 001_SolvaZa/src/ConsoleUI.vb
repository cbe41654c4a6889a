' Console presentation helpers build ANSI escape strings, 24-bit colours, status lines, boxes,
' prompts, a progress bar, a spinner, an arrow-key menu and an animated startup logo. EnableAnsi
' should run before other output so that Windows consoles interpret the escape sequences instead
' of printing them. The menu and the logo intro redraw in place by moving the cursor up a fixed
' number of lines, so each drawing routine and the cursor arithmetic around it must agree on how
' many lines are written. SpinnerScope repaints the current line from a background task until
' Done, Fail or Dispose cancels that task and waits for it.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace SolvaZa
Public Module ConsoleUI

    ' =========================================================================
    ' ANSI base + estructura Windows (habilitar VT100)
    ' =========================================================================

    Private Const ESC As String = Chr(27)

    Public Const Reset As String = ESC & "[0m"
    Public Const BoldStyle As String = ESC & "[1m"
    Public Const FgGray As String = ESC & "[90m"
    Public Const FgBrightWhite As String = ESC & "[97m"
    ''' <summary>
    ''' The first sequence erases the whole current line and the second moves the cursor to its
    ''' start, so a following Write overwrites the line instead of appending to it.
    ''' </summary>
    Public Const ClearLine As String = ESC & "[2K" & ESC & "[0G"
    Public Const HideCursor As String = ESC & "[?25l"
    Public Const ShowCursor As String = ESC & "[?25h"

    ''' <summary>
    ''' These are the Win32 values that select the standard output handle and the console-mode flag
    ''' that makes the console interpret VT sequences.
    ''' </summary>
    Private Const STD_OUTPUT_HANDLE As Integer = -11
    Private Const ENABLE_VIRTUAL_TERMINAL_PROCESSING As UInteger = &H4UI

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function GetStdHandle(ByVal nStdHandle As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function GetConsoleMode(ByVal hConsoleHandle As IntPtr, ByRef lpMode As UInteger) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function SetConsoleMode(ByVal hConsoleHandle As IntPtr, ByVal dwMode As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Habilita codigos ANSI en la consola. En Windows Terminal ya viene
    ''' activado; en cmd.exe tradicional hay que flagearlo a mano. En
    ''' Linux/macOS solo fija la codificacion UTF-8 (ANSI funciona de serie).
    ''' </summary>
    Public Sub EnableAnsi()
        Try
            ' Sets UTF-8 first, on every platform, so that the block, box-drawing and braille
            ' characters used below are encoded correctly.
            Console.OutputEncoding = Encoding.UTF8
            If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
                Dim handle = GetStdHandle(STD_OUTPUT_HANDLE)
                Dim currentMode As UInteger
                ' The flag is ORed into the current mode so the other mode bits stay as they are;
                ' if the mode cannot be read, for example when output is not a console, nothing is
                ' changed.
                If GetConsoleMode(handle, currentMode) Then
                    SetConsoleMode(handle, currentMode Or ENABLE_VIRTUAL_TERMINAL_PROCESSING)
                End If
            End If
        Catch
            ' En consolas sin soporte (logs redirigidos) simplemente ignoramos.
        End Try
    End Sub

    ''' <summary>Version sincrona de WriteLogoAsync.</summary>
    Public Sub WriteLogo()
        ' Blocks the calling thread until the whole intro animation has finished, which takes
        ' about a second.
        WriteLogoAsync().GetAwaiter().GetResult()
    End Sub

    ' =========================================================================
    ' Paleta de marca Belvevan
    ' =========================================================================
    ' Mapa cromatico:
    '   #00bffe   cyan primary (bordes de cajas, seleccion, prompts)
    '   #f8604d   rojo danger (errores / fallos)
    '   #54de67   verde success (exito)
    '   #fad51b   amarillo (avisos y confirmaciones)
    Public ReadOnly FgBrandCyan As String = Rgb(&H0, &HBF, &HFE)   ' #00bffe
    Public ReadOnly FgBrandRed As String = Rgb(&HF8, &H60, &H4D) ' #f8604d
    Public ReadOnly FgBrandGreen As String = Rgb(&H54, &HDE, &H67) ' #54de67
    Public ReadOnly FgBrandYellow As String = Rgb(&HFA, &HD5, &H1B) ' #fad51b

    ' =========================================================================
    ' Logo ASCII
    ' =========================================================================
    ' Cada fila usa "█" solido (U+2588) para los trazos.

    Private ReadOnly LogoRows() As String = {
        "    ██████   ██  ███    ██   █████   ██    ██  ██████  ",
        "    ██   ██  ██  ████   ██  ██   ██  ██    ██  ██   ██ ",
        "    ██   ██  ██  ██ ██  ██  ███████  ██    ██  ██████  ",
        "    ██   ██  ██  ██  ██ ██  ██   ██  ██    ██  ██      ",
        "    ██████   ██  ██   ████  ██   ██   ██████   ██      "
    }
    ' Colores de marca para los cuatro marcadores del separador
    ' (cyan -> rojo -> verde -> amarillo).
    Private ReadOnly BrandColors() As String = {
        Rgb(&H0, &HBF, &HFE),
        Rgb(&HF8, &H60, &H4D),
        Rgb(&H54, &HDE, &H67),
        Rgb(&HFA, &HD5, &H1B)
    }

    ''' <summary>Build centrado de una fila de separador con los 4
    '''  marcadores de marca alternando colores.</summary>
    Private Function CenteredBrandSeparator(totalWidth As Integer,
                                             phase As Integer) As String
        ' Phase 0 draws every marker as the square; any other phase alternates the two shapes by
        ' position, so phases 1 and 2 give opposite patterns and repeated frames look like
        ' flickering.
        Dim markers() As String = {"■", "◆"}
        Dim sb As New StringBuilder()
        ' 4 marcadores separados por 2 espacios = 10 visibles
        Dim visibleLen As Integer = 10
        ' With totalWidth 50 the pad is (50 - 10) \ 2 = 20 spaces; a width under 10 gives no
        ' padding instead of a negative count.
        Dim pad As Integer = Math.Max(0, (totalWidth - visibleLen) \ 2)
        sb.Append(New String(" "c, pad))
        For i As Integer = 0 To 3
            Dim idx As Integer = If(phase = 0, 0, (phase + i) Mod markers.Length)
            sb.Append(BrandColors(i)).Append(markers(idx)).Append(Reset)
            If i < 3 Then sb.Append("  ")
        Next
        Return sb.ToString()
    End Function

    Private Function Centered(text As String,
                              totalWidth As Integer,
                              Optional colorPrefix As String = "") As String
        ' Centering uses text.Length, so text must not contain escape codes; the colour goes in
        ' colorPrefix, which adds no width. For example, 20 characters in width 50 get 15 leading
        ' spaces.
        Dim pad As Integer = Math.Max(0, (totalWidth - text.Length) \ 2)
        Return New String(" "c, pad) & colorPrefix & text & Reset
    End Function

    Private Function GetLauncherVersion() As String
        Try
            ' Any failure, such as an unavailable process path, is caught and reported as "?".
            Dim fvi = FileVersionInfo.GetVersionInfo(Environment.ProcessPath)
            Dim v As Version = Nothing
            ' A missing FileVersion becomes "0", which Version.TryParse rejects because it needs
            ' at least major and minor, so the result is "?". A two-part version such as "1.2" has
            ' Build -1, which is clamped so the output is "1.2.0".
            If Version.TryParse(If(fvi.FileVersion, "0"), v) Then Return $"{v.Major}.{v.Minor}.{Math.Max(0, v.Build)}"
        Catch
        End Try
        Return "?"
    End Function

    ''' <summary>True Color (24-bit RGB).</summary>
    Public Function Rgb(r As Integer, g As Integer, b As Integer) As String
        ' 38;2 is the SGR form for a truecolor foreground, so the result is only a colour switch
        ' and must be followed by Reset to end it.
        Return $"{ESC}[38;2;{r};{g};{b}m"
    End Function

    ''' <summary>Tecla envuelta para los hints, p. ej. "[↵]" (despues vuelve a gris).</summary>
    Public Function Key(name As String) As String
        ' Ends by switching to gray so that hint text written after the key continues in the
        ' footer colour, as the menu footer relies on.
        Return $"{FgBrandCyan}[{name}]{FgGray}"
    End Function

    ' =========================================================================
    ' Tokens tipográficos (estructura jerárquica simple)
    ' =========================================================================

    Public Sub Section(title As String)
        Console.WriteLine()
        ' Starts with a blank line so that each section is visually separated from the output
        ' before it.
        Console.WriteLine($"{FgBrandCyan}{BoldStyle}▸ {title}{Reset}")
    End Sub

    Public Sub Info(msg As String)
        Console.WriteLine($"  {msg}")
    End Sub

    Public Sub Muted(msg As String)
        Console.WriteLine($"{FgGray}  {msg}{Reset}")
    End Sub

    Public Sub Success(msg As String)
        ' Only the marker is coloured; Reset comes before the message, so any escape codes inside
        ' msg are not mixed with the marker colour.
        Console.WriteLine($"{FgBrandGreen}  ✓ {Reset}{msg}")
    End Sub

    Public Sub Danger(msg As String)
        Console.WriteLine($"{FgBrandRed}  ✗ {Reset}{msg}")
    End Sub

    Public Sub Warn(msg As String)
        Console.WriteLine($"{FgBrandYellow}  ! {Reset}{msg}")
    End Sub

    ' =========================================================================
    ' Box dibujado con borde cyan y padding
    ' =========================================================================

    Public Sub Box(lines As IEnumerable(Of String))
        Dim arr = lines.ToList()
        ' Widths are measured without escape codes so that coloured lines still line up. The four
        ' extra columns in the border are the two spaces of padding on each side of every line.
        Dim maxLen As Integer = arr.Max(Function(l) VisibleLength(l))
        Dim inner As Integer = maxLen + 4

        Console.WriteLine($"{FgBrandCyan}  ╭{New String("─"c, inner)}╮{Reset}")
        For Each line In arr
            ' Each line is padded with spaces to the widest visible length; for example, with
            ' lines of 10 and 6 visible characters the shorter one gets 4 spaces before the right
            ' border.
            Dim pad As Integer = maxLen - VisibleLength(line)
            Console.WriteLine($"{FgBrandCyan}  │  {Reset}{line}{New String(" "c, pad)}{FgBrandCyan}  │{Reset}")
        Next
        Console.WriteLine($"{FgBrandCyan}  ╰{New String("─"c, inner)}╯{Reset}")
    End Sub

    ''' <summary>Calcula la longitud visible quitando codigos ANSI.</summary>
    Private Function VisibleLength(s As String) As Integer
        Dim count As Integer = 0
        Dim i As Integer = 0
        ' Counts UTF-16 chars, so each character outside the escape codes counts as one column.
        ' For example, ESC "[90m" followed by "ab" gives 2.
        While i < s.Length
            If s.Chars(i) = ESC Then
                ' saltar hasta 'm' o fin de secuencia
                While i < s.Length AndAlso s.Chars(i) <> "m"c
                    i += 1
                End While
                ' Steps past the terminating 'm' as well, or past the end of the string if no 'm'
                ' follows.
                i += 1
            Else
                count += 1
                i += 1
            End If
        End While
        Return count
    End Function

    ' =========================================================================
    ' Prompts interactivos
    ' =========================================================================

    Public Function PromptLine(label As String) As String
        Console.Write($"{FgBrandCyan}  ▸ {Reset}{label} ")
        ' ReadLine returns Nothing at end of input, for example with redirected stdin, and that
        ' becomes an empty string.
        Return If(Console.ReadLine()?.Trim(), "")
    End Function

    Public Function PromptPassword(label As String) As String
        Console.Write($"{FgBrandCyan}  ▸ {Reset}{label} ")
        Dim sb As New StringBuilder()
        Do
            ' Passing True reads the key without echoing it, so only the bullet written below
            ' appears on screen.
            Dim keyInfo = Console.ReadKey(True)
            If keyInfo.Key = ConsoleKey.Enter Then
                Console.WriteLine()
                Return sb.ToString()
            ElseIf keyInfo.Key = ConsoleKey.Backspace AndAlso sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                ' Moves back, overwrites the bullet with a space and moves back again. A Backspace
                ' on an empty buffer falls to the next test and is ignored there because its
                ' character is a control character.
                Console.Write(vbBack & " " & vbBack)
            ElseIf keyInfo.KeyChar <> vbNullChar AndAlso Not Char.IsControl(keyInfo.KeyChar) Then
                sb.Append(keyInfo.KeyChar)
                Console.Write($"{FgGray}•{Reset}")
            End If
        Loop
    End Function

    Public Function Confirm(question As String) As Boolean
        Console.Write($"{FgBrandYellow}  ? {Reset}{question}{FgGray} [y/N] {Reset}")
        Dim resp As String = If(Console.ReadLine()?.Trim().ToLowerInvariant(), "")
        ' Only these exact lower-cased answers, in English or Spanish, count as yes; an empty
        ' reply or anything else is no, matching the "N" default shown in the prompt.
        Return resp = "y" OrElse resp = "yes" OrElse resp = "s" OrElse resp = "si" OrElse resp = "sí"
    End Function

    ''' <summary>Barra de progreso en una sola linea.</summary>
    Public Sub Progress(current As Long, total As Long, label As String)
        ' Integer division and clamping keep the value in 0 to 100. For example, current 37 of
        ' total 120 gives 3700 \ 120 = 30, and a zero or negative total gives 0 instead of
        ' dividing by zero.
        Dim pct As Integer = If(total <= 0, 0, CInt(Math.Min(100, Math.Max(0, current * 100 \ total))))
        Dim width = 30
        ' At 30 percent, 30 * 30 / 100 = 9 cells are filled and 21 are left empty.
        Dim filled As Integer = CInt(width * pct / 100)
        Dim bar = $"{FgBrandCyan}{New String("█"c, filled)}{FgGray}{New String("░"c, width - filled)}{Reset}"
        ' Writes without a newline, starting with ClearLine, so repeated calls redraw the same
        ' line; ProgressDone must be called afterwards to move to the next line.
        Console.Write($"{ClearLine}  {bar} {BoldStyle}{pct.ToString().PadLeft(3)}%{Reset} {FgGray}{label}{Reset}")
    End Sub

    Public Sub ProgressDone()
        Console.WriteLine()
    End Sub

    ' =========================================================================
    ' Spinner async
    ' =========================================================================
    Public Function Spinner(label As String) As SpinnerScope
        ' The spinner starts animating as soon as this returns, so the scope is meant for a Using
        ' block or for an explicit Done or Fail call.
        Return New SpinnerScope(label)
    End Function

    Public Class SpinnerScope
        Implements IDisposable

        Private ReadOnly _cts As New Threading.CancellationTokenSource()
        Private ReadOnly _task As Task
        Private ReadOnly _label As String
        ''' <summary>
        ''' Set by whichever of Done, Fail or Dispose runs first, so later calls neither print a
        ''' second final line nor wait on the task again.
        ''' </summary>
        Private _stopped As Boolean = False

        Public Sub New(label As String)
            _label = label
            Console.Write(ConsoleUI.HideCursor)
            ' The task repaints the current line every 80 ms, so anything else written to the
            ' console before the scope is stopped ends up on the same line and is overwritten.
            _task = RunAsync(_cts.Token)
        End Sub

        Public Sub Done(finalMessage As String)
            If _stopped Then Return
            _stopped = True
            _cts.Cancel()
            ' Waits for the animation loop to exit before clearing the line, so that a late frame
            ' cannot be drawn over the final message.
            Try : _task.Wait() : Catch : End Try
            Console.Write(ClearLine)
            Console.WriteLine($"{ConsoleUI.FgBrandGreen}  ✓ {Reset}{finalMessage}")
            Console.Write(ConsoleUI.ShowCursor)
        End Sub

        Public Sub Fail(finalMessage As String)
            If _stopped Then Return
            _stopped = True
            _cts.Cancel()
            Try : _task.Wait() : Catch : End Try
            Console.Write(ClearLine)
            Console.WriteLine($"{ConsoleUI.FgBrandRed}  ✗ {Reset}{finalMessage}")
            Console.Write(ConsoleUI.ShowCursor)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _stopped Then
                _stopped = True
                _cts.Cancel()
                Try : _task.Wait() : Catch : End Try
                ' Si quien invoca no llamo a Done/Fail, borramos la linea.
                Console.Write(ClearLine & ConsoleUI.ShowCursor)
            End If
            GC.SuppressFinalize(Me)
        End Sub

        Private Async Function RunAsync(ct As Threading.CancellationToken) As Task
            Dim frames = {"⠋", "⠙", "⠹", "⠸", "⠼", "⠴", "⠦", "⠧", "⠇", "⠏"}
            Dim i As Integer = 0
            Try
                While Not ct.IsCancellationRequested
                    Console.Write($"{ClearLine}  {FgBrandCyan}{frames(i Mod frames.Length)}{Reset} {_label}")
                    i += 1
                    ' Cancellation ends the delay with TaskCanceledException, which is caught
                    ' below, so the task completes normally instead of faulting.
                    Await Task.Delay(80, ct)
                End While
            Catch ex As TaskCanceledException
                ' expected
            End Try
        End Function

    End Class

    ' =========================================================================
    ' Menu (flechas + Enter + atajos) dentro de un box
    ' =========================================================================

    Public Class MenuItem
        Public Property Label As String
        Public Property Hint As String
        Public Sub New(label As String, Optional hint As String = Nothing)
            Me.Label = label
            Me.Hint = hint
        End Sub
    End Class

    ''' <summary>Seleccion rapida: devuelve el indice elegido o -1 si Esc.</summary>
    Public Function SelectFromMenu(title As String,
                                   items As IList(Of MenuItem),
                                   Optional defaultIndex As Integer = 0) As Integer
        ' Actions are disabled, so the result can only be Open or Cancel, and Cancel maps to -1.
        Dim result = SelectFromMenuEx(title, items, defaultIndex, False)
        If result.Action = MenuAction.Cancel Then Return -1
        Return result.Index
    End Function

    ''' <summary>Acciones que puede devolver un menu.</summary>
    Public Enum MenuAction
        ''' <summary>
        ''' An Open result comes from either Enter or a digit shortcut.
        ''' </summary>
        Open           ' Enter / seleccionar
        Rename         ' F2
        Forget         ' Delete / Supr
        Cancel         ' Esc
    End Enum

    Public Class MenuResult
        Public Property Index As Integer
        Public Property Action As MenuAction
        Public Sub New(idx As Integer, act As MenuAction)
            Index = idx
            Action = act
        End Sub
    End Class

    ''' <summary>
    ''' Menu avanzado con soporte de atajos extra por accion. El llamante
    ''' decide que hacer con cada accion devuelta.
    ''' </summary>
    Public Function SelectFromMenuEx(title As String,
                                     items As IList(Of MenuItem),
                                     Optional defaultIndex As Integer = 0,
                                     Optional allowActions As Boolean = True) As MenuResult
        ' An empty or missing list returns Cancel immediately without drawing anything.
        If items Is Nothing OrElse items.Count = 0 Then Return New MenuResult(-1, MenuAction.Cancel)

        ' The default is clamped into range; with 3 items, 7 becomes 2 and -1 becomes 0.
        Dim idx As Integer = Math.Max(0, Math.Min(defaultIndex, items.Count - 1))
        Dim first As Boolean = True
        ' The count is one line per item plus four: the top border, the bottom border, the footer
        ' and the trailing blank line that DrawMenu writes.
        Dim totalLines As Integer = items.Count + 4
        Dim footer As String = If(allowActions,
            $"{Key("↑↓")} mover   {Key("↵")} abrir   {Key("F2")} renombrar   {Key("Supr")} olvidar   {Key("Esc")} cancelar",
            $"{Key("↑↓")} mover   {Key("↵")} seleccionar   {Key("Esc")} cancelar   {Key("1-9")} atajo")

        Console.Write(HideCursor)
        Try
            While True
                ' Every redraw after the first moves the cursor up over the previous drawing so
                ' the menu is repainted in place; DrawMenu must write exactly totalLines lines for
                ' this to line up.
                If Not first Then Console.Write($"{ESC}[{totalLines}A")
                first = False
                DrawMenu(title, items, idx, footer)

                Dim k = Console.ReadKey(True)
                Select Case k.Key
                    Case ConsoleKey.UpArrow, ConsoleKey.K
                        ' Adding Count before Mod keeps the index non-negative, so Up on item 0 of
                        ' 3 wraps to 2.
                        idx = (idx - 1 + items.Count) Mod items.Count
                    Case ConsoleKey.DownArrow, ConsoleKey.J
                        idx = (idx + 1) Mod items.Count
                    Case ConsoleKey.Home
                        idx = 0
                    Case ConsoleKey.End
                        idx = items.Count - 1
                    Case ConsoleKey.Enter
                        EraseMenu(totalLines)
                        Return New MenuResult(idx, MenuAction.Open)
                    Case ConsoleKey.Escape
                        EraseMenu(totalLines)
                        Return New MenuResult(-1, MenuAction.Cancel)
                    Case ConsoleKey.F2
                        ' When actions are disabled, F2 and Delete do nothing and the loop redraws
                        ' with the same selection.
                        If allowActions Then
                            EraseMenu(totalLines)
                            Return New MenuResult(idx, MenuAction.Rename)
                        End If
                    Case ConsoleKey.Delete
                        If allowActions Then
                            EraseMenu(totalLines)
                            Return New MenuResult(idx, MenuAction.Forget)
                        End If
                    Case Else
                        If k.KeyChar >= "1"c AndAlso k.KeyChar <= "9"c Then
                            ' '1' maps to index 0, so '3' selects the third item; a digit beyond
                            ' the number of items is ignored. Digits work in both modes.
                            Dim n = Asc(k.KeyChar) - Asc("1"c)
                            If n < items.Count Then
                                EraseMenu(totalLines)
                                Return New MenuResult(n, MenuAction.Open)
                            End If
                        End If
                End Select
            End While
        Finally
            ' Runs on every return and on exceptions, so the cursor hidden above is always shown
            ' again.
            Console.Write(ShowCursor)
        End Try
    End Function

    Private Sub EraseMenu(totalLines As Integer)
        Console.Write($"{ESC}[{totalLines}A")
        ' Each line is cleared and then stepped over with a newline so that the cursor reaches the
        ' bottom of the old menu area.
        For i = 0 To totalLines - 1
            Console.Write(ClearLine)
            Console.WriteLine()
        Next
        ' Moving back up leaves the cursor where the menu started, so that the next output takes
        ' the menu's place.
        Console.Write($"{ESC}[{totalLines}A")
    End Sub

    Private Sub DrawMenu(title As String, items As IList(Of MenuItem), selected As Integer, footer As String)
        Dim maxWidth As Integer = items.Max(Function(i) i.Label.Length)
        Dim maxHint As Integer = items.Max(Function(i) (If(i.Hint Is Nothing, "", i.Hint)).Length)
        ' The content width is the larger of the title plus two and the widest label plus widest
        ' hint plus six, which covers the two arrow columns and the two-space gap. For example, a
        ' 9-character title with labels up to 12 and hints up to 8 gives max(11, 26) = 26, so
        ' inner is 30.
        Dim contentWidth As Integer = Math.Max(title.Length + 2, maxWidth + maxHint + 6)
        Dim inner = contentWidth + 4

        ' Borde superior con titulo
        Console.WriteLine($"{ClearLine}{FgBrandCyan}  ╭─ {Reset}{BoldStyle}{title}{Reset}{FgBrandCyan} {New String("─"c, inner - title.Length - 5)}╮{Reset}")

        For i = 0 To items.Count - 1
            Dim isSel = (i = selected)
            Dim arrow = If(isSel, $"{FgBrandCyan}▶ {Reset}", $"{FgGray}  {Reset}")
            Dim labelstyle = If(isSel, $"{FgBrandCyan}{BoldStyle}", "")
            Dim hintstyle = If(isSel, FgBrandCyan, FgGray)
            Dim label = items(i).Label
            Dim hint = If(items(i).Hint Is Nothing, "", items(i).Hint)

            ' Padding calculado sobre la longitud visible (sin ANSI)
            ' hasta contentWidth (queda simetrico).
            Dim content = arrow & labelstyle & label & Reset
            If hint.Length > 0 Then content &= $"  {hintstyle}{hint}{Reset}"
            ' Only plain label and hint lengths are counted, because the arrow is always 2 visible
            ' columns and the styles around it add no width.
            Dim contentVisibleLen = 2 + label.Length + If(hint.Length > 0, 2 + hint.Length, 0)
            Dim padRight = Math.Max(0, contentWidth - contentVisibleLen)
            Console.WriteLine($"{ClearLine}{FgBrandCyan}  │ {Reset}{content}{New String(" "c, padRight)}{FgBrandCyan} │{Reset}")
        Next

        ' Borde inferior: ╰─...─╯
        Console.WriteLine($"{ClearLine}{FgBrandCyan}  ╰{New String("─"c, inner - 2)}╯{Reset}")
        Console.WriteLine($"{ClearLine}{FgGray}   {footer}{Reset}")
        ' Every line starts with ClearLine so that a shorter redraw leaves no leftovers. This
        ' trailing blank line is the fourth extra line counted in totalLines.
        Console.WriteLine(ClearLine)
    End Sub

    ' =========================================================================
    ' Intro — animación de inicio
    ' =========================================================================

    ''' <summary>Intro animado al arrancar (logo + separador + versión).
    '''  No oculta el cursor; eso lo hace la propia Spinner cuando arranca.</summary>
    Public Async Function WriteLogoAsync() As Task
        ' The widest logo row is the width used to center the separator and the version line
        ' beneath the logo.
        Dim maxLen As Integer = LogoRows.Max(Function(r) r.Length)
        Console.WriteLine()
        For Each row In LogoRows
            Console.WriteLine($"{FgBrightWhite}{row}{Reset}")
        Next
        Console.WriteLine(CenteredBrandSeparator(maxLen, 0))
        Console.WriteLine(Centered($"desktop launcher · v{GetLauncherVersion()}", maxLen, FgGray))
        Console.WriteLine()
        ' Records the separator's row so the animation can return to it: three lines up, read after
        ' they are written, since writing them may scroll the screen.
        Dim separatorRow As Integer = Console.CursorTop - 3
        Try
            Const SEP_FRAMES As Integer = 10
            ' Ten frames of 110 ms, about 1.1 seconds, alternate the marker shapes by phase.
            For p As Integer = 1 To SEP_FRAMES
                Console.SetCursorPosition(0, separatorRow)
                Console.Write(ClearLine & CenteredBrandSeparator(maxLen, p))
                Await Task.Delay(110)
            Next
            Console.SetCursorPosition(0, separatorRow)
            ' The animation ends on phase 0 so that the separator settles on the same static look
            ' as the first drawing, and the cursor is then put back on the line below the blank
            ' line. If the cursor cannot be positioned, for example when output is redirected, the
            ' exception is caught and the static logo stays as it is.
            Console.Write(ClearLine & CenteredBrandSeparator(maxLen, 0))
            Console.SetCursorPosition(0, separatorRow + 3)
        Catch
        End Try
    End Function

End Module
End Namespace
