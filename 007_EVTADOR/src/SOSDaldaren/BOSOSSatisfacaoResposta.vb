' Holds one survey answer linked to a BOChamado by CodChamado, with a comment, a date-time and a
' tstamp. Loading, listing, saving and removal are forwarded to DBSOSSatisfacaoResposta. The
' Chamado property loads the linked BOChamado lazily and reloads it when CodChamado no longer
' matches. Carrega and ZeraObjeto clear that cache. SalvaComItens checks that a list of
' BOSOSSatisfacaoRespostaItem answers covers each active BOSOSSatisfacaoQuestao exactly once, and
' only then lets the data layer save the answer together with its items.
Imports SyleNia
Imports TeldeRex

Namespace SOSDaldaren
    Public Class BOSOSSatisfacaoResposta

	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Protected Friend _CodChamado As Nullable( Of Int32)
	Property CodChamado() As Nullable( Of Int32)
		Get
			Return _CodChamado
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_CodChamado = Value

		End Set
	End Property
 

	Protected Friend _refCodChamado As BOChamado
	ReadOnly Property Chamado() As BOChamado
		Get

			' Any of four cases forces a reload: no cache yet, no CodChamado, a cached object
			' without a code, or a cached code that differs from CodChamado. For example, a cache
			' holding 7 while CodChamado is 9 loads 9.
			Dim bNeedLoad As Boolean = False

			If _refCodChamado Is Nothing Then
				_refCodChamado = New BOChamado
				_refCodChamado.CurrentDB = _DefaultDB
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _CodChamado.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad And Not _refCodChamado.CodChamado.HasValue Then
				bNeedLoad = True
			End If

			If Not bNeedLoad Then
				If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
					bNeedLoad = True
				End If
			End If

			If bNeedLoad Then
				' Without a CodChamado, the cache is replaced by a blank BOChamado, so the
				' property never returns Nothing.
				If Not _CodChamado.HasValue Then
					_refCodChamado = New BOChamado
					_refCodChamado.CurrentDB = _DefaultDB
				Else
					' The linked object always uses this answer's database, not its own default.
					_refCodChamado.CurrentDB = _DefaultDB
					_refCodChamado.Carrega(_CodChamado.Value)
				End If
			End If

			Chamado = _refCodChamado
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
 

	Protected Friend _Comentario As String
	Property Comentario() As String
		Get
			Return _Comentario
		End Get
		Set(ByVal Value As String)

			' A 201-character comment throws before the assignment, so the previous comment stays
			' in place.
			If Value.Length > 200 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSosSatisfacoesRespostasColCOMENTARIO"), "200", Value))
			End If

			_Comentario = Value

		End Set
	End Property
 

	Protected Friend _Datahora As Nullable( Of DateTime)
	Property Datahora() As Nullable( Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(ByVal Value As Nullable( Of DateTime))

			_Datahora = Value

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
 

		Protected Sub ZeraObjeto()
			_CodChamado = Nothing
			_refCodChamado = Nothing
			_CodSatisfacaoResposta = Nothing
			_Comentario = String.Empty
			_Datahora = Nothing
			_Tstamp = Nothing
		End Sub

		Function Carrega(ByVal CodSatisfacaoResposta As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
			Carrega = DBSOSSatisfacaoResposta.Carrega(Me, CodSatisfacaoResposta, Trans)
			' Clears the cached BOChamado after loading, so the next read of Chamado loads the
			' BOChamado for the newly loaded CodChamado.
			_refCodChamado = Nothing
		End Function

		''' <summary>
		''' Unlike Carrega, this leaves the cached BOChamado in place. Chamado still reloads it if
		''' the codes differ.
		''' </summary>
		Function CarregaAK1(ByVal CodChamado as Nullable(Of Int32),  Optional ByVal Trans As Object = Nothing) As Boolean
			CarregaAK1 = DBSOSSatisfacaoResposta.CarregaAK1(Me, CodChamado, Trans)
		End Function


	Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSOSSatisfacaoResposta, _
							Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, _
							Optional ByVal UseDB As eDatabases = eDatabases.Producao)

			' Same as CarregaListaAK1Excecao with no exception list.
			DBSOSSatisfacaoResposta.CarregaListaAK1Excecao(oList,Filtro, Nothing, nMaxReg, Trans, UseDB)

	End Sub

	Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSOSSatisfacaoResposta, _
					ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, _
					Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        DBSOSSatisfacaoResposta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)

	End Sub

	''' <summary>
	''' UseDB comes before Trans here, which is the reverse of CarregaList in
	''' BOSOSSatisfacaoQuestao, so positional calls must follow this order.
	''' </summary>
	Shared Function CarregaArray(ByVal Filtro As FiltroSOSSatisfacaoResposta, Optional ByVal nMaxReg As Int32 = 0, _
									Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSSatisfacaoResposta()
		CarregaArray = DBSOSSatisfacaoResposta.CarregaArray(Filtro, nMaxReg, UseDB, Trans)
	End Function

	''' <summary>
	''' Only CodChamado and Datahora are required, in that order; Comentario may stay empty.
	''' </summary>
	Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _CodChamado.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSosSatisfacoesRespostasColCOD_CHAMADO")))
		End If
		 If Not _Datahora.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSosSatisfacoesRespostasColDATAHORA")))
		End If
        DBSOSSatisfacaoResposta.Salva(Me, Trans)
	End Sub

	Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodSatisfacaoResposta.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOS_SATISFACAO_RESPOSTASSingular").ToLower))
		End If
        DBSOSSatisfacaoResposta.Remove(Me, Trans)
	End Sub

#Region "Zendesk"

    ''' <summary>
    ''' Uses no transaction and reads the active questions from eDatabases.Producao whatever
    ''' CurrentDB holds. Every item is checked before anything is written. Item scores are not
    ''' checked here.
    ''' </summary>
    Public Sub SalvaComItens(itens As List(Of BOSOSSatisfacaoRespostaItem))
        ' Verifica se todas as questões ativas estão respondidas
        Dim questoesAtivas As List(Of Int32) = BOSOSSatisfacaoQuestao.CarregaList(New FiltroSOSSatisfacaoQuestao With {.Ativo = True}, 0, Nothing, eDatabases.Producao) _
        .Select(Function(x) x.CodSatisfacaoQuestao.Value) _
        .ToList()

        If itens Is Nothing Then Throw New ApplicationException("Itens não informados!")

        ' Each item removes its question code from the working list. A second item for the same
        ' question, an inactive question or an unknown code is then not found and throws. For
        ' example, with active questions {1,2,3}, items 1,2,2 fail on the second 2.
        For Each it In itens
            If questoesAtivas.Contains(it.CodSatisfacaoQuestao.Value) Then
                questoesAtivas.Remove(it.CodSatisfacaoQuestao.Value)
            Else
                Throw New ApplicationException("Questão inexistente, duplicada ou inativa!")
            End If
        Next

        ' Any code left over is an active question with no item. For example, active {1,2,3} with
        ' items 1 and 3 leaves {2}. An empty item list passes only when no question is active.
        If questoesAtivas.Count > 0 Then
            Throw New ApplicationException("Questões ativas sem resposta!")
        End If

        ' Salva resposta com itens
        DBSOSSatisfacaoResposta.SalvaComItens(Me, itens)
    End Sub

#End Region

End Class
End Namespace
