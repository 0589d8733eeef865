Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex
Imports System
''' <summary>
''' Business object for one possible answer to an intake question, with its display name, display
''' order, weight and active flag.
''' </summary>
Public Class BORespostasRecepcao
	''' <summary>
	''' Tabela de respostas à questões de recepção
	''' </summary>

#Region "Declarações"
Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

Protected Friend _CodRespostaRecepcao As Int32? 'PK
Protected Friend _CodQuestaoRecepcao As Int32?
Protected Friend _refCodQuestaoRecepcao As EVTADOR.BOQuestoesRecepcao
Protected Friend _Nome As String
Protected Friend _Ordem As Int32?
Protected Friend _Ativo As Boolean?
Protected Friend _Peso As Int32?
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
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_RESPOSTA_RECEPCAO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodRespostaRecepcao() As Int32?
		Get
			Return _CodRespostaRecepcao
		End Get
		Set(value As Int32?)
			_CodRespostaRecepcao = Value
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
	''' Same caching rule as the other lazy references. The cached question is reused only while its
	''' key matches CodQuestaoRecepcao, and it is reset to an empty object when the key is Nothing.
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
	''' É o nome da resposta que será mostrado para o usuário.
	''' </summary>
	''' <value>Tipo: String; Somente leitura: Não; Nulo: Não; Nome Físico: 'NOME'; Tamanho Máximo: 255</value>
	''' <returns>Retorna um valor String</returns>
	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(value As String)
			' The limit is 255 characters, so a 256-character name is rejected. Nothing cannot be
			' assigned, because value.Length is read first.
			If value.Length > 255 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmRespostasRecepcaoColNOME"), "255", value))
			_Nome = value
		End Set
	End Property

	''' <summary>
	''' Este campo se refere a ordem que a resposta será mostrada para o usuário.
	''' </summary>
	''' <value>Tipo: Int32; Somente leitura: Não; Nulo: Não; Nome Físico: 'ORDEM'</value>
	''' <returns>Retorna um valor Int32</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property Ordem() As Int32
		Get
			' Reading this before a value is set throws InvalidOperationException.
			Return _Ordem.Value
		End Get
		Set(value As Int32)
			' Zero is allowed; only negative values are rejected.
			If value < 0 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMenorQueOSuportado"), ML.Valor("frmRespostasRecepcaoColORDEM"), "0", value))
			_Ordem = value
		End Set
	End Property

	Public Property Peso() As Int32?
		Get
			Return _Peso
		End Get
		Set(value As Int32?)
			_Peso = Value
		End Set
	End Property

	Public Property Ativo() As Boolean?
		Get
			Return _Ativo
		End Get
		Set(value As Boolean?)
			_Ativo = Value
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
	''' Zera todos os campos do objeto BORespostasRecepcao
	''' </summary>
	Protected Sub ZeraObjeto()
		' The primary key and CurrentDB are left as they are.
		_CodQuestaoRecepcao = Nothing
		_refCodQuestaoRecepcao = Nothing
		_Nome = Nothing
		_Ordem = Nothing
		_Peso = Nothing
		_Tstamp = Nothing
		_Ativo = Nothing
	End Sub

	Public Shared Function Valor2Texto(ByVal Cod as Int32) As String
		Return DBRespostasRecepcao.Valor2Texto(Cod)
	End Function
	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BORespostasRecepcao()
		Return DBRespostasRecepcao.CarregaArray( Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Carrega BORespostasRecepcao
	''' </summary>
	Public Function Carrega( CodRespostaRecepcao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBRespostasRecepcao.Carrega(Me, CodRespostaRecepcao, Trans )
	End Function

	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Function CarregaAK1(ByVal FiltroNome As String, ByVal CodQuestaoRecepcao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBRespostasRecepcao.CarregaAK1(Me, FiltroNome, CodQuestaoRecepcao, Trans )
	End Function

	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with oExceptionList passed as Nothing.
		DBRespostasRecepcao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1ComOrdem(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Same arguments as CarregaListaAK1, but it calls the ordered list load of the data layer.
		DBRespostasRecepcao.CarregaListaAK1ExcecaoComOrdem(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub


	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As EVTADOR.FiltroRespostasRecepcao, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBRespostasRecepcao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As EVTADOR.FiltroRespostasRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Return DBRespostasRecepcao.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' In Visual Basic, Nothing = String.Empty is True, so an unset name is rejected as well as
		' an empty one.
		If _Nome = String.Empty Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColNOME")))
		End If
		' Ordem and Peso are checked on their fields, since the Ordem getter throws when unset.
		' Ativo is not required here.
		If Not _Ordem.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColORDEM")))
		End If
		If Not _Peso.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColPESO")))
		End If
		DBRespostasRecepcao.Salva( Me, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena as Respostas às Questões de Recepção.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the key and Tstamp must be set before the delete is passed to the data layer.
		If Not _CodRespostaRecepcao.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabRESPOSTASRECEPCAOSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabRESPOSTASRECEPCAOSingular").ToLower))
		End If
	DBRespostasRecepcao.Remove( Me, Trans)
	End Sub


#End Region

End Class
