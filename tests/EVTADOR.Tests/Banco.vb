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

End Module
