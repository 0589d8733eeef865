' Holds one link between a person and a region as nullable key fields, and loads the related
' BOPessoa and BORegiao objects only when they are read. Instance methods load, save and remove
' the record. Static methods fill lists or arrays. All of them hand off to DBPessoaRegiao, with an
' optional transaction object. The cached related objects follow the code fields: each getter
' reloads when its code changes, and Carrega drops both caches after loading. Salva and Remove
' check the required keys before any database call.
Imports System.Collections.Generic

Imports SAPHPBO.Objetos
Imports TeldeRex

Public Class BOPessoaRegiao

    ''' <summary>
    ''' Database that each related object is pointed at when it is created or reloaded; it is
    ''' Producao unless a caller changes CurrentDB.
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
    ''' Cache behind Pessoa; it is rebuilt or reloaded whenever it no longer matches _CodPessoa.
    ''' </summary>
    Protected Friend _refCodPessoa As BOPessoa
    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            ' bCarrega becomes True when there is no cache yet, no code to compare, or the cached
            ' person's code is empty or different; the earlier checks make sure both codes have
            ' values before the comparison that reads .Value.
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
                ' For example, with a cached person of code 5 and CodPessoa later set to 7, the
                ' codes differ and the same instance is reloaded with 7.
                If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                ' With no CodPessoa set, a fresh empty BOPessoa is returned on every access
                ' instead of a loaded one.
                If _CodPessoa Is Nothing Then
                    _refCodPessoa = New BOPessoa
                    _refCodPessoa.CurrentDB = _DefaultDB
                Else
                    _refCodPessoa.CurrentDB = _DefaultDB
                    ' The Boolean result of the load is not checked here, so the caller gets the
                    ' instance whatever the load returned.
                    _refCodPessoa.Carrega(_CodPessoa.Value, Nothing)
                End If
            End If
            Return _refCodPessoa
        End Get
    End Property

    Protected Friend _CodPessoaRegiao As Integer?
    Public Property CodPessoaRegiao() As Integer?
        Get
            Return _CodPessoaRegiao
        End Get
        Set(ByVal value As Integer?)
            _CodPessoaRegiao = value
        End Set
    End Property

    Protected Friend _CodRegiao As Integer?
    Public Property CodRegiao() As Integer?
        Get
            Return _CodRegiao
        End Get
        Set(ByVal value As Integer?)
            _CodRegiao = value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind Regiao, kept in step with _CodRegiao by the same rules as the Pessoa cache;
    ''' BORegiao takes its database through Database instead of CurrentDB.
    ''' </summary>
    Protected Friend _refCodRegiao As BORegiao
    Public ReadOnly Property Regiao() As BORegiao
        Get
            Dim bCarrega As Boolean = False
            If _refCodRegiao Is Nothing Then
                _refCodRegiao = New BORegiao
                _refCodRegiao.Database = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And _CodRegiao Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega And _refCodRegiao.CodRegiao Is Nothing Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodRegiao.CodRegiao.Value <> _CodRegiao.Value Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If _CodRegiao Is Nothing Then
                    _refCodRegiao = New BORegiao
                    _refCodRegiao.Database = _DefaultDB
                Else
                    _refCodRegiao.Database = _DefaultDB
                    _refCodRegiao.Carrega(_CodRegiao.Value, Nothing)
                End If
            End If
            Return _refCodRegiao
        End Get
    End Property


    ''' <summary>
    ''' Clears the key fields and both caches but leaves _DefaultDB, so the database choice survives
    ''' a reset.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodPessoa = Nothing
        _refCodPessoa = Nothing
        _CodPessoaRegiao = Nothing
        _CodRegiao = Nothing
        _refCodRegiao = Nothing
    End Sub

    Public Function Carrega(ByVal CodPessoaRegiao As Integer,
Optional ByVal Trans As Object = Nothing) As Boolean
        ' Fills this object's fields by primary key through the data layer and returns that
        ' layer's success flag.
        Dim ret As Boolean = DBPessoaRegiao.Carrega(Me, CodPessoaRegiao, Trans)
        ' Dropping the caches makes the next Pessoa or Regiao access rebuild them from the freshly
        ' loaded codes.
        _refCodPessoa = Nothing
        _refCodRegiao = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Loads by the alternate key formed by the person and region codes; the caches are not cleared
    ''' here, but the getters still reload whenever the loaded codes differ from the cached ones.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPessoa As Integer?,
             ByVal CodRegiao As Integer?,
Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBPessoaRegiao.CarregaAK1(Me, CodPessoa, CodRegiao, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object,
Filtro As FiltroPessoaRegiao,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        ' Same as the exception variant, called with no exception list.
        DBPessoaRegiao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
Filtro As FiltroPessoaRegiao,
ByVal oExceptionList As Object,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        DBPessoaRegiao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub


    Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object,
            ByVal CodPessoa As Integer?,
            ByVal Dentro As Boolean,
            Filtro As FiltroPessoaRegiao,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        ' Dentro is passed through unchanged; its effect on the selection is decided in
        ' DBPessoaRegiao.
        DBPessoaRegiao.CarregaListaFKCodPessoa(oList, CodPessoa, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaFKCodRegiao(ByVal oList As Object,
            ByVal CodRegiao As Integer?,
            ByVal Dentro As Boolean,
            Filtro As FiltroPessoaRegiao,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing)
        DBPessoaRegiao.CarregaListaFKCodRegiao(oList, CodRegiao, Dentro, Filtro, nMaxReg, Trans)
    End Sub


    ''' <summary>
    ''' Saves the entries of oList against the given person code through the data layer.
    ''' </summary>
    Public Shared Sub SalvaListaCodPessoa(ByVal oList As Object, ByVal CodPessoa As Integer?)
        DBPessoaRegiao.SalvaListaCodPessoa(oList, CodPessoa)
    End Sub

    Public Shared Sub SalvaListaCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?)
        DBPessoaRegiao.SalvaListaCodRegiao(oList, CodRegiao)
    End Sub


    Public Shared Function CarregaArray(Filtro As FiltroPessoaRegiao,
Optional ByVal nMaxReg As Integer = 0,
Optional ByVal Trans As Object = Nothing) As BOPessoaRegiao()
        Return DBPessoaRegiao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function


    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both codes are required; a missing one raises an ApplicationException with the localized
        ' required-field text naming that column, and nothing is written.
        If _CodPessoa Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasRegioesColCOD_PESSOA")))
        End If
        If _CodRegiao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasRegioesColCOD_REGIAO")))
        End If
        DBPessoaRegiao.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only a record that has its own key, set by a load or a save, can be removed.
        If _CodPessoaRegiao Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabPESSOAS_REGIOESSingular").ToLower))
        End If
        DBPessoaRegiao.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Returns the region codes linked to one person, in the order CarregaArray returns the rows,
    ''' or an empty list when none match.
    ''' </summary>
    Public Shared Function CarregaListaFKCodPessoa(CodPessoa As Integer) As List(Of Integer)
        Try
            Dim oRet As New List(Of Integer)
            ' The filter carries only the person code, and CarregaArray is called with its default
            ' maximum and no transaction.
            Dim oFiltro As New FiltroPessoaRegiao
            oFiltro.CodPessoa = CodPessoa
            Dim oLista As BOPessoaRegiao() = CarregaArray(oFiltro)
            For Each oBO As BOPessoaRegiao In oLista
                oRet.Add(oBO.CodRegiao)
            Next
            Return oRet
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
