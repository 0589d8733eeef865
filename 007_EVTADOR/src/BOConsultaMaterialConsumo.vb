''' <summary>
''' Row type whose shared Consulta passes filter and options unchanged to
''' DBConsultaMaterialConsumo.Consulta, with 0 as third argument, and returns its list.
''' </summary>
Public Class BOConsultaMaterialConsumo
	Public CodEquipe As Integer?
	Public CodMC As Integer
	Public CodPaciente As Integer
	Public DataHoraRegistro As Date?
	Public Shared Function Consulta(Filtro As FiltroConsultaMaterialConsumo, Optional Opcoes As BOOpcoes = Nothing) As List(Of BOConsultaMaterialConsumo)
		Return DBConsultaMaterialConsumo.Consulta(Filtro, Opcoes, 0)
	End Function
End Class
