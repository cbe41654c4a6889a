Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>What the stand-in server (stubs/Server, started by test.sh) holds that the tests use.</summary>
Public Module StandIn
    Public Const Email = "ana@oficina.example"
    Public Const Clave = "Oficina-2024"
    Public Const Serie = "BV1001"
    Public Const TcpDir = "tcp.oficina.example:9100"
    Public Const TcpPass = "oficina-tcp-7Q2"
    Public Const Version = "8.395"

    ''' <summary>test.sh hands the tests the stand-in's proxy variables; without them the default URLs reach nothing.</summary>
    Public Sub Requerido()
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("HTTPS_PROXY")), "No stand-in server: run the tests with test.sh.")
    End Sub
End Module

''' <summary>
''' The built `dl` launcher (SolvaZa, beside these tests) run as a user runs it in a terminal: under a
''' pseudo-terminal made by `script`, in the test home, with the stand-in's proxy variables. The test
''' reads what it prints and types keys; it answers the cursor-position question as a terminal does.
''' </summary>
Public NotInheritable Class Launcher
    Implements IDisposable

    Private ReadOnly _proceso As Process
    Private ReadOnly _lector As Task
    Private ReadOnly _salida As New StringBuilder()
    Private _visto As Integer

    Public Sub New(ParamArray args() As String)
        StandIn.Requerido()
        Dim orden = String.Join(" ", {Path.Combine(AppContext.BaseDirectory, "SolvaZa")}.Concat(args).Select(Function(a) "'" & a & "'"))
        '--- The terminal stays a second after the launcher ends, as a user's does, so what it started can settle.
        orden &= "; sleep 1"
        Dim psi As New ProcessStartInfo("script") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = TestHome.Home}
        For Each a In {"-qfec", orden, "/dev/null"}
            psi.ArgumentList.Add(a)
        Next
        _proceso = Process.Start(psi)
        _lector = Task.Run(AddressOf Leer)
    End Sub

    Private Sub Leer()
        Dim buffer(4095) As Char
        Do
            Dim n = _proceso.StandardOutput.Read(buffer, 0, buffer.Length)
            If n <= 0 Then Return
            Dim trozo As New String(buffer, 0, n)
            SyncLock _salida
                _salida.Append(trozo)
            End SyncLock
            If trozo.Contains(ChrW(27) & "[6n") Then Teclear(ChrW(27) & "[1;1R")
        Loop
    End Sub

    ''' <summary>All it printed so far, without the colour and cursor codes.</summary>
    Public ReadOnly Property Salida As String
        Get
            SyncLock _salida
                Return Regex.Replace(_salida.ToString(), "\x1B\[[0-9;?]*[A-Za-z]", "")
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits until it prints the text, after what the previous wait found.</summary>
    Public Function Esperar(texto As String, Optional segundos As Integer = 60) As Launcher
        Dim limite = DateTime.UtcNow.AddSeconds(segundos)
        Do
            Dim terminado = _lector.IsCompleted
            Dim visto = Salida.IndexOf(texto, _visto, StringComparison.Ordinal)
            If visto >= 0 Then
                _visto = visto + texto.Length
                Return Me
            End If
            If terminado OrElse DateTime.UtcNow > limite Then Assert.Fail($"'{texto}' did not appear. The launcher printed:{vbLf}{Salida}")
            Thread.Sleep(50)
        Loop
    End Function

    Public Function Teclear(teclas As String) As Launcher
        SyncLock _proceso
            _proceso.StandardInput.Write(teclas)
            _proceso.StandardInput.Flush()
        End SyncLock
        Return Me
    End Function

    ''' <summary>Waits for it (and what it left on the terminal) to end; returns all it printed.</summary>
    Public Function Terminar(Optional segundos As Integer = 60) As String
        If Not _lector.Wait(TimeSpan.FromSeconds(segundos)) Then Assert.Fail("The launcher did not end. It printed:" & vbLf & Salida)
        Return Salida
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _proceso.HasExited Then _proceso.Kill(True)
        _proceso.Dispose()
    End Sub
End Class
