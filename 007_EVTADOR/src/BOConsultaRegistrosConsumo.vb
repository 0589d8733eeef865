''' <summary>
''' Holds one query result row in six public fields, mostly nullable. The shared Consulta passes its
''' filter and BOOpcoes to DBConsultaRegistrosConsumo.Consulta and returns that list.
''' </summary>
Public Class BOConsultaRegistrosConsumo
	Public CodChamado As Nullable(Of Integer)
	Public HoraInicio As Nullable(Of Date)
	Public Motivo As Nullable(Of Integer)
	Public Paciente As String
	Public CodEquipe As Nullable(Of Integer)
	Public CodPaciente As Nullable(Of Integer)

	Public Shared Function Consulta(Filtro As FiltroConsultaRegistrosConsumo, Opcoes As BOOpcoes) As List(Of BOConsultaRegistrosConsumo)
		Return DBConsultaRegistrosConsumo.Consulta(Filtro, Opcoes)
	End Function

End Class
