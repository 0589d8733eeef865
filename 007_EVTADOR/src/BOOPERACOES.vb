''' <summary>
'''Interface para operação com listas de BO.
''' </summary>
''' <remarks>Interface para operação com listas de BO.</remarks>
Public Class BOOperacoes
	''' <summary>
	''' oList is late-bound, so it must expose an Items collection with Clear and Add methods that
	''' accept a SyleNia.ListItem, or the call fails at run time.
	''' </summary>
	Public Shared Sub CarregaLista(ByRef oList As Object)

		' Clearing first means repeated calls rebuild the list instead of appending duplicate
		' entries.
		oList.Items.Clear()
		' Each item's value is the enum member converted to Short and then to text, so an
		' underlying value of 3 would be stored as "3". CShort throws OverflowException if a
		' member's value falls outside the Short range. Display texts match those returned by
		' Valor2Texto.
		oList.Items.Add(New SyleNia.ListItem("Indefinida", CStr(CShort(eOperacoes.Indefinida))))
		oList.Items.Add(New SyleNia.ListItem("Logs - Consultar", CStr(CShort(eOperacoes.ConsultarLogs))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Inserir", CStr(CShort(eOperacoes.ApropriacaoInserir))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Remover", CStr(CShort(eOperacoes.ApropriacaoRemover))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Fechar", CStr(CShort(eOperacoes.ApropriacaoFechar))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Exportar", CStr(CShort(eOperacoes.ApropriacaoExportar))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Reabrir", CStr(CShort(eOperacoes.ApropriacaoReabrir))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Apropriar Item", CStr(CShort(eOperacoes.ApropriacaoApropriarItem))))
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Trocar Tipo Cliente", CStr(CShort(eOperacoes.ApropriacaoTrocarTipoCliente))))
		' The list order differs from the Select order in Valor2Texto, but that only affects
		' display order, not the text-to-value mapping.
		oList.Items.Add(New SyleNia.ListItem("Apropriação - Trocar Cod Cliente", CStr(CShort(eOperacoes.ApropriacaoTrocarCodCliente))))
		oList.Items.Add(New SyleNia.ListItem("Equipe - Troca de Veículo", CStr(CShort(eOperacoes.EquipeTrocaVeiculo))))

	End Sub

	''' <summary>
	''' Returns the same label that CarregaLista shows for the member, and is the inverse of
	''' Texto2Valor.
	''' </summary>
	Public Shared Function Valor2Texto(ByVal Valor As eOperacoes) As String

		Dim sRetorno As String

		Select Case Valor
			Case eOperacoes.Indefinida
				sRetorno = "Indefinida"
			Case eOperacoes.ConsultarLogs
				sRetorno = "Logs - Consultar"
			Case eOperacoes.ApropriacaoInserir
				sRetorno = "Apropriação - Inserir"
			Case eOperacoes.ApropriacaoRemover
				sRetorno = "Apropriação - Remover"
			Case eOperacoes.ApropriacaoFechar
				sRetorno = "Apropriação - Fechar"
			Case eOperacoes.ApropriacaoExportar
				sRetorno = "Apropriação - Exportar"
			Case eOperacoes.ApropriacaoReabrir
				sRetorno = "Apropriação - Reabrir"
			Case eOperacoes.ApropriacaoApropriarItem
				sRetorno = "Apropriação - Apropriar Item"
			Case eOperacoes.ApropriacaoTrocarTipoCliente
				sRetorno = "Apropriação - Trocar Tipo Cliente"
			Case eOperacoes.EquipeTrocaVeiculo
				sRetorno = "Equipe - Troca de Veículo"
			Case eOperacoes.ApropriacaoTrocarCodCliente
				sRetorno = "Apropriação - Trocar Cod Cliente"
			' This branch is reached when a number outside the named members is cast to
			' eOperacoes. The resulting empty string is mapped back to Indefinida by Texto2Valor.
			Case Else
				sRetorno = String.Empty
		End Select

		Return sRetorno

	End Function

	''' <summary>
	''' For every named member, Valor2Texto followed by this function gives back the original value.
	''' Text that matches no label, including Nothing or an empty string, falls through to Case
	''' Else.
	''' </summary>
	Public Shared Function Texto2Valor(ByVal Valor As String) As eOperacoes

		Dim enumRetorno As eOperacoes

		Select Case Valor
			Case "Indefinida"
				enumRetorno = eOperacoes.Indefinida
			Case "Logs - Consultar"
				enumRetorno = eOperacoes.ConsultarLogs
			Case "Apropriação - Inserir"
				enumRetorno = eOperacoes.ApropriacaoInserir
			Case "Apropriação - Remover"
				enumRetorno = eOperacoes.ApropriacaoRemover
			Case "Apropriação - Fechar"
				enumRetorno = eOperacoes.ApropriacaoFechar
			Case "Apropriação - Exportar"
				enumRetorno = eOperacoes.ApropriacaoExportar
			Case "Apropriação - Reabrir"
				enumRetorno = eOperacoes.ApropriacaoReabrir
			Case "Apropriação - Apropriar Item"
				enumRetorno = eOperacoes.ApropriacaoApropriarItem
			Case "Apropriação - Trocar Tipo Cliente"
				enumRetorno = eOperacoes.ApropriacaoTrocarTipoCliente
			Case "Equipe - Troca de Veículo"
				enumRetorno = eOperacoes.EquipeTrocaVeiculo
			Case "Apropriação - Trocar Cod Cliente"
				enumRetorno = eOperacoes.ApropriacaoTrocarCodCliente
			' Indefinida is both a real label and the fallback, so callers cannot tell the text
			' "Indefinida" apart from unrecognised text by the result alone.
			Case Else
				enumRetorno = eOperacoes.Indefinida
		End Select

		Return enumRetorno

	End Function

End Class
