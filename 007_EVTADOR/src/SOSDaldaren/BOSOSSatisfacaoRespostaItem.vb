' Holds one item of a survey answer: the Valor given to one question within one answer, linked by
' CodSatisfacaoQuestao and CodSatisfacaoResposta. Two read-only properties lazily load the linked
' BOSOSSatisfacaoQuestao and BOSOSSatisfacaoResposta. They follow the same reload rules as
' BOSOSSatisfacaoResposta.Chamado, and Carrega clears both caches. Single-item persistence and
' listing go through DBSOSSatisfacaoRespostaItem. Items can also be saved in bulk through
' BOSOSSatisfacaoResposta.SalvaComItens, which first checks them against the active questions.
Imports SyleNia
Imports TeldeRex

Namespace SOSDaldaren
    Public Class BOSOSSatisfacaoRespostaItem

	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Protected Friend _CodSatisfacaoQuestao As Nullable( Of Int32)
	Property CodSatisfacaoQuestao() As Nullable( Of Int32)
		Get
			Return _CodSatisfacaoQuestao
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_CodSatisfacaoQuestao = Value

		End Set
	End Property
 

	Protected Friend _refCodSatisfacaoQuestao As BOSOSSatisfacaoQuestao
	ReadOnly Property SOSSatisfacaoQuestao() As BOSOSSatisfacaoQuestao
		Get

			' A reload is needed when there is no cache yet, no CodSatisfacaoQuestao, a cached
			' question without a code, or a cached code that differs. For example, a cached
			' question 4 with CodSatisfacaoQuestao 6 loads question 6.
			Dim bNeedLoad As Boolean = False

			If _refCodSatisfacaoQuestao Is Nothing Then
				_refCodSatisfacaoQuestao = New BOSOSSatisfacaoQuestao
				_refCodSatisfacaoQuestao.CurrentDB = _DefaultDB
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _CodSatisfacaoQuestao.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _refCodSatisfacaoQuestao.CodSatisfacaoQuestao.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad Then
				If _refCodSatisfacaoQuestao.CodSatisfacaoQuestao.Value <> _CodSatisfacaoQuestao.Value Then
					bNeedLoad = True
				End If
			End If

			If bNeedLoad Then
				' Without a code, the cache becomes a blank question rather than Nothing, so
				' callers can always read members of the result.
				If Not _CodSatisfacaoQuestao.HasValue Then
					_refCodSatisfacaoQuestao = New BOSOSSatisfacaoQuestao
					_refCodSatisfacaoQuestao.CurrentDB = _DefaultDB
				Else
					' The question is loaded from this item's database, not from the question's
					' own default.
					_refCodSatisfacaoQuestao.CurrentDB = _DefaultDB
					_refCodSatisfacaoQuestao.Carrega(_CodSatisfacaoQuestao.Value)
				End If
			End If

			SOSSatisfacaoQuestao = _refCodSatisfacaoQuestao
		End Get
	End Property


	Protected Friend _CodSatisfacaoResposta As Nullable( Of Int32)
	Property CodSatisfacaoResposta() As Nullable( Of Int32)
		Get
			Return _CodSatisfacaoResposta
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_CodSatisfacaoResposta = Value

		End Set
	End Property
 

	Protected Friend _refCodSatisfacaoResposta As BOSOSSatisfacaoResposta
	ReadOnly Property SoSatisfacaoResposta() As BOSOSSatisfacaoResposta
		Get

			' Same rules as the question link. Loading the answer through its Carrega also clears
			' that answer's own cached BOChamado.
			Dim bNeedLoad As Boolean = False

			If _refCodSatisfacaoResposta Is Nothing Then
				_refCodSatisfacaoResposta = New BOSOSSatisfacaoResposta
				_refCodSatisfacaoResposta.CurrentDB = _DefaultDB
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _CodSatisfacaoResposta.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _refCodSatisfacaoResposta.CodSatisfacaoResposta.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad Then
				If _refCodSatisfacaoResposta.CodSatisfacaoResposta.Value <> _CodSatisfacaoResposta.Value Then
					bNeedLoad = True
				End If
			End If

			If bNeedLoad Then
				' Without CodSatisfacaoResposta, a blank answer is returned, so the property never
				' yields Nothing.
				If Not _CodSatisfacaoResposta.HasValue Then
					_refCodSatisfacaoResposta = New BOSOSSatisfacaoResposta
					_refCodSatisfacaoResposta.CurrentDB = _DefaultDB
				Else
					_refCodSatisfacaoResposta.CurrentDB = _DefaultDB
					_refCodSatisfacaoResposta.Carrega(_CodSatisfacaoResposta.Value)
				End If
			End If

			SoSatisfacaoResposta = _refCodSatisfacaoResposta
		End Get
	End Property


	Protected Friend _CodSatisfacaoRespostaItem As Nullable( Of Int32)
	Property CodSatisfacaoRespostaItem() As Nullable( Of Int32)
		Get
			Return _CodSatisfacaoRespostaItem
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_CodSatisfacaoRespostaItem = Value

		End Set
	End Property
 

	Protected Friend _Tstamp As Nullable( Of Int32)
	Property Tstamp() As Nullable( Of Int32)
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_Tstamp = Value

		End Set
	End Property
 

	Protected Friend _Valor As Nullable( Of Int32)
	Property Valor() As Nullable( Of Int32)
		Get
			Return _Valor
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			' Nothing is accepted and clears the score; otherwise the value must be 1 to 5
			' inclusive. So 1 and 5 pass, while 0 and 6 throw and leave the old score unchanged.
			' Salva later rejects a missing score.
			If Value.HasValue Then
				If Value.Value < 1 OrElse Value.Value > 5 Then
					Throw New ApplicationException("O valor da pesquisa de satisfação deve estar entre 1 e 5!")
				End If
			End If

			_Valor = Value

		End Set
	End Property


		''' <summary>
		''' Also drops both cached related objects, so they reload from the codes on next use.
		''' </summary>
		Protected Sub ZeraObjeto()
			_CodSatisfacaoQuestao = Nothing
			_refCodSatisfacaoQuestao = Nothing
			_CodSatisfacaoResposta = Nothing
			_refCodSatisfacaoResposta = Nothing
			_CodSatisfacaoRespostaItem = Nothing
			_Tstamp = Nothing
			_Valor = Nothing

		End Sub

		Function Carrega(ByVal CodSatisfacaoRespostaItem As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
					Carrega = DBSOSSatisfacaoRespostaItem.Carrega(Me, CodSatisfacaoRespostaItem, Trans)
					' Both caches are cleared after loading, because the loaded codes may point to
					' a different question or answer than the cached ones.
					_refCodSatisfacaoQuestao = Nothing
					_refCodSatisfacaoResposta = Nothing
		End Function


		''' <summary>
		''' Looks up an item by its question and answer pair. The cached related objects are kept,
		''' but both getters reload them if the codes no longer match.
		''' </summary>
		Function CarregaAK1(ByVal CodSatisfacaoQuestao as Nullable(Of Int32),
					  ByVal CodSatisfacaoResposta as Nullable(Of Int32),  Optional ByVal Trans As Object = Nothing) As Boolean
			CarregaAK1 = DBSOSSatisfacaoRespostaItem.CarregaAK1(Me, CodSatisfacaoQuestao, CodSatisfacaoResposta, Trans)
		End Function


	Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, _
							Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, _
							Optional ByVal UseDB As eDatabases = eDatabases.Producao)
				' Same as CarregaListaAK1Excecao with no exception list.
				DBSOSSatisfacaoRespostaItem.CarregaListaAK1Excecao(oList,Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

	Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, _
					ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, _
					Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBSOSSatisfacaoRespostaItem.CarregaListaAK1Excecao(oList,Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' UseDB comes before Trans here, so positional calls must follow this order.
	''' </summary>
	Shared Function CarregaArray(ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, Optional ByVal nMaxReg As Int32 = 0, _
									Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSSatisfacaoRespostaItem()
		CarregaArray = DBSOSSatisfacaoRespostaItem.CarregaArray(Filtro, nMaxReg, UseDB, Trans)
	End Function

	''' <summary>
	''' The question code, the answer code and Valor are checked in that order, and the first one
	''' missing is the error reported.
	''' </summary>
	Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _CodSatisfacaoQuestao.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSOSSatisfacoesRespostasItensColCOD_SATISFACAO_QUESTAO")))
		End If
		If Not _CodSatisfacaoResposta.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSOSSatisfacoesRespostasItensColCOD_SATISFACAO_RESPOSTA")))
		End If
		If Not _Valor.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSOSSatisfacoesRespostasItensColVALOR")))
		End If
		DBSOSSatisfacaoRespostaItem.Salva(Me, Trans)
	End Sub

	Sub Remove(Optional ByVal Trans As Object = Nothing)
		' The code and Tstamp must both be set before removal; either one missing gives the same
		' message.
		If Not _CodSatisfacaoRespostaItem.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular").ToLower))
		End If
		DBSOSSatisfacaoRespostaItem.Remove(Me, Trans)
	End Sub

End Class


End Namespace
