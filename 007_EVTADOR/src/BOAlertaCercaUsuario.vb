#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Newtonsoft.Json

Imports TeldeRex
#End Region

''' <summary>
''' Business record for one row of ALERTAS_CERCA_USUARIOS: one user's display, acknowledgement and
''' do-not-disturb times for an alert. CodAcu is the row key. CodAc and CodUsuario form the
''' alternate key and are required by Salva.
''' </summary>
Public Class BOAlertaCercaUsuario
#Region "Campos Tabela ALERTAS_CERCA_USUARIOS"
	''' <summary>
	''' Database for this record, copied into the AlertaCerca and Usuario references before each
	''' load.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	Protected Friend _CodAc As System.Nullable(Of Integer)
	Protected Friend _refCodAc As EVTADOR.BOAlertaCerca
	Protected Friend _CodAcu As System.Nullable(Of Integer)
	Protected Friend _CodUsuario As System.Nullable(Of Integer)
	Protected Friend _refCodUsuario As EVTADOR.BOUsuario
	Protected Friend _DatahoraCiencia As System.Nullable(Of DateTime)
	Protected Friend _DatahoraExibicao As System.Nullable(Of DateTime)
	Protected Friend _NaoPerturbar As System.Nullable(Of DateTime)
	Protected Friend _Tstamp As System.Nullable(Of Integer)

	Public SaveAs As Boolean = False
#End Region

#Region "Propriedades Tabela ALERTAS_CERCA_USUARIOS"
	''' <summary>
	''' Conforme o DB das BOs é setado individualmente para cada objeto
	''' </summary>
	''' <remarks>10/12/2012</remarks>
	Public Property [CurrentDB]() As eDatabases
		Get
			Return Me._DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			Me._DefaultDB = value
		End Set
	End Property


#Region "Coluna CodAc"
	''' <remarks>13/11/2017</remarks>
	Public Property CodAc() As System.Nullable(Of Integer)
		Get
			Return Me._CodAc
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodAc = Value

		End Set
	End Property
	''' <summary>
	''' Retorna o objeto apontado pela coluna CodAc, carregando-o caso necessário
	''' </summary>
	''' <remarks>13/11/2017</remarks>
	Public ReadOnly Property AlertaCerca() As EVTADOR.BOAlertaCerca
		Get
			' Reloads when the reference is new, when either code is null, or when the codes
			' differ. Example: a reference loaded for CodAc 5 is reloaded once CodAc becomes 7. A
			' null CodAc gives an empty BOAlertaCerca, never Nothing.
			Dim bCarrega As Boolean = False

			' O array ainda naão foi iniciado
			If Me._refCodAc Is Nothing Then
				Me._refCodAc = New BOAlertaCerca
				Me._refCodAc.CurrentDB = Me._DefaultDB
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto é resetado
			If Not bCarrega And Not Me._CodAc.HasValue Then
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto carregado deve ser resetado
			If Not bCarrega And Not Me._refCodAc.CodAc.HasValue Then
				bCarrega = True
			End If

			' Only reached when both codes have values, so the Value reads below cannot throw.
			If Not bCarrega Then
				' Ambos os campos possuem valor, então devem ser comparados e carregados caso necessário
				If Me._refCodAc.CodAc.Value <> Me._CodAc.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If Not Me._CodAc.HasValue Then
					'o campo ta nulo, reseta o objeto
					Me._refCodAc = New BOAlertaCerca
					Me._refCodAc.CurrentDB = Me._DefaultDB
				Else
					' Novo array
					Me._refCodAc.CurrentDB = Me._DefaultDB
					' The load uses this record's database. The object is returned whether or not
					' the row is found.
					Me._refCodAc.Carrega(CInt(Me._CodAc))
				End If
			End If
			Return Me._refCodAc
		End Get
	End Property

#End Region

#Region "Coluna CodAcu"
	''' <remarks>13/11/2017</remarks>
	Public Property CodAcu() As System.Nullable(Of Integer)
		Get
			Return Me._CodAcu
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodAcu = Value

		End Set
	End Property
#End Region

