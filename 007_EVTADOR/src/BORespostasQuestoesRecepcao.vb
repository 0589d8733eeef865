Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex
Imports System
''' <summary>
''' Business object for one answer given to an intake question on a call. It links the chosen
''' answer, its question and the call. The Cod fields hold the keys and the ref fields cache the
''' loaded objects.
''' </summary>
Public Class BORespostasQuestoesRecepcao
	''' <summary>
	''' Tabela de Respostas à Questões de Recepção
	''' </summary>

#Region "Declarações"
Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

Protected Friend _CodRespostaQuestaoRecepcao As Int32? 'PK
Protected Friend _CodRespostaRecepcao As Int32?
Protected Friend _refCodRespostaRecepcao As EVTADOR.BORespostasRecepcao
Protected Friend _CodQuestaoRecepcao As Int32?
Protected Friend _refCodQuestaoRecepcao As EVTADOR.BOQuestoesRecepcao
Protected Friend _CodChamado As Int32?
Protected Friend _refCodChamado As EVTADOR.BOChamado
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
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_RESPOSTA_QUESTAO_RECEPCAO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodRespostaQuestaoRecepcao() As Int32?
		Get
			Return _CodRespostaQuestaoRecepcao
		End Get
		Set(value As Int32?)
			_CodRespostaQuestaoRecepcao = Value
		End Set
	End Property

	''' <summary>
	''' Este campo referencia a tabela RESPOSTAS_RECEPCAO, que armazena as Respostas das Questões.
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
	''' Loads the referenced answer lazily. The cached object is reused only while its key equals
	''' CodRespostaRecepcao. Otherwise it is reloaded from CurrentDB, or replaced with an empty
	''' object when the key is Nothing, so a changed key never leaves a stale reference.
	''' </summary>
	Public ReadOnly Property RespostaRecepcao() As EVTADOR.BORespostasRecepcao
		Get
			Dim Refresh As Boolean = False
			If _refCodRespostaRecepcao Is Nothing Then
				_refCodRespostaRecepcao = New EVTADOR.BORespostasRecepcao
				_refCodRespostaRecepcao.CurrentDB = _DefaultDB
				Refresh = True
			End If

			If Refresh = False And Not _CodRespostaRecepcao.HasValue Then Refresh = True
			' And does not short-circuit, but both operands can be evaluated here because the
			' cached object exists by this point.
			If Refresh = False And Not _refCodRespostaRecepcao.CodRespostaRecepcao.HasValue Then Refresh = True
			If Refresh = False Then
				If _refCodRespostaRecepcao.CodRespostaRecepcao.Value <> _CodRespostaRecepcao.Value Then
				Refresh = True
				End If
			End If
			If Refresh = True Then
				If Not CodRespostaRecepcao.HasValue Then
					_refCodRespostaRecepcao = New EVTADOR.BORespostasRecepcao
					_refCodRespostaRecepcao.CurrentDB = _DefaultDB
				Else
					' CurrentDB is copied again before loading so the reference reads the same
					' database as this object, even if CurrentDB changed after the cache was
					' filled.
					_refCodRespostaRecepcao.CurrentDB = _DefaultDB
					_refCodRespostaRecepcao.Carrega( CodRespostaRecepcao.Value, Nothing )
				End If
			End If
			Return _refCodRespostaRecepcao
		End Get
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
	''' Same caching rule as RespostaRecepcao, keyed on CodQuestaoRecepcao.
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
	''' Este campo referencia a tabela CHAMADOS, que armazena todos os chamados.
	''' </summary>
	''' <value>Tipo: Int32?; Somente leitura: Não; Nulo: Não; Nome Físico: 'COD_CHAMADO'</value>
	''' <returns>Retorna um valor Nullable(Of Int32)</returns>
	''' <remarks>Sempre use IsNull, antes de acessar o retorno deste campo</remarks>
	Public Property CodChamado() As Int32?
		Get
			Return _CodChamado
		End Get
		Set(value As Int32?)
			_CodChamado = Value
		End Set
	End Property

	''' <summary>
	''' Same caching rule, keyed on CodChamado. BOChamado.Carrega takes one more argument, passed as
	''' Nothing.
	''' </summary>
	Public ReadOnly Property Chamado() As EVTADOR.BOChamado
		Get
			Dim Refresh As Boolean = False
			If _refCodChamado Is Nothing Then
				_refCodChamado = New EVTADOR.BOChamado
				_refCodChamado.CurrentDB = _DefaultDB
				Refresh = True
			End If

			If Refresh = False And Not _CodChamado.HasValue Then Refresh = True
			If Refresh = False And Not _refCodChamado.CodChamado.HasValue Then Refresh = True
			If Refresh = False Then
				If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
				Refresh = True
				End If
			End If
			If Refresh = True Then
				If Not CodChamado.HasValue Then
					_refCodChamado = New EVTADOR.BOChamado
					_refCodChamado.CurrentDB = _DefaultDB
				Else
					_refCodChamado.CurrentDB = _DefaultDB
					_refCodChamado.Carrega( CodChamado.Value, Nothing, Nothing )
				End If
			End If
			Return _refCodChamado
		End Get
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
	''' Zera todos os campos do objeto BORespostasQuestoesRecepcao
	''' </summary>
	Protected Sub ZeraObjeto()
		' The primary key and CurrentDB are left as they are, so a cleared object still points at
		' the same row and database.
		_CodRespostaRecepcao = Nothing
		_refCodRespostaRecepcao = Nothing
		_CodQuestaoRecepcao = Nothing
		_refCodQuestaoRecepcao = Nothing
		_CodChamado = Nothing
		_refCodChamado = Nothing
		_Tstamp = Nothing
	End Sub

	''' <summary>
	''' Esta tabela armazena as Respostas à Questões de Recepção.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroRespostasQuestoesRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BORespostasQuestoesRecepcao()
		Return DBRespostasQuestoesRecepcao.CarregaArray( Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Carrega BORespostasQuestoesRecepcao
	''' </summary>
	Public Function Carrega( CodRespostaQuestaoRecepcao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBRespostasQuestoesRecepcao.Carrega(Me, CodRespostaQuestaoRecepcao, Trans )
	End Function

	''' <summary>
	''' Esta tabela armazena as Respostas à Questões de Recepção.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As EVTADOR.FiltroRespostasQuestoesRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Return DBRespostasQuestoesRecepcao.CarregaDT(Filtro, nMaxReg, Trans)
	End Function


	''' <summary>
	''' Saves all answers of one call as a unit. When Trans is given, the caller owns commit and
	''' rollback. Otherwise a transaction is opened on the given database and committed only after
	''' every answer is saved, and any failure rolls all of them back.
	''' </summary>
	Public Shared Sub SalvaRespostasChamado(respostas() As BORespostasQuestoesRecepcao, codChamado As Int32?, database As eDatabases, Optional Trans As Object = Nothing)
		' This check runs before any transaction is opened, so a missing call code leaves nothing
		' to roll back.
		If Not codChamado.HasValue Then
			Throw New Exception("Respostas à questões devem estar vinculadas à um Chamado!")
		End If

		Dim bCreatedTrans As Boolean = False
		If Trans Is Nothing Then
			Trans = DBControl.CriaTransacao(database)
			bCreatedTrans = True
		End If

		Try

			For Each resposta In respostas
				' Every answer is bound to this call, overwriting any CodChamado it already had.
				resposta.CodChamado = codChamado
				' This goes to the data layer directly, so the required-field checks in the
				' instance Salva are not run here. An empty array commits an empty transaction.
				DBRespostasQuestoesRecepcao.Salva(resposta, Trans)
			Next

			If bCreatedTrans Then DBControl.FinalizaTransacao(Trans, True)
		Catch ex As Exception
			If bCreatedTrans Then DBControl.FinalizaTransacao(Trans, False)
			Throw ex
		End Try

	End Sub

	''' <summary>
	''' Esta tabela armazena as Respostas à Questões de Recepção.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' All three keys are required. The message names the missing column through ML resources.
		If Not _CodRespostaRecepcao.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasQuestoesRecepcaoColCOD_RESPOSTA_RECEPCAO")))
		End If
		If Not _CodQuestaoRecepcao.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasQuestoesRecepcaoColCOD_QUESTAO_RECEPCAO")))
		End If
		If Not _CodChamado.HasValue Then
			Throw New System.ApplicationException(String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasQuestoesRecepcaoColCOD_CHAMADO")))
		End If
		DBRespostasQuestoesRecepcao.Salva( Me, Trans)
	End Sub

	''' <summary>
	''' Esta tabela armazena as Respostas à Questões de Recepção.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the key and Tstamp must be set before the delete is passed to the data layer.
		If Not _CodRespostaQuestaoRecepcao.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabRESPOSTASQUESTOESRECEPCAOSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
		Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabRESPOSTASQUESTOESRECEPCAOSingular").ToLower))
		End If
	DBRespostasQuestoesRecepcao.Remove( Me, Trans)
	End Sub


#End Region

End Class
