' Holds one satisfaction-survey question (active flag, code, name, order, tstamp) and hands
' loading, listing, saving and removal to DBSOSSatisfacaoQuestao, passing either itself or a
' filter, plus an optional transaction. Validation happens here before the data layer is reached.
' The Nome setter limits the length. Salva checks the required fields and that no other active
' question has the same order. CheckOrdem reuses CarregaList with a one-row limit. CarregaListaAK1
' turns the same list into ordered entries for a list control.
Imports SyleNia
Imports TeldeRex

Namespace SOSDaldaren
    Public Class BOSOSSatisfacaoQuestao

	''' <summary>
	''' Starts at eDatabases.Producao. Related objects elsewhere copy this value through CurrentDB
	''' so they read from the same database.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Protected Friend _Ativo As Nullable( Of Boolean)
	Property Ativo() As Nullable( Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(ByVal Value As Nullable( Of Boolean))

			_Ativo = Value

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
 

	Protected Friend _Nome As String
	Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)

			' Anything over 20 characters is rejected, so a 21-character name throws. _Nome keeps
			' its old value because the assignment comes after the check.
			If Value.Length > 20 Then
				Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 20 caracteres. O valor '{0}' não é válido.", Value))
			End If

			_Nome = Value

		End Set
	End Property
 

	Protected Friend _Ordem As Nullable( Of Int32)
	Property Ordem() As Nullable( Of Int32)
		Get
			Return _Ordem
		End Get
		Set(ByVal Value As Nullable( Of Int32))

			_Ordem = Value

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
 

		''' <summary>
		''' Resets the data fields but leaves _DefaultDB alone. _Nome becomes String.Empty, which is
		''' the value Salva reports as missing.
		''' </summary>
		Protected Sub ZeraObjeto()
			_Ativo = Nothing
			_CodSatisfacaoQuestao = Nothing
			_Nome = String.Empty
			_Ordem = Nothing
			_Tstamp = Nothing
		End Sub

		Function Carrega(ByVal CodSatisfacaoQuestao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
			Carrega = DBSOSSatisfacaoQuestao.Carrega(Me, CodSatisfacaoQuestao, Trans)
		End Function

		Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
			CarregaAK1 = DBSOSSatisfacaoQuestao.CarregaAK1(Me, FiltroNome, Trans)
		End Function

	''' <summary>
	''' oList is typed as Object, so Items, Clear and AddRange are resolved by late binding at run
	''' time.
	''' </summary>
	Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSOSSatisfacaoQuestao, _
							Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, _
							Optional ByVal UseDB As eDatabases = eDatabases.Producao)

		' The Catch only rethrows, so any failure from loading or filling reaches the caller
		' unchanged.
		Try
			Dim DadosTemp As List(Of BOSOSSatisfacaoQuestao) = BOSOSSatisfacaoQuestao.CarregaList(Filtro, nMaxReg, Trans, UseDB)
			oList.items.Clear()
            ' Sorts by Ordem, with a missing order counted as 0 so it comes first. Each entry's
            ' text is "Ordem-Nome" and its value is the question code. For example, Ordem 3, Nome
            ' "Prazo" and code 12 give text "3-Prazo" and value "12".
            oList.Items.AddRange(DadosTemp.OrderBy(Function(x) x.Ordem.GetValueOrDefault(0)) _
                                                     .Select(Function(x) New ListItem($"{x.Ordem.ToString}-{x.Nome}", x.CodSatisfacaoQuestao.ToString())).ToArray)
		Catch ex As Exception : Throw : End Try

	End Sub

	Shared Function CarregaList(ByVal Filtro As FiltroSOSSatisfacaoQuestao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOSOSSatisfacaoQuestao)
		CarregaList = DBSOSSatisfacaoQuestao.CarregaList(Filtro, nMaxReg, Trans, UseDB)
	End Function

	Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _Ativo.HasValue Then
			Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmSatisfacaoQuestoesColAtivo")))
		End If
		' Nome set to Nothing also fails here, because the VB = operator treats Nothing as equal
		' to String.Empty.
		If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmSatisfacaoQuestoesColNome")))
		End If
		If Not _Ordem.HasValue Then
			Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColOrdem")))
		End If

		' Only active questions need a unique Ordem, so inactive ones may share one. The lookup
		' asks for an active question with the same Ordem and passes this question's own code as
		' CodSatisfacaoQuestaoDif. If a match is found, its Nome goes into the error.
		If _Ativo.GetValueOrDefault(False) Then
			Dim ExisteOrdem As BOSOSSatisfacaoQuestao = BOSOSSatisfacaoQuestao.CheckOrdem(New FiltroSOSSatisfacaoQuestao() With {.Ordem = _Ordem.Value, .Ativo = True, .CodSatisfacaoQuestaoDif = _CodSatisfacaoQuestao}, Trans)
			If ExisteOrdem IsNot Nothing Then
				Throw New ApplicationException(String.Format(ML.Valor("frmSatisfacaoQuestoes.msg.001"), ExisteOrdem.Nome))
			End If
		End If

		DBSOSSatisfacaoQuestao.Salva(Me, Trans)
	End Sub

	Sub Remove(Optional ByVal Trans As Object = Nothing)
		' The code and Tstamp must both be set; if either is missing, the same not-yet-saved
		' message is thrown.
		If Not _CodSatisfacaoQuestao.HasValue Then Throw New ApplicationException("Esta questao ainda não foi salva no banco de dados para poder ser removida.")
		If Not _Tstamp.HasValue Then Throw New ApplicationException("Esta questao ainda não foi salva no banco de dados para poder ser removida.")
        DBSOSSatisfacaoQuestao.Remove(Me, Trans)
	End Sub

	''' <summary>
	''' Asks CarregaList for at most one row and returns it, or Nothing when there is no match. It
	''' always reads the default database.
	''' </summary>
	Shared Function CheckOrdem(ByVal Filtro As FiltroSOSSatisfacaoQuestao, Optional ByVal Trans As Object = Nothing) As BOSOSSatisfacaoQuestao
		Dim EncontradoQuestao As List(Of BOSOSSatisfacaoQuestao) = CarregaList(Filtro, 1, Trans)

		If EncontradoQuestao.Count > 0 Then
			Return EncontradoQuestao(0)
		Else
			Return Nothing
		End If
	End Function

End Class

End Namespace
