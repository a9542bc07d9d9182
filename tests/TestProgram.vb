Imports System.Runtime.InteropServices

' Forms and the settings file are shared, so the tests run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the tests, then ends the process at once: Mono aborts at random in its own shutdown after
''' the runner's threads have finished, which would turn a green run into exit code 134.
''' </summary>
Friend Class TestProgram
    <DllImport("libc", EntryPoint:="_exit")>
    Private Shared Sub ExitNow(ByVal code As Integer)
    End Sub

    Public Shared Function Main(ByVal args As String()) As Integer
        Dim result As Integer = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Console.Out.Flush()
        Console.Error.Flush()
        ExitNow(result)
        Return result
    End Function
End Class
