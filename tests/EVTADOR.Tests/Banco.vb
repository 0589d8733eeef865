''' <summary>
''' The start of every 007 test: BOUtil.InicializaBancos as the program calls it, once per process (the
''' method keeps its own flag). The setting it reads is the one of stubs/start.sh: the registry key
''' (MONO_REGISTRY_PATH) for Producao, and the PARAMETROS rows of 007_EVTADOR/db/Producao.sql for the
''' DataWarehouse, GPS, AutotrackIntegra, TEL, MAT and CHK databases of the SQL Server stand-in.
''' </summary>
Public Module Banco

    Public Sub Inicializa()
        BOUtil.InicializaBancos()
    End Sub

    ''' <summary>The HTTP stand-in (stubs/Http) at the port stubs/start.sh gives it.</summary>
    Public ReadOnly BaseHttp As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("STUB_HTTP_PORT"), "5080")

End Module
