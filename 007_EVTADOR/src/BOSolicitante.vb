' Holds one requester record (name, address, number, reference, neighbourhood code, transport
' flag, timestamp and two optional flags) and hands loading, saving and removal to DBSolicitante.
' Setters for the text fields enforce maximum lengths, and Salva and Remove check required fields
' before any database call. The Bairro property lazily builds and caches a BOBairro. It reloads
' the cache whenever the cache no longer matches CodBairro. Carrega clears that cache so the
' neighbourhood is rebuilt from the freshly loaded code on next access.
Imports System.Runtime.CompilerServices
Imports TeldeRex

Partial Public Class BOSolicitante

    ''' <summary>
    ''' Database this object and its lazily built BOBairro work against. It starts as Producao and
    ''' is copied into the BOBairro each time the Bairro getter touches it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodBairro As Integer?
    ''' <summary>
    ''' Cached neighbourhood object for _CodBairro. It may be stale and is only trusted after the
    ''' Bairro getter checks it against _CodBairro.
    ''' </summary>
    Protected Friend _refCodBairro As BOBairro
    Protected Friend _CodSolicitante As Integer?
    Protected Friend _Endereco As String
    Protected Friend _Nome As String
    Protected Friend _Numeral As String
    Protected Friend _Referencia As String
    Protected Friend _Transporte As Boolean?
    Protected Friend _Tstamp As Integer?
    Protected Friend _Ativo As Boolean?
    Protected Friend _SemRestricaoDeTipoDeCliente As Boolean?

#Region "Propriedades"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

	Public Property CodBairro() As Integer?
		Get
			Return _CodBairro
		End Get
		Set(value As Integer?)
			_CodBairro = value
		End Set
	End Property

	''' <summary>
	''' Decides whether the cached BOBairro must be rebuilt. It is rebuilt when there is no cache,
	''' when CodBairro is empty, when the cache has no code, or when the cached code differs. For
	''' example, with CodBairro = 5 and a cached BOBairro holding 3, the codes differ, so Carrega(5)
	''' runs on the existing instance. With CodBairro empty, an unloaded BOBairro is returned.
	''' </summary>
	Public ReadOnly Property Bairro() As BOBairro
		Get
			Dim bCarrega As Boolean = False
			If _refCodBairro Is Nothing Then
				_refCodBairro = New BOBairro
				_refCodBairro.CurrentDB = _DefaultDB
				bCarrega = True
			End If
			If Not bCarrega And (Not _CodBairro.HasValue) Then
				bCarrega = True
			End If
			If Not bCarrega And (Not _refCodBairro.CodBairro.HasValue) Then
				bCarrega = True
			End If
			If Not bCarrega Then
				' Reached only when both codes have values, so reading .Value here cannot fail on
				' an empty nullable.
				If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				' An empty code yields a fresh, unloaded BOBairro rather than a loaded one.
				If Not _CodBairro.HasValue Then
					_refCodBairro = New BOBairro
					_refCodBairro.CurrentDB = _DefaultDB
				Else
					_refCodBairro.CurrentDB = _DefaultDB
					_refCodBairro.Carrega(_CodBairro.Value, Nothing)
				End If
			End If
			Return _refCodBairro
		End Get
	End Property

	Public Property CodSolicitante() As Integer?
		Get
			Return _CodSolicitante
		End Get
		Set(value As Integer?)
			_CodSolicitante = value
		End Set
	End Property

	Public Property Endereco() As String
		Get
			Return _Endereco
		End Get
		Set(value As String)
			' Longer input throws before the field is touched, so the old value stays. For
			' example, a 101-character address is rejected while 100 characters are accepted.
			If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSolicitantesColENDERECO"), "100", value))
            End If
            _Endereco = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Limit is 50 characters. On rejection the message includes the offending value.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSolicitantesColNOME"), "50", value))
            End If
            _Nome = value
        End Set
    End Property

	Public Property Numeral() As String
		Get
			Return _Numeral
		End Get
		Set(value As String)
			If value.Length > 10 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSolicitantesColNUMERAL"), "10", value))
            End If
            _Numeral = value
        End Set
    End Property

    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSolicitantesColREFERENCIA"), "100", value))
            End If
            _Referencia = value
        End Set
    End Property

	Public Property Transporte() As Boolean?
		Get
			Return _Transporte
		End Get
		Set(value As Boolean?)
			_Transporte = value
		End Set
	End Property

	Public Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(value As Integer?)
			_Tstamp = value
		End Set
	End Property

    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Boolean?)
            _Ativo = value
        End Set
    End Property

    Public Property SemRestricaoDeTipoDeCliente() As Boolean?
        Get
            Return _SemRestricaoDeTipoDeCliente
        End Get
        Set(ByVal value As Boolean?)
            _SemRestricaoDeTipoDeCliente = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clears the loaded data and the cached neighbourhood. CurrentDB, Ativo and
    ''' SemRestricaoDeTipoDeCliente keep their current values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodSolicitante = Nothing
        _Endereco = String.Empty
        _Nome = String.Empty
        _Numeral = String.Empty
        _Referencia = String.Empty
        _Transporte = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Returns whatever DBSolicitante.Carrega reports, after dropping the cached neighbourhood
    ''' regardless of that result.
    ''' </summary>
    Public Function Carrega(ByVal CodSolicitante As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim ret As Boolean = DBSolicitante.Carrega(Me, CodSolicitante, Trans)
        'Na carga, por causa da analise de chave unica, o BOBairro pode estar corrompido, limpando-o, ele sera remontado na necessidade...
        _refCodBairro = Nothing
        Return ret
    End Function


    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSolicitante.CarregaAK1(Me, FiltroNome, Trans)
    End Function


    ''' <summary>
    ''' Runs the exception-list variant with no exception list. Unlike CarregaListaAK1Excecao, it
    ''' lets the caller choose the database. An nMaxReg of 0 is passed through unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSolicitante, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBSolicitante.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' Always queries Producao. There is no database parameter here.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSolicitante, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBSolicitante.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub


    ''' <summary>
    ''' Checks required fields in a fixed order: name, neighbourhood code, address, number,
    ''' transport. The first missing one throws, and DBSolicitante.Salva is reached only when all
    ''' are present. In VB, comparing a string that is Nothing with String.Empty is True, so a name,
    ''' address or number never set also fails these checks.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColNOME")))
        End If
		If Not _CodBairro.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColCOD_BAIRRO")))
        End If
		If _Endereco = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColENDERECO")))
		End If
		If _Numeral = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColNUMERAL")))
		End If
		If Not _Transporte.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColTRANSPORTE")))
		End If
		DBSolicitante.Salva(Me, Trans)
	End Sub

	''' <summary>
	''' Requires both the key and the timestamp. Either missing raises the same not-yet-saved
	''' message, and DBSolicitante.Remove is not called.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodSolicitante.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOLICITANTESSingular").ToLower))
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOLICITANTESSingular").ToLower))
		End If
		DBSolicitante.Remove(Me, Trans)
	End Sub


#Region "Metodos para acesso em Lote"


#End Region

End Class
