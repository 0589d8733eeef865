' Holds one phone record, checks field lengths in the property setters, and hands loading, saving,
' removal and list queries to DBTelefone. The related neighborhood, client and team objects are
' loaded on first access and reloaded when their stored code changes. A shared phone cache,
' guarded by a lock, is filled from DBTelefone.CarregaCache on first use and then filtered by
' client code. SalvaListaTelefones replaces every phone of a hospital or team inside one
' transaction. It opens and finishes that transaction itself when the caller passes none.
Imports TeldeRex

Public Class BOTelefone

#Region "Construtores"
	Sub New()
		' New objects point at the production database, and the Bairro and Equipe getters pass
		' _DefaultDB on to the objects they create.
		_DefaultDB = eDatabases.Producao
	End Sub
#End Region

#Region "PROPRIEDADES DE DADOS"
    '''<Summary>Contem o banco de dados usado pelo objeto</Summary>
    Protected Friend _DefaultDB As eDatabases
    '''<Summary>Contem o codigo do bairro</Summary>
    Protected Friend _CodBairro As Nullable(Of Integer)
    ''' <summary>
    ''' Cached neighborhood object for _CodBairro; the Bairro getter keeps it in step with the code.
    ''' </summary>
    Protected Friend _refCodBairro As BOBairro
    '''<Summary>Contem o codigo do cliente associado ao endereco</Summary>
    Protected Friend _CodCliente As String
    Protected Friend _refCodCliente As BOCliente
    '''<Summary>Contem o codigo da equipe que receberá o telefone</Summary>
    Protected Friend _CodEquipe As Nullable(Of Integer)
    Protected Friend _refCodEquipe As BOEquipe
    '''<Summary>Contem o codigo do fone no banco de dados</Summary>
    Protected Friend _CodFone As Nullable(Of Integer)
	Protected Friend _Complemento As String
    '''<Summary>Contem o DDD de um telefone</Summary>
    Protected Friend _Ddd As String
    '''<Summary>Contem o descricao da pessoa ao qual pertence o telefone</Summary>
    Protected Friend _Descricao As String
    Protected Friend _Endereco As String
    '''<Summary>Contem o numero a ser usado para chegar sem usar o logradouro</Summary>
    Protected Friend _Numeral As String
    '''<Summary>Contem o numero do telefone</Summary>
    Protected Friend _Numero As String
    '''<Summary>Contem o tipo do telefone</Summary>
    Protected Friend _TipoTelefone As Nullable(Of Integer)

    Protected Friend _Bairro6 As String
    Protected Friend _Cidade6 As String
    '''<Summary>Contem o codigo do hospital que receberá o telefone</Summary>
    Protected Friend _CodHospital As Nullable(Of Integer)
#End Region

