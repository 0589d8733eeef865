' Exposes a cached flag that tells whether the SOS module's database objects exist, alongside
' filter classes that are plain bags of criteria fields. ModuloSOSInstalado asks DBSOSDaldaren
' once, on first read, and keeps the answer in a shared field for every later call. The filters
' follow one pattern: nullable fields stay Nothing when unset, and many fields come in triples
' such as CodChamado, CodChamadoI and CodChamadoF.
Namespace SOSDaldaren
	Public Class BOSOSDaldaren

#Region " INSTALAÇÃO DO MÓDULO "

		''' <summary>
		''' Nothing means the test has not run yet. Because the field is Shared, one answer serves
		''' the whole application domain.
		''' </summary>
		Private Shared _moduloInstalado As Boolean?
		Public Shared ReadOnly Property ModuloSOSInstalado As Boolean
			Get
				If Not _moduloInstalado.HasValue Then
					_moduloInstalado = TestaInstalacaoModuloSOSDaldaren()
				End If
				' After the first read the field always holds a value, so the False default only
				' guards the type.
				Return _moduloInstalado.GetValueOrDefault(False)
			End Get
		End Property

		Private Shared Function TestaInstalacaoModuloSOSDaldaren() As Boolean
			Return DBSOSDaldaren.TestaInstalacaoModuloSOSDaldaren
		End Function

