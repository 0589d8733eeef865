' Links a support service to a city, with lazily cached BOServicoApoio and BOCidade references
' that reload when their codes change. Shared caches of cities, services and states are created on
' first use and serve ToString, which renders the state's Uf, the city name and the service name.
' SalvaLista replaces a service's whole set of city links inside one transaction. It first rejects
' services that have a TelefoneAtendimento together with cities, then removes existing links one
' by one and saves each new link, committing only if every step succeeds.
Imports TeldeRex
Imports comum.database
Imports UCodes

Public Class BOServicoApoioCidade
	Protected Friend _CodServico As Nullable(Of Integer)
	Protected Friend _CodServicoApoioCidade As Nullable(Of Integer)
	Protected Friend _CodCidade As Nullable(Of Integer)
	Protected Friend _refCodServico As BOServicoApoio
	Protected Friend _refCodCidade As BOCidade
	Protected Friend _Tstamp As Nullable(Of Integer)
	''' <summary>
	''' Shared by every instance and created on first read of CacheCidade; ZeraObjeto never touches
	''' it.
	''' </summary>
	Private Shared _cacheCidade As Cache.CacheEstaticoCidade
	Public Property CodServico As Nullable(Of Integer)
		Get
			Return _CodServico
		End Get

		Set(value As Nullable(Of Integer))
			_CodServico = value
		End Set
	End Property

	Public Property CodServicoApoioCidade As Nullable(Of Integer)
		Get
			Return _CodServicoApoioCidade
		End Get

		Set(value As Nullable(Of Integer))
			_CodServicoApoioCidade = value
		End Set
	End Property

	Public Property CodCidade As Nullable(Of Integer)
		Get
			Return _CodCidade
		End Get

		Set(value As Nullable(Of Integer))
			_CodCidade = value
		End Set
	End Property

	Public ReadOnly Property ServicoApoio As BOServicoApoio
		Get
			' Reloads when the cache is Nothing, the code is unset, the cached service has no code
			' or the codes differ; an unset code yields a fresh empty BOServicoApoio rather than
			' Nothing.
			Dim deveRecarregar As Boolean = False
			If (_refCodServico Is Nothing) Then
				_refCodServico = New BOServicoApoio()
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_CodServico.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_refCodServico.CodServico.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) Then
				If (_refCodServico.CodServico <> _CodServico) Then
					deveRecarregar = True
				End If
			End If
			If deveRecarregar Then
				If Not (_CodServico.HasValue) Then
					_refCodServico = New BOServicoApoio()
				Else
					_refCodServico.Carrega(_CodServico)
				End If
			End If
			Return _refCodServico
		End Get
	End Property

	Public ReadOnly Property Cidade As BOCidade
		Get
			' Same rule for the city: with _CodCidade 12 and a cached city holding 12 no load
			' happens; change CodCidade to 13 and the next read calls Carrega(13) on the cached
			' instance.
			Dim deveRecarregar As Boolean = False
			If (_refCodCidade Is Nothing) Then
				_refCodCidade = New BOCidade()
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_CodCidade.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) And Not (_refCodCidade.CodCidade.HasValue) Then
				deveRecarregar = True
			End If
			If Not (deveRecarregar) Then
				If (_refCodCidade.CodCidade <> _CodCidade) Then
					deveRecarregar = True
				End If
			End If
			If deveRecarregar Then
				If Not (_CodCidade.HasValue) Then
					_refCodCidade = New BOCidade()
				Else
					_refCodCidade.Carrega(_CodCidade)
				End If
			End If
			Return _refCodCidade
		End Get
	End Property

	''' <summary>
	''' Created on first access and then reused for the life of the process by all instances.
	''' </summary>
	Public Shared ReadOnly Property CacheCidade As Cache.CacheEstaticoCidade
		Get
			If (_cacheCidade Is Nothing) Then
				_cacheCidade = New Cache.CacheEstaticoCidade()
			End If
			Return _cacheCidade
		End Get
	End Property

	''' <summary>
	''' The backing field is declared further down the class, which VB permits; it follows the same
	''' create-on-first-read pattern.
	''' </summary>
	Public Shared ReadOnly Property CacheServico As Cache.CacheEstaticoServico
		Get
			If (_CacheServico Is Nothing) Then
				_CacheServico = New Cache.CacheEstaticoServico()
			End If
			Return _CacheServico
		End Get
	End Property

	Private Shared _CacheEstado As Cache.CacheEstaticoEstado
	Public Shared ReadOnly Property CacheEstado As Cache.CacheEstaticoEstado
		Get
			If (_CacheEstado Is Nothing) Then
				_CacheEstado = New Cache.CacheEstaticoEstado()
			End If
			Return _CacheEstado
		End Get
	End Property

	Private Shared _CacheServico As Cache.CacheEstaticoServico
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get

		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property

	''' <summary>
	''' Clears the per-instance references so the getters reload; the shared caches stay populated.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodServico = Nothing
		_CodServicoApoioCidade = Nothing
		_CodCidade = Nothing
		_refCodServico = Nothing
		_refCodCidade = Nothing
		_Tstamp = Nothing
	End Sub
	Public Function Carrega(CodServicoApoioCidade As Integer, Optional Trans As Object = Nothing) As Boolean
		Return DBServicoApoioCidade.Carrega(Me, CodServicoApoioCidade, Trans)
	End Function

	''' <summary>
	''' The alternate key is the city alone, so this finds a link for that city under any service;
	''' SalvaLista relies on that to move a city from another service to this one.
	''' </summary>
	Public Function CarregaAK1(CodCidade As Integer, Optional Trans As Object = Nothing) As Boolean
		Return DBServicoApoioCidade.CarregaAK1(Me, CodCidade, Trans)
	End Function

	Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroServicoApoioCidade, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		DBServicoApoioCidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Forwards the caller's exception list, which CarregaListaAK1 replaces with Nothing.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroServicoApoioCidade, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		DBServicoApoioCidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Shared Function CarregaArray(Filtro As FiltroServicoApoioCidade, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOServicoApoioCidade()
		Return DBServicoApoioCidade.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' CodServico is checked before CodCidade, so with both missing only the service error is
	''' raised.
	''' </summary>
	Public Sub Salva(Optional Trans As Object = Nothing)
		If Not (_CodServico.HasValue) Then
			Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmServicoApoioCidadesColCodServico")))
		End If
		If Not (_CodCidade.HasValue) Then
			Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmServicoApoioCidadesColCodCidade")))
		End If
		DBServicoApoioCidade.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional Trans As Object = Nothing)
		' Either missing value raises the same message; removal needs both the link's code and its
		' Tstamp.
		If Not (_CodServicoApoioCidade.HasValue) Then
			Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido." _
			 , ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")))
		End If
		If Not (_Tstamp.HasValue) Then
			Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido." _
			 , ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")))
		End If
		DBServicoApoioCidade.Remove(Me, Trans)
	End Sub


	Public Overrides Function ToString() As String
		' Example: city 10 cached with CodEstado 2, state 2 with Uf "SP", city name "Campinas",
		' service 4 named "Guincho" gives "SP\Campinas (Guincho)". The backslash is literal in a
		' VB string. With no city code the result is empty even when a service is set, and a
		' cached city without CodEstado makes .Value throw.
		If (CodCidade.HasValue) AndAlso (CodServico.HasValue) Then
			Return String.Format("{0}\{1} ({2})", CacheEstado(CacheCidade(CodCidade.Value).CodEstado.Value).Uf, CacheCidade(CodCidade.Value).Nome, CacheServico(CodServico.Value).Nome)
		ElseIf (CodCidade.HasValue) Then
			Return String.Format("{0}\{1}", CacheEstado(CacheCidade(CodCidade.Value).CodEstado.Value).Uf, CacheCidade(CodCidade.Value).Nome)
		Else
			Return String.Empty
		End If
	End Function

	''' <summary>
	''' Every load, removal and save below uses the same trans, so either the whole new city set is
	''' stored or nothing changes.
	''' </summary>
	Public Shared Sub SalvaLista(codServico As Integer, cidadesNoServico As List(Of BOServicoApoioCidade))
		Dim trans As Object = Nothing
		Try
			trans = DBControl.CriaTransacao(eDatabases.Producao)
			Dim servico As New BOServicoApoio()
			servico.Carrega(codServico, trans)
			' An empty list passes even when the service has a phone number, which simply removes
			' all of its cities.
			If Not (String.IsNullOrWhiteSpace(servico.TelefoneAtendimento)) AndAlso cidadesNoServico.Count > 0 Then
				Throw New ApplicationException("Um serviço não pode ter um número de atendimento e cidades vinculadas ao mesmo tempo.")
			End If
			' Estou removendo todos e selecionando e inserindo um a um porque assim os logs de auditoria terão o usuário correto
			' ao inserir/excluir uma cidade.
			Dim cidadesJahInseridas As BOServicoApoioCidade() = BOServicoApoioCidade.CarregaArray(
				New FiltroServicoApoioCidade() With {
				.CodServico = codServico
				}, trans:=trans)
			' Each removal needs the loaded Tstamp; any failing Remove jumps to the Catch and
			' rolls the whole replacement back.
			For Each cidade As BOServicoApoioCidade In cidadesJahInseridas
				cidade.Remove(trans)
			Next
			For Each c As BOServicoApoioCidade In cidadesNoServico
				Dim cidadeNova As New BOServicoApoioCidade()
				' Existing links of this service are already gone, so a hit here is the same city
				' linked to a different service, which is removed so the city ends up under this
				' service only.
				If cidadeNova.CarregaAK1(c._CodCidade, trans) Then
					cidadeNova.Remove(trans)
				End If
				' The caller's list objects are changed in place, so after the call they carry
				' this service code whatever they held before.
				c.CodServico = codServico
				c.CodCidade = c.CodCidade
				c.Salva(trans)
			Next
			' True commits only after every removal and save succeeded; the Catch passes False and
			' rethrows with Throw, keeping the original exception and stack trace.
			DBControl.FinalizaTransacao(trans, True)
		Catch ex As Exception
			DBControl.FinalizaTransacao(trans, False)
			Throw
		End Try

	End Sub
End Class
