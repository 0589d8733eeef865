' Business object for one historical team-member record, holding nullable keys for team, person,
' professional function and user plus a date-time and a timestamp, with all database work handed
' to DBIntegranteHistorico. The navigation properties keep a cached related object and compare its
' key with the current key field, so changing a Cod property is enough to change what the matching
' navigation property returns. Carrega passes the instance to the data layer and then drops the
' cached objects. Salva checks the required keys and the person's professional function before
' writing, and Remove needs the key and timestamp that a save or load provides.
Imports SAPHPBO
Imports TeldeRex

Public Class BOIntegranteHistorico

#Region "Variaveis"

    '-- Database
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Selects the eDatabases value kept in _DefaultDB, which starts as Producao.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            Me._DefaultDB = Value
        End Set
    End Property

    '-- Equipe
    Protected Friend _CodEquipe As Nullable(Of Int32)
    Protected Friend _refCodEquipe As BOEquipe
    Public Property CodEquipe() As Nullable(Of Int32)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodEquipe = Value
        End Set
    End Property
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            ' The cache is reloaded when there is no cached object, no current key, a cached
            ' object without a key, or a key mismatch. For example, with CodEquipe changed from 5
            ' to 7, the cached key 5 differs from 7 and Carrega(7) runs. When both keys are 5, the
            ' cached object is returned without a query.
            Dim bCarrega As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe()
                bCarrega = True
            End If
            If bCarrega = False And Not _CodEquipe.HasValue Then bCarrega = True
            If bCarrega = False And Not _refCodEquipe.CodEquipe.HasValue Then bCarrega = True
            If bCarrega = False AndAlso _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then bCarrega = True
            If bCarrega = True Then
                ' With no key there is nothing to load, so an empty BOEquipe is returned instead
                ' of a stale one.
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe()
                Else
                    ' Loads into the existing instance, so a reference a caller took earlier now
                    ' shows the new team.
                    _refCodEquipe.Carrega(_CodEquipe.Value)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    '-- IH
    Protected Friend _CodIH As Nullable(Of Int32)
    Public Property CodIH() As Nullable(Of Int32)
        Get
            Return _CodIH
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodIH = Value
        End Set
    End Property


    '-- Pessoa
    Protected Friend _CodPessoa As Nullable(Of Int32)
    Protected Friend _refCodPessoa As BOPessoa
    Public Property CodPessoa() As Nullable(Of Int32)
        Get
            Return _CodPessoa
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodPessoa = Value
        End Set
    End Property
    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            ' Same cache-and-compare rule as Equipe, keyed on CodPessoa. A key of Nothing yields a
            ' new empty BOPessoa.
            Dim bCarrega As Boolean = False
            If _refCodPessoa Is Nothing Then
                _refCodPessoa = New BOPessoa()
                bCarrega = True
            End If
            If bCarrega = False And Not _CodPessoa.HasValue Then bCarrega = True
            If bCarrega = False And Not _refCodPessoa.CodPessoa.HasValue Then bCarrega = True
            If bCarrega = False AndAlso _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then bCarrega = True
            If bCarrega = True Then
                If Not _CodPessoa.HasValue Then
                    _refCodPessoa = New BOPessoa()
                Else
                    _refCodPessoa.Carrega(_CodPessoa.Value)
                End If
            End If
            Return _refCodPessoa
        End Get
    End Property

    '-- Datahora
    Protected Friend _Datahora As Nullable(Of DateTime)
    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _Datahora = Value
        End Set
    End Property

    '-- Tstamp
    Protected Friend _Tstamp As Nullable(Of Int32)
    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

    '-- CodUsuario
    Protected Friend _CodUsuario As Nullable(Of Int32)
    Protected Friend _refCodUsuario As BOUsuario
    Public Property CodUsuario() As Nullable(Of Int32)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodUsuario = Value
        End Set
    End Property
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            ' Same cache-and-compare rule as Equipe, keyed on CodUsuario.
            Dim bCarrega As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario()
                bCarrega = True
            End If
            If bCarrega = False And Not _CodUsuario.HasValue Then bCarrega = True
            If bCarrega = False And Not _refCodUsuario.CodUsuario.HasValue Then bCarrega = True
            If bCarrega = False AndAlso _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bCarrega = True
            If bCarrega = True Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario()
                Else
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property


    '-- CodFP
    Protected Friend _CodFP As Nullable(Of Int32)
    Protected Friend _refCodFP As BOFuncaoProfissional
    Public Property CodFP() As Nullable(Of Int32)
        Get
            Return _CodFP
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodFP = Value
        End Set
    End Property
    Public ReadOnly Property FuncaoProfissional() As BOFuncaoProfissional
        Get
            ' Same cache-and-compare rule as Equipe, comparing the cached object's CodFp with
            ' _CodFP.
            Dim bCarrega As Boolean = False
            If _refCodFP Is Nothing Then
                _refCodFP = New BOFuncaoProfissional()
                bCarrega = True
            End If
            If bCarrega = False And Not _CodFP.HasValue Then bCarrega = True
            If bCarrega = False And Not _refCodFP.CodFp.HasValue Then bCarrega = True
            If bCarrega = False AndAlso _refCodFP.CodFp.Value <> _CodFP.Value Then bCarrega = True
            If bCarrega = True Then
                If Not _CodFP.HasValue Then
                    _refCodFP = New BOFuncaoProfissional()
                Else
                    _refCodFP.Carrega(_CodFP.Value)
                End If
            End If
            Return _refCodFP
        End Get
    End Property

    Public SaveAs As Boolean = False


