' Two lookup classes turn the eTiposEnderecos and eTipoCliente enumerations into localized text
' and back, and fill list controls with those choices. Each class has three shared methods built
' on one key scheme, the enum type name, an underscore and the member name, passed to Valor.
' CarregaLista, Valor2Texto and Texto2Valor therefore agree only while all three use matching keys
' for every member. Option Strict is not on, which lets oList be an untyped Object whose Items
' collection is reached by late binding.
Option Explicit On
Imports TeldeRex.ML
Imports SyleNia.Compatibilidade.VB6

Public Class BOTiposEnderecos

	''' <summary>
	''' Clears any earlier items, then adds the ten address types in a fixed order. Each item's text
	''' is the translated label, and its value is CStr of the enum, which is the member's number as
	''' a string rather than its name. An oList without Items.Clear and Items.Add fails at run time
	''' with a late-binding error.
	''' </summary>
	Public Shared Sub CarregaLista(ByRef oList As Object)
		oList.Items.Clear()
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Residencial"), CStr(eTiposEnderecos.Residencial)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Comercial"), CStr(eTiposEnderecos.Comercial)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_CasaDeCampo"), CStr(eTiposEnderecos.CasaDeCampo)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_CasaDePraia"), CStr(eTiposEnderecos.CasaDePraia)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_CaixaPostal"), CStr(eTiposEnderecos.CaixaPostal)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Contato"), CStr(eTiposEnderecos.Contato)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Matriz"), CStr(eTiposEnderecos.Matriz)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Filial"), CStr(eTiposEnderecos.Filial)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Outros"), CStr(eTiposEnderecos.Outros)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTiposEnderecos_Cobranca"), CStr(eTiposEnderecos.Cobranca)))
	End Sub

	''' <summary>
	''' TeldeRex.ML.Valor is written out in full because the parameter named Valor hides the
	''' imported function here.
	''' </summary>
	Public Shared Function Valor2Texto(ByVal Valor As eTiposEnderecos) As String
		' A number that matches no listed member returns String.Empty, so a value cast from an
		' unknown integer shows as blank instead of raising an error.
		Select Case Valor
			Case eTiposEnderecos.Residencial : Return TeldeRex.ML.Valor("eTiposEnderecos_Residencial")
			Case eTiposEnderecos.Comercial : Return TeldeRex.ML.Valor("eTiposEnderecos_Comercial")
			Case eTiposEnderecos.CasaDeCampo : Return TeldeRex.ML.Valor("eTiposEnderecos_CasaDeCampo")
			Case eTiposEnderecos.CasaDePraia : Return TeldeRex.ML.Valor("eTiposEnderecos_CasaDePraia")
			Case eTiposEnderecos.CaixaPostal : Return TeldeRex.ML.Valor("eTiposEnderecos_CaixaPostal")
			Case eTiposEnderecos.Contato : Return TeldeRex.ML.Valor("eTiposEnderecos_Contato")
			Case eTiposEnderecos.Matriz : Return TeldeRex.ML.Valor("eTiposEnderecos_Matriz")
			Case eTiposEnderecos.Filial : Return TeldeRex.ML.Valor("eTiposEnderecos_Filial")
			Case eTiposEnderecos.Outros : Return TeldeRex.ML.Valor("eTiposEnderecos_Outros")
			Case eTiposEnderecos.Cobranca : Return TeldeRex.ML.Valor("eTiposEnderecos_Cobranca")
			Case Else : Return String.Empty
		End Select
	End Function

	Public Shared Function Texto2Valor(ByVal Valor As String) As eTiposEnderecos
		' Compares the text with each translation Valor gives at call time, top to bottom, so the
		' result depends on the active language. If two labels translate to the same text, the
		' earlier member wins. Text that matches nothing falls out of the Select, and the function
		' returns the enum's zero value, VB's default for the return type.
		Select Case Valor
			Case TeldeRex.ML.Valor("eTiposEnderecos_Residencial") : Return eTiposEnderecos.Residencial
			Case TeldeRex.ML.Valor("eTiposEnderecos_Comercial") : Return eTiposEnderecos.Comercial
			Case TeldeRex.ML.Valor("eTiposEnderecos_CasaDeCampo") : Return eTiposEnderecos.CasaDeCampo
			Case TeldeRex.ML.Valor("eTiposEnderecos_CasaDePraia") : Return eTiposEnderecos.CasaDePraia
			Case TeldeRex.ML.Valor("eTiposEnderecos_CaixaPostal") : Return eTiposEnderecos.CaixaPostal
			Case TeldeRex.ML.Valor("eTiposEnderecos_Contato") : Return eTiposEnderecos.Contato
			Case TeldeRex.ML.Valor("eTiposEnderecos_Matriz") : Return eTiposEnderecos.Matriz
			Case TeldeRex.ML.Valor("eTiposEnderecos_Filial") : Return eTiposEnderecos.Filial
			Case TeldeRex.ML.Valor("eTiposEnderecos_Outros") : Return eTiposEnderecos.Outros
			Case TeldeRex.ML.Valor("eTiposEnderecos_Cobranca") : Return eTiposEnderecos.Cobranca
		End Select
	End Function

