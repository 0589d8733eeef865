Imports TeldeRex
Imports EVTADOR.SOSGestao
Namespace SOSGestao
''' <summary>
''' Holds a team name with nullable call and action codes, filled by the data layer through
''' CarregaList.
''' </summary>
Public Class BOGestaoCodigoAcionamento

#Region "Propriedades"
    Public Property Equipe As String
    ''' <summary>
    ''' Nullable, so a row may carry no call code; check HasValue before reading Value.
    ''' </summary>
    Public Property CodChamado As Nullable(Of Integer)
    Public Property CodigoAcionamento As Nullable(Of Integer)
#End Region

#Region "Métodos Gerais"

    ''' <summary>
    ''' Delegates to DBGestaoCodigoAcionamento, which always reads the production database.
    ''' </summary>
    Public Shared Function CarregaList(Filtro As FiltroAndamento) As List(Of BOGestaoCodigoAcionamento)
        ' The filter is passed through unchanged and the list comes back as is, with no checks
        ' added here.
        Return DBGestaoCodigoAcionamento.CarregaList(Filtro)
    End Function

#End Region

End Class
End Namespace