#Region "Propriedades de acesso"
	Public Enum TipoNumero
		Todos = 0
		Hospitais = 1
		Equipes = 2
		Servicos = 3
		Ambulancias = 4
		Pessoas = 5
	End Enum

	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property CodBairro() As Nullable(Of Integer)
		Get
			Return _CodBairro
		End Get
		Set(ByVal value As Nullable(Of Integer))
			_CodBairro = value
		End Set
	End Property

	''' <summary>
	''' Reloads when there is no cached object, when _CodBairro is empty, when the cached object has
	''' no code, or when the two codes differ. For example, with _CodBairro = 7 and a cached
	''' neighborhood 5 it calls Carrega(7). With _CodBairro empty it returns a new, unloaded
	''' BOBairro instead of querying.
	''' </summary>
	Public ReadOnly Property Bairro() As BOBairro
		Get
			Dim lRecarrega As Boolean = False
			If _refCodBairro Is Nothing Then
				_refCodBairro = New BOBairro()
				_refCodBairro.CurrentDB = _DefaultDB
				lRecarrega = True
			End If
			If Not lRecarrega And Not _CodBairro.HasValue Then
				lRecarrega = True
			End If
			If Not lRecarrega And Not _refCodBairro.CodBairro.HasValue Then
				lRecarrega = True
			End If
			If Not lRecarrega Then
				' Both nullables are known to hold values here, so reading .Value cannot throw.
				If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
					lRecarrega = True
				End If
			End If
			If lRecarrega Then
				If Not _CodBairro.HasValue Then
					_refCodBairro = New BOBairro()
					_refCodBairro.CurrentDB = _DefaultDB
				Else
					_refCodBairro.CurrentDB = _DefaultDB
					_refCodBairro.Carrega(_CodBairro.Value, Nothing)
				End If
			End If
			Return _refCodBairro
		End Get
	End Property

	Public Property CodCliente() As String
		Get
			Return _CodCliente
		End Get
		Set(ByVal value As String)
			' The setter reads value.Length first, so the value must not be Nothing. The message
			' gets the column label, the limit as text and the rejected value.
			If value.Length > 25 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColCOD_CLIENTE"), "25", value))
			End If
			_CodCliente = value
		End Set
	End Property

	''' <summary>
	''' Any non-empty _CodCliente sets lRecarrega, so every read with a client code calls Carrega
	''' again. The load always goes to eDatabases.Producao, not _DefaultDB.
	''' </summary>
	Public ReadOnly Property Cliente() As BOCliente
		Get
			Dim lRecarrega As Boolean = False
			If _refCodCliente Is Nothing Then
				_refCodCliente = New BOCliente()
				lRecarrega = True
			End If
			If Not lRecarrega And _CodCliente <> String.Empty Then
				lRecarrega = True
			End If
			If Not lRecarrega And Not _refCodCliente.CodCl.HasValue Then
				lRecarrega = True
			End If
			If lRecarrega Then
				If _CodCliente = String.Empty Then
					_refCodCliente = New BOCliente()
				Else
					_refCodCliente.CurrentDB = eDatabases.Producao
					_refCodCliente.Carrega(_CodCliente, Nothing)
				End If
			End If
			Return _refCodCliente
		End Get
	End Property

	Public Property CodEquipe() As Nullable(Of Integer)
		Get
			Return _CodEquipe
		End Get
		Set(ByVal value As Nullable(Of Integer))
			_CodEquipe = value
		End Set
	End Property

	''' <summary>
	''' Uses the same reload decision as Bairro, comparing _CodEquipe with the cached team's
	''' CodEquipe.
	''' </summary>
	Public ReadOnly Property Equipe() As BOEquipe
		Get
			Dim lRecarrega As Boolean = False
			If _refCodEquipe Is Nothing Then
				_refCodEquipe = New BOEquipe()
				_refCodEquipe.CurrentDB = _DefaultDB
				lRecarrega = True
			End If
			If Not lRecarrega And Not _CodEquipe.HasValue Then
				lRecarrega = True
			End If
			If Not lRecarrega And Not _refCodEquipe.CodEquipe.HasValue Then
				lRecarrega = True
			End If
			If Not lRecarrega Then
				If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then
					lRecarrega = True
				End If
			End If
			If lRecarrega Then
				_refCodEquipe.CurrentDB = _DefaultDB
				If Not _CodEquipe.HasValue Then
					_refCodEquipe = New BOEquipe()
				Else
					_refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
				End If
			End If
			Return _refCodEquipe
		End Get
	End Property

	Public Property CodFone() As Nullable(Of Integer)
		Get
			Return _CodFone
		End Get
		Set(ByVal value As Nullable(Of Integer))
			_CodFone = value
		End Set
	End Property

	Public Property Complemento() As String
		Get
			Return _Complemento
		End Get
		Set(ByVal value As String)
			If value.Length > 50 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColCOMPLEMENTO"), "50", value))
			End If
			_Complemento = value
		End Set
	End Property

	Public Property DDD() As String
		Get
			Return _Ddd
		End Get
		Set(ByVal value As String)
			If value.Length > 3 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColDDD"), "3", value))
			End If
			_Ddd = value
		End Set
	End Property

	Public Property Descricao() As String
		Get
			Return _Descricao
		End Get
		Set(ByVal value As String)
			If value.Length > 60 Then
				' Descricao and Endereco accept up to 60 characters.
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColDESCRICAO"), "50", value))
			End If
			_Descricao = value
		End Set
	End Property

	Public Property Endereco() As String
		Get
			Return _Endereco
		End Get
		Set(ByVal value As String)
			If value.Length > 60 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColENDERECO"), "50", value))
			End If
			_Endereco = value
		End Set
	End Property

	Public Property Numeral() As String
		Get
			Return _Numeral
		End Get
		Set(ByVal value As String)
			If value.Length > 10 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColNUMERAL"), "10", value))
			End If
			_Numeral = value
		End Set
	End Property

	Public Property Numero() As String
		Get
			Return _Numero
		End Get
		Set(ByVal value As String)
			If value.Length > 12 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColNUMERO"), "12", value))
			End If
			_Numero = value
		End Set
	End Property

	Public Property TipoTelefone() As Nullable(Of Integer)
		Get
			Return _TipoTelefone
		End Get
		Set(ByVal value As Nullable(Of Integer))
			_TipoTelefone = value
		End Set
	End Property

	Public Property Bairro6() As String
		Get
			Return _Bairro6
		End Get
		Set(ByVal value As String)
			If value.Length > 50 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColCOMPLEMENTO"), "50", value))
			End If
			_Bairro6 = value
		End Set
	End Property

	Public Property Cidade6() As String
		Get
			Return _Cidade6
		End Get
		Set(ByVal value As String)
			If value.Length > 50 Then
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTelefonesColCOMPLEMENTO"), "50", value))
			End If
			_Cidade6 = value
		End Set
	End Property

	Public Property CodHospital() As Nullable(Of Integer)
		Get
			Return _CodHospital
		End Get
		Set(ByVal value As Nullable(Of Integer))
			_CodHospital = value
		End Set
	End Property