#Region "Coluna CodUsuario"
	''' <remarks>13/11/2017</remarks>
	Public Property CodUsuario() As System.Nullable(Of Integer)
		Get
			Return Me._CodUsuario
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodUsuario = Value

		End Set
	End Property
	''' <summary>
	''' Retorna o objeto apontado pela coluna CodUsuario, carregando-o caso necessário
	''' </summary>
	''' <remarks>13/11/2017</remarks>
	Public ReadOnly Property Usuario() As EVTADOR.BOUsuario
		Get
			' Same reload rules, keyed on CodUsuario. A null CodUsuario gives an empty BOUsuario.
			Dim bCarrega As Boolean = False

			' O array ainda naão foi iniciado
			If Me._refCodUsuario Is Nothing Then
				Me._refCodUsuario = New BOUsuario
				Me._refCodUsuario.CurrentDB = Me._DefaultDB
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto é resetado
			If Not bCarrega And Not Me._CodUsuario.HasValue Then
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto carregado deve ser resetado
			If Not bCarrega And Not Me._refCodUsuario.CodUsuario.HasValue Then
				bCarrega = True
			End If

			If Not bCarrega Then
				' Ambos os campos possuem valor, então devem ser comparados e carregados caso necessário
				If Me._refCodUsuario.CodUsuario.Value <> Me._CodUsuario.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If Not Me._CodUsuario.HasValue Then
					'o campo ta nulo, reseta o objeto
					Me._refCodUsuario = New BOUsuario
					Me._refCodUsuario.CurrentDB = Me._DefaultDB
				Else
					' Novo array
					Me._refCodUsuario.CurrentDB = Me._DefaultDB
					Me._refCodUsuario.Carrega(CInt(Me._CodUsuario))
				End If
			End If
			Return Me._refCodUsuario
		End Get
	End Property

#End Region

#Region "Coluna DatahoraCiencia"
	Public Property DatahoraCiencia() As System.Nullable(Of DateTime)
		Get
			Return Me._DatahoraCiencia
		End Get
		Set(ByVal Value As System.Nullable(Of DateTime))

			Me._DatahoraCiencia = Value

		End Set
	End Property
#End Region

#Region "Coluna DatahoraExibicao"
	Public Property DatahoraExibicao() As System.Nullable(Of DateTime)
		Get
			Return Me._DatahoraExibicao
		End Get
		Set(ByVal Value As System.Nullable(Of DateTime))

			Me._DatahoraExibicao = Value

		End Set
	End Property
#End Region

#Region "Coluna NaoPerturbar"
	''' <summary>
	''' No check against the current time, so a past value is stored as given.
	''' </summary>
	Public Property NaoPerturbar() As System.Nullable(Of DateTime)
		Get
			Return Me._NaoPerturbar
		End Get
		Set(ByVal Value As System.Nullable(Of DateTime))

			Me._NaoPerturbar = Value

		End Set
	End Property
#End Region

