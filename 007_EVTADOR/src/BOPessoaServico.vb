' Holds one link between a person and a service as nullable keys, with BOPessoa and BOServicoApoio
' references that are loaded only when read. All loading, listing, saving and removal is delegated
' to DBPessoaServico, with an optional transaction. Each reference getter compares the cached
' object's code with the current code field and reloads when they differ. Carrega clears both
' references after a load so they are rebuilt from the new codes. Salva demands both codes and
' Remove demands the record key before reaching the data layer.
Imports SAPHPBO.Objetos
Imports TeldeRex

Public Class BOPessoaServico

    ''' <summary>
    ''' Database passed to every related object when it is created or reloaded; Producao by default.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _CodPessoa As Integer?
    Public Property CodPessoa() As Integer?
        Get
            Return _CodPessoa
        End Get
        Set(ByVal value As Integer?)
            _CodPessoa = value
        End Set
    End Property

    ''' <summary>
    ''' Cached person for Pessoa; it may be replaced or reloaded on any read.
    ''' </summary>
    Protected Friend _refCodPessoa As BOPessoa
    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            ' A reload is needed when nothing is cached, when CodPessoa is empty, or when the
            ' cached person's code is empty or different; the cached object is returned untouched
            ' only when none of these holds.
            Dim bCarrega As Boolean = False
            If _refCodPessoa Is Nothing Then
                _refCodPessoa = New BOPessoa
                _refCodPessoa.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And _CodPessoa Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega And _refCodPessoa.CodPessoa Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega Then
                ' Reached only when both codes have values, so reading .Value cannot fail here;
                ' for example, cached 12 with CodPessoa 12 keeps the cache, while CodPessoa 13
                ' reloads it.
                If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                ' Without a code, the getter hands back a new blank person each time instead of
                ' loading one.
                If _CodPessoa Is Nothing Then
                    _refCodPessoa = New BOPessoa
                    _refCodPessoa.CurrentDB = _DefaultDB
                Else
                    _refCodPessoa.CurrentDB = _DefaultDB
                    _refCodPessoa.Carrega(_CodPessoa.Value, Nothing)
                End If
            End If
            Return _refCodPessoa
        End Get
    End Property

    Protected Friend _CodPessoaServico As Integer?
    Public Property CodPessoaServico() As Integer?
        Get
            Return _CodPessoaServico
        End Get
        Set(ByVal value As Integer?)
            _CodPessoaServico = value
        End Set
    End Property

    Protected Friend _CodServico As Integer?
    Public Property CodServico() As Integer?
        Get
            Return _CodServico
        End Get
        Set(ByVal value As Integer?)
            _CodServico = value
        End Set
    End Property

    ''' <summary>
    ''' Cached service for Servico, kept in line with _CodServico in the same way the person cache
    ''' follows _CodPessoa.
    ''' </summary>
    Protected Friend _refCodServico As BOServicoApoio
    Public ReadOnly Property Servico() As BOServicoApoio
        Get
            Dim bCarrega As Boolean = False
            If _refCodServico Is Nothing Then
                _refCodServico = New BOServicoApoio
                _refCodServico.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And _CodServico Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega And _refCodServico.CodServico Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega Then
                ' For example, a cached service 3 with CodServico set to 4 triggers Carrega(4) on
                ' the existing instance.
                If _refCodServico.CodServico.Value <> _CodServico.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If _CodServico Is Nothing Then
                    _refCodServico = New BOServicoApoio
                    _refCodServico.CurrentDB = _DefaultDB
                Else
                    _refCodServico.CurrentDB = _DefaultDB
                    ' The load result is ignored, and the instance is returned either way.
                    _refCodServico.Carrega(_CodServico.Value, Nothing)
                End If
            End If
            Return _refCodServico
        End Get
    End Property


    ''' <summary>
    ''' Resets the keys and references but keeps _DefaultDB.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodPessoa = Nothing
        _refCodPessoa = Nothing
        _CodPessoaServico = Nothing
        _CodServico = Nothing
        _refCodServico = Nothing
    End Sub

    Public Function Carrega(ByVal CodPessoaServico As Integer,
Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBPessoaServico.Carrega(Me, CodPessoaServico, Trans)
        ' Clearing the references forces Pessoa and Servico to rebuild from the loaded codes on
        ' their next access.
        _refCodPessoa = Nothing
        _refCodServico = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Loads by the person and service pair; the reference getters reload on their own if the codes
    ''' that come back differ from what they cached.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPessoa As Integer?,
             ByVal CodServico As Integer?,
Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBPessoaServico.CarregaAK1(Me, CodPessoa, CodServico, Trans)
    End Function

    Public Shared Function CarregaArray(Filtro As FiltroPessoaServico,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing) As BOPessoaServico()
        Return DBPessoaServico.CarregaArray(Filtro, nMaxReg, Trans)
    End Function


    Public Shared Sub CarregaListaAK1(ByVal oList As Object,
Filtro As FiltroPessoaServico,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        ' Delegates to the exception variant with no exception list.
        DBPessoaServico.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
Filtro As FiltroPessoaServico,
ByVal oExceptionList As Object,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        DBPessoaServico.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub


    Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object,
            ByVal CodPessoa As Integer?,
            ByVal Dentro As Boolean,
            Filtro As FiltroPessoaServico,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        DBPessoaServico.CarregaListaFKCodPessoa(oList, CodPessoa, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Takes the same arguments as CarregaListaFKCodPessoa, but the data layer returns the result
    ''' as a single String instead of filling a list.
    ''' </summary>
    Public Shared Function CarregaStringFKCodPessoa(ByVal CodPessoa As Integer?,
        ByVal Dentro As Boolean,
        Filtro As FiltroPessoaServico,
    Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing) As String
        Return DBPessoaServico.CarregaStringFKCodPessoa(CodPessoa, Dentro, Filtro, nMaxReg, Trans)
    End Function

    Public Shared Sub CarregaListaFKCodServico(ByVal oList As Object,
            ByVal CodServico As Integer?,
            ByVal Dentro As Boolean,
            Filtro As FiltroPessoaServico,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        DBPessoaServico.CarregaListaFKCodServico(oList, CodServico, Dentro, Filtro, nMaxReg, Trans)
    End Sub


    ''' <summary>
    ''' Saves the entries of oList for the given person code through the data layer.
    ''' </summary>
    Public Shared Sub SalvaListaCodPessoa(ByVal oList As Object, ByVal CodPessoa As Integer?)
        DBPessoaServico.SalvaListaCodPessoa(oList, CodPessoa)
    End Sub

    Public Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As Integer?)
        DBPessoaServico.SalvaListaCodServico(oList, CodServico)
    End Sub


    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both codes must be set; the first missing one raises an ApplicationException with the
        ' localized required-field message, and the save is skipped.
        If _CodPessoa Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasServicosColCOD_PESSOA")))
        End If
        If _CodServico Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasServicosColCOD_Servico")))
        End If
        DBPessoaServico.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Needs the record key from an earlier load or save; without it an ApplicationException
        ' with the localized not-yet-saved message is raised.
        If _CodPessoaServico Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabPESSOAS_SERVICOSSingular").ToLower))
        End If
        DBPessoaServico.Remove(Me, Trans)
    End Sub

End Class
