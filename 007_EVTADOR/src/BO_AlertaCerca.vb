' Holds one fence alert row as nullable column fields keyed by team and alert type, and hands
' every read and write to DBAlertaCerca. Each Cod* field has a cached related object that its
' read-only getter loads on demand, always using the database in _DefaultDB. Carrega drops those
' caches, so the next getter call rebuilds each one from the freshly loaded code. Salva, Remove
' and Encerra write changes; Encerra wraps a comment and a status change in one transaction.
' AjustaChaves clears the codes that a given alert type does not use, and it should run before
' saving.
Imports System.ComponentModel
Imports TeldeRex.ML
Imports ValidationTools

''' <summary>
''' Pairs a team code with an alert type so alerts can be grouped or matched by that pair; a default
''' instance holds 0 and the enum's zero value.
''' </summary>
Public Structure ChaveAlerta
    Public CodEquipe As Integer
    Public TipoAlerta As eAlertasCerca
    Sub New(cod As Integer, tipo As eAlertasCerca)
        CodEquipe = cod
        TipoAlerta = tipo
    End Sub
    ''' <summary>
    ''' Equal only when both parts match: (5, A) and (5, B) are not equal.
    ''' </summary>
    Public Shared Operator =(a As ChaveAlerta, b As ChaveAlerta) As Boolean
        Return a.CodEquipe = b.CodEquipe And a.TipoAlerta = b.TipoAlerta
    End Operator
    ''' <summary>
    ''' Exact complement of =: true as soon as either the team code or the alert type differs.
    ''' </summary>
    Public Shared Operator <>(a As ChaveAlerta, b As ChaveAlerta) As Boolean
        Return a.CodEquipe <> b.CodEquipe Or a.TipoAlerta <> b.TipoAlerta
    End Operator
End Structure

