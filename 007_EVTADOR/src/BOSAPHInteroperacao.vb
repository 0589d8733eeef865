''' <summary>
''' How the back office reaches the health plan's member base. The program sets these at start;
''' nothing here reads them from the database.
''' </summary>
Public Class BOSAPHInteroperacao

    ''' <summary>
    ''' Source of the beneficiary lookups. UsaSAPHDB, the default, means no external source.
    ''' </summary>
    Public Shared Property Recurso As eSAPHRecursos = eSAPHRecursos.UsaSAPHDB

    ''' <summary>
    ''' When set, the lookups answer with the fixed simulated members instead of the source.
    ''' </summary>
    Public Shared Property ModoSimulado As Boolean = False

    ''' <summary>
    ''' Client types (TIPOS_CLIENTES codes) whose members are looked up in the external source.
    ''' </summary>
    Public Shared Property TiposClienteConsultaExterna As New List(Of Integer)

    ''' <summary>
    ''' True when the client type is one of TiposClienteConsultaExterna and there is an external
    ''' source or the simulated mode to ask.
    ''' </summary>
    Public Shared Function ConsultaExternaBeneficiario(ByVal tipoCliente As Integer) As Boolean
        Return (ModoSimulado OrElse Recurso <> eSAPHRecursos.UsaSAPHDB) AndAlso TiposClienteConsultaExterna.Contains(tipoCliente)
    End Function

End Class
