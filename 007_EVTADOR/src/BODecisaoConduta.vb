'Tabela DECISOES_CONDUTAS
Imports System.Collections.Generic
''' <summary>
''' Business object for one link between a conduct and a decision, keyed by CodDc. Storage is
''' delegated to DBDecisaoConduta, and the class carries its database selection into every
''' referenced object it loads.
''' </summary>
Public Class BODecisaoConduta
	''' <summary>
	''' Starts at Producao. CarregaAK1 overwrites it with its UseDB argument, and both navigation
	''' properties copy it into the referenced object before loading.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _CodConduta As Integer?
	Protected Friend _refCodConduta As BOConduta
	Protected Friend _CodDc As Integer?
	Protected Friend _CodDecisao As Integer?
	Protected Friend _refCodDecisao As BODecisao

	Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Property CodConduta() As Integer?
		Get
			Return _CodConduta
		End Get
		Set(ByVal Value As Integer?)
			_CodConduta = Value
		End Set
	End Property
	''' <summary>
	''' Same reload-on-mismatch rule as Decisao. CurrentDB is copied from this object when the cache
	''' is created and again right before Carrega, so a reload always targets the database this
	''' record currently uses. Example: after CarregaAK1 with UseDB = DataWarehouse, a later access
	''' that needs a reload sets the cached BOConduta to DataWarehouse first.
	''' </summary>
	Public ReadOnly Property Conduta() As BOConduta
		Get
			Dim bCarrega As Boolean = False
			If _refCodConduta Is Nothing Then
				_refCodConduta = New BOConduta
				_refCodConduta.CurrentDB = _DefaultDB
				bCarrega = True
			End If
			If Not bCarrega And Not _CodConduta.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodConduta.CodConduta.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodConduta.CodConduta.Value <> _CodConduta.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodConduta.HasValue Then
					_refCodConduta = New BOConduta
					_refCodConduta.CurrentDB = _DefaultDB
				Else
					_refCodConduta.CurrentDB = _DefaultDB
                    _refCodConduta.Carrega(_CodConduta.Value, Nothing)
				End If
			End If
			Return _refCodConduta
		End Get
	End Property


	Property CodDc() As Integer?
		Get
			Return _CodDc
		End Get
		Set(ByVal Value As Integer?)
			_CodDc = Value
		End Set
	End Property

	Property CodDecisao() As Integer?
		Get
			Return _CodDecisao
		End Get
		Set(ByVal Value As Integer?)
			_CodDecisao = Value
		End Set
	End Property
	''' <summary>
	''' Same rule keyed on CodDecisao; BODecisao.Carrega receives the code followed by two Nothing
	''' arguments.
	''' </summary>
	Public ReadOnly Property Decisao() As BODecisao
		Get
			Dim bCarrega As Boolean = False
			If _refCodDecisao Is Nothing Then
				_refCodDecisao = New BODecisao
				_refCodDecisao.CurrentDB = _DefaultDB
				bCarrega = True
			End If
			If Not bCarrega And Not _CodDecisao.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodDecisao.CodDecisao.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodDecisao.CodDecisao.Value <> _CodDecisao.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodDecisao.HasValue Then
					_refCodDecisao = New BODecisao
					_refCodDecisao.CurrentDB = _DefaultDB
				Else
					_refCodDecisao.CurrentDB = _DefaultDB
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
				End If
			End If
			Return _refCodDecisao
		End Get
    End Property

    ''' <summary>
    ''' Clears the codes and cached references; _DefaultDB is left as it is.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodConduta = Nothing
        _refCodConduta = Nothing
        _CodDc = Nothing
        _CodDecisao = Nothing
        _refCodDecisao = Nothing
    End Sub

    ''' <summary>
    ''' Loads by CodDc and drops both cached references whatever the result. Unlike CarregaAK1, it
    ''' leaves _DefaultDB unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodDc As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Retorno As Boolean
        Retorno = DBDecisaoConduta.Carrega(Me, CodDc, Trans)
        _refCodConduta = Nothing
        _refCodDecisao = Nothing
        Return Retorno
    End Function
    ''' <summary>
    ''' Sets _DefaultDB before delegating, so later lazy loads of Conduta and Decisao use UseDB. The
    ''' new value stays even if the load finds nothing, and cached references are not cleared.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodConduta As Integer?, ByVal CodDecisao As Integer?, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
		_DefaultDB = UseDB
		Return DBDecisaoConduta.CarregaAK1(Me, CodConduta, CodDecisao, Trans)
	End Function
	''' <summary>
	''' Delegates to the exception variant with Nothing as the exception list, passing UseDB
	''' through.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroDecisaoConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBDecisaoConduta.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroDecisaoConduta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBDecisaoConduta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub
	Public Shared Sub CarregaListaFKCodConduta(ByVal oList As Object, ByVal CodConduta As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroDecisaoConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBDecisaoConduta.CarregaListaFKCodConduta(oList, CodConduta, Dentro, Filtro, nMaxReg, Trans, UseDB)
	End Sub
	Public Shared Sub CarregaListaFKCodDecisao(ByVal oList As Object, ByVal CodDecisao As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroDecisaoConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBDecisaoConduta.CarregaListaFKCodDecisao(oList, CodDecisao, Dentro, Filtro, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Always passes Producao; this overload takes no database argument.
	''' </summary>
	Shared Function CarregaArray(ByVal Filtro As FiltroDecisaoConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BODecisaoConduta()
		Return DBDecisaoConduta.CarregaArray(Filtro, nMaxReg, Trans, eDatabases.Producao)
	End Function

	''' <summary>
	''' Unlike SalvaListaCodDecisao, this takes no transaction argument, so only the list and code
	''' reach the DB layer.
	''' </summary>
	Public Shared Sub SalvaListaCodConduta(ByVal oList As Object, ByVal CodConduta As Integer?)
		DBDecisaoConduta.SalvaListaCodConduta(oList, CodConduta)
	End Sub
	Public Shared Sub SalvaListaCodDecisao(ByVal oList As Object, ByVal CodDecisao As Integer?, Optional ByVal Trans As Object = Nothing)
		DBDecisaoConduta.SalvaListaCodDecisao(oList, CodDecisao, Trans)
	End Sub

	''' <summary>
	''' Both codes must be set; CodDc is not required before saving.
	''' </summary>
	Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _CodConduta.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmDecisoesCondutasColCOD_CONDUTA")))
		If Not _CodDecisao.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmDecisoesCondutasColCOD_DECISAO")))
		DBDecisaoConduta.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Only CodDc is checked before removal.
	''' </summary>
	Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodDc.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabDECISOES_CONDUTASSingular").ToLower))
		DBDecisaoConduta.Remove(Me, Trans)
	End Sub

End Class
