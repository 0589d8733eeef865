''' <summary>
''' True when the running process's name, upper-cased, equals DEVENV.
''' </summary>
Public Class TMisc

    Public Shared Function AbertoNoVisualStudio() As Boolean
        Return System.Diagnostics.Process.GetCurrentProcess.ProcessName.ToUpper = "DEVENV"
    End Function

End Class
