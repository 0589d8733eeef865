''' <summary>
''' Serves as the row type for two queries that share one filter type: ConsultaPacientes and
''' ConsultaConsumo each pass the filter, options and row cap to the matching
''' DBConsultaLancamentoMateriais method and return that method's list unchanged.
''' </summary>
Public Class BOConsultaLancamentoMateriais
  Public CodPaciente As Integer?
  Public CodChamado As Integer?
  Public NomePaciente As String
  Public DataAtendimento As DateTime?
  Public CodUM As Integer?
  Public CodEquipe As Integer?
  Public CodMT As Integer?
  Public CodJCP As Integer?
  Public Validade As DateTime?
  Public DataConsumo As DateTime?
  Public Lote As String
  Public Quantidade As Decimal?
  Public Motivo As String

  Public Shared Function ConsultaPacientes(ByVal Filtro As FiltroConsultaLancamentoMateriais, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaLancamentoMateriais)

    Return DBConsultaLancamentoMateriais.ConsultaPacientes(Filtro, Opcoes, MaxReg)

  End Function

  ''' <summary>
  ''' Takes the same filter type as ConsultaPacientes but is served by
  ''' DBConsultaLancamentoMateriais.ConsultaConsumo; MaxReg defaults to 0 here too.
  ''' </summary>
  Public Shared Function ConsultaConsumo(ByVal Filtro As FiltroConsultaLancamentoMateriais, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaLancamentoMateriais)

    Return DBConsultaLancamentoMateriais.ConsultaConsumo(Filtro, Opcoes, MaxReg)

  End Function

End Class