''' <summary>
''' Each nullable Cod* field is paired with a _ref* field that caches the related object; the
''' getters compare the two so a stale cache is reloaded.
''' </summary>
Public Class BOAlertaCerca
    ''' <summary>
    ''' Every related object built or reloaded by the getters is given this database before loading,
    ''' so setting it later affects only later reloads.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodAc As Global.System.Nullable(Of Integer)
    Protected Friend _CodBase As Global.System.Nullable(Of Integer)
    ''' <summary>
    ''' Cache for Base; a value here is trusted only while its own CodBase equals _CodBase.
    ''' </summary>
    Protected Friend _refCodBase As BOBase
    Protected Friend _CodChamado As Global.System.Nullable(Of Integer)
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _CodDecisao As Global.System.Nullable(Of Integer)
    Protected Friend _refCodDecisao As BODecisao
    Protected Friend _CodEquipe As Global.System.Nullable(Of Integer)
    Protected Friend _refCodEquipe As BOEquipe
    Protected Friend _CodEvento As Global.System.Nullable(Of Integer)
    Protected Friend _refCodEvento As BOEvento
    Protected Friend _CodLocal As Global.System.Nullable(Of Integer)
    Protected Friend _refCodLocal As BOLocal
    Protected Friend _CodHospital As Global.System.Nullable(Of Integer)
    Protected Friend _refCodHospital As BOHospital
    Protected Friend _DadosAdicionais As [String]
    Protected Friend _Datahora As Global.System.Nullable(Of DateTime)
    Protected Friend _DatahoraEvento As Global.System.Nullable(Of DateTime)
    Protected Friend _Descricao As [String]
    Protected Friend _Status As Global.System.Nullable(Of Integer)
    Protected Friend _TipoAlerta As Global.System.Nullable(Of Integer)
    ''' <summary>
    ''' Remove refuses to run while this is Nothing, as it does for _CodAc.
    ''' </summary>
    Protected Friend _Tstamp As Global.System.Nullable(Of Integer)
    '*	Entrar com o valor default para saber se salva com
    '*	INSERT INTO ON Duplications
    '*	SAVE AS
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Changing this does not touch related objects already cached; they pick up the new database
    ''' only when their getter next decides to reload.
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
        Get
            Return _DefaultDB
        End Get
    End Property

    Public Property CodAc() As Global.System.Nullable(Of Integer)
        Get
            Return _CodAc
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodAc = value
        End Set
    End Property

    Public Property CodBase() As Global.System.Nullable(Of Integer)
        Get
            Return _CodBase
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodBase = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached BOBase, reloading it when there is no cache, when _CodBase or the cache's
    ''' code is empty, or when the two codes differ. Example: cache holds 7, _CodBase becomes 9, so
    ''' Carrega(9) runs on the same instance. With _CodBase empty, each read returns a new empty
    ''' BOBase.
    ''' </summary>
    Public ReadOnly Property Base As BOBase
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodBase Is Nothing Then
                _refCodBase = New BOBase()
                _refCodBase.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            ' The three checks run only while no reload is decided yet; reaching the AndAlso line
            ' therefore means both codes have values, so reading .Value cannot fail there.
            If Not LoadNewObj And Not Me._CodBase.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodBase.CodBase.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodBase.CodBase.Value <> _CodBase.Value Then LoadNewObj = True

            If LoadNewObj Then
                ' No code to load from: replace the cache with an empty object instead of loading.
                If Not Me._CodBase.HasValue Then
                    _refCodBase = New BOBase()
                    _refCodBase.CurrentDB = Me._DefaultDB
                Else
                    ' The existing instance is reused and reloaded in place, after taking the
                    ' current database.
                    _refCodBase.CurrentDB = Me._DefaultDB
                    _refCodBase.Carrega(_CodBase.Value, Nothing)
                End If
            End If
            Return _refCodBase
        End Get
    End Property

    Public Property CodChamado() As Global.System.Nullable(Of Integer)
        Get
            Return _CodChamado
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodChamado = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodChamado; its Carrega takes two extra
    ''' Nothing arguments.
    ''' </summary>
    Public ReadOnly Property Chamado As BOChamado
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado()
                _refCodChamado.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodChamado.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodChamado.CodChamado.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodChamado.CodChamado.Value <> _CodChamado.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodChamado.HasValue Then
                    _refCodChamado = New BOChamado()
                    _refCodChamado.CurrentDB = Me._DefaultDB
                Else
                    _refCodChamado.CurrentDB = Me._DefaultDB
                    _refCodChamado.Carrega(_CodChamado.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodChamado
        End Get
    End Property

    Public Property CodDecisao() As Global.System.Nullable(Of Integer)
        Get
            Return _CodDecisao
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodDecisao = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodDecisao.
    ''' </summary>
    Public ReadOnly Property Decisao As BODecisao
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodDecisao Is Nothing Then
                _refCodDecisao = New BODecisao()
                _refCodDecisao.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodDecisao.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodDecisao.CodDecisao.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodDecisao.CodDecisao.Value <> _CodDecisao.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodDecisao.HasValue Then
                    _refCodDecisao = New BODecisao()
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                Else
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodDecisao
        End Get
    End Property

    Public Property CodEquipe() As Global.System.Nullable(Of Integer)
        Get
            Return _CodEquipe
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodEquipe = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodEquipe.
    ''' </summary>
    Public ReadOnly Property Equipe As BOEquipe
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe()
                _refCodEquipe.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodEquipe.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodEquipe.CodEquipe.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe()
                    _refCodEquipe.CurrentDB = Me._DefaultDB
                Else
                    _refCodEquipe.CurrentDB = Me._DefaultDB
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Public Property CodEvento() As Global.System.Nullable(Of Integer)
        Get
            Return _CodEvento
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodEvento = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodEvento.
    ''' </summary>
    Public ReadOnly Property Evento As BOEvento
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodEvento Is Nothing Then
                _refCodEvento = New BOEvento()
                _refCodEvento.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodEvento.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodEvento.CodEvento.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodEvento.CodEvento.Value <> _CodEvento.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodEvento.HasValue Then
                    _refCodEvento = New BOEvento()
                    _refCodEvento.CurrentDB = Me._DefaultDB
                Else
                    _refCodEvento.CurrentDB = Me._DefaultDB
                    _refCodEvento.Carrega(_CodEvento.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodEvento
        End Get
    End Property

    Public Property CodLocal() As Global.System.Nullable(Of Integer)
        Get
            Return _CodLocal
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodLocal.
    ''' </summary>
    Public ReadOnly Property Local As BOLocal
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodLocal Is Nothing Then
                _refCodLocal = New BOLocal()
                _refCodLocal.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodLocal.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodLocal.CodLocal.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodLocal.CodLocal.Value <> _CodLocal.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodLocal.HasValue Then
                    _refCodLocal = New BOLocal()
                    _refCodLocal.CurrentDB = Me._DefaultDB
                Else
                    _refCodLocal.CurrentDB = Me._DefaultDB
                    _refCodLocal.Carrega(_CodLocal.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodLocal
        End Get
    End Property

    Public Property CodHospital() As Global.System.Nullable(Of Integer)
        Get
            Return _CodHospital
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _CodHospital = value
        End Set
    End Property

    ''' <summary>
    ''' Same cache-and-reload rule as Base, keyed on _CodHospital.
    ''' </summary>
    Public ReadOnly Property Hospital As BOHospital
        Get
            Dim LoadNewObj As Boolean = False
            If Me._refCodHospital Is Nothing Then
                _refCodHospital = New BOHospital()
                _refCodHospital.CurrentDB = Me._DefaultDB
                LoadNewObj = True
            End If
            If Not LoadNewObj And Not Me._CodHospital.HasValue Then LoadNewObj = True
            If Not LoadNewObj And Not Me._refCodHospital.CodHospital.HasValue Then LoadNewObj = True
            If Not LoadNewObj AndAlso Me._refCodHospital.CodHospital.Value <> _CodHospital.Value Then LoadNewObj = True

            If LoadNewObj Then
                If Not Me._CodHospital.HasValue Then
                    _refCodHospital = New BOHospital()
                    _refCodHospital.CurrentDB = Me._DefaultDB
                Else
                    _refCodHospital.CurrentDB = Me._DefaultDB
                    _refCodHospital.Carrega(_CodHospital.Value, Nothing)
                End If
            End If
            Return _refCodHospital
        End Get
    End Property

    Public Property DadosAdicionais() As [String]
        Get
            Return _DadosAdicionais
        End Get
        Set(value As [String])
            ' Limit of 4000 characters: 4000 is stored, 4001 throws before the field changes. The
            ' message is built from localized texts naming the column, the limit and the rejected
            ' value.
            If value.Length > 4000 Then
                Throw New ApplicationException(String.Format(Valor("WTamanhoMaiorQueOSuportado"), Valor("frmAlertasCercasColDADOS_ADICIONAIS"), "4000", value))
            End If
            _DadosAdicionais = value
        End Set
    End Property

    Public Property Datahora() As Global.System.Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(value As Global.System.Nullable(Of DateTime))
            _Datahora = value
        End Set
    End Property

    Public Property DatahoraEvento() As Global.System.Nullable(Of DateTime)
        Get
            Return _DatahoraEvento
        End Get
        Set(value As Global.System.Nullable(Of DateTime))
            _DatahoraEvento = value
        End Set
    End Property

    Public Property Descricao() As [String]
        Get
            Return _Descricao
        End Get
        Set(value As [String])
            ' Limit of 500 characters; longer text throws with the same localized message pattern
            ' and leaves the old value in place.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(Valor("WTamanhoMaiorQueOSuportado"), Valor("frmAlertasCercasColDESCRICAO"), "500", value))
            End If
            _Descricao = value
        End Set
    End Property

    Public Property Status() As Global.System.Nullable(Of Integer)
        Get
            Return _Status
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _Status = value
        End Set
    End Property

    Public Property TipoAlerta() As Global.System.Nullable(Of Integer)
        Get
            Return _TipoAlerta
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _TipoAlerta = value
        End Set
    End Property

    Public Property Tstamp() As Global.System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(value As Global.System.Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' An alert counts as active unless its status is one of the three closing states.
    ''' </summary>
    Public ReadOnly Property Ativo As Boolean
        Get
            ' No status yet is treated as active.
            If Me._Status Is Nothing Then Return True
            Select Case Me._Status
                Case eAlertaCercaStatus.Aberto : Return True
                Case eAlertaCercaStatus.Finalizado : Return False
                Case eAlertaCercaStatus.Encerrado : Return False
                Case eAlertaCercaStatus.Anomalia : Return False
                ' Any status outside the four listed, including values added later to the enum,
                ' counts as active.
                Case Else : Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Builds the key only when both team and alert type are set. Otherwise it returns the default
    ''' key, which compares equal to every other incomplete key and to a real key with team 0 and
    ''' the zero alert type.
    ''' </summary>
    Public ReadOnly Property Chave As ChaveAlerta
        Get
            Return If(Me.CodEquipe.HasValue And Me.TipoAlerta.HasValue,
                      New ChaveAlerta(CodEquipe.Value, CType(TipoAlerta.Value, eAlertasCerca)),
                      New ChaveAlerta)
        End Get
    End Property

    ''' <summary>
    ''' The result comes from DBAlertaCerca.Carrega. All seven caches are cleared whatever that
    ''' result is, so each related getter then builds a fresh object and loads it from the new code.
    ''' </summary>
    Public Function Carrega(CodAc As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBAlertaCerca.Carrega(Me, CodAc, Trans)
        Me._refCodBase = Nothing
        Me._refCodChamado = Nothing
        Me._refCodDecisao = Nothing
        Me._refCodEquipe = Nothing
        Me._refCodEvento = Nothing
        Me._refCodLocal = Nothing
        Me._refCodHospital = Nothing
    End Function

    ''' <summary>
    ''' Loads by the alternate key fields. Unlike Carrega, it leaves the related caches alone; the
    ''' getters still reload any cache whose code no longer matches.
    ''' </summary>
    Public Function CarregaAK1(CodDecisao As Global.System.Nullable(Of Integer), CodEquipe As Global.System.Nullable(Of Integer), CodEvento As Global.System.Nullable(Of Integer), CodLocal As Global.System.Nullable(Of Integer), DataHora As Global.System.Nullable(Of DateTime), TipoAlerta As Global.System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Boolean
        ' Passing Producao, the default, leaves any database set earlier unchanged, so this can
        ' switch the object away from Producao but never back to it.
        If UseDB <> eDatabases.Producao Then Me._DefaultDB = UseDB
        Return DBAlertaCerca.CarregaAK1(Me, CodDecisao, CodEquipe, CodEvento, CodLocal, DataHora, TipoAlerta, Trans)
    End Function

    ''' <summary>
    ''' Same list load as the exception variant, with Nothing as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAlertaCerca, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        DBAlertaCerca.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' Forwards every argument unchanged, including the target database.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAlertaCerca, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        DBAlertaCerca.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' This overload takes no database argument, unlike the list and table loaders.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAlertaCerca, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAlertaCerca()
        Return DBAlertaCerca.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' The team name is passed to the query as its own argument, separate from the filter.
    ''' </summary>
    Public Shared Function CarregaDTConsulta(ByVal Filtro As FiltroAlertaCerca, sEquipeNome As String, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBAlertaCerca.CarregaDTConsulta(Filtro, sEquipeNome, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Encerra calls this with its own transaction, so the save commits or rolls back together with
    ''' the comment.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBAlertaCerca.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both the record code and Tstamp must be set, so an object that was never saved or loaded
    ''' cannot be removed; either gap raises the same localized message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _CodAc Is Nothing Then
            Throw New ApplicationException(String.Format(Valor("WEstaTabAindaNaoFoiSalvaRemovida"), Valor("TabALERTAS_CERCASingular").ToLower))
        End If
        If _Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(Valor("WEstaTabAindaNaoFoiSalvaRemovida"), Valor("TabALERTAS_CERCASingular").ToLower))
        End If
        DBAlertaCerca.Remove(Me, Trans)
    End Sub
    ''' <summary>
    ''' Both CodAc and CodUsuario must have values; reading .Value on an empty one fails inside the
    ''' Try and reaches the caller wrapped as the rejection error. The transaction always opens on
    ''' Producao, whatever _DefaultDB holds.
    ''' </summary>
    Public Sub Encerra(Comentario As String, CodUsuario As Integer?)
        Dim oTrans As Object = Nothing
        Try
            oTrans = DBControl.CriaTransacao(eDatabases.Producao)
            ' The comment is written first, in the same transaction as the status change, so
            ' neither persists without the other.
            Call BOAlertaCercaComentario.CriaComentario(CodAc.Value, CodUsuario.Value, Comentario, eDatabases.Producao, oTrans)
            ' The status changes in memory before saving; after a failed save and rollback the
            ' object still reads as Encerrado and Ativo returns False.
            Me.Status = eAlertaCercaStatus.Encerrado
            Me.Salva(oTrans)
            oTrans.Commit()
            oTrans.Dispose()
            ' Cleared after Dispose so the object is not used again once committed.
            oTrans = Nothing
        Catch ex As Exception
            Try
                ' Rollback attempt; if CriaTransacao itself failed, oTrans is still Nothing here.
                ' Any error from this cleanup is swallowed so the original error reaches the
                ' caller.
                DBControl.FinalizaTransacao(oTrans, False)
            Catch
            End Try
            Throw New ApplicationException("Ocorreu um erro na gravação de rejeição de alerta.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the location codes that do not apply to the current alert type; CodEquipe and
    ''' TipoAlerta are never cleared, so Chave stays the same. Cached related objects are not reset,
    ''' but once a code is Nothing its getter returns a fresh empty object.
    ''' </summary>
    Public Sub AjustaChaves()
        ' With no alert type there is no rule to apply, so every code is kept.
        If TipoAlerta Is Nothing Then Exit Sub
        Select Case Me.TipoAlerta.Value
            ' These two types keep every code.
            Case eAlertasCerca.EquipeEmLocalInesperado, eAlertasCerca.DemoraParaChegada
            ' Movement toward or at the scene or destination keeps the local but drops base and
            ' hospital.
            Case eAlertasCerca.EquipeDeslocando, eAlertasCerca.EquipeNoLocal, eAlertasCerca.EquipeRemovendo, eAlertasCerca.EquipeNoDestino
                Me.CodBase = Nothing
                Me.CodHospital = Nothing
            ' Return and at-base types keep the base and drop local and hospital.
            Case eAlertasCerca.EquipeRetornando, eAlertasCerca.EquipeNaBase
                Me.CodLocal = Nothing
                Me.CodHospital = Nothing
            Case eAlertasCerca.EquipeParadaSemMotivo
                Me.CodBase = Nothing
                Me.CodLocal = Nothing
                Me.CodHospital = Nothing
            ' Moving without reason keeps base and local and drops only the hospital.
            Case eAlertasCerca.EquipeDeslocandoSemMotivo
                Me.CodHospital = Nothing
            Case eAlertasCerca.DemoraParaComunicar, eAlertasCerca.DemoraParaCiencia, eAlertasCerca.DemoraParaDeslocar
                Me.CodBase = Nothing
                Me.CodHospital = Nothing
            Case eAlertasCerca.DemoraNoDestino, eAlertasCerca.DemoraParaDecisao, eAlertasCerca.LocalNaoGeorreferenciado
                Me.CodBase = Nothing
                Me.CodHospital = Nothing
            ' Team, vehicle and device condition types keep only the team: base, call, decision,
            ' event, local and hospital are all cleared.
            Case eAlertasCerca.EquipeSemVeiculo, eAlertasCerca.VeiculoSemRastreador, eAlertasCerca.EquipeSemDispositivo, eAlertasCerca.EquipeSemInformacoesRecentes, eAlertasCerca.VeiculoSemInformacoesRecentes, eAlertasCerca.DispositivoEVeiculoDistantes, eAlertasCerca.EquipeSemIntegrantes, eAlertasCerca.EquipeSemMedico
                Me.CodBase = Nothing
                Me.CodChamado = Nothing
                Me.CodDecisao = Nothing
                Me.CodEvento = Nothing
                Me.CodLocal = Nothing
                Me.CodHospital = Nothing
            Case eAlertasCerca.DemoraParaRemover
                Me.CodBase = Nothing
                Me.CodHospital = Nothing
            Case eAlertasCerca.DemoraParaRetornar
                Me.CodLocal = Nothing
                Me.CodHospital = Nothing
            ' Arrival delays keep base and local so the origin, destination or base stays known;
            ' only the hospital is cleared.
            Case eAlertasCerca.DemoraParaChegadaOrigem, eAlertasCerca.DemoraParaChegadaDestino, eAlertasCerca.DemoraParaChegadaBase
                Me.CodHospital = Nothing
            ' Alert types not listed keep all their codes unchanged.
            Case Else
        End Select
    End Sub
End Class
