''' <summary>
''' Holds one address row: street, number, district, city, state, postal code and country, plus the
''' customer that owns it. DBEndereco does the reading and writing; this class checks field lengths
''' and required fields and enforces one billing address per customer. Bairro and Cliente load their
''' linked records only when first read, and again whenever the stored code changes. Carrega clears
''' both linked records so they reload after a load. A shared list caches addresses for all
''' instances, guarded by ObjLock. LimpaCache, LiberaMemoria and CarregaArrayCache replace, empty or
''' fill that list. Higienizar turns free-text city and district names into a district code before
''' saving.
''' </summary>
Public Class BOEndereco

    ''' <summary>
    ''' Starts as eDatabases.Producao; CurrentDB reads and writes it, but the Cliente getter below
    ''' loads from Producao whatever this holds.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _BairroStr As String
    Protected Friend _Cep As String
    Protected Friend _Cidade As String
    Protected Friend _CodBairro As Nullable(Of Int32)
    ''' <summary>
    ''' Cached BOBairro for _CodBairro, filled lazily by the Bairro getter; set to Nothing to force
    ''' a reload.
    ''' </summary>
    Protected Friend _refCodBairro As BOBairro
    Protected Friend _CodCliente As String
    ''' <summary>
    ''' Cached BOCliente for _CodCliente, filled lazily by the Cliente getter; Carrega and
    ''' ZeraObjeto set it to Nothing.
    ''' </summary>
    Protected Friend _refCodCliente As BOCliente
    Protected Friend _CodEnd As Nullable(Of Int32)
    Protected Friend _Complemento As String
    Protected Friend _Descricao As String
    Protected Friend _Endereco As String
    Protected Friend _Numeral As String
    Protected Friend _Pais As String
    Protected Friend _Referencia As String
    Protected Friend _TipoEndereco As Nullable(Of Int32)
    Protected Friend _UF As String

    ''' <summary>
    ''' Shared by every instance; each read or replacement of CacheItems in CarregaArrayCache,
    ''' LimpaCache and LiberaMemoria happens under this lock.
    ''' </summary>
    Private Shared ObjLock As New Object
    ''' <summary>
    ''' Address cache shared across all instances; LiberaMemoria may set it to Nothing, and
    ''' CarregaArrayCache rebuilds it on its next call.
    ''' </summary>
    Private Shared CacheItems As New List(Of BOEndereco)

#Region "Child"

    Public ReadOnly Property Bairro() As BOBairro
        Get
            ' bAux marks a reload: no cached object yet, no district code, a cached object without
            ' a code, or a cached code that differs from _CodBairro. Example: _CodBairro = 5 with
            ' a cached CodBairro of 3 reloads district 5.
            Dim bAux As Boolean = False
            If _refCodBairro Is Nothing Then
                _refCodBairro = New BOBairro
                bAux = True
            End If
            ' When _CodBairro is empty this always sets bAux, so the name lookup below runs again
            ' on every read.
            If Not bAux And Not _CodBairro.HasValue Then bAux = True
            If Not bAux And Not _refCodBairro.CodBairro.HasValue Then bAux = True
            If Not bAux Then
                If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then bAux = True
            End If
            If bAux Then
                If Not _CodBairro.HasValue Then
                    _refCodBairro = New BOBairro
                    ' With no code, the district is found from the city and district names. A
                    ' failed lookup leaves an empty BOBairro, never Nothing.
                    If Not String.IsNullOrWhiteSpace(_Cidade) AndAlso Not String.IsNullOrWhiteSpace(_BairroStr) Then
                        If Not _refCodBairro.CarregaAK1_2(_Cidade, _BairroStr, Nothing) Then
                            _refCodBairro = New BOBairro
                        End If
                    End If
                Else
                    _refCodBairro.Carrega(_CodBairro.Value, Nothing)
                End If
            End If
            Return _refCodBairro
        End Get
    End Property

    Public ReadOnly Property Cliente() As BOCliente
        Get
            Dim bAux As Boolean = False

            ' Reloads when nothing is cached, when _CodCliente is blank, when the cached customer
            ' has no CodCl, or when its CodCliente differs from _CodCliente.
            If _refCodCliente Is Nothing Then
                _refCodCliente = New BOCliente
                bAux = True
            End If
            ' In VB a Nothing string compares equal to String.Empty, so an unset _CodCliente also
            ' counts as blank here.
            If Not bAux And _CodCliente = String.Empty Then bAux = True
            If Not bAux And Not _refCodCliente.CodCl.HasValue Then bAux = True
            If Not bAux Then
                If _refCodCliente.CodCliente <> _CodCliente Then bAux = True
            End If
            If bAux Then
                If _CodCliente = String.Empty Then
                    _refCodCliente = New BOCliente
                Else
                    ' The customer is always loaded from Producao, not from this address's
                    ' CurrentDB.
                    _refCodCliente.CurrentDB = eDatabases.Producao
                    _refCodCliente.Carrega(_CodCliente, Nothing)
                End If
            End If
            Return _refCodCliente
        End Get
    End Property

#End Region

#Region "Propriedades Públicas"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Each string setter below follows this pattern: a value longer than the column size throws an
    ''' ApplicationException with a localized message naming the column; otherwise it is stored.
    ''' </summary>
    Public Property BairroStr() As String
        Get
            Return _BairroStr
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColBAIRRO"), "50", Value))
                Exit Property
            End If
            _BairroStr = Value
        End Set
    End Property

    Public Property Cep() As String
        Get
            Return _Cep
        End Get
        Set(ByVal Value As String)
            If Value.Length > 8 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColCEP"), "8", Value))
                Exit Property
            End If
            _Cep = Value
        End Set
    End Property

    Public Property CidadeStr() As String
        Get
            Return _Cidade
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColCIDADE"), "50", Value))
                Exit Property
            End If
            _Cidade = Value
        End Set
    End Property

    Public Property CodBairro() As Nullable(Of Int32)
        Get
            Return _CodBairro
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodBairro = Value
        End Set
    End Property

    Public Property CodCliente() As String
        Get
            Return _CodCliente
        End Get
        Set(ByVal Value As String)
            If Value.Length > 25 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColCOD_CLIENTE"), "25", Value))
                Exit Property
            End If
            _CodCliente = Value
        End Set
    End Property

    Public Property CodEnd() As Nullable(Of Int32)
        Get
            Return _CodEnd
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodEnd = Value
        End Set
    End Property

    Public Property Complemento() As String
        Get
            Return _Complemento
        End Get
        Set(ByVal Value As String)
            If Value.Length > 500 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColCOMPLEMENTO"), "500", Value))
                Exit Property
            End If
            _Complemento = Value
        End Set
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            If Value.Length > 60 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColDESCRICAO"), "50", Value))
                Exit Property
            End If
            _Descricao = Value
        End Set
    End Property

    Public Property Endereco() As String
        Get
            Return _Endereco
        End Get
        Set(ByVal Value As String)
            If Value.Length > 100 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColENDERECO"), "100", Value))
                Exit Property
            End If
            _Endereco = Value
        End Set
    End Property

    Public Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(ByVal Value As String)
            If Value.Length > 10 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColNUMERAL"), "10", Value))
                Exit Property
            End If
            _Numeral = Value
        End Set
    End Property

    Public Property Pais() As String
        Get
            Return _Pais
        End Get
        Set(ByVal Value As String)
            If Value.Length > 40 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColPAIS"), "40", Value))
                Exit Property
            End If
            _Pais = Value
        End Set
    End Property

    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal Value As String)
            If Value.Length > 100 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColREFERENCIA"), "100", Value))
                Exit Property
            End If
            _Referencia = Value
        End Set
    End Property

    Public Property TipoEndereco() As Nullable(Of Int32)
        Get
            Return _TipoEndereco
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _TipoEndereco = Value
        End Set
    End Property

    Public Property UF() As String
        Get
            Return _UF
        End Get
        Set(ByVal Value As String)
            If Value.Length > 2 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEnderecosColUF"), "2", Value))
                Exit Property
            End If
            _UF = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets every field to empty strings or Nothing, including both cached linked objects.
    ''' _DefaultDB is left as it is.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _BairroStr = String.Empty
        _Cep = String.Empty
        _Cidade = String.Empty
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodCliente = String.Empty
        _refCodCliente = Nothing
        _CodEnd = Nothing
        _Complemento = String.Empty
        _Descricao = String.Empty
        _Endereco = String.Empty
        _Numeral = String.Empty
        _Pais = String.Empty
        _Referencia = String.Empty
        _TipoEndereco = Nothing
        _UF = String.Empty
    End Sub

    ''' <summary>
    ''' DBEndereco fills this instance's fields. The two linked objects are then dropped so Bairro
    ''' and Cliente reload against the new codes. Returns the DB layer's success flag.
    ''' </summary>
    Public Function Carrega(ByVal CodEnd As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = DBEndereco.Carrega(Me, CodEnd, Trans)
        Me._refCodBairro = Nothing
        Me._refCodCliente = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' Checks the required fields in order: customer, address type, street, district. The first one
    ''' missing throws, before any database access.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _CodCliente = String.Empty Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEnderecosColCOD_CLIENTE")))
        If Not _TipoEndereco.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEnderecosColTIPO_ENDERECO")))
        If String.IsNullOrEmpty(_Endereco) Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEnderecosColENDERECO")))
        If Not _CodBairro.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEnderecosColCOD_BAIRRO")))
        If _CodCliente = String.Empty Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEnderecosColCOD_CLIENTE")))
        ' Only one billing address per customer: existing billing addresses for the same customer
        ' are loaded and checked against this one.
        If _TipoEndereco = eTiposEnderecos.Cobranca Then
            Dim lEnderecos As List(Of BOEndereco) = CarregaArray(New FiltroEndereco With {.CodCliente = _CodCliente, .TipoEndereco = eTiposEnderecos.Cobranca}).ToList
            If lEnderecos IsNot Nothing AndAlso lEnderecos.Count > 0 Then
                lEnderecos.ForEach(Sub(oEndereco As BOEndereco)
                                       ' Throws if any existing billing address has a different
                                       ' CodEnd, or if this address is unsaved and one exists.
                                       ' Example: the customer already has billing CodEnd 7;
                                       ' saving CodEnd 7 passes, while CodEnd 9 or a new address
                                       ' throws.
                                       If (_CodEnd.HasValue AndAlso oEndereco.CodEnd.Value <> _CodEnd.Value) Or Not _CodEnd.HasValue Then
                                           Throw New ApplicationException("Já existe um endereço de cobrança cadastrado de para esse cliente")
                                       End If
                                   End Sub)
            End If
        End If
        DBEndereco.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Only a saved address, one with a CodEnd, can be removed; otherwise a localized "not saved
    ''' yet" message is thrown.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodEnd.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabENDERECOSSingular").ToLower))
        DBEndereco.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Works only from its arguments; this instance's own fields are not read.
    ''' </summary>
    Public Sub RemovePorCodEnd(ByVal CodEnd As Int32, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEndereco.RemovePorCodEnd(CodEnd, Trans, UseDB)
    End Sub
    ''' <summary>
    ''' Removes every address of a customer through DBEndereco and passes back its Int32 result.
    ''' </summary>
    Public Shared Function RemovePorCodCliente(ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Int32
        Return DBEndereco.RemovePorCodCliente(CodCliente, Trans, UseDB)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroEndereco, Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEndereco.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDTDuplos(ByVal Filtro As FiltroEndereco, Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEndereco.CarregaDTDuplos(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEndereco, _
    Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing)
        ' Delegates to the exception-list variant with Nothing as the exception list.
        DBEndereco.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroEndereco, Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEndereco()
        Return DBEndereco.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Swaps in a new empty list instead of clearing the old one, so lists already handed out are
    ''' not changed.
    ''' </summary>
    Public Shared Sub LimpaCache()
        SyncLock ObjLock
            CacheItems = New List(Of BOEndereco)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties the cache and sets it to Nothing when it holds items; an empty cache is left as it
    ''' is.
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
    ''' Returns the cached addresses whose CodCliente matches Filtro.CodCliente, loading the cache
    ''' from Producao first if it is missing or empty. A Nothing Filtro yields an empty list.
    ''' </summary>
    Public Shared Function CarregaArrayCache(ByVal Filtro As FiltroEndereco, Optional ByVal nMaxReg As Int32 = 0, _
    Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOEndereco)
        Dim lRet As New List(Of BOEndereco)
        Try
            ' Recreates the list after LiberaMemoria set it to Nothing; LimpaCache takes the lock
            ' itself, so it is called here, outside the SyncLock.
            If CacheItems Is Nothing Then
                LimpaCache()
            End If

            ' The cache load receives only CodSingular and sListaCodSingular. The customer filter
            ' is applied afterwards in memory, so one cache serves every customer.
            Dim FiltroSemCodigo As FiltroEndereco = Nothing
            If Filtro IsNot Nothing Then
                FiltroSemCodigo = New FiltroEndereco
                If Filtro.CodSingular.HasValue Then FiltroSemCodigo.CodSingular = Filtro.CodSingular.Value
                If Not String.IsNullOrEmpty(Filtro.sListaCodSingular) Then FiltroSemCodigo.sListaCodSingular = Filtro.sListaCodSingular
            End If

            SyncLock ObjLock
                ' The filter only shapes the first load; later calls reuse the cached list even
                ' when their CodSingular values differ.
                If CacheItems Is Nothing OrElse CacheItems.Count = 0 Then CacheItems = DBEndereco.CarregaCache(Nothing, eDatabases.Producao, FiltroSemCodigo)
                If Filtro IsNot Nothing Then lRet = ExisteEndereco(Filtro.CodCliente, CacheItems)
                ' Returning inside SyncLock still releases the lock.
                Return lRet
            End SyncLock
        Catch ex As System.Exception
            ' Any failure, from the load or the filtering, is wrapped in one ApplicationException
            ' with the original as its inner exception.
            Throw New ApplicationException("Erro ao carregar o cache da lista de endereços.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Linear scan of the cached list; it uses VB string equality, so a Nothing CodCliente matches
    ''' addresses whose CodCliente is empty. The list is only read, never reassigned.
    ''' </summary>
    Private Shared Function ExisteEndereco(ByVal CodCliente As String, ByRef lEnderecos As List(Of BOEndereco)) As List(Of BOEndereco)
        Dim lRet As New List(Of BOEndereco)
        For Each oEndereco As BOEndereco In lEnderecos
            If oEndereco.CodCliente = CodCliente Then
                lRet.Add(oEndereco)
            End If
        Next
        Return lRet
    End Function

    ''' <summary>
    ''' Realiza o processo de higienização do endereço (se possivel) e retorna um booleano com o resultado.
    ''' Caso nao seja possível realizar a higienização, False será retornado com uma mensagem de observação.
    ''' </summary>
    Public Function Higienizar(ByVal estadoPadrao As BOEstado, ByRef obs As String) As Boolean
        ' Se o endereço não possuir o ID do bairro informado, verificamos se foram informados cidade e bairro em string.
        ' Com os dados em string, checamos se existem na base e então retornamos o ID do bairro.
        ' Caso o Estado não seja informado, utilizamos o padrão recebido no parametro 'estadoPadrao'
        ' Se não somos capazes de retornar o ID do bairro, este endereço não foi higienizado.
        If Not Me.CodBairro.HasValue Then
            ' City and district names are required only when no district code is set.
            If String.IsNullOrWhiteSpace(Me.CidadeStr) Then
                obs = TeldeRex.ML.Valor("BOEndereco_SemCidade")
                Return False
            End If

            If String.IsNullOrWhiteSpace(Me.BairroStr) Then
                obs = TeldeRex.ML.Valor("BOEndereco_SemBairro")
                Return False
            End If

            Dim objEstado As BOEstado
            ' A blank UF falls back to estadoPadrao. That object is then read through
            ' CodEstado.Value, so it must be non-null with a code.
            If String.IsNullOrWhiteSpace(Me.UF) Then
                objEstado = estadoPadrao
            Else
                objEstado = New BOEstado
                If Not objEstado.CarregaAK2(Me.UF, Nothing) Then
                    obs = String.Format(TeldeRex.ML.Valor("BOEndereco_UFInexistente"), Me.UF)
                    Return False
                End If
            End If

            Dim objCidade = New BOCidade
            ' The lookup narrows down in steps: state, then city within that state, then district
            ' within that city. Each miss stops with its own localized message in obs.
            If Not objCidade.CarregaAK1(objEstado.CodEstado.Value, Me.CidadeStr, Nothing) Then
                obs = String.Format(TeldeRex.ML.Valor("BOEndereco_CidadeInexistente"), Me.CidadeStr, objEstado.Uf)
                Return False
            End If

            Dim objBairro As New BOBairro
            If Not objBairro.CarregaAK1(objCidade.CodCidade, Me.BairroStr, Nothing) Then
                obs = String.Format(TeldeRex.ML.Valor("BOEndereco_BairroInexistente"), Me.CidadeStr, objEstado.Uf, Me.BairroStr)
                Return False
            End If

            Me.CodBairro = objBairro.CodBairro
        End If

        ' Runs even when a district code was already present, so the street is always required.
        If String.IsNullOrWhiteSpace(Me.Endereco) Then
            obs = TeldeRex.ML.Valor("BOEndereco_SemLogradouro")
            Return False
        End If

        ' Defaults a missing address type to Principal; this and the district code are the only
        ' fields changed on success.
        If Not Me.TipoEndereco.HasValue Then
            Me.TipoEndereco = eTiposEnderecos.Principal
        End If

        Return True
    End Function
End Class