End Class

Public Class BOTiposClientes

	''' <summary>
	''' Applies the same pattern to the five client types: the list is cleared, then each type is
	''' added with its translated label and its numeric value as text.
	''' </summary>
	Public Shared Sub CarregaLista(ByRef oList As Object)
		oList.Items.Clear()
		oList.Items.Add(New SyleNia.ListItem(Valor("eTipoCliente_Geral"), CStr(eTipoCliente.Geral)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTipoCliente_Associado"), CStr(eTipoCliente.Associado)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTipoCliente_Particular"), CStr(eTipoCliente.Particular)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTipoCliente_AreaProtegida"), CStr(eTipoCliente.AreaProtegida)))
		oList.Items.Add(New SyleNia.ListItem(Valor("eTipoCliente_NaoIdentificado"), CStr(eTipoCliente.NaoIdentificado)))
	End Sub

	Public Shared Function Valor2Texto(ByVal Valor As eTipoCliente) As String
		' Values not listed here give String.Empty.
		Select Case Valor
			Case eTipoCliente.Geral : Return TeldeRex.ML.Valor("eTipoCliente_Geral")
			Case eTipoCliente.Associado : Return TeldeRex.ML.Valor("eTipoCliente_Associado")
			Case eTipoCliente.Particular : Return TeldeRex.ML.Valor("eTipoCliente_Particular")
			Case eTipoCliente.AreaProtegida : Return TeldeRex.ML.Valor("eTipoCliente_AreaProtegida")
			Case eTipoCliente.NaoIdentificado : Return TeldeRex.ML.Valor("eTipoCliente_NaoIdentificado")
			Case Else : Return String.Empty
		End Select
	End Function

	Public Shared Function Texto2Valor(ByVal Valor As String) As eTipoCliente
		' Reverse lookup against the current translations. As with addresses, unmatched text
		' yields the zero value of eTipoCliente, whichever member that is.
		Select Case Valor
			Case TeldeRex.ML.Valor("eTipoCliente_Geral") : Return eTipoCliente.Geral
			Case TeldeRex.ML.Valor("eTipoCliente_Associado") : Return eTipoCliente.Associado
			Case TeldeRex.ML.Valor("eTipoCliente_Particular") : Return eTipoCliente.Particular
			Case TeldeRex.ML.Valor("eTipoCliente_AreaProtegida") : Return eTipoCliente.AreaProtegida
			Case TeldeRex.ML.Valor("eTipoCliente_NaoIdentificado") : Return eTipoCliente.NaoIdentificado
		End Select
	End Function

End Class
