Imports SyleNia
Imports TeldeRex

Namespace PCR
''' --------------------------------------------------------------------------------
''' <summary>
'''   Class BOPCRSituacaoVoluntario.
''' </summary>
''' --------------------------------------------------------------------------------
Public Class BOPCRSituacaoVoluntario
#Region "Funções/Procedimentos Públicos"
	''' <summary>
	''' Each item shows the localized text from Valor2Texto and carries the enum value itself, so a
	''' selection maps back to the status without parsing text.
	''' </summary>
	Private Shared Function CriaListItem(ByVal tipo As ePCRSituacaoVoluntario) As ListItem
		Return New ListItem(Valor2Texto(tipo), tipo)

	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Carrega uma lista das situações do voluntário.
	''' </summary>
	''' <param name="oList">Drop-Down List onde será carregada a lista.</param>
	''' --------------------------------------------------------------------------------
	Public Shared Sub CarregaLista(ByRef oList As Object)
		' The list is cleared first, so calling this again on the same control does not duplicate
		' entries. oList is late-bound and only needs an Items collection with Clear and Add.
		oList.Items.Clear()

		' Enum.GetValues returns the members in order of their underlying values, so that is the
		' order shown in the list.
		For Each situacao As eTipoAlertaTerceirizada In [Enum].GetValues(GetType(ePCRSituacaoVoluntario))
			oList.Items.Add(CriaListItem(situacao))
		Next
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Transforma um valor da Situação do voluntário em um valor String.
	''' </summary>
	''' <param name="Valor">Situação do Voluntário a ser transformada.</param>
	''' <returns>Valor textual da situação indicada.</returns>
	''' --------------------------------------------------------------------------------
	Public Shared Function Valor2Texto(ByVal Valor As ePCRSituacaoVoluntario) As String
		' Each text comes from the ML resource key "ePCRSituacaoVoluntario_" plus the member name.
		' A value with no Case here returns an empty string, so a new member added to the enum
		' shows blank until it gets a Case.
		Select Case Valor
			Case ePCRSituacaoVoluntario.Aceite
				Return ML.Valor("ePCRSituacaoVoluntario_Aceite")
			Case ePCRSituacaoVoluntario.Desistencia
				Return ML.Valor("ePCRSituacaoVoluntario_Desistencia")
			Case ePCRSituacaoVoluntario.EmDeslocamento
				Return ML.Valor("ePCRSituacaoVoluntario_EmDeslocamento")
			Case ePCRSituacaoVoluntario.NoLocal
				Return ML.Valor("ePCRSituacaoVoluntario_NoLocal")
			Case ePCRSituacaoVoluntario.Recusa
				Return ML.Valor("ePCRSituacaoVoluntario_Recusa")
			Case Else
				Return String.Empty
		End Select
	End Function

#End Region
End Class

End Namespace