#End Region


    ''' <summary>
    ''' Shared by all instances and replaced or read only under ObjLock. It becomes Nothing after
    ''' LiberaMemoria until CarregaArrayCache fills it again.
    ''' </summary>
    Private Shared CacheItems As New List(Of BOTelefone)
    Private Shared ObjLock As New Object

#Region "Metodos de manipulação do objeto"

	''' <summary>
	''' Strings are reset to String.Empty rather than Nothing, matching the String.Empty comparisons
	''' in Salva and Cliente. _DefaultDB and _CodHospital keep their values.
	''' </summary>
	Protected Sub ZeraObjeto()
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodCliente = String.Empty
        _refCodCliente = Nothing
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodFone = Nothing
        _Complemento = String.Empty
        _Ddd = String.Empty
        _Descricao = String.Empty
        _Endereco = String.Empty
        _Numeral = String.Empty
        _Numero = String.Empty
        _TipoTelefone = Nothing
        _Bairro6 = String.Empty
        _Cidade6 = String.Empty

    End Sub

	''' <summary>
	''' Returns DBTelefone's result. It drops the cached neighborhood and client so their getters
	''' reload for the new codes. The team object is kept, but Equipe reloads anyway when its code
	''' no longer matches.
	''' </summary>
	Public Overloads Function Carrega(ByVal CodFone As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim lResult As Boolean

        lResult = DBTelefone.Carrega(Me, CodFone, Trans)
        _refCodBairro = Nothing
        _refCodCliente = Nothing
        Return lResult

    End Function

	''' <summary>
	''' Required fields are checked in this order: type, DDD, number. The first missing one throws
	''' before anything reaches the database. In VB, = treats a Nothing string as equal to
	''' String.Empty, so Nothing also counts as missing.
	''' </summary>
	Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not (_TipoTelefone.HasValue) Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTelefonesColTIPO_TELEFONE")))
        End If

        If _Ddd = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTelefonesColDDD")))
        End If
        If _Numero = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTelefonesColNUMERO")))
        End If
        DBTelefone.Salva(Me, Trans)

    End Sub

	''' <summary>
	''' Replaces a parent's phones by removing every phone found for CodPai and then saving each
	''' item of lTelefones. Only Hospitais and Equipes are accepted. CodPai is used only to find the
	''' old phones, so the new ones are saved with whatever parent codes they already carry. A
	''' transaction created here is committed at the end or rolled back on any error. A transaction
	''' passed in is left for the caller to finish.
	''' </summary>
	Public Shared Sub SalvaListaTelefones(ByVal TipoPai As BOTelefone.TipoNumero, ByVal CodPai As Integer, ByRef lTelefones As System.Collections.Generic.List(Of BOTelefone), Optional ByVal Trans As Object = Nothing)
		Dim ltels() As BOTelefone
		Dim bTransExterna As Boolean
		Try
			If Trans Is Nothing Then
				bTransExterna = False
				Try
					' A failure to open the transaction is rethrown with a localized connection
					' message, keeping the original error as the inner exception.
					Trans = DBControl.CriaTransacao(eDatabases.Producao)
				Catch ex As Exception
					Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabTELEFONESSingular")), ex)
				End Try
			Else
				bTransExterna = True
			End If
			Select Case TipoPai
				Case TipoNumero.Hospitais
					ltels = CarregaArray(New FiltroTelefone() With {.CodHospital = CodPai}, Trans:=Trans)
				Case TipoNumero.Equipes
					ltels = CarregaArray(New FiltroTelefone() With {.CodEquipe = CodPai}, Trans:=Trans)
				Case Else
					Throw New ApplicationException("Tipo de telefone não permite ")
			End Select

			' Removal runs before the saves. A list that reuses existing CodFone values is
			' therefore written after the old rows have been removed in the same transaction.
			For Each tel As BOTelefone In ltels
				tel.Remove(Trans)
			Next
			For Each tel As BOTelefone In lTelefones
				tel.Salva(Trans)
			Next
			If Not bTransExterna Then
				DBControl.FinalizaTransacao(Trans, True)
			End If
		Catch ex As Exception
			If Not bTransExterna Then
				DBControl.FinalizaTransacao(Trans, False)
			End If
			Throw
		End Try
	End Sub

	''' <summary>
	''' Only a phone that already has a CodFone can be removed; otherwise it throws without calling
	''' DBTelefone.
	''' </summary>
	Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not (_CodFone.HasValue) Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabTELEFONESSingular").ToLower))
        End If
        DBTelefone.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Uses no instance state; the phone is chosen only by the CodFone argument.
    ''' </summary>
    Public Overloads Sub RemovePorCodFone(ByVal CodFone As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTelefone.RemovePorCodFone(CodFone, Trans, UseDB)
    End Sub

	Public Overloads Shared Function RemovePorCodCliente(ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer
        Return DBTelefone.RemovePorCodCliente(CodCliente, Trans, UseDB)
    End Function

#End Region

#Region "Carregamentos em lista"
    ''' <summary>
    ''' These loaders pass the filter, row limit and transaction to DBTelefone unchanged.
    ''' </summary>
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBTelefone.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

	Public Overloads Shared Function CarregaLista(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Collections.Generic.List(Of BOTelefone)
        Return DBTelefone.CarregaLista(Filtro, nMaxReg, Trans)
    End Function

	Public Overloads Shared Function CarregaDTDuplos(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBTelefone.CarregaDTDuplos(Filtro, nMaxReg, Trans)
    End Function

	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTelefone.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub


	Public Overloads Shared Function CarregaDTAgendaTelefones(Optional ByVal Tipo As TipoNumero = TipoNumero.Todos, Optional ByVal Nome As String = Nothing, Optional ByVal Telefone As String = "", Optional ByVal Cidade As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		Return DBTelefone.CarregaDTAgendaTelefones(Tipo, Nome, Telefone, Cidade, nMaxReg, Trans, UseDB)
	End Function

	Public Overloads Shared Function CarregaDTTodos(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Return DBTelefone.CarregaDTTodos(Filtro, nMaxReg, Trans)
	End Function

	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTelefone()
		Return DBTelefone.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function


	''' <summary>
	''' Swapping in an empty list makes the next CarregaArrayCache reload from the database, because
	''' the cache count is 0.
	''' </summary>
	Public Shared Sub LimpaCache()
		SyncLock ObjLock
			CacheItems = New List(Of BOTelefone)()
		End SyncLock
	End Sub

	''' <summary>
	''' An already empty list is left in place; only a filled cache is cleared and set to Nothing.
	''' </summary>
	Public Shared Sub LiberaMemoria()
		SyncLock ObjLock
			If CacheItems IsNot Nothing AndAlso CacheItems.Count > 0 Then
				CacheItems.Clear()
				CacheItems = Nothing
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' The first call fills the whole cache, and that fill uses only CodSingular and
	''' sListaCodSingular copied from Filtro. While the cache holds items, later calls reuse it
	''' whatever those filter values are. With Filtro Nothing the cache is still filled, but an
	''' empty list is returned. Matches are the cached objects themselves, not copies.
	''' </summary>
	Public Shared Function CarregaArrayCache(ByVal Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As List(Of BOTelefone)
		Dim ltls As New List(Of BOTelefone)

		Try
			' The Nothing case is also checked again under the lock, so a LiberaMemoria call
			' between the two checks still leads to a reload.
			If CacheItems Is Nothing Then
                LimpaCache()
			End If
			Dim f As FiltroTelefone = Nothing
			If Filtro IsNot Nothing Then
				f = New FiltroTelefone()
				If (Filtro.CodSingular.HasValue) Then
					f.CodSingular = Filtro.CodSingular.Value
				End If
				If (Not String.IsNullOrEmpty(Filtro.sListaCodSingular)) Then
					f.sListaCodSingular = Filtro.sListaCodSingular
				End If

			End If

			SyncLock ObjLock
				If CacheItems Is Nothing OrElse CacheItems.Count = 0 Then
					CacheItems = DBTelefone.CarregaCache(Nothing, eDatabases.Producao, f)
				End If

				If Filtro IsNot Nothing Then
					ltls = TelefonesDoCliente(Filtro.CodCliente, CacheItems)
				End If

				Return ltls
			End SyncLock

		Catch ex As Exception
			' Every failure, including one from the database fill, is wrapped in a single
			' ApplicationException with the original as the inner exception.
			Throw New ApplicationException("Erro ao carregar o cache da lista de endereços.", ex)
		End Try


	End Function

	''' <summary>
	''' Linear scan using VB string =, so a Nothing CodCliente matches phones whose code is
	''' String.Empty, and the other way round.
	''' </summary>
	Private Shared Function TelefonesDoCliente(ByVal CodCliente As String, ByRef lTelefones As List(Of BOTelefone)) As List(Of BOTelefone)
		Dim Tls As New List(Of BOTelefone)
		For Each Tel As BOTelefone In lTelefones
			If Tel.CodCliente = CodCliente Then
				Tls.Add(Tel)
			End If
		Next


		Return Tls
	End Function

	''' <summary>
	''' Higieniza um telefone para realizar ações de carga
	''' </summary>
	''' <param name="obs">Observação da higienização</param>
	''' <returns>True se é um número válido para ações de carga, falso caso contrário</returns>
	Public Function Higienizar(ByRef obs As String) As Boolean
		' Returns False at the first missing part, with obs set to the matching localized message.
		' When the phone passes, obs is left unchanged. A phone with no type is given
		' eTiposTelefones.Residencial, which changes this object.
		If String.IsNullOrWhiteSpace(DDD) Then
			obs = ML.Valor("BOTelefone_SemDDD")
			Return False
		End If
		If String.IsNullOrWhiteSpace(Numero) Then
			obs = ML.Valor("BOTelefone_SemNumero")
			Return False
		End If
		If Not TipoTelefone.HasValue Then TipoTelefone = eTiposTelefones.Residencial
		Return True
	End Function

	''' <summary>
	''' Separa o DDD e o Telefone de um número que utilize o padrão SAPH (DDD+Número)
	''' </summary>
	''' <param name="numero">Número sem separação a ser separado.</param>
	''' <returns><c>Item1</c> é o DDD, <c>Item2</c> é o telefone.</returns>
	Public Shared Function SeparaDDDeTelefone(numero As String) As (String, String)
		' Splits by character count, without removing punctuation. Length 9 or less, or more than
		' 12, comes back as ("", numero). Lengths 10 and 11 take a 2-character DDD, and 12 takes
		' 3. For example, "11987654321" (11 characters) gives ("11", "987654321"). A Nothing
		' argument throws on .Length.
		Dim ddd, tel As String
		Dim totalLength As Integer = numero.Length
		If totalLength <= 9 Then
			'Não possui DDD
			Return ("", numero)
		End If
		If totalLength = 10 OrElse totalLength = 11 Then
			'Possui DDD de 2 dígitos
			ddd = numero.Substring(0, 2)
			tel = numero.Substring(2)
		ElseIf totalLength = 12 Then
			'Possui DDD de 3 dígitos
			ddd = numero.Substring(0, 3)
			tel = numero.Substring(3)
		Else
			'Não é um telefone válido
			Return ("", numero)
		End If
		Return (ddd, tel)
	End Function

#End Region
End Class
