' Turns eTipoAlertaTerceirizada values into list entries: Valor2Texto picks the text through an
' ML.Valor key, and CarregaLista refills a list control with one item per enum member.
Imports TeldeRex
Imports SyleNia

Public Class BOTiposAlertasTerceirizadas
	Private Shared Function CriaListItem(tipo As eTipoAlertaTerceirizada) As ListItem
		Return New ListItem(Valor2Texto(tipo), tipo)
	End Function

	''' <summary>
	''' oList is late-bound and must expose Items with Clear and Add. Items follow the order
	''' Enum.GetValues returns, which is by value.
	''' </summary>
	Public Shared Sub CarregaLista(ByRef oList As Object)
		oList.Items.Clear()
		For Each tipo As eTipoAlertaTerceirizada In [Enum].GetValues(GetType(eTipoAlertaTerceirizada))
			oList.Items.Add(CriaListItem(tipo))
		Next
	End Sub

	Public Shared Function Valor2Texto(Valor As eTipoAlertaTerceirizada) As String
		Select Case Valor
               Case eTipoAlertaTerceirizada.TempoDeslocar
                   Return ML.Valor("eTipoAlertaTerceirizada_TempoDeslocar")
               Case eTipoAlertaTerceirizada.TempoChegadaOrigem
                   Return ML.Valor("eTipoAlertaTerceirizada_TempoChegadaOrigem")
               Case eTipoAlertaTerceirizada.TempoParadoOrigem
                   Return ML.Valor("eTipoAlertaTerceirizada_TempoParadoOrigem")
               Case eTipoAlertaTerceirizada.TempoChegadaDestino
                   Return ML.Valor("eTipoAlertaTerceirizada_TempoChegadaDestino")
               Case eTipoAlertaTerceirizada.TempoParadoDestino
                   Return ML.Valor("eTipoAlertaTerceirizada_TempoParadoDestino")
               ' Unmapped values give an empty string rather than an exception.
               Case Else
                   Return String.Empty
           End Select

	End Function

End Class
