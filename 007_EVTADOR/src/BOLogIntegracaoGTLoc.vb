' Records one attempt for a CodLigacao and attempt number. It keeps the request and reply times,
' success flags and error text of a GtLoc request and a GeoAPI request, plus the resulting
' latitude, longitude, radius, station and user. Text fields are length-checked on assignment.
' Salva demands only CodLigacao, while Remove demands the key plus Tstamp. Reading, writing and
' listing go to DBLogIntegracaoGTLoc. Carrega and CarregaList do not take the database from
' CurrentDB; each has its own optional database argument.
Option Explicit On
Option Strict On
Imports SAPHPBO
Imports TeldeRex

''' <summary>
'''	BOLogIntegracaoGTLoc - Classe de negócios para a tabela LogIntegracaoGtLoc
''' </summary>
Public Class BOLogIntegracaoGTLoc

#Region " Declarações de Variáveis "
    ''' <summary>
    ''' Defaults to Producao and is exposed as CurrentDB; ZeraObjeto does not reset it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodLogIntegracao As Integer?
    Protected Friend _CodLigacao As Integer?
    ''' <summary>
    ''' Attempt counter for the same CodLigacao; its value is not checked here.
    ''' </summary>
    Protected Friend _NumeroTentativa As Integer?
    Protected Friend _DtHrRequisicaoGtLoc As DateTime?
    Protected Friend _DtHrRetornoGtLoc As DateTime?
    Protected Friend _SucessoGtLoc As Boolean?
    Protected Friend _ErroGtLoc As String
    Protected Friend _DtHrRequisicaoGeoAPI As DateTime?
    Protected Friend _DtHrRetornoGeoAPI As DateTime?
    Protected Friend _SucessoGeoAPI As Boolean?
    Protected Friend _RetornouEnderecoGeoAPI As Boolean?
    Protected Friend _ErroGeoAPI As String
    Protected Friend _Latitude As Decimal?
    Protected Friend _Longitude As Decimal?
    Protected Friend _Raio As Decimal?
    Protected Friend _Estacao As String
    Protected Friend _CodUsuario As Integer?
    Protected Friend _Tstamp As Integer?
    Public SaveAs As Boolean = False
#End Region

#Region " Propriedades "
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodLogIntegracao As Integer?
        Get
            Return _CodLogIntegracao
        End Get
        Set(value As Integer?)
            _CodLogIntegracao = value
        End Set
    End Property

    Public Property CodLigacao As Integer?
        Get
            Return _CodLigacao
        End Get
        Set(value As Integer?)
            _CodLigacao = value
        End Set
    End Property

    Public Property NumeroTentativa As Integer?
        Get
            Return _NumeroTentativa
        End Get
        Set(value As Integer?)
            _NumeroTentativa = value
        End Set
    End Property

    Public Property DtHrRequisicaoGtLoc As DateTime?
        Get
            Return _DtHrRequisicaoGtLoc
        End Get
        Set(value As DateTime?)
            _DtHrRequisicaoGtLoc = value
        End Set
    End Property

    Public Property DtHrRetornoGtLoc As DateTime?
        Get
            Return _DtHrRetornoGtLoc
        End Get
        Set(value As DateTime?)
            _DtHrRetornoGtLoc = value
        End Set
    End Property

    Public Property SucessoGtLoc As Boolean?
        Get
            Return _SucessoGtLoc
        End Get
        Set(value As Boolean?)
            _SucessoGtLoc = value
        End Set
    End Property

    Public Property ErroGtLoc As String
        Get
            Return _ErroGtLoc
        End Get
        Set(value As String)
            ' Nothing is allowed; only non-null text over 500 characters throws. For example, 500
            ' characters are kept and 501 are rejected, with ERRO_GTLOC and the value in the
            ' message.
            If Not value Is Nothing AndAlso value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), "ERRO_GTLOC", "500", value))
            End If
            _ErroGtLoc = value
        End Set
    End Property

    Public Property DtHrRequisicaoGeoAPI As DateTime?
        Get
            Return _DtHrRequisicaoGeoAPI
        End Get
        Set(value As DateTime?)
            _DtHrRequisicaoGeoAPI = value
        End Set
    End Property

    Public Property DtHrRetornoGeoAPI As DateTime?
        Get
            Return _DtHrRetornoGeoAPI
        End Get
        Set(value As DateTime?)
            _DtHrRetornoGeoAPI = value
        End Set
    End Property

    Public Property SucessoGeoAPI As Boolean?
        Get
            Return _SucessoGeoAPI
        End Get
        Set(value As Boolean?)
            _SucessoGeoAPI = value
        End Set
    End Property

    Public Property RetornouEnderecoGeoAPI As Boolean?
        Get
            Return _RetornouEnderecoGeoAPI
        End Get
        Set(value As Boolean?)
            _RetornouEnderecoGeoAPI = value
        End Set
    End Property

    Public Property ErroGeoAPI As String
        Get
            Return _ErroGeoAPI
        End Get
        Set(value As String)
            ' Same rule as ErroGtLoc: up to 500 characters or Nothing, reported under ERRO_GEOAPI.
            If Not value Is Nothing AndAlso value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), "ERRO_GEOAPI", "500", value))
            End If
            _ErroGeoAPI = value
        End Set
    End Property

    ''' <summary>
    ''' Latitude, Longitude and Raio are stored as given, with no range checks.
    ''' </summary>
    Public Property Latitude As Decimal?
        Get
            Return _Latitude
        End Get
        Set(value As Decimal?)
            _Latitude = value
        End Set
    End Property

    Public Property Longitude As Decimal?
        Get
            Return _Longitude
        End Get
        Set(value As Decimal?)
            _Longitude = value
        End Set
    End Property

    Public Property Raio As Decimal?
        Get
            Return _Raio
        End Get
        Set(value As Decimal?)
            _Raio = value
        End Set
    End Property

    Public Property Estacao As String
        Get
            Return _Estacao
        End Get
        Set(value As String)
            ' The limit for station text is 50 characters; Nothing skips the check.
            If Not value Is Nothing AndAlso value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), "ESTACAO", "50", value))
            End If
            _Estacao = value
        End Set
    End Property

    Public Property CodUsuario As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(value As Integer?)
            _CodUsuario = value
        End Set
    End Property

#Region " Tstamp "
    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property
#End Region

#End Region

#Region " Zera Objeto "
    ''' <summary>
    ''' Sets every data field, the strings included, to Nothing, but keeps _DefaultDB and SaveAs.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodLogIntegracao = Nothing
        _CodLigacao = Nothing
        _NumeroTentativa = Nothing
        _DtHrRequisicaoGtLoc = Nothing
        _DtHrRetornoGtLoc = Nothing
        _SucessoGtLoc = Nothing
        _ErroGtLoc = Nothing
        _DtHrRequisicaoGeoAPI = Nothing
        _DtHrRetornoGeoAPI = Nothing
        _SucessoGeoAPI = Nothing
        _RetornouEnderecoGeoAPI = Nothing
        _ErroGeoAPI = Nothing
        _Latitude = Nothing
        _Longitude = Nothing
        _Raio = Nothing
        _Estacao = Nothing
        _CodUsuario = Nothing
        _Tstamp = Nothing
    End Sub
#End Region

#Region " Carrega "
    ''' <summary>
    '''	Carrega um(a) LogIntegracaoGtLoc através da chave primária.
    ''' </summary>
    Public Function Carrega(CodLogIntegracao As Integer, Optional Trans As Object = Nothing, Optional oDatabase As eDatabases? = Nothing) As Boolean
        ' oDatabase defaults to Nothing and is passed through as is; CurrentDB is not used here.
        Carrega = DBLogIntegracaoGTLoc.Carrega(Me, CodLogIntegracao, Trans, oDatabase)
    End Function