#End Region

	End Class

	Public Class FiltroSOSAvaliacao
		''' <summary>
		''' SemPesquisaSatisfacao is nullable, so leaving it Nothing is distinct from setting it to
		''' False.
		''' </summary>
		Public Identificador As String
		Public SemPesquisaSatisfacao As Boolean?
	End Class

	Public Class FiltroSOSBoletim
		Public Identificador As String
		Public Dias As Integer?
	End Class

	Public Class FiltroSOSChamado
		Public CodChamado As Integer?
		Public CodChamadoI As Integer?
		Public CodChamadoF As Integer?
		Public CodSosChamado As Integer?
		Public CodSosChamadoI As Integer?
		Public CodSosChamadoF As Integer?
		Public CodSosLigacaoCompletada As Integer?
		Public CodSosLigacaoCompletadaI As Integer?
		Public CodSosLigacaoCompletadaF As Integer?
		Public Identificador As String
		Public ChamadoAberto As Boolean?
		''' <summary>
		''' Unlike ChamadoAberto, this is a plain Boolean: it starts as False and cannot express
		''' "not set".
		''' </summary>
		Public SemPesquisaSatisfacao As Boolean
		''' <summary>
		''' Atenção: esta propriedade é especial, pois ela não se trata de uma coluna no banco de dados, e sim de um Junção.
		''' </summary>
		Public NotificacoesFechamentoPendentes As Boolean
		''' <summary>
		''' Atenção: esta propriedade é especial, pois ela não se trata de uma coluna no banco de dados, e sim de um Junção.
		''' </summary>
		Public NotificacoesAberturaPendentes As Boolean
	End Class

	Public Class FiltroSOSConsultaPesquisaSatisfacao
		Public Inicio As DateTime?
		Public Fim As DateTime?
		Public CodChamado As Integer?
		Public Motivo As Integer?
		Public CodSatisfacaoQuestao As Integer?
		''' <summary>
		''' The list stays Nothing until the caller assigns one, and an empty list is a different
		''' state from Nothing.
		''' </summary>
		Public Avaliacao As List(Of Integer)
		''' <summary>
		''' Se SemAvaliacao for diferente de zero, esta propriedade passa a ser significativa.
		''' </summary>
		Public SemAvaliacao As Integer

		Public ReadOnly Property UtilizarAvaliacao As Boolean
			Get
				Return ((Not SemAvaliacao) <> 0)
			End Get
		End Property
	End Class

	''' <summary>
	''' Carries the same address, person and coordinate fields as FiltroSOSLigacao, but keys on
	''' CodSosLigacaoCompletada instead of CodSosLigacao, lacks the Chave fields, and adds
	''' SemChamado with CodChamado.
	''' </summary>
	Public Class FiltroSOSLigacaoCompletada
		Public Bairro As String
		Public Carteira As String
		Public Cidade As String
		Public CodLigacao As Integer?
		Public CodLigacaoI As Integer?
		Public CodLigacaoF As Integer?
		Public CodSosLigacaoCompletada As Integer?
		Public CodSosLigacaoCompletadaI As Integer?
		Public CodSosLigacaoCompletadaF As Integer?
		Public Complemento As String
		Public Convenio As String
		Public Cpf As String
		Public DataNascimento As Date?
		Public DataNascimentoI As Date?
		Public DataNascimentoF As Date?
		Public Datahora As DateTime?
		Public DatahoraI As DateTime?
		Public DatahoraF As DateTime?
		Public FcmRegistration As String
		Public Identificador As String
		Public Latitude As Double?
		Public LatitudeI As Double?
		Public LatitudeF As Double?
		Public LatitudeApp As Double?
		Public LatitudeAppI As Double?
		Public LatitudeAppF As Double?
		Public Logradouro As String
		Public Longitude As Double?
		Public LongitudeI As Double?
		Public LongitudeF As Double?
		Public LongitudeApp As Double?
		Public LongitudeAppI As Double?
		Public LongitudeAppF As Double?
		Public Nome As String
		Public Numeral As String
		Public Queixa As String
		Public Referencia As String
		Public Sexo As String
		Public Sistema As Integer?
		Public SistemaI As Integer?
		Public SistemaF As Integer?
		Public Telefone1 As String
		Public Telefone2 As String
		Public UF As String

		''' <summary>
		''' Because this Boolean defaults to False, CodChamado takes effect unless the caller
		''' explicitly sets SemChamado to True.
		''' </summary>
		Public SemChamado As Boolean
		''' <summary>
		''' Se SemChamado=FALSE então ela é usada, caso contrário ela é ignorada.
		''' </summary>
		Public CodChamado As Integer?
	End Class

	Public Class FiltroSOSLigacao
		Public Bairro As String
		Public Carteira As String
		''' <summary>
		''' Chave, Chave1 and Chave2 exist only in this filter and not in
		''' FiltroSOSLigacaoCompletada.
		''' </summary>
		Public Chave As String
		Public Chave1 As String
		Public Chave2 As String
		Public Cidade As String
		Public CodLigacao As Integer?
		Public CodLigacaoI As Integer?
		Public CodLigacaoF As Integer?
		Public CodSosLigacao As Integer?
		Public CodSosLigacaoI As Integer?
		Public CodSosLigacaoF As Integer?
		Public Complemento As String
		Public Convenio As String
		Public Cpf As String
		Public DataNascimento As Date?
		Public DataNascimentoI As Date?
		Public DataNascimentoF As Date?
		Public Datahora As DateTime?
		Public DatahoraI As DateTime?
		Public DatahoraF As DateTime?
		Public FcmRegistration As String
		Public Identificador As String
		Public Latitude As Double?
		Public LatitudeI As Double?
		Public LatitudeF As Double?
		Public LatitudeApp As Double?
		Public LatitudeAppI As Double?
		Public LatitudeAppF As Double?
		Public Logradouro As String
		Public Longitude As Double?
		Public LongitudeI As Double?
		Public LongitudeF As Double?
		Public LongitudeApp As Double?
		Public LongitudeAppI As Double?
		Public LongitudeAppF As Double?
		Public Nome As String
		Public Numeral As String
		Public Queixa As String
		Public Referencia As String
		Public Sexo As String
		Public Sistema As Integer?
		Public SistemaI As Integer?
		Public SistemaF As Integer?
		Public Telefone1 As String
		Public Telefone2 As String
		Public UF As String
	End Class

	Public Class FiltroSOSSatisfacaoQuestao
		Public Ativo As Boolean?
		Public CodSatisfacaoQuestao As Integer?
		''' <summary>
		''' CodSatisfacaoQuestaoDif sits beside CodSatisfacaoQuestao as a separate criterion, and
		''' both may be set independently.
		''' </summary>
		Public CodSatisfacaoQuestaoDif As Integer?
		Public Nome As String
		Public Ordem As Integer?
		Public OrdemI As Integer?
		Public OrdemF As Integer?
		''' <summary>
		''' Timestamp is nullable like the other criteria here, so leaving it Nothing keeps it
		''' unset.
		''' </summary>
		Public Timestamp As Integer?
	End Class

	Public Class FiltroSOSSatisfacaoResposta
		Public CodChamado As Integer?
		Public CodChamadoI As Integer?
		Public CodChamadoF As Integer?
		Public CodSatisfacaoResposta As Integer?
		Public CodSatisfacaoRespostaI As Integer?
		Public CodSatisfacaoRespostaF As Integer?
		''' <summary>
		''' Comentario is the only text criterion in this filter; the rest are nullable codes and
		''' date/time triples.
		''' </summary>
		Public Comentario As String
		Public Datahora As DateTime?
		Public DatahoraI As DateTime?
		Public DatahoraF As DateTime?
	End Class

	Public Class FiltroSOSSatisfacaoRespostaItem
		Public CodSatisfacaoQuestao As Integer?
		Public CodSatisfacaoQuestaoI As Integer?
		Public CodSatisfacaoQuestaoF As Integer?
		Public CodSatisfacaoResposta As Integer?
		Public CodSatisfacaoRespostaI As Integer?
		Public CodSatisfacaoRespostaF As Integer?
		Public CodSatisfacaoRespostaItem As Integer?
		Public CodSatisfacaoRespostaItemI As Integer?
		Public CodSatisfacaoRespostaItemF As Integer?
		''' <summary>
		''' Valor follows the same triple pattern as the code fields, with ValorI and ValorF beside
		''' it.
		''' </summary>
		Public Valor As Integer?
		Public ValorI As Integer?
		Public ValorF As Integer?

		Public CodChamado As Integer? ' <-- propriedade especial, envolve junção, e ela deve ser utilizada como um argumento EXISTS(...)
	End Class
End Namespace
