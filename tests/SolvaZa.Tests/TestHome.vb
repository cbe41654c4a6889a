Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the launcher's data folders (Paths reads them once) at a temporary home before any test
''' touches them, and gives each test an empty store: files and LicenseService's loaded state.
''' </summary>
Public MustInherit Class TestHome
    Protected Friend Shared ReadOnly Home As String

    Shared Sub New()
        Home = Path.Combine(Path.GetTempPath(), "solvaza-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Home, "data"))
        ' .NET takes a missing XDG folder as no folder at all, and Paths would then be relative.
        Directory.CreateDirectory(Path.Combine(Home, "config"))
        Directory.CreateDirectory(Path.Combine(Home, "data"))
    End Sub

    Protected Sub New()
        If Directory.Exists(Paths.AppDataRoot) Then Directory.Delete(Paths.AppDataRoot, True)
        ReloadStore()
    End Sub

    ''' <summary>Forgets the loaded state but not the files, as a new start of the launcher.</summary>
    Protected Shared Sub ReloadStore()
        Dim t = GetType(LicenseService)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Static
        t.GetField("_loaded", flags).SetValue(Nothing, False)
        t.GetField("_currentSerie", flags).SetValue(Nothing, "")
        CType(t.GetField("_items", flags).GetValue(Nothing), IDictionary).Clear()
    End Sub

    ''' <summary>Runs `dl args` through CommandsModule.Dispatch with the given typed lines; returns what it printed.</summary>
    Protected Shared Function Dl(input As String, ParamArray args() As String) As String
        Dim out = Console.Out, inp = Console.In
        Dim sw As New StringWriter()
        Console.SetOut(sw)
        Console.SetIn(New StringReader(input))
        Try
            Assert.True(SolvaZa.CommandsModule.Dispatch(args).GetAwaiter().GetResult())
        Finally
            Console.SetOut(out)
            Console.SetIn(inp)
        End Try
        Return sw.ToString()
    End Function
End Class
