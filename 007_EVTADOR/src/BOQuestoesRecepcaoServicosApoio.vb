Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex
Imports System
''' <summary>
''' Business object for the link between an intake question and a support service, holding an Exibir
''' value from 0 to 2.
''' </summary>
Public Class BOQuestoesRecepcaoServicosApoio
	''' <summary>
	''' Tabela de relacionamento entre questões e serviços
	''' </summary>

#Region "Declarações"
Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

Protected Friend _CodQuestaoRecepcaoServicosApoio As Int32? 'PK
Protected Friend _CodQuestaoRecepcao As Int32?
Protected Friend _refCodQuestaoRecepcao As EVTADOR.BOQuestoesRecepcao
Protected Friend _CodServico As Int32?
Protected Friend _refCodServico As EVTADOR.BOServicoApoio
Protected Friend _Exibir As Int32?
Protected Friend _Tstamp As Int32?

#End Region

#Region "Propriedades"
	Public Property CurrentDB As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_QUESTAO_RECEPCAO_SERVICOS_APOIO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodQuestaoRecepcaoServicosApoio() As Int32?
		Get
			Return _CodQuestaoRecepcaoServicosApoio
		End Get
		Set(value As Int32?)
			_CodQuestaoRecepcaoServicosApoio = Value
		End Set
	End Property

	''' <summary>
	''' Este campo referencia a tabela QUESTOES_RECEPCAO, que armazena as questões.
	''' </summary>
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_QUESTAO_RECEPCAO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodQuestaoRecepcao() As Int32?
		Get
			Return _CodQuestaoRecepcao
		End Get
		Set(value As Int32?)
			_CodQuestaoRecepcao = Value
		End Set
	End Property

	''' <summary>
	''' Loads the question lazily. The cached object is reused only while its key matches
	''' CodQuestaoRecepcao. It is reloaded from CurrentDB when the key differs, and replaced with an
	''' empty object when the key is Nothing.
	''' </summary>
	Public ReadOnly Property QuestaoRecepcao() As EVTADOR.BOQuestoesRecepcao
		Get
			Dim Refresh As Boolean = False
			If _refCodQuestaoRecepcao Is Nothing Then
				_refCodQuestaoRecepcao = New EVTADOR.BOQuestoesRecepcao
				_refCodQuestaoRecepcao.CurrentDB = _DefaultDB
				Refresh = True
			End If

			If Refresh = False And Not _CodQuestaoRecepcao.HasValue Then Refresh = True
			If Refresh = False And Not _refCodQuestaoRecepcao.CodQuestaoRecepcao.HasValue Then Refresh = True
			If Refresh = False Then
				If _refCodQuestaoRecepcao.CodQuestaoRecepcao.Value <> _CodQuestaoRecepcao.Value Then
				Refresh = True
				End If
			End If
			If Refresh = True Then
				If Not CodQuestaoRecepcao.HasValue Then
					_refCodQuestaoRecepcao = New EVTADOR.BOQuestoesRecepcao
					_refCodQuestaoRecepcao.CurrentDB = _DefaultDB
				Else
					_refCodQuestaoRecepcao.CurrentDB = _DefaultDB
					_refCodQuestaoRecepcao.Carrega( CodQuestaoRecepcao.Value, Nothing )
				End If
			End If
			Return _refCodQuestaoRecepcao
		End Get
	End Property

	''' <summary>
	''' Este campo referencia a tabela SERVICOS_APOIO, que armazena os Serviços de Apoio que serão utilizados no SAPH.
	''' </summary>
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_SERVICO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodServico() As Int32?
		Get
			Return _CodServico
		End Get
		Set(value As Int32?)
			_CodServico = Value
		End Set
	End Property

	''' <summary>
	''' Same caching rule, keyed on CodServico.
	''' </summary>
	Public ReadOnly Property ServicoApoioCausador() As EVTADOR.BOServicoApoio
		Get
			Dim Refresh As Boolean = False
			If _refCodServico Is Nothing Then
				_refCodServico = New EVTADOR.BOServicoApoio
				_refCodServico.CurrentDB = _DefaultDB
				Refresh = True
			End If

			If Refresh = False And Not _CodServico.HasValue Then Refresh = True
			If Refresh = False And Not _refCodServico.CodServico.HasValue Then Refresh = True
			If Refresh = False Then
				If _refCodServico.CodServico.Value <> _CodServico.Value Then
				Refresh = True
				End If
			End If
			If Refresh = True Then
				If Not CodServico.HasValue Then
					_refCodServico = New EVTADOR.BOServicoApoio
					_refCodServico.CurrentDB = _DefaultDB
				Else
					_refCodServico.CurrentDB = _DefaultDB
					_refCodServico.Carrega( CodServico.Value, Nothing )
				End If
			End If
			Return _refCodServico
		End Get
	End Property

	''' <value>Tipo: Int32; Somente leitura: Não; Nulo: Não; Nome Físico: 'EXIBIR'; Tamanho Máximo: 1</value>
	''' <returns>Retorna um valor Int32</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property Exibir() As Int32
		Get
			' The field is nullable but the property is not, so reading it before a value is set
			' throws InvalidOperationException.
			Return _Exibir.Value
		End Get
		Set(value As Int32)
			' Only 0, 1 or 2 is accepted. For example, 3 or -1 is rejected, with "2" reported as
			' the limit.
			If value < 0 or value > 2 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmRespostasRecepcaoColEXIBIR"), "2", value))
			_Exibir = value
		End Set
	End Property

	Public Property Tstamp() As Int32?
		Get
			Return _Tstamp
		End Get
		Set(value As Int32?)
			_Tstamp = Value
		End Set
	End Property
	''' <summary>Utilizada para criar varias tabelas com o mesmo conteudo </summary>
	Public SaveAs As Boolean = False
