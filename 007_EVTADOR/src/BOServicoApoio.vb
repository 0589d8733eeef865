' Models one support service record (name, address, neighbourhood key, phones, logo bytes,
' optional RGB colour and per-reason flow settings) and hands every load, save, list and remove to
' DBServicoApoio, passing along the optional transaction object. Property setters only store
' values, and the string setters reject text longer than the column size; required-field and
' consistency rules run later, in Salva, just before DBServicoApoio.Salva. The neighbourhood
' object is cached in _refCodBairro and rebuilt on demand from _CodBairro. Carrega clears that
' cache, so the next read of Bairro reloads from the freshly loaded key. Fluxo reads the
' comma-separated MotivosChPermitidos text as a per-reason lookup table.
Imports TeldeRex.ML

<Serializable()> Public Class BOServicoApoio

#Region "Campos mapeados no banco"
    ''' <summary>
    ''' Database target for this object; it starts as Producao and is copied to the BOBairro that
    ''' Bairro creates or reloads, so the related record comes from the same database.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Ativo As Boolean?
    Protected Friend _CodBairro As Integer?
    ''' <summary>
    ''' Cached neighbourhood object behind Bairro; it is reused only while its CodBairro equals
    ''' _CodBairro, and ZeraObjeto and Carrega set it back to Nothing.
    ''' </summary>
    Protected Friend _refCodBairro As BOBairro
    Protected Friend _CodServico As Integer?
    Protected Friend _Endereco As String
    Protected Friend _Nome As String
    Protected Friend _Numeral As String
    Protected Friend _Referencia As String
    Protected Friend _Telefone As String
    Protected Friend _Tstamp As Integer?
    ''' <summary>
    ''' Comma-separated text read by Fluxo; it must hold exactly four numeric entries, indexed by
    ''' the integer value of the reason.
    ''' </summary>
    Protected Friend _MotivosChPermitidos As String
    Protected Friend _IgnorarVinculosCidades As Boolean?
    Protected Friend _Logotipo As Byte()
    Protected Friend _CorR As Integer?
    Protected Friend _CorG As Integer?
    Protected Friend _CorB As Integer?
    Protected Friend _TelefoneAtendimento As String
#End Region
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Boolean?)
            _Ativo = Value
        End Set
    End Property
    Public Property CodBairro() As Integer?
        Get
            Return _CodBairro
        End Get
        Set(ByVal Value As Integer?)
            _CodBairro = Value
        End Set
    End Property
    Public ReadOnly Property Bairro() As BOBairro
        Get
            ' A reload is needed when no cached object exists, when either key is empty, or when
            ' the cached key differs from _CodBairro; otherwise the cached object is returned
            ' unchanged. For example, a cached CodBairro of 3 with _CodBairro 7 triggers
            ' Carrega(7) on the same instance.
            Dim DescarregaChave As Boolean = False
            If _refCodBairro Is Nothing Then
                _refCodBairro = New BOBairro
                _refCodBairro.CurrentDB = _DefaultDB
                DescarregaChave = True
            End If
            If Not DescarregaChave And (Not _CodBairro.HasValue) Then DescarregaChave = True
            If Not DescarregaChave And (Not _refCodBairro.CodBairro.HasValue) Then DescarregaChave = True
            If Not DescarregaChave Then
                If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then DescarregaChave = True
            End If
            If DescarregaChave Then
                ' With no key set, an empty BOBairro is returned instead of a database read, so
                ' callers get an object rather than Nothing.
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
    Public Property CodServico() As Integer?
        Get
            Return _CodServico
        End Get
        Set(ByVal Value As Integer?)
            _CodServico = Value
        End Set
    End Property
    Public Property Endereco() As String
        Get
            Return _Endereco
        End Get
        Set(ByVal Value As String)
            ' The limit matches the column size. An over-long value throws with the localized
            ' field label, the limit and the rejected text. A Nothing value fails at Length with a
            ' NullReferenceException before the check; the other string setters follow the same
            ' pattern.
            If Value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColENDERECO"), "100", Value))
            _Endereco = Value
        End Set
    End Property
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColNOME"), "50", Value))
            _Nome = Value
        End Set
    End Property
    Public Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(ByVal Value As String)
            If Value.Length > 10 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColNUMERAL"), "10", Value))
            _Numeral = Value
        End Set
    End Property
    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal Value As String)
            If Value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColREFERENCIA"), "100", Value))
            _Referencia = Value
        End Set
    End Property
    Public Property Telefone() As String
        Get
            Return _Telefone
        End Get
        Set(ByVal Value As String)
            If Value.Length > 12 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColTELEFONE"), "12", Value))
            _Telefone = Value
        End Set
    End Property
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property
    Public Property MotivosChPermitidos() As String
        Get
            Return _MotivosChPermitidos
        End Get
        Set(ByVal Value As String)
            _MotivosChPermitidos = Value
        End Set
    End Property
    ''' <summary>
    ''' Decodes the stored bytes through a MemoryStream on every read, so each call returns a new
    ''' Image; the result is Nothing when no logo bytes are set.
    ''' </summary>
    Public ReadOnly Property ImagemLogotipo() As System.Drawing.Image
        Get
            If _Logotipo IsNot Nothing Then
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(_Logotipo))
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Property Logotipo() As Byte()
        Get
            Return _Logotipo
        End Get
        Set(ByVal Value As Byte())
            _Logotipo = Value
        End Set
    End Property

    ''' <summary>
    ''' CorR, CorG and CorB can each be unset, but Salva requires all three to be set or all three
    ''' to be Nothing.
    ''' </summary>
    Public Property CorR As Integer?
        Get
            Return _CorR
        End Get
        Set(value As Integer?)
            _CorR = value
        End Set
    End Property

    Public Property CorG As Integer?
        Get
            Return _CorG
        End Get
        Set(value As Integer?)
            _CorG = value
        End Set
    End Property

    Public Property CorB As Integer?
        Get
            Return _CorB
        End Get
        Set(value As Integer?)
            _CorB = value
        End Set
    End Property

    Public Property TelefoneAtendimento As String
        Get
            Return _TelefoneAtendimento
        End Get
        Set(value As String)
            If value.Length > 255 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmServicosApoiosColTELEFONE"), "255", value))
            _TelefoneAtendimento = value
        End Set
    End Property

    Public Property IgnorarVinculosCidades() As Boolean?
        Get
            Return _IgnorarVinculosCidades
        End Get
        Set(value As Boolean?)
            _IgnorarVinculosCidades = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a reason to a flow by splitting MotivosChPermitidos on commas and using the reason's
    ''' integer value as the index into the parts. For "1,0,2,0" and a reason with value 2, part "2"
    ''' is converted to 2 and returned as eServicoFluxo. Any count other than exactly four parts
    ''' gives NaoPermitido.
    ''' </summary>
    Public Function Fluxo(ByVal motivo As eMotivo) As eServicoFluxo
        Try
            Dim permitidos() As String
            permitidos = MotivosChPermitidos.Split(","c)

            If permitidos.Length = 4 Then
                Return CType(CInt(permitidos(CInt(motivo))), eServicoFluxo)
            Else
                Return eServicoFluxo.NaoPermitido
            End If
        Catch ex As Exception
            Return eServicoFluxo.NaoPermitido
        End Try
    End Function

#Region "Zera"
    ''' <summary>
    ''' Resets every mapped field. Strings become String.Empty rather than Nothing, so their Length
    ''' checks and the emptiness checks in Salva need no null handling; keys and flags become
    ''' Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodServico = Nothing
        _Endereco = String.Empty
        _Nome = String.Empty
        _Numeral = String.Empty
        _Referencia = String.Empty
        _Telefone = String.Empty
        _Tstamp = Nothing
        _MotivosChPermitidos = String.Empty
        _Logotipo = Nothing
        _TelefoneAtendimento = String.Empty
        _CorR = Nothing
        _CorG = Nothing
        _CorB = Nothing
        _IgnorarVinculosCidades = Nothing
    End Sub
    Public Function Carrega(ByVal CodServico As Integer, _
                            Optional ByVal Trans As Object = Nothing) As Boolean
        ' The cached neighbourhood is dropped after loading because the load may have changed
        ' _CodBairro; the next Bairro read then fetches the matching record.
        Dim Retorno As Boolean = DBServicoApoio.Carrega(Me, CodServico, Trans)
        _refCodBairro = Nothing
        Return Retorno
    End Function
#End Region

#Region "AK1"
    Public Function CarregaAK1(ByVal FiltroNome As String, _
                               Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBServicoApoio.CarregaAK1(Me, FiltroNome, Trans))
    End Function
    ''' <summary>
    ''' Performs the same list load as CarregaListaAK1Excecao, with no exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, _
                                      ByVal Filtro As FiltroServicoApoio, _
                                      Optional ByVal nMaxReg As Integer = 0, _
                                      Optional ByVal Trans As Object = Nothing)
        DBServicoApoio.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaListaServicosComEquipes(ByVal Filtro As FiltroServicoApoio, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal Trans As Object = Nothing) As List(Of BOServicoApoio)
        Return DBServicoApoio.CarregaListaServicosComEquipes(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                      ByVal Filtro As FiltroServicoApoio, _
                                      ByVal oExceptionList As Object, _
                                      Optional ByVal nMaxReg As Integer = 0, _
                                      Optional ByVal Trans As Object = Nothing)
        DBServicoApoio.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Required fields are checked in this order, and the first missing one throws. VB treats
        ' Nothing as equal to String.Empty in string comparison, so a Nothing name, address,
        ' number or phone is rejected too.
        If _CodBairro Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColCOD_BAIRRO")))
        End If

        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColNOME")))
        End If

        If _Endereco = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColENDERECO")))
        End If

        If _Numeral = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColNUMERAL")))
        End If

        If _Telefone = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColTELEFONE")))
        End If

        If _Ativo Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmServicosApoiosColATIVO")))
        End If


        ' Colour is all-or-nothing. For example, R=255 and G=0 with B unset matches the first
        ' clause and throws, while all three unset or all three set passes.
        If (Not _CorR Is Nothing And (_CorG Is Nothing Or _CorB Is Nothing)) Or (Not _CorG Is Nothing And (_CorR Is Nothing Or _CorB Is Nothing)) Or _
            (Not _CorB Is Nothing And (_CorR Is Nothing Or _CorG Is Nothing)) Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmCorRGB")))
        End If
        ' Only existing services (those with a code) are checked. A non-blank attendance phone is
        ' refused if at least one linked city exists, and the city query asks for at most one row
        ' because only existence matters. New services skip this check.
        If _CodServico IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_TelefoneAtendimento) Then
            If BOServicoApoioCidade.CarregaArray(New FiltroServicoApoioCidade With {.CodServico = _CodServico}, 1, Trans).Length > 0 Then
                Throw New ApplicationException("Um serviço não pode ter um número de atendimento e cidades vinculadas ao mesmo tempo.")
            End If
        End If
        DBServicoApoio.Salva(Me, Trans)
    End Sub
#End Region

#Region "Rotinas gerais"
    Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and the timestamp must be present, which holds only for a record that was
        ' loaded or saved; if either is missing, the same "not yet saved" message is thrown.
        If Not _CodServico.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabSERVICOS_APOIOSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabSERVICOS_APOIOSingular").ToLower))
        DBServicoApoio.Remove(Me, Trans)
    End Sub
#End Region

#Region "Telefone"

    Public Shared Sub CarregaListaTelefone(ByVal oList As Object, _
                                ByVal Filtro As FiltroServicoApoio, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing)
        DBServicoApoio.CarregaListaTelefone(oList, Filtro, nMaxReg, Trans)
    End Sub

#End Region

#Region "Lista"

    Public Shared Function CarregaArray(ByVal Filtro As FiltroServicoApoio, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOServicoApoio()
        Return DBServicoApoio.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

    ''' <summary>
    ''' Loads the AK1 list for the filter into the given list, or into a new TComboBox when none is
    ''' passed, and returns the first item's Value as an integer. An empty result returns Nothing.
    ''' Items and Value are resolved by late binding on the Object parameter.
    ''' </summary>
    Public Shared Function RetornaCodServicoSelecionado(ByVal oFiltro As FiltroServicoApoio, ByVal oList As Object) As Integer?
        RetornaCodServicoSelecionado = Nothing
        If oList Is Nothing Then oList = New SyleNia.TComboBox
        CarregaListaAK1(oList, oFiltro)
        If oList.Items.Count > 0 Then
            RetornaCodServicoSelecionado = CInt(oList.Items(0).Value)
        End If
    End Function

End Class