#End Region

#Region "Subs e Functions"

    ''' <summary>
    ''' Resets every key, cached related object and timestamp to Nothing, so the next navigation
    ''' access creates empty objects. CurrentDB and SaveAs keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodIH = Nothing
        _CodEquipe = Nothing : _refCodEquipe = Nothing
        _CodPessoa = Nothing : _refCodPessoa = Nothing
        _CodUsuario = Nothing : _refCodUsuario = Nothing
        _CodFP = Nothing : _refCodFP = Nothing
        _Tstamp = Nothing
        _Datahora = Nothing
    End Sub

    ''' <summary>
    ''' Returns the data layer's result. The cached related objects are cleared whether or not the
    ''' load succeeds, so each navigation property rebuilds from the newly loaded keys.
    ''' </summary>
    Public Function Carrega(ByVal CodIH As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBIntegranteHistorico.Carrega(Me, CodIH, Trans)
        _refCodEquipe = Nothing
        _refCodPessoa = Nothing
        _refCodUsuario = Nothing
        _refCodFP = Nothing
    End Function
    ''' <summary>
    ''' Loads by the team, person and function combination. Cached related objects are not cleared
    ''' here, but the navigation getters still reload wherever a loaded key differs from the cached
    ''' one.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEquipe As Int32?, ByVal CodPessoa As Int32?, ByVal CodFP As Int32?, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBIntegranteHistorico.CarregaAK1(Me, CodEquipe, CodPessoa, CodFP, Trans)
    End Function
    ''' <summary>
    ''' Filtro, nMaxReg and Trans go to the data layer unchanged, and the resulting array is
    ''' returned as given.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroIntegranteHistorico, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOIntegranteHistorico()
        Return DBIntegranteHistorico.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Calls the exception variant with Nothing as the exception list, so both entry points share
    ''' one data-layer routine.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroIntegranteHistorico, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBIntegranteHistorico.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIntegranteHistorico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBIntegranteHistorico.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' The required keys are checked in order: team, person, function, then user. The first one
    ''' missing throws a localized message naming its column, and nothing reaches the database.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If Not _CodEquipe.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIntegrantesColCOD_EQUIPE")))
        If Not _CodPessoa.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIntegrantesColCOD_PESSOA")))
        If Not _CodFP.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIntegrantesColCOD_FP")))
        If Not _CodUsuario.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmIntegrantesColCOD_USUARIO")))

        ' Loads the person into a fresh object inside the same transaction instead of using the
        ' cached Pessoa property. The check therefore sees the person's stored function within
        ' this transaction.
        Dim Pessoa As New BOPessoa() : Pessoa.Carrega(_CodPessoa.Value, Trans)
        ' Validates the person's own CodFP, not this record's _CodFP. A person whose current
        ' function is not valid for a team member blocks the save even when _CodFP is set.
        If Not BOIntegrante.EhFuncaoValidaParaIntegrante(Pessoa.CodFP) Then

            Throw New ApplicationException(String.Format(ML.Valor("WFuncaoPessoaNaoLiberadaNova"),
                          Pessoa.FuncaoProfissional.NomeCurto, Pessoa.Nome))

        End If

        ' Runs only after every check above has passed.
        DBIntegranteHistorico.Salva(Me, Trans)

    End Sub

    ''' <summary>
    ''' A record without CodIH or Tstamp has not come from a save or load, so the same "not yet
    ''' saved" message is raised for either missing value before the data layer is called.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodIH.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINTEGRANTES_HISTORICOSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINTEGRANTES_HISTORICOSingular").ToLower))
        DBIntegranteHistorico.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Forwards to CarregaDTConsultaDG, adding CodTipoEquipe as an extra criterion. Being Shared,
    ''' the method uses only its UseDB argument, which defaults to Producao, and never the CurrentDB
    ''' of an instance.
    ''' </summary>
    Public Shared Function CarregaDTConsulta(ByVal Filtro As FiltroIntegranteHistorico, ByVal CodTipoEquipe As Int32?, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBIntegranteHistorico.CarregaDTConsultaDG(Filtro, CodTipoEquipe, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Plain DataTable query with the same filter, row limit, transaction and database arguments as
    ''' CarregaDTConsulta, but without CodTipoEquipe.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroIntegranteHistorico, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBIntegranteHistorico.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

End Class
