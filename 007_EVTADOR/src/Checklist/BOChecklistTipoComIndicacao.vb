' Pairs a checklist type with an indication of whether it was sent within an integrante's current
' team window. Both public functions find the integrante's user by person code. They build a
' window that starts at the integrante's Datahora and ends at the later of that time and the
' Datahora of the team's open vehicle link. They then read per-type rows from
' DBChecklistTipoComIndicacao, where a second value of zero means NaoRespondido and any other
' value means Enviado.
Namespace Checklist

Public Class BOChecklistTipoComIndicacao
	Inherits Object

#Region "propriedades"

	Private _ChecklistTipo As BOChecklistTipo
	Private _Indicacao As eIndicacaoChecklist

#End Region

#Region "propriedades públicas"

	Public Property ChecklistTipo As BOChecklistTipo
		Get
			Return _ChecklistTipo
		End Get
		Set(value As BOChecklistTipo)
			_ChecklistTipo = value
		End Set
	End Property

	Public Property Indicacao As eIndicacaoChecklist
		Get
			Return _Indicacao
		End Get
		Set(value As eIndicacaoChecklist)
			_Indicacao = value
		End Set
	End Property

#End Region

#Region "métodos públicos"

	''' <summary>
	'''     retorna lista de tipos de checklist que pode ser respondido por um usuário considerando uma integração e qual é o status atual de cada uma delas.
	''' </summary>
	Public Shared Function ChecklistsAResponder(integrante As BOIntegrante) As List(Of BOChecklistTipoComIndicacao)
		' Types offered by BOChecklistTipo.ChecklistsAResponder for the user and team type are
		' kept even when the data layer returned no row for them; those get Indefinido.
		ChecklistsAResponder = New List(Of BOChecklistTipoComIndicacao)
		Dim usuario As BOUsuario = New BOUsuario
		' Throws when the person has no user, before any checklist query runs.
		If Not usuario.CarregaAK2(integrante.CodPessoa) Then Throw New ApplicationException("Inconsistência: Pessoa sem usuário.")
		Dim indicacoes As Dictionary(Of Integer, eIndicacaoChecklist) = IndicacoesTipos(integrante)
		For Each checklistTipo As BOChecklistTipo In _
        	BOChecklistTipo.ChecklistsAResponder(usuario.CodUsuario, integrante.Equipe.CodTipoEquipe)
			Dim indicacao As eIndicacaoChecklist = eIndicacaoChecklist.Indefinido
			If indicacoes.ContainsKey(checklistTipo.CodChecklistTipo) Then
				indicacao = indicacoes.Item(checklistTipo.CodChecklistTipo)
			End If
			ChecklistsAResponder.Add(New BOChecklistTipoComIndicacao With {.ChecklistTipo = checklistTipo, .Indicacao = indicacao})
		Next
	End Function

	''' <summary>
	''' 	retorna o status atual de um tipo de checklist para uma dada integração
	''' </summary>
	Public Shared Function IndicacaoTipoChecklist(CodChecklistTipo As Integer, Integrante As BOIntegrante) As eIndicacaoChecklist

		' Both ends of the window start at the integrante's Datahora, which must have a value or
		' .Value throws.
		Dim datahoraIni As Date = Integrante.Datahora.Value
		Dim equipeVeiculoFim As Date = Integrante.Datahora.Value
		Dim usuario As BOUsuario = New BOUsuario
		If Not usuario.CarregaAK2(Integrante.CodPessoa.Value) Then Throw New ApplicationException("Inconsistência: Pessoa sem usuário.")

		Dim indicacao As eIndicacaoChecklist
		Dim listaEquipeVeiculo = BOEquipeVeiculo.CarregaArray(New FiltroEquipeVeiculo With {
													 .CodVeiculo = Integrante.Equipe.CodVeiculo,
													 .CodEquipe = Integrante.CodEquipe,
													 .DatahoraFimNula = True
											 }, , , eDatabases.Producao)
		If listaEquipeVeiculo.Count > 0 Then
			' Only the first open link is checked, and it can only extend the window. An
			' integrante at 08:00 with a link at 09:30 gives an end of 09:30, while a link at
			' 07:00 leaves 08:00.
			If listaEquipeVeiculo(0).Datahora > equipeVeiculoFim Then equipeVeiculoFim = listaEquipeVeiculo(0).Datahora.Value
		End If

		Dim checklists = DBChecklistTipoComIndicacao.CarregaList(usuario.CodUsuario, Integrante.Equipe.CodTipoEquipe, Integrante.CodEquipe,
                  	Integrante.Equipe.CodVeiculo, datahoraIni, equipeVeiculoFim, CodChecklistTipo)

		' Unlike the list version, a type with no row here counts as NaoRespondido, not
		' Indefinido.
		If checklists.Count > 0 Then
			If checklists(0).Item2 = 0 Then 'se ele não foi enviado pra essa integração
				indicacao = eIndicacaoChecklist.NaoRespondido
			Else
				indicacao = eIndicacaoChecklist.Enviado
			End If
		Else
			indicacao = eIndicacaoChecklist.NaoRespondido
		End If
		Return indicacao

	End Function

	''' <summary>
	'''     retorna dicionario com resposta de tipo pelo identificador do tipo para a integração do mesmo.
	''' </summary>
	Private Shared Function IndicacoesTipos(integrante As BOIntegrante) As Dictionary(Of Integer, eIndicacaoChecklist)
		IndicacoesTipos = New Dictionary(Of Integer, eIndicacaoChecklist)
		Dim datahoraIni As Date = integrante.Datahora.Value
		Dim equipeVeiculoFim As Date = integrante.Datahora.Value
		Dim usuario As BOUsuario = New BOUsuario
		If Not usuario.CarregaAK2(integrante.CodPessoa) Then Throw New ApplicationException("Inconsistência: Pessoa sem usuário.")
		Dim listaEquipeVeiculo As BOEquipeVeiculo() = BOEquipeVeiculo.CarregaArray(New FiltroEquipeVeiculo With {.CodVeiculo = integrante.Equipe.CodVeiculo,
        	.CodEquipe = integrante.CodEquipe, .DatahoraFimNula = True}, , , eDatabases.Producao)
		' Same window rule as IndicacaoTipoChecklist, also queried on the Producao database.
		If listaEquipeVeiculo.Count > 0 AndAlso listaEquipeVeiculo(0).Datahora > equipeVeiculoFim Then equipeVeiculoFim = listaEquipeVeiculo(0).Datahora
		For Each itemcount As Tuple(Of Integer, Integer) In _
        	DBChecklistTipoComIndicacao.CarregaList(usuario.CodUsuario, integrante.Equipe.CodTipoEquipe, integrante.CodEquipe,
                 	integrante.Equipe.CodVeiculo, datahoraIni, equipeVeiculoFim)
			' Item1 is the type code used as the key; Add throws if the data layer returns the
			' same type twice.
			If itemcount.Item2 = 0 Then
				IndicacoesTipos.Add(itemcount.Item1, eIndicacaoChecklist.NaoRespondido)
			Else
				IndicacoesTipos.Add(itemcount.Item1, eIndicacaoChecklist.Enviado)
			End If
		Next
	End Function

#End Region

End Class

End Namespace
