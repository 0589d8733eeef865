''' <summary>
''' Holds one removal record keyed by CodApresentacao, with Datahora and Tstamp, and passes itself
''' to DBApresentacaoRemocao for every load, save and delete. Carrega, Salva and Remove work on this
''' single instance. The shared CarregaArray, CarregaDT and RemoveAll work on the set chosen by a
''' FiltroApresentacaoRemocao, and MaxReg defaults to 0. Salva and Remove need a key, and RemoveAll
''' needs a date filter, so those calls throw ApplicationException before anything reaches the
''' database layer.
''' </summary>
Public Class BOApresentacaoRemocao
	Protected Friend _Clone As BOApresentacaoRemocao

	Protected Friend _CodApresentacao As Global.System.Nullable(Of Integer)
	Protected Friend _Datahora As Global.System.Nullable(Of Date)
	Protected Friend _Tstamp As Global.System.Nullable(Of Integer)


	Public Property CodApresentacao() As Global.System.Nullable(Of Integer)

		Get
			Return _CodApresentacao
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_CodApresentacao = value
		End Set

	End Property


	Public Property Datahora() As Global.System.Nullable(Of Date)

		Get
			Return _Datahora
		End Get

		Set(ByVal value As Global.System.Nullable(Of Date))
			_Datahora = value
		End Set

	End Property


	Public Property Tstamp() As Global.System.Nullable(Of Integer)

		Get
			Return _Tstamp
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	Protected Sub ZeraObjeto()

		_CodApresentacao = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

		_Clone = Nothing

	End Sub

	Public Function Carrega(ByVal CodApresentacao As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		' Passes the key and options straight through and returns the database layer's Boolean
		' unchanged.
		Return DBApresentacaoRemocao.Carrega(Me, CodApresentacao, Opcoes)

	End Function


	Public Shared Function CarregaArray(ByVal Filtro As FiltroApresentacaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOApresentacaoRemocao()

		Return DBApresentacaoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)

	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroApresentacaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

		Return DBApresentacaoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)

	End Function

	Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)

		' Salva and Remove test the same field, so a record with no key can be neither saved nor
		' removed, while Datahora and Tstamp may stay empty.
		If Not _CodApresentacao.HasValue Then
			Throw New ApplicationException("Cod Apresentacao: Campo obrigatório não preenchido.")
		End If

		DBApresentacaoRemocao.Salva(Me, Opcoes)

	End Sub

	Public Overloads Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)

		If Not _CodApresentacao.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBApresentacaoRemocao.Remove(Me, Opcoes)

	End Sub

	Public Shared Sub RemoveAll(ByVal Filtro As FiltroApresentacaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

		' At least one of Datahora, DatahoraI or DatahoraF must be set, so RemoveAll never runs
		' with no date bound; a Nothing Filtro fails here with NullReferenceException before this
		' message can be raised.
		If Not (Filtro.Datahora.HasValue OrElse Filtro.DatahoraI.HasValue OrElse Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBApresentacaoRemocao.RemoveAll(Filtro, Opcoes)

	End Sub

	Public Sub New()

	End Sub

End Class
