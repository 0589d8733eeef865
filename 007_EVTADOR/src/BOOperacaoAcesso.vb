' Translates eOperacaoAcesso values to and from localized labels fetched through ML.Valor.
' CarregaLista fills a list with every operation in a fixed order, Valor2Texto turns a value into
' its label, and Texto2Valor turns a label back into a value. All three methods use the same key
' for each operation, so adding or re-keying an operation means changing all three together. Most
' keys use the eOperacaoAcesso_ prefix, but five use Wn. instead.
Imports SyleNia
Imports TeldeRex

Public Class BOOperacaoAcesso
	''' <summary>
	''' oList is late-bound, so any object with an Items member offering Clear and Add works, and a
	''' missing member fails only at run time. Items are cleared first so repeated calls do not pile
	''' up duplicates. Each entry pairs the translated label with its enum value.
	''' </summary>
	Public Shared Sub CarregaLista( ByRef oList As Object )
		oList.Items.Clear()
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_Login" ), eOperacaoAcesso.Login ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_Logoff" ), eOperacaoAcesso.Logoff ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_Impressao" ), eOperacaoAcesso.Impressao ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_SalvarAudio" ), eOperacaoAcesso.SalvarAudio ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_AlteracaoSenha" ), eOperacaoAcesso.AlteracaoSenha ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_ErroGravacao" ), eOperacaoAcesso.ErroGravacao ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_HospitalSelecionadoComRestricao" ), eOperacaoAcesso.HospitalSelecionadoComRestricao ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_HospitalSelecionadoForaEspecialidade" ), eOperacaoAcesso.HospitalSelecionadoForaEspecialidade ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_NecessariaSemMeiosComEquipeDisponivel" ), eOperacaoAcesso.NecessariaSemMeiosComEquipeDisponivel ) )
		' From here the labels come from Wn. keys. Valor2Texto and Texto2Valor must use these same
		' keys for the three methods to agree.
		oList.Items.Add( New ListItem( ML.Valor( "Wn.ColocarNoGrupo" ), eOperacaoAcesso.ColocarNoGrupo ) )
		oList.Items.Add( New ListItem( ML.Valor( "Wn.RetirarDoGrupo" ), eOperacaoAcesso.RetirarDoGrupo ) )
		oList.Items.Add( New ListItem( ML.Valor( "Wn.InerciaAbertura" ), eOperacaoAcesso.InerciaAbertura ) )
		oList.Items.Add( New ListItem( ML.Valor( "Wn.ChamadoVisualizacao" ), eOperacaoAcesso.ChamadoVisualizacao ) )
		' The key here is Wn.RamalEmFalha, not a name built from RamalEntrouEmFalha. The other two
		' methods use this same key.
		oList.Items.Add( New ListItem( ML.Valor( "Wn.RamalEmFalha" ), eOperacaoAcesso.RamalEntrouEmFalha ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_EnviouEquipeMedicalizadaSemMedico" ), eOperacaoAcesso.EnviouEquipeMedicalizadaSemMedico ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_LigacaoNaoClassificadaPorInercia" ), eOperacaoAcesso.LigacaoNaoClassificadaPorInercia ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_ValoresFaturamentoAlterados" ), eOperacaoAcesso.ValoresFaturamentoAlterados ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_ConfirmaEnvioEquipe" ), eOperacaoAcesso.ConfirmaEnvioEquipe ) )
		oList.Items.Add( New ListItem( ML.Valor( "eOperacaoAcesso_ConfirmaDestinoRemocao" ), eOperacaoAcesso.ConfirmaDestinoRemocao ) )
	End Sub

	''' <summary>
	''' Any value outside the nineteen listed cases yields String.Empty rather than an error. This
	''' includes numbers cast to the enum that match no member.
	''' </summary>
	Public Shared Function Valor2Texto( ByVal Valor As eOperacaoAcesso ) As String
		Select Case Valor
			Case eOperacaoAcesso.Login 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_Login" )
			Case eOperacaoAcesso.Logoff 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_Logoff" )
			Case eOperacaoAcesso.Impressao 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_Impressao" )
			Case eOperacaoAcesso.SalvarAudio 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_SalvarAudio" )
			Case eOperacaoAcesso.AlteracaoSenha 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_AlteracaoSenha" )
			Case eOperacaoAcesso.ErroGravacao 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_ErroGravacao" )
			Case eOperacaoAcesso.HospitalSelecionadoComRestricao 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_HospitalSelecionadoComRestricao" )
			Case eOperacaoAcesso.HospitalSelecionadoForaEspecialidade 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_HospitalSelecionadoForaEspecialidade" )
			Case eOperacaoAcesso.NecessariaSemMeiosComEquipeDisponivel 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_NecessariaSemMeiosComEquipeDisponivel" )
			Case eOperacaoAcesso.ColocarNoGrupo 
				Valor2Texto = ML.Valor( "Wn.ColocarNoGrupo" )
			Case eOperacaoAcesso.RetirarDoGrupo 
				Valor2Texto = ML.Valor( "Wn.RetirarDoGrupo" )
			Case eOperacaoAcesso.InerciaAbertura 
				Valor2Texto = ML.Valor( "Wn.InerciaAbertura" )
			Case eOperacaoAcesso.ChamadoVisualizacao 
				Valor2Texto = ML.Valor( "Wn.ChamadoVisualizacao" )
			Case eOperacaoAcesso.RamalEntrouEmFalha 
				Valor2Texto = ML.Valor( "Wn.RamalEmFalha" )
			Case eOperacaoAcesso.EnviouEquipeMedicalizadaSemMedico 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_EnviouEquipeMedicalizadaSemMedico" )
			Case eOperacaoAcesso.LigacaoNaoClassificadaPorInercia 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_LigacaoNaoClassificadaPorInercia" ) 
			Case eOperacaoAcesso.ValoresFaturamentoAlterados 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_ValoresFaturamentoAlterados" ) 
			Case eOperacaoAcesso.ConfirmaEnvioEquipe 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_ConfirmaEnvioEquipe" )
			Case eOperacaoAcesso.ConfirmaDestinoRemocao 
				Valor2Texto = ML.Valor( "eOperacaoAcesso_ConfirmaDestinoRemocao" )
			' Returning String.Empty lets callers show a blank label instead of handling an
			' exception.
			Case Else
				Valor2Texto = String.Empty
		End Select
	End Function

	''' <summary>
	''' Each Case calls ML.Valor in order until one label equals Valor, so the input must be a label
	''' in the language ML.Valor currently returns. Unmatched text, including a label from another
	''' language, falls through every Case. The return value then stays at the enum's zero default,
	''' with no error raised. If two keys translated to the same text, the earlier Case would win.
	''' </summary>
	Public Shared Function Texto2Valor( ByVal Valor As String ) As eOperacaoAcesso
		Select Case Valor
			Case ML.Valor( "eOperacaoAcesso_Login" )
				Texto2Valor = eOperacaoAcesso.Login
			Case ML.Valor( "eOperacaoAcesso_Logoff" )
				Texto2Valor = eOperacaoAcesso.Logoff
			Case ML.Valor( "eOperacaoAcesso_Impressao" )
				Texto2Valor = eOperacaoAcesso.Impressao
			Case ML.Valor( "eOperacaoAcesso_SalvarAudio" )
				Texto2Valor = eOperacaoAcesso.SalvarAudio
			Case ML.Valor( "eOperacaoAcesso_AlteracaoSenha" )
				Texto2Valor = eOperacaoAcesso.AlteracaoSenha
			Case ML.Valor( "eOperacaoAcesso_ErroGravacao" )
				Texto2Valor = eOperacaoAcesso.ErroGravacao
			Case ML.Valor( "eOperacaoAcesso_HospitalSelecionadoComRestricao" )
				Texto2Valor = eOperacaoAcesso.HospitalSelecionadoComRestricao
			Case ML.Valor( "eOperacaoAcesso_HospitalSelecionadoForaEspecialidade" )
				Texto2Valor = eOperacaoAcesso.HospitalSelecionadoForaEspecialidade
			Case ML.Valor( "eOperacaoAcesso_NecessariaSemMeiosComEquipeDisponivel" )
				Texto2Valor = eOperacaoAcesso.NecessariaSemMeiosComEquipeDisponivel
			Case ML.Valor( "Wn.ColocarNoGrupo" )
				Texto2Valor = eOperacaoAcesso.ColocarNoGrupo
			Case ML.Valor( "Wn.RetirarDoGrupo" )
				Texto2Valor = eOperacaoAcesso.RetirarDoGrupo
			Case ML.Valor( "Wn.InerciaAbertura" )
				Texto2Valor = eOperacaoAcesso.InerciaAbertura
			Case ML.Valor( "Wn.ChamadoVisualizacao" )
				Texto2Valor = eOperacaoAcesso.ChamadoVisualizacao
			' The lookup uses Wn.RamalEmFalha, matching the key used in CarregaLista, so a label
			' produced there round-trips to RamalEntrouEmFalha.
			Case ML.Valor( "Wn.RamalEmFalha" )
				Texto2Valor = eOperacaoAcesso.RamalEntrouEmFalha
			Case  ML.Valor( "eOperacaoAcesso_EnviouEquipeMedicalizadaSemMedico" )
				Texto2Valor = eOperacaoAcesso.EnviouEquipeMedicalizadaSemMedico
			Case ML.Valor( "eOperacaoAcesso_LigacaoNaoClassificadaPorInercia" )
				Texto2Valor = eOperacaoAcesso.LigacaoNaoClassificadaPorInercia
			Case  ML.Valor( "eOperacaoAcesso_ValoresFaturamentoAlterados" )
				Texto2Valor = eOperacaoAcesso.ValoresFaturamentoAlterados
			Case ML.Valor( "eOperacaoAcesso_ConfirmaEnvioEquipe" )
				Texto2Valor = eOperacaoAcesso.ConfirmaEnvioEquipe
			Case ML.Valor( "eOperacaoAcesso_ConfirmaDestinoRemocao" )
				Texto2Valor = eOperacaoAcesso.ConfirmaDestinoRemocao
		End Select
	End Function

End Class
