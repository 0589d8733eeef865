Imports EVTADOR.Checklist.eChecklistQuestoes
Imports TeldeRex

Namespace Checklist
	''' <summary>
	''' 	Objeto de negócio que encapsula a tabela de banco de dados CHECKLIST_QUESTOES 
	''' </summary>
	Public Class BOChecklistQuestao

#Region "Atributos da Tabela"

		Protected Friend _Ativo As Nullable(Of Boolean)
		Protected Friend _CasasDecimais As Nullable(Of Integer)
		Protected Friend _CodChecklistQuestao As Nullable(Of Integer)
		Protected Friend _LimiteChars As Nullable(Of Integer)
		Protected Friend _Nome As String
		Protected Friend _Obrigatorio As Nullable(Of Boolean)
		Protected Friend _RegrasTipo As String
		Protected Friend _TipoQuestao As Nullable(Of Integer)
		Protected Friend _UltimoValor As Nullable(Of Boolean)
		Protected Friend _ValorPadrao As String
		Protected Friend _Tstamp As Nullable(Of Integer)

#End Region

#Region "Propriedades Públicas da Tabela"

		Public Property Ativo() As Nullable(Of Boolean)
			Get
				Return _Ativo
			End Get
			Set(ByVal Value As Nullable(Of Boolean))
				_Ativo = Value
			End Set
		End Property

		Public Property CasasDecimais() As Nullable(Of Integer)
			Get
				Return _CasasDecimais
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CasasDecimais = Value
			End Set
		End Property

		Public Property CodChecklistQuestao() As Nullable(Of Integer)
			Get
				Return _CodChecklistQuestao
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodChecklistQuestao = Value
			End Set
		End Property

		Public Property LimiteChars() As Nullable(Of Integer)
			Get
				Return _LimiteChars
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_LimiteChars = Value
			End Set
		End Property

		Public Property Nome() As String
			Get
				Return _Nome
			End Get
			Set(ByVal Value As String)
				' Nothing passes this check; the non-blank rule is applied only in Salva.
				If Not Value Is Nothing AndAlso Value.Length > 100 Then _
				Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
				_Nome = Value
			End Set
		End Property

		Public Property Obrigatorio() As Nullable(Of Boolean)
			Get
				Return _Obrigatorio
			End Get
			Set(ByVal Value As Nullable(Of Boolean))
				_Obrigatorio = Value
			End Set
		End Property

		Public Property RegrasTipo() As String
			Get
				Return _RegrasTipo
			End Get
			Set(ByVal Value As String)
				If Not Value Is Nothing AndAlso Value.Length > 4000 Then _
				Throw New ApplicationException(String.Format("Regras do Tipo só pode aceitar valores de até 4000 caracteres. O valor '{0}' não é válido.", Value))
				_RegrasTipo = Value
			End Set
		End Property

		Public Property TipoQuestao() As Nullable(Of Integer)
			Get
				Return _TipoQuestao
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_TipoQuestao = Value
			End Set
		End Property

		Public Property UltimoValor() As Nullable(Of Boolean)
			Get
				Return _UltimoValor
			End Get
			Set(ByVal Value As Nullable(Of Boolean))
				_UltimoValor = Value
			End Set
		End Property

		Public Property ValorPadrao() As String
			Get
				Return _ValorPadrao
			End Get
			Set(ByVal Value As String)
				If Not Value Is Nothing AndAlso Value.Length > 4000 Then _
				Throw New ApplicationException(String.Format("Valor Padrão do Tipo só pode aceitar valores de até 200 caracteres. O valor '{0}' não é válido.", Value))
				_ValorPadrao = Value
			End Set
		End Property

		Public Property Tstamp() As Nullable(Of Integer)
			Get
				Return _Tstamp
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_Tstamp = Value
			End Set
		End Property

#End Region

#Region "Propriedades Públicas Adicionais"

		''' <summary>
		''' 	O Checklist possui Valores
		''' </summary>
		Public ReadOnly Property PossuiValores(Optional trans As Object = Nothing) As Boolean
			Get
				' An unsaved question cannot have stored values, so no query is made.
				If CodChecklistQuestao.HasValue Then
					' Each lookup passes 1 as nMaxReg, since only whether a row exists matters.
					' Interval values are checked before list values.
					If BOChecklistValorIntervalo.CarregaArray(New FiltroChecklistValorIntervalo With {.CodChecklistQuestao = CodChecklistQuestao}, 1, trans).Count > 0 Then Return True
					Return BOChecklistValorLista.CarregaArray(New FiltroChecklistValorLista With {.CodChecklistQuestao = CodChecklistQuestao}, 1, trans).Count > 0
				Else
					Return False
				End If
			End Get
		End Property

		''' <summary>
		''' True only for single- or multiple-choice questions with no list values. Any other type,
		''' or no type, gives False. An unsaved choice question counts as having no values.
		''' </summary>
		Public ReadOnly Property SemValores(Optional trans As Object = Nothing) As Boolean
			Get
				If TipoQuestao.HasValue AndAlso (TipoQuestao = eChecklistTipoQuestao.SelecaoSimples OrElse TipoQuestao = eChecklistTipoQuestao.SelecaoMultipla) Then
					If CodChecklistQuestao.HasValue Then
						Return BOChecklistValorLista.CarregaArray(New FiltroChecklistValorLista With {.CodChecklistQuestao = CodChecklistQuestao}, 1, trans).Count = 0
					Else
						Return True
					End If
				Else
					Return False
				End If
			End Get
		End Property

		''' <summary>
		''' True once any answer references this question; an unsaved question is never answered.
		''' </summary>
		Public ReadOnly Property Respondida(Optional trans As Object = Nothing) As Boolean
			Get
				If CodChecklistQuestao.HasValue Then
					Return BOChecklistResposta.CarregaArray(New FiltroChecklistResposta With {.CodChecklistQuestao = CodChecklistQuestao}, 1, trans).Count > 0
				Else
					Return False
				End If
			End Get
		End Property

#End Region

#Region "Métodos Públicos e Privados da Tabela"

		''' <summary>
		''' 	Sub interna para inicializar os valores de seus atributos
		''' </summary>
		Protected Sub ZeraObjeto()
			_Ativo = Nothing
			_CasasDecimais = Nothing
			_CodChecklistQuestao = Nothing
			_LimiteChars = Nothing
			' Strings reset to String.Empty rather than Nothing; Salva still rejects the reset
			' name as blank.
			_Nome = String.Empty
			_Obrigatorio = Nothing
			_RegrasTipo = String.Empty
			_TipoQuestao = Nothing
			_UltimoValor = Nothing
			_ValorPadrao = String.Empty
			_Tstamp = Nothing
		End Sub

		''' <summary>
		''' 	Carrega uma instancia de BOChecklistQuestao de acordo com sua chave primaria
		''' </summary>
		Public Function Carrega(ByVal CodChecklistQuestao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Return DBChecklistQuestao.Carrega(Me, CodChecklistQuestao, Trans)
		End Function

		''' <summary>
		''' 	Carrega uma instancia de BOChecklistQuestao de acordo com seus campos unicos
		''' </summary>
		Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
			Return DBChecklistQuestao.CarregaAK1(Me, FiltroNome, Trans)
		End Function

		''' <summary>
		''' 	Carrega uma lista de instancias de BOChecklistQuestao de acordo com a chave unica composta por campos nao chave
		''' </summary>
		Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBChecklistQuestao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
		End Sub

		''' <summary>
		''' 	Carrega uma lista de instancias de BOChecklistQuestao de acordo com a chave unica composta por campos nao chave em uma lista de exceção
		''' </summary>
		Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistQuestao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBChecklistQuestao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
		End Sub

		''' <summary>
		''' 	Carrega uma lista de instancias de BOChecklistQuestao
		''' </summary>
		Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistQuestao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistQuestao()
			Return DBChecklistQuestao.CarregaArray(Filtro, nMaxReg, Trans)
		End Function

		''' <summary>
		''' 	Salva a instancia de BOChecklistQuestao dependendo do status em que ela se encontra. 
		''' 	Caso esteja nova (nao carregada com dados de um registro do banco) executa o INSERT, caso 	contrario executa o UPDATE do registro correspondente.
		''' </summary>
		Public Sub Salva(Optional ByVal Trans As Object = Nothing)

			' Required fields are checked before any database access, so an incomplete object
			' fails without touching Trans.
			If String.IsNullOrWhiteSpace(_Nome) Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistQuestoesColNome")))
			If Not _TipoQuestao.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistQuestoesColTipoQuestao")))
			If Not _Obrigatorio.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistQuestoesColObrigatorio")))
			If Not _UltimoValor.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistQuestoesColUltimoValor")))
			If Not _Ativo.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistQuestoesColAtivo")))

			' An active question may not be saved while SemValores holds; an inactive one may.
			If _Ativo.GetValueOrDefault(False) AndAlso Me.SemValores(Trans) Then
				Throw New ApplicationException(ML.Valor("wChecklistAvisoQuestaoSemValores"))
			End If

			' The stored copy must be read before DBChecklistQuestao.Salva overwrites it, because
			' the group step below compares its old Ativo with the new one.
			Dim anterior As BOChecklistQuestao = Nothing
			If Me.CodChecklistQuestao.HasValue Then
				anterior = New BOChecklistQuestao
				anterior.Carrega(Me.CodChecklistQuestao, Trans)
			End If

			' Runs before the write, so a refused type change leaves the stored record as it was.
			Me.AvaliaUso(Trans)

			DBChecklistQuestao.Salva(Me, Trans)

			' Enters only when the stored record was active and this save makes it inactive. For a
			' new question anterior?.Ativo is Nothing, which the If treats as false.
			If (anterior Is Nothing OrElse Not Me.Ativo) AndAlso anterior?.Ativo Then
				For Each cqg As BOChecklistQuestaoGrupo In BOChecklistQuestaoGrupo.CarregaArray(New FiltroChecklistQuestaoGrupo With {.CodChecklistQuestao = Me.CodChecklistQuestao}, trans:=Trans)
					Dim bogr As New BOChecklistGrupo
					bogr.Carrega(cqg.CodChecklistGrupo, Trans)
					If bogr.Ativo Then
						' Each active group holding this question is deactivated once SemQuestoes
						' reports it true; inactive groups are left as they are.
						If bogr.SemQuestoes(Trans) Then
							bogr.Ativo = False
							bogr.Salva(Trans)
						End If
					End If
				Next
			End If
		End Sub

		Private Sub AvaliaUso(trans As Object)
			' Applies only to saved questions; a new one has no previous type to compare against.
			If Me.CodChecklistQuestao.HasValue Then
				Dim anterior As New BOChecklistQuestao
				anterior.Carrega(Me.CodChecklistQuestao, trans)
				If BOMisc.Mudou(anterior.TipoQuestao, Me.TipoQuestao) Then
					' Values are checked before answers, so a question with both reports the
					' values message.
					If Me.PossuiValores(trans) Then
						Throw New ApplicationException($"{ML.Valor("frmChecklistQuestoesColTipoQuestao")}: Não pode ser alterado. Existem valores associados.")
					ElseIf Me.Respondida(trans) Then
						Throw New ApplicationException($"{ML.Valor("frmChecklistQuestoesColTipoQuestao")}: Não pode ser alterado. Existem respostas.")
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' 	Remove a instancia de BOChecklistQuestao do banco de dados
		''' </summary>
		Public Sub Remove(Optional ByVal Trans As Object = Nothing)
			' Both the key and Tstamp must be present; either one missing is reported as not yet
			' saved.
			If Not _CodChecklistQuestao.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_QUESTOESSingular")))
			If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_QUESTOESSingular")))
			DBChecklistQuestao.Remove(Me, Trans)
		End Sub

		''' <summary>
		''' 	Constroi uma copia desta instancia de BOChecklistQuestao
		''' </summary>
		Public Function Clone() As BOChecklistQuestao
			' MemberwiseClone is shallow, but every field is a Nullable value or a String, so the
			' copy shares nothing that can be changed in place.
			Clone = CType(Me.MemberwiseClone(), BOChecklistQuestao)
		End Function

#End Region

	End Class

End Namespace
