''' <summary>
''' Carries a result row of PossuiPrescricao, CodPaciente and CodJCP; Consulta passes filter,
''' options and row cap unchanged to DBConsultaFechamentoConsumo.Consulta and returns its list.
''' </summary>
Public Class BOConsultaFechamentoConsumo
  Public PossuiPrescricao As Boolean
  Public CodPaciente As Integer
  Public CodJCP As Integer?

  Public Shared Function Consulta(ByVal Filtro As FiltroConsultaFechamentoConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaFechamentoConsumo)

    Return DBConsultaFechamentoConsumo.Consulta(Filtro, Opcoes, MaxReg)

  End Function

End Class
