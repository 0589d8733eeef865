Option Strict Off
Option Explicit On

Imports System.Text
Imports SAPHPBO
Imports EVTADOR.Misc


''' <summary>
''' Business objects para acesso da tabela CONTA_ITEM
''' </summary>
Public Class BOContaItem

#Region "Propriedades"

	''' <summary>
	''' Database used by this object unless CurrentDB is set; it defaults to the data warehouse.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	''' <summary>
	''' Snapshot taken right after a successful load. GeraLog compares against it to log only the
	''' changed fields, and Nothing means there is no prior state.
	''' </summary>
	Protected Friend _Clone As BOContaItem
	Protected Friend _Apropriado As Nullable(Of Boolean)
	Public Property Apropriado() As Nullable(Of Boolean)
		Get
			Return _Apropriado
		End Get
		Set(value As Nullable(Of Boolean))
			_Apropriado = value
		End Set
	End Property

	Protected Friend _CodConta As Nullable(Of Int32)
	Public Property CodConta() As Nullable(Of Int32)
		Get
			Return _CodConta
		End Get
		Set(value As Nullable(Of Int32))
			_CodConta = value
		End Set
	End Property

	Protected Friend _refCodConta As BOConta
	''' <summary>
	''' Loaded on demand. A cached account is reused only while its CodConta equals this item's
	''' CodConta; otherwise it is reloaded. With no CodConta, a new empty BOConta is returned on
	''' every read.
	''' </summary>
	Public ReadOnly Property Conta() As BOConta
		Get
			Dim Carrega As Boolean = False
			If _refCodConta Is Nothing Then
				_refCodConta = New BOConta()
				Carrega = True
			End If
			If (Not Carrega) And Not _CodConta.HasValue Then
				Carrega = True
			End If
			If (Not Carrega) And Not _refCodConta.CodConta.HasValue Then
				Carrega = True
			End If
			If Not Carrega Then
				' Reached only when both codes have values, so Value cannot throw here.
				If _refCodConta.CodConta.Value <> _CodConta.Value Then Carrega = True
			End If
			If Carrega Then
				If Not _CodConta.HasValue Then
					_refCodConta = New BOConta()
				Else
					_refCodConta.Carrega(_CodConta)
				End If
			End If
			Return _refCodConta
		End Get
	End Property

	Protected Friend _CodContaItem As Nullable(Of Int32)
	Public Property CodContaItem() As Nullable(Of Int32)
		Get
			Return _CodContaItem
		End Get
		Set(value As Nullable(Of Int32))
			_CodContaItem = value
		End Set
	End Property

	Protected Friend _CodValor As Nullable(Of Int32)
	Public Property CodValor() As Nullable(Of Int32)
		Get
			Return _CodValor
		End Get
		Set(value As Nullable(Of Int32))
			_CodValor = value
		End Set
	End Property

	Protected Friend _refCodValor As BOContaValor
	Public ReadOnly Property ContaValore() As BOContaValor
		Get
			Dim Carrega As Boolean = False
			If _refCodValor Is Nothing Then
				_refCodValor = New BOContaValor()
				Carrega = True
			End If
			If (Not Carrega) And Not _CodValor.HasValue Then
				Carrega = True
			End If
			If (Not Carrega) And Not _refCodValor.CodValor.HasValue Then
				Carrega = True
			End If
			If Not Carrega Then
				If _refCodValor.CodValor.Value <> _CodValor.Value Then Carrega = True
			End If
			If Carrega Then
				If Not _CodValor.HasValue Then
					_refCodValor = New BOContaValor()
				Else
					_refCodValor.Carrega(_CodValor)
				End If
			End If
			Return _refCodValor
		End Get
	End Property

	Protected Friend _Tstamp As Nullable(Of Int32)
	Public Property Tstamp() As Nullable(Of Int32)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Int32))
			_Tstamp = value
		End Set
	End Property

	Protected Friend _Valor As Nullable(Of Decimal)
	Public Property Valor() As Nullable(Of Decimal)
		Get
			Return _Valor
		End Get
		Set(value As Nullable(Of Decimal))
			_Valor = value
		End Set
	End Property

	Protected Friend _ValorOriginal As Nullable(Of Decimal)
	Public Property ValorOriginal() As Nullable(Of Decimal)
		Get
			Return _ValorOriginal
		End Get
		Set(value As Nullable(Of Decimal))
			_ValorOriginal = value
		End Set
	End Property

	'Como pode carregar do banco, então a validação é inserida somente no SET do campo
	Protected Friend _Cnes As String
	''' <summary>
	''' CNES do Centro Médico que executou o serviço 
	''' </summary>
	Public Property Cnes() As String
		Get
			Return _Cnes
		End Get
		Set(value As String)
			' The limit is 12 characters, so a 13-character code raises an ApplicationException
			' with a localized message. A Nothing value fails on Length before the check is made.
			If value.Length > 12 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipesCnes"), "12", value))
			End If
			_Cnes = value
		End Set
	End Property

	''' <summary>
	''' Apropriação of the owning account, cached for SalvaLog so the account is read at most once
	''' per load.
	''' </summary>
	Public LogCodApropriacao As Nullable(Of Int32)
#End Region


#Region "Métodos Construtores"
	Protected Sub ZeraObjeto()
		_Apropriado = Nothing
		_CodConta = Nothing
		_refCodConta = Nothing
		_CodContaItem = Nothing
		_CodValor = Nothing
		_refCodValor = Nothing
		_Tstamp = Nothing
		_Valor = Nothing
		_ValorOriginal = Nothing
		_Clone = Nothing
		_Cnes = String.Empty
		LogCodApropriacao = Nothing
	End Sub
#End Region


#Region "Métodos Públicos"
	''' <summary>
	''' Carrega as informações de uma contaitem
	''' </summary>
	''' <param name="CodContaItem">Pk</param>
	''' <returns>Verdadeiro se encontrar o objeto</returns>
	Public Function Carrega(ByVal CodContaItem As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim ret As Boolean
		ret = DBContaItem.Carrega(Me, CodContaItem, Trans)

		' Drop the cached references and the log reference so they are fetched again for the keys
		' just loaded.
		_refCodConta = Nothing
		_refCodValor = Nothing
		LogCodApropriacao = Nothing

		If ret Then
			' Keep the loaded state as the baseline for a differential log. When the record is not
			' found the baseline is cleared, so the next log is complete.
			_Clone = Clona()
			Return ret
		Else
			_Clone = Nothing
			Return ret
		End If
	End Function

	''' <summary>
	''' Carrega as informações de uma contaitem
	''' </summary>
	''' <param name="CodConta">Informar a Conta dona do Item</param>
	''' <param name="CodContaItem">Numero de controle dos itens lançados em uma conta</param>
	''' <returns>Verdadeiro se encontrar o objeto</returns>
	Public Function CarregaAK1(ByVal CodConta As Nullable(Of Int32), ByVal CodContaItem As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
		Dim ret As Boolean
		ret = DBContaItem.CarregaAK1(Me, CodConta, CodContaItem, Trans)

		_refCodConta = Nothing
		_refCodValor = Nothing
		LogCodApropriacao = Nothing
		If ret Then
			_Clone = Clona()
			Return ret
		Else
			_Clone = Nothing
			Return ret
		End If
	End Function

	''' <summary>
	''' Carrega uma lista de ContaItem usando o critério definido pelo filtro
	''' </summary>
	''' <param name="oList">Lista que será carregada</param>
	''' <param name="Filtro">Filtro que restringe a listagem</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroContaItem, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with no exception list; an nMaxReg of 0 returns all rows.
		DBContaItem.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroContaItem, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		DBContaItem.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' Carrega uma lista de objetos no formato de array usando um critério definido pelo filtro
	''' </summary>
	''' <param name="Filtro">Filtro que define as restrições do acesso</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	''' <returns>Array de BOContaItem</returns>
	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroContaItem, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOContaItem()
		' Each element gets its own baseline, as after Carrega. A Nothing array is returned
		' unchanged.
		Dim oArray As BOContaItem() = DBContaItem.CarregaArray(Filtro, nMaxReg, Trans)
		If Not oArray Is Nothing Then
			For i As Int32 = 0 To oArray.Length - 1
				oArray(i)._Clone = oArray(i).Clona()
			Next
		End If
		Return oArray
	End Function

	''' <summary>
	''' Carrega uma lista de objetos no formato de uma tabela usando um critério definido pelo filtro
	''' </summary>
	''' <param name="Filtro">Filtro que define as restrições do acesso</param>
	''' <param name="nMaxReg">Quantidade máxima de registros retornados, default=0 retorna todos</param>
	''' <param name="Trans">Transação na qual este acesso deve ocorrer, default=NULL</param>
	''' <returns>DataTable com resultado</returns>
	Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroContaItem, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		CarregaDT = DBContaItem.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Adiciona um item nas conta, gera obrigatoriamente para todo item da conta
	''' </summary>
	Public Sub Salva(ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
		' Cnes and Apropriado are optional. The four fields below are checked in this order, and
		' the first missing one aborts the save.
		If Not _CodConta.HasValue Then Throw New ApplicationException("Conta : Campo obrigatório não preenchido.")
		If Not _CodValor.HasValue Then Throw New ApplicationException("Conta Valore : Campo obrigatório não preenchido.")
		If Not _Valor.HasValue Then Throw New ApplicationException("Valor: Campo obrigatório não preenchido.")
		If Not _ValorOriginal.HasValue Then Throw New ApplicationException("Valor Original: Campo obrigatório não preenchido.")

		DBContaItem.Salva(Me, oLog, Trans)
	End Sub

	''' <summary>
	''' Remove um item da conta, não é obrigatório ao extornar um lançamento
	''' </summary>
	''' <remarks>
	''' Tabelas Envolvidas: Conta_Item
	''' </remarks>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the key and the stamp read from the database must be present, so an object that was
		' never loaded or saved cannot be removed.
		If Not _CodContaItem.HasValue Then Throw New ApplicationException("Esta contaitem ainda não foi salva no banco de dados para poder ser removida.")
		If Not _Tstamp.HasValue Then Throw New ApplicationException("Esta contaitem ainda não foi salva no banco de dados para poder ser removida.")
		DBContaItem.Remove(Me, Nothing, Trans)
	End Sub

#End Region


#Region "Métodos de controle interno"

	''' <summary>
	''' Cria uma cópia do objeto, tipicamente usada para atualização parcial
	''' </summary>
	Public Function Clona() As BOContaItem
		' The copy keeps the current snapshot as its own _Clone, so snapshots chain back through
		' earlier loads. Cnes, the cached references and CurrentDB are not copied.
		Dim retObj As New BOContaItem()
		retObj._Clone = _Clone
		retObj._Apropriado = _Apropriado
		retObj._CodConta = _CodConta
		retObj._CodContaItem = _CodContaItem
		retObj._CodValor = _CodValor
		retObj._Valor = _Valor
		retObj._ValorOriginal = _ValorOriginal
		retObj._Tstamp = _Tstamp
		retObj.LogCodApropriacao = LogCodApropriacao
		Return retObj
	End Function


	''' <summary>
	''' Gera o texto de identificação do objeto, para geração de logs
	''' </summary>
	''' <param name="Diferencial">Informa se o log é a diferença do estado anterior ou o estado completo do objeto</param>
	Public Function GeraLog(ByVal Diferencial As Boolean) As String
		' Each line is "FIELD: value" followed by CRLF and shows only the current value. If only
		' Valor changed, a differential log holds the single VALOR line; if nothing changed, the
		' result is empty. Tstamp and Cnes are never written.
		Dim ret As StringBuilder = New StringBuilder()

		'Verifica se o log é diferencial mas não há estado anterior
		If Diferencial And _Clone Is Nothing Then
			' This notice has no CRLF after it, so the first field line follows it on the same
			' line.
			ret.Append("Estado anterior do registro não encontrado. Criando um log completo.")
			Diferencial = False
		End If

		'Monta linha com nome da propriedade 
		If Not Diferencial OrElse Mudou(_Apropriado, _Clone._Apropriado) Then
			ret.AppendFormat("APROPRIADO: {1}{0}", vbCrLf, ValorToString(_Apropriado))
		End If

		If Not Diferencial OrElse Mudou(_CodConta, _Clone._CodConta) Then
			ret.AppendFormat("COD_CONTA: {1}{0}", vbCrLf, ValorToString(_CodConta))
		End If

		If Not Diferencial OrElse Mudou(_CodContaItem, _Clone._CodContaItem) Then
			ret.AppendFormat("COD_CONTA_ITEM: {1}{0}", vbCrLf, ValorToString(_CodContaItem))
		End If

		If Not Diferencial OrElse Mudou(_CodValor, _Clone._CodValor) Then
			ret.AppendFormat("COD_VALOR: {1}{0}", vbCrLf, ValorToString(_CodValor))
		End If

		If Not Diferencial OrElse Mudou(_Valor, _Clone._Valor) Then
			ret.AppendFormat("VALOR: {1}{0}", vbCrLf, ValorToString(_Valor))
		End If

		If Not Diferencial OrElse Mudou(_ValorOriginal, _Clone._ValorOriginal) Then
			ret.AppendFormat("VALOR_ORIGINAL: {1}{0}", vbCrLf, ValorToString(_ValorOriginal))
		End If

		Return ret.ToString()
	End Function


	''' <summary>
	''' Gera os logs de inclusões, alterações e exclusões do objeto
	''' </summary>
	''' <param name="oLogInfo">Objeto com informações padronizadas para o log</param>
	''' <param name="Tudo">Informa se é para gerar o objeto completo mesmo em alterações</param>
	Public Sub SalvaLog(ByVal oLogInfo As BOLogInfo, ByVal Tudo As Boolean, ByVal Trans As Object)
		Try
			Dim oLog As BOLogOperacao = New BOLogOperacao()
			oLog.Operacao = oLogInfo.Operacao
			oLog.Pk = CodContaItem
			oLog.Objeto = eObjeto.ApropriacaoContaItem
			' Needs CodConta. Without it, Value throws and the error surfaces as the
			' ApplicationException below.
			If Not LogCodApropriacao.HasValue Then
				Dim oConta As New BOConta()
				oConta.Carrega(CodConta.Value, Trans)
				LogCodApropriacao = oConta.CodApropriacao
			End If
			oLog.PkReferencia = LogCodApropriacao
			oLog.ObjetoReferencia = eObjeto.Apropriacao
			oLog.CodUsuario = oLogInfo.CodUsuario
			' A baseline without CodConta is treated as having no prior state and gives a full
			' log.
			If (_Clone Is Nothing) Or Tudo Then
				oLog.Texto = GeraLog(False)
			Else
				oLog.Texto = GeraLog(_Clone.CodConta.HasValue)
			End If
			' A differential log with no changes is empty, and then nothing is saved.
			If oLog.Texto <> String.Empty Then
				oLog.Salva(Trans)
			End If
			oLog = Nothing
		Catch ex As Exception
			' Any failure, including the account lookup or the save, is rethrown with the original
			' as the inner exception.
			Throw New ApplicationException("Problemas na geração do log.", ex)
		End Try
	End Sub
#End Region


End Class
