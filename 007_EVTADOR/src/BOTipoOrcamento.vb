' Holds one budget-type record with the flags Ativo, ValorOrcado and RespPgto, and forwards
' loading, listing, saving and removal to DBTipoOrcamento, passing itself and the optional
' transaction object. The class is marked Serializable, so its fields, including the database
' choice in _DefaultDB, travel with a serialized copy. Error messages are built from localized
' templates fetched through Valor and filled in with String.Format, instead of fixed text.
Option Strict On
Option Explicit On

Imports SyleNia.Compatibilidade.VB6
Imports TeldeRex.ML

<Serializable()>
Public Class BOTipoOrcamento
    ''' <summary>
    ''' Every new instance starts as eDatabases.Producao, and CurrentDB reads and writes it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Protected Friend _CodOrcamento As System.Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _ValorOrcado As System.Nullable(Of Boolean)
    Protected Friend _RespPgto As System.Nullable(Of Boolean)

    Public Property CurrentDB As eDatabases
        Get
            ' _defaultDB and _DefaultDB are the same field, because VB identifiers are
            ' case-insensitive.
            Return _defaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _defaultDB = Value
        End Set
    End Property


    Public Property Ativo As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

    Public Property CodOrcamento As System.Nullable(Of Integer)
        Get
            Return _CodOrcamento
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodOrcamento = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' The limit here is 100 characters. The template from Valor receives the localized
            ' column label, the limit as text and the rejected value as its three arguments. _Nome
            ' is left unchanged when this throws.
            If value.Length > 100 Then
                Throw New System.ApplicationException(String.Format(Valor("WTamanhoMaiorQueOSuportado"), Valor("frmTipoFaturamentoColNOME"), "100", value))
            Else
                _Nome = value
            End If
        End Set
    End Property

    Public Property Tstamp As System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    Public Property ValorOrcado As System.Nullable(Of Boolean)
        Get
            Return _ValorOrcado
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            _ValorOrcado = value
        End Set
    End Property

    Public Property RespPgto As System.Nullable(Of Boolean)
        Get
            Return _RespPgto
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            _RespPgto = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the key, name, Ativo and timestamp. _Nome becomes String.Empty, which Salva rejects
    ''' just as it rejects Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodOrcamento = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Loads by CodOrcamento and returns the Boolean that DBTipoOrcamento.Carrega gives back.
    ''' </summary>
    Public Function Carrega(ByVal CodOrcamento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoOrcamento.Carrega(Me, CodOrcamento, Trans)

    End Function

    ''' <summary>
    ''' The name-based lookup converts the data layer's result with CBool before returning it.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBTipoOrcamento.CarregaAK1(Me, FiltroNome, Trans))
    End Function

    ''' <summary>
    ''' Unlike the layout class, this takes no Ativo argument. It reaches the same DBTipoOrcamento
    ''' call as CarregaListaAK1Excecao, with Nothing standing for the exclusion list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoOrcamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoOrcamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoOrcamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoOrcamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Only Ativo and Nome are required, so ValorOrcado and RespPgto may still be unset when
    ''' saving. A Nothing Nome compares equal to String.Empty, so an unassigned name also throws.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Ativo.HasValue Then Throw New System.ApplicationException(String.Format(Valor("WCampoObrigatorioNaoPreenchido"), Valor("frmTipoFaturamentoColATIVO")))
        If _Nome = String.Empty Then Throw New System.ApplicationException(String.Format(Valor("WCampoObrigatorioNaoPreenchido"), Valor("frmTipoFaturamentoColNOME")))

        DBTipoOrcamento.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' CodOrcamento and Tstamp must both be set. Either check fills the same template with the
    ''' lowercased singular table label, so the message does not say which one was missing.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodOrcamento.HasValue Then Throw New System.ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabTipoFaturamentoSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabTipoFaturamentoSingular").ToLower))

        DBTipoOrcamento.Remove(Me, Trans)
    End Sub


End Class
