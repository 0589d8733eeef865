''' <summary>
''' Holds one row of a consolidated consumption query; Consulta passes the filter, the Agrupamentos
''' switches, options and row cap to DBConsultaConsolidacaoConsumo.Consulta and returns its list.
''' </summary>
Public Class BOConsultaConsolidacaoConsumo
  Public CodChamado As Integer?
  Public CodEquipe As Integer?
  Public CodFabricante As Integer?
  Public CodMT As Integer
  Public CodUM As Integer?

  Public Quantidade As Decimal
  Public Lote As String
  Public Validade As DateTime?

  Public Shared Function Consulta(ByVal Filtro As FiltroConsultaConsolidacaoConsumo, ByVal agrupamentos As Agrupamentos, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaConsolidacaoConsumo)

    Return DBConsultaConsolidacaoConsumo.Consulta(Filtro, agrupamentos, Opcoes, MaxReg)

  End Function

  ''' <summary>
  ''' Equipe, Fabricante and Chamado each start False until the caller sets them.
  ''' </summary>
  Public Class Agrupamentos
    Public Equipe As Boolean = False
    Public Fabricante As Boolean = False
    Public Chamado As Boolean = False
  End Class
End Class