#End Region

#Region " Salva "
    ''' <summary>
    '''	Salva as informações do log de integração no banco de dados (INSERT ou UPDATE).
    ''' </summary>
    Public Sub Salva(Optional Trans As Object = Nothing)
        ' CodLigacao is the only required field, so a log whose times, flags and coordinates are
        ' all empty can still be saved.
        If Not _CodLigacao.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), "COD_LIGACAO"))
        End If
        DBLogIntegracaoGTLoc.Salva(Me, Trans)
    End Sub
#End Region

#Region " Remove "
    ''' <summary>
    '''	Remove um log de integração do banco de dados.
    ''' </summary>
    Public Sub Remove(Optional Trans As Object = Nothing)
        If Not _CodLogIntegracao.HasValue Then
            ' The message uses the fixed label lowercased to "log de integração".
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "Log de Integração".ToLower))
        End If
        ' The key alone is not enough; the timestamp must also be set before a delete is
        ' attempted.
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), "Log de Integração".ToLower))
        End If
        DBLogIntegracaoGTLoc.Remove(Me, Trans)
    End Sub

#End Region

#Region " CarregaList "
    ''' <summary>
    ''' Carrega uma lista de Log de Integração com os dados do banco de dados filtrados pelo objeto [Filtro]
    ''' </summary>
    ''' <param name="Filtro">Objeto com os filtros para a coleção de Log de Integração</param>
    ''' <param name="nMaxReg">Quantidade máxima de registros na lista de retorno</param>
    ''' <param name="Trans">Transação ativa</param>
    ''' <param name="UseDB">Base de dados o ser utilizada</param>
    ''' <returns>Lista de Log de Integração</returns>
    Public Shared Function CarregaList(Filtro As FiltroLogIntegracaoGTLoc,
                                       Optional nMaxReg As Integer = 0,
                                       Optional Trans As Object = Nothing,
                                       Optional UseDB As eDatabases = eDatabases.Producao) As List(Of BOLogIntegracaoGTLoc)
        ' UseDB defaults to Producao whatever any instance's CurrentDB is; nMaxReg defaults to 0,
        ' and both are passed straight to the data layer.
        CarregaList = DBLogIntegracaoGTLoc.CarregaList(Filtro, nMaxReg, Trans, UseDB)
    End Function
#End Region

End Class