#Region "Coluna Tstamp"
	''' <summary>
	''' Coluna criada automáticamente para controle pelo MSSQL
	''' </summary>
	Public Property Tstamp() As System.Nullable(Of Integer)
		Get
			Return Me._Tstamp
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._Tstamp = Value

		End Set
	End Property
#End Region

#End Region

#Region "Construtores e Destrutor"
	''' <summary>
	''' Zera os atributos do objeto 
	''' </summary>
	''' <remarks>10/07/2007</remarks>
	Protected Sub ZeraObjeto()
		Me._CodAc = Nothing
		Me._refCodAc = Nothing

		Me._CodAcu = Nothing

		Me._CodUsuario = Nothing
		Me._refCodUsuario = Nothing

		Me._DatahoraCiencia = Nothing

		Me._DatahoraExibicao = Nothing

		Me._NaoPerturbar = Nothing

		Me._Tstamp = Nothing

	End Sub
#End Region

#Region "Métodos Públicos/Overrides"
#Region "Função de carregar os dados de ALERTAS_CERCA_USUARIOS"
	''' <summary>
	''' Carrega os Dados da Tabela ALERTAS_CERCA_USUARIOS, retorna TRUE se encontrou o registro
	''' </summary>
	''' <returns>TRUE caso encontrou o registro a ser carregado.
	''' <para>FALSE caso algo ocorreu, seja de conexão ou registro não encontrado</para></returns>
	''' <remarks>10/07/2007
	''' </remarks>
	Public Function [Carrega](ByVal CodAcu As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' References are cleared after the load, even when it returns False, so AlertaCerca and
		' Usuario reload against the codes now in the fields.
		Carrega = DBAlertaCercaUsuario.Carrega(Me, CodAcu, Trans)
		' Limpa o array de objetos apontados para forçar o carregamento caso seja necessário
		Me._refCodAc = Nothing
		Me._refCodUsuario = Nothing
	End Function
#End Region

#Region "Funções de carregar os dados de ALERTAS_CERCA_USUARIOS por Alternate Key"
	''' <summary>
	''' Carrega os Dados da Tabela ALERTAS_CERCA_USUARIOS, retorna TRUE se encontrou o registro
	''' </summary>
	''' <returns>TRUE caso encontrou o registro a ser carregado.
	''' <para>FALSE caso algo ocorreu, seja de conexão ou registro não encontrado</para></returns>
	''' <remarks>10/07/2007
	''' </remarks>
	Public Function CarregaAK1(ByVal CodAc As System.Nullable(Of Integer), ByVal CodUsuario As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
		' Looks up by the CodAc and CodUsuario pair. Returns False when no row matches, which the
		' Registra shortcuts use to decide between updating and creating.
		If UseDB <> eDatabases.Producao Then Me._DefaultDB = UseDB
		Return DBAlertaCercaUsuario.CarregaAK1(Me, CodAc, CodUsuario, Trans)
	End Function

#End Region

#Region "Funções de carregar colecoes de ALERTAS_CERCA_USUARIOS segundo filtros"
	''' <summary>
	''' Retorna coleção de ALERTAS_CERCA_USUARIOS
	''' </summary>
	''' <param name="Filtro">Filtro</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Pela Alternate Key</remarks>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAlertaCercaUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBAlertaCercaUsuario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Retorna coleção de ALERTAS_CERCA_USUARIOS
	''' </summary>
	''' <param name="Filtro">Filtro</param>
	''' <param name="oExceptionList">Lista de excecao do filtro</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Pela Alternate Key</remarks>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAlertaCercaUsuario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBAlertaCercaUsuario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Retorna ARRAY de ALERTAS_CERCA_USUARIOS
	''' </summary>
	''' <param name="Filtro">Filtro a Aplicar. Pode ser NOTHING caso seja para carregar a coleção inteira</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Retorna um Array fortemente tipado com os dados carregados.
	''' Cada objeto dessa coleção representa uma linha de resultados no DB</remarks>
	Public Shared Function [CarregaArray](ByVal Filtro As FiltroAlertaCercaUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaUsuario()
		Return DBAlertaCercaUsuario.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function


	''' <summary>
	''' Retorna ARRAY de ALERTAS_CERCA_USUARIOS
	''' </summary>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Retorna um Array fortemente tipado com os dados carregados.
	''' Cada objeto dessa coleção representa uma linha de resultados no DB</remarks>
	Public Shared Function [CarregaArray](ByVal lCodACs As List(Of Integer), Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaUsuario()
		Return DBAlertaCercaUsuario.CarregaArray(lCodACs, nMaxReg, Trans, UseDB)
	End Function

#End Region

#Region "Função de gravar os dados de ALERTAS_CERCA_USUARIOS"
	''' <summary>
	''' Função de gravar os dados de ALERTAS_CERCA_USUARIOS
	''' </summary>
	Public Sub [Salva](Optional ByVal Trans As Object = Nothing)

		' Verifica preenchimento dos campos obrigatórios da Tabela ALERTAS_CERCA_USUARIOS
		If Not Me._CodAc.HasValue Then
			' Both parts of the alternate key must be set before the database layer is called. The
			' three time fields may stay null.
			Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAlertasCercasUsuariosColCOD_AC")))
		End If
		If Not Me._CodUsuario.HasValue Then
			Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAlertasCercasUsuariosColCOD_USUARIO")))
		End If
		DBAlertaCercaUsuario.Salva(Me, Trans)

	End Sub
#End Region

#Region "Função de deletar os dados de ALERTAS_CERCA_USUARIOS"
	''' <summary>
	''' Função de deletar os dados de ALERTAS_CERCA_USUARIOS
	''' </summary>
	Public Sub [Remove](Optional ByVal Trans As Object = Nothing)
		' Verifica se tem o codigo chave para poder excluir
		If Not Me._CodAcu.HasValue Then
			' Both CodAcu and Tstamp must be set, so only a record loaded or saved with them
			' filled can be removed. Both cases give the same message.
			Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular").ToLower))
		End If
		If Not Me._Tstamp.HasValue Then
			Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular").ToLower))
		End If

		DBAlertaCercaUsuario.Remove(Me, Trans)
	End Sub
#End Region

#Region "Atalhos"
	''' <summary>
	''' Builds a new record with only DatahoraExibicao set and saves it. Unlike the two shortcuts
	''' below, it does not look up an existing row for the pair first.
	''' </summary>
	Public Shared Function [RegistraExibicao](CodAlerta As Integer, CodUsuario As Integer, Optional ByVal Trans As Object = Nothing) As BOAlertaCercaUsuario
		Dim boAcu As New BOAlertaCercaUsuario
		boAcu.CodAc = CodAlerta
		boAcu.CodUsuario = CodUsuario
		boAcu.DatahoraExibicao = DataHoraAtual()
		boAcu.Salva(Trans)
		Return boAcu
	End Function
	''' <summary>
	''' Acknowledgement for the pair: updates the existing row or creates one. Each call overwrites
	''' DatahoraCiencia with the current time.
	''' </summary>
	Public Shared Function [RegistraCiencia](CodAlerta As Integer, CodUsuario As Integer, Optional ByVal Trans As Object = Nothing) As BOAlertaCercaUsuario
		Dim boAcu As New BOAlertaCercaUsuario
		' Read once, so a newly created row gets identical display and acknowledgement times.
		Dim Agora As DateTime = DataHoraAtual()

		' The lookup is not given Trans; only Salva runs inside it.
		If Not boAcu.CarregaAK1(CodAlerta, CodUsuario) Then
			' A fresh object replaces the one used for the failed lookup, so nothing that lookup
			' left behind is saved. An existing row keeps its DatahoraExibicao.
			boAcu = New BOAlertaCercaUsuario
			boAcu.CodAc = CodAlerta
			boAcu.CodUsuario = CodUsuario
			boAcu.DatahoraExibicao = Agora
		End If

		boAcu.DatahoraCiencia = Agora

		boAcu.Salva(Trans)
		Return boAcu
	End Function
	''' <summary>
	''' Sets do-not-disturb for the pair, creating the row if absent. NaoPerturbarAte is stored as
	''' given.
	''' </summary>
	Public Shared Function [RegistraNaoPerturbe](CodAlerta As Integer, CodUsuario As Integer, NaoPerturbarAte As DateTime, Optional ByVal Trans As Object = Nothing) As BOAlertaCercaUsuario
		Dim boAcu As New BOAlertaCercaUsuario
		Dim Agora As DateTime = DataHoraAtual()

		If Not boAcu.CarregaAK1(CodAlerta, CodUsuario) Then
			boAcu = New BOAlertaCercaUsuario
			boAcu.CodAc = CodAlerta
			boAcu.CodUsuario = CodUsuario
			boAcu.DatahoraExibicao = Agora
		End If

		' An earlier acknowledgement is kept. If there was none, do-not-disturb also counts as
		' acknowledgement at the current time.
		If Not boAcu.DatahoraCiencia.HasValue Then boAcu.DatahoraCiencia = Agora
		boAcu.NaoPerturbar = NaoPerturbarAte
		boAcu.Salva(Trans)
		Return boAcu
	End Function
#End Region
#End Region

End Class
