' Business object for one row that links a question group to a team type, holding nullable keys
' and a Tstamp value. The reference properties QuestaoGrupo and TipoEquipe lazily load and cache
' the related objects from the current key fields. All loading, listing, saving and removal is
' handed to DBQuestaoGrupoTipoEquipe, which receives this instance (or a filter) plus an optional
' transaction object. Salva and Remove check the key fields first, so those must be filled before
' calling them.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient

Public Class BOQuestaoGrupoTipoEquipe

    Protected Friend _CodQuestaoGrupo As Nullable(Of Int32)
    ''' <summary>
    ''' Cached related object; QuestaoGrupo reloads it whenever its own key no longer matches
    ''' _CodQuestaoGrupo.
    ''' </summary>
    Protected Friend _refCodQuestaoGrupo As BOQuestaoGrupo

    Protected Friend _CodQuestaoGrupoTipoEquipe As Nullable(Of Int32)
    Protected Friend _CodTipoEquipe As Nullable(Of Int32)

    Protected Friend _refCodTipoEquipe As BOTipoEquipe


    ''' <summary>
    ''' Remove refuses to run while this is empty, so it must be filled, as by a load, before
    ''' deletion.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Int32)

    Public Property CodQuestaoGrupo() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupo
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupo = Value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loads the question group for the current key, reusing the cached object only when
    ''' both keys have values and are equal.
    ''' </summary>
    Public ReadOnly Property QuestaoGrupo() As BOQuestaoGrupo
        Get
            ' busca means the cached object must be rebuilt or reloaded; each check below runs
            ' only if no earlier one already set it.
            Dim busca As Boolean = False
            If _refCodQuestaoGrupo Is Nothing Then
                _refCodQuestaoGrupo = New BOQuestaoGrupo
                busca = True
            End If
            If Not (busca) Then
                If Not (_CodQuestaoGrupo.HasValue) Then busca = True
            End If
            If Not (busca) Then
                If Not (_refCodQuestaoGrupo.CodQuestaoGrupo.HasValue) Then busca = True
            End If
            If Not (busca) Then
                ' With the cache holding group 5 and CodQuestaoGrupo later set to 7, 5 <> 7 sets
                ' busca, so Carrega(7) reloads the same instance.
                If (_refCodQuestaoGrupo.CodQuestaoGrupo.Value <> _CodQuestaoGrupo.Value) Then busca = True
            End If
            If busca Then
                ' Without a key, a fresh empty object replaces the cache, so each access then
                ' yields a new instance rather than stale data.
                If Not (_CodQuestaoGrupo.HasValue) Then
                    _refCodQuestaoGrupo = New BOQuestaoGrupo
                Else
                    ' The result of Carrega is ignored; the returned object is whatever that call
                    ' left in it.
                    _refCodQuestaoGrupo.Carrega(_CodQuestaoGrupo.Value)
                End If
            End If
            Return _refCodQuestaoGrupo
        End Get
    End Property


    Public Property CodQuestaoGrupoTipoEquipe() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupoTipoEquipe
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupoTipoEquipe = Value
        End Set
    End Property


    Public Property CodTipoEquipe() As Nullable(Of Int32)
        Get
            Return _CodTipoEquipe
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodTipoEquipe = Value
        End Set
    End Property
    ''' <summary>
    ''' Same caching rule as QuestaoGrupo, applied to the team type key and its cached object.
    ''' </summary>
    Public ReadOnly Property TipoEquipe() As BOTipoEquipe
        Get
            Dim busca As Boolean = False
            If _refCodTipoEquipe Is Nothing Then
                _refCodTipoEquipe = New BOTipoEquipe
                busca = True
            End If
            If Not (busca) Then
                If Not (_CodTipoEquipe.HasValue) Then busca = True
            End If
            If Not (busca) Then
                If Not (_refCodTipoEquipe.CodTipoEquipe.HasValue) Then busca = True
            End If
            If Not (busca) Then
                If (_refCodTipoEquipe.CodTipoEquipe.Value <> _CodTipoEquipe.Value) Then busca = True
            End If
            If busca Then
                If Not (_CodTipoEquipe.HasValue) Then
                    _refCodTipoEquipe = New BOTipoEquipe
                Else
                    _refCodTipoEquipe.Carrega(_CodTipoEquipe.Value)
                End If
            End If
            Return _refCodTipoEquipe
        End Get
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Clearing the cached references along with the keys makes the next reference access load from
    ''' the new keys.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodQuestaoGrupo = Nothing
        _refCodQuestaoGrupo = Nothing

        _CodQuestaoGrupoTipoEquipe = Nothing
        _CodTipoEquipe = Nothing
        _refCodTipoEquipe = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodQuestaoGrupoTipoEquipe As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestaoGrupoTipoEquipe.Carrega(Me, CodQuestaoGrupoTipoEquipe, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodQuestaoGrupo As Nullable(Of Int32), ByVal CodTipoEquipe As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        ' CBool converts the data layer's result, since it is not typed as Boolean here.
        Return CBool(DBQuestaoGrupoTipoEquipe.CarregaAK1(Me, CodQuestaoGrupo, CodTipoEquipe, Trans))
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        ' Passes Nothing as the exception list, so this is the Excecao variant with no exceptions.
        DBQuestaoGrupoTipoEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupoTipoEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoTipoEquipe()
        Return DBQuestaoGrupoTipoEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBQuestaoGrupoTipoEquipe.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Both foreign keys are required; the check happens here before any data access, throwing
    ''' ApplicationException with a field-specific message.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not (_CodQuestaoGrupo.HasValue) Then
            Throw New System.ApplicationException("Questao Grupo : Campo obrigatório não preenchido.")
        End If
        If Not (_CodTipoEquipe.HasValue) Then
            Throw New System.ApplicationException("Tipo Socorro : Campo obrigatório não preenchido.")
        End If
        DBQuestaoGrupoTipoEquipe.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both checks throw the same message, so the caller cannot tell which of the key or Tstamp was
    ''' missing.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not (_CodQuestaoGrupoTipoEquipe.HasValue) Then
            Throw New System.ApplicationException("Esta questaogrupoTipoEquipe ainda não foi salva no banco de dados para poder ser removida.")
        End If

        If Not (_Tstamp.HasValue) Then
            Throw New System.ApplicationException("Esta questaogrupoTipoEquipe ainda não foi salva no banco de dados para poder ser removida.")
        End If

        DBQuestaoGrupoTipoEquipe.Remove(Me, Trans)
    End Sub


End Class