#End Region

#Region "Metodos"
	''' <summary>
	''' Zera todos os campos do objeto BOQuestoesRecepcaoServicosApoio
	''' </summary>
	Protected Sub ZeraObjeto()
		' The primary key and CurrentDB are left as they are.
		_CodQuestaoRecepcao = Nothing
		_refCodQuestaoRecepcao = Nothing
		_CodServico = Nothing
		_refCodServico = Nothing
		_Exibir = Nothing
		_Tstamp = Nothing
	End Sub

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroQuestoesRecepcaoServicosApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestoesRecepcaoServicosApoio()
		Return DBQuestoesRecepcaoServicosApoio.CarregaArray( Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Carrega BOQuestoesRecepcaoServicosApoio
	''' </summary>
	Public Function Carrega( CodQuestaoRecepcaoServicosApoio As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBQuestoesRecepcaoServicosApoio.Carrega(Me, CodQuestaoRecepcaoServicosApoio, Trans )
	End Function

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Function CarregaAK1(ByVal CodQuestaoRecepcao As Int32, ByVal CodServicoApoio As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBQuestoesRecepcaoServicosApoio.CarregaAK1(Me, CodQuestaoRecepcao, CodServicoApoio, Trans )
	End Function

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroQuestoesRecepcaoServicosApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with oExceptionList passed as Nothing.
		DBQuestoesRecepcaoServicosApoio.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroQuestoesRecepcaoServicosApoio, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBQuestoesRecepcaoServicosApoio.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As EVTADOR.FiltroQuestoesRecepcaoServicosApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Return DBQuestoesRecepcaoServicosApoio.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Shared Sub RemoveQuestao(ByVal CodQuestao As Integer, Optional ByVal Trans As Object = Nothing)
		' Only CodQuestaoRecepcao is set on the filter, so every link row of that question is
		' removed.
		Dim F As New FiltroQuestoesRecepcaoServicosApoio
		F.CodQuestaoRecepcao = CodQuestao
		DBQuestoesRecepcaoServicosApoio.Remove(F, Trans)
	End Sub

	''' <summary>
	''' Replaces all service links of a question in one transaction on the production database. Old
	''' rows are deleted first, then one row is written per entry of Valores. Each key is a service
	''' code and each value is its Exibir. For example, {"12": "1", "15": "0"} gives service 12 with
	''' Exibir 1 and service 15 with Exibir 0.
	''' </summary>
	Public Shared Sub AtualizaQuestoesRecepcaoServicoDeApoio(CodQuestao As Integer, Valores As Specialized.NameValueCollection)
		Dim Trans As Object = Nothing

		Try
			Trans = DBControl.CriaTransacao(eDatabases.Producao)
			RemoveQuestao(CodQuestao, Trans)

			For Each key In Valores.AllKeys
				Dim q As New BOQuestoesRecepcaoServicosApoio
				q.CodQuestaoRecepcao = CodQuestao
				' A key or value that is not a number throws InvalidCastException, and an Exibir
				' outside 0 to 2 throws from the setter. Either way the transaction is rolled
				' back.
				q.CodServico = CType(key, Integer)
				q.Exibir = CInt(Valores(key))
				q.Salva(Trans)
			Next

			DBControl.FinalizaTransacao(Trans, True)

		Catch ex As Exception
			DBControl.FinalizaTransacao(Trans, False)
			' Throw with no argument rethrows with the original stack trace.
			Throw

		End Try

	End Sub

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' All three fields are required. Exibir is tested on the field because the property getter
		' would throw when it is unset.
		If Not _CodQuestaoRecepcao.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColCOD_QUESTAO_RECEPCAO")))
		End If
		If Not _CodServico.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColCOD_SERVICO")))
		End If
		If Not _Exibir.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColEXIBIR")))
		End If
		DBQuestoesRecepcaoServicosApoio.Salva( Me, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena um relacionamento entre as questões de recepção e os serviços de apoio.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the key and Tstamp must be set before the delete is passed to the data layer.
		If Not _CodQuestaoRecepcaoServicosApoio.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
		End If
	DBQuestoesRecepcaoServicosApoio.Remove( Me, Trans)
	End Sub


#End Region

End Class
