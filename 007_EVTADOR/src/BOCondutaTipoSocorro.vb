' Holds one link between a conduta and a tipo de socorro: its own key is CodCts, and it carries
' the two foreign keys CodConduta and CodTs. The Conduta and TipoSocorro properties build the
' referenced objects lazily and reload them whenever the cached object's code no longer matches
' the stored key. Carrega clears both cached references after loading, so the next access reloads
' them against the new keys. Lists, arrays, saves and removals are all passed to
' DBCondutaTipoSocorro.
Option Strict On

''' --------------------------------------------------------------------------
''' <summary>
''' Tabela de relacionamento entre as condutas e os tipos de socorros
''' </summary>
''' --------------------------------------------------------------------------
Public Class BOCondutaTipoSocorro

#Region "Declarações"

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' _refCodConduta and _refCodTs cache the objects behind CodConduta and CodTs. The getters keep
    ''' them matched to those keys.
    ''' </summary>
    Protected Friend _CodConduta As Nullable(Of Integer)
    Protected Friend _refCodConduta As BOConduta
    Protected Friend _CodCts As Nullable(Of Integer)
    Protected Friend _CodTs As Nullable(Of Integer)
    Protected Friend _refCodTs As BOTipoSocorro

#End Region

    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value
        End Set
    End Property

    Public Property CodConduta() As Nullable(Of Integer)
        Get
            Return Me._CodConduta
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodConduta = value
        End Set
    End Property

    ''' <summary>
    ''' A reload happens when there is no cached object, when CodConduta is Nothing, when the cached
    ''' object has no code, or when the codes differ. With CodConduta = 5 and a cached conduta 5,
    ''' the cached object is returned with no query. After CodConduta is set to 7, the next read
    ''' calls Carrega(7) on the same object.
    ''' </summary>
    Public ReadOnly Property Conduta() As BOConduta
        Get
            Dim bCarrega = False
            If Me._refCodConduta Is Nothing Then
                Me._refCodConduta = New BOConduta
                Me._refCodConduta.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            ' These use And, not AndAlso, but _refCodConduta is never Nothing by this point, so
            ' reading its CodConduta is fine.
            If Not bCarrega And Me._CodConduta Is Nothing Then bCarrega = True
            If Not bCarrega And Me._refCodConduta.CodConduta Is Nothing Then bCarrega = True
            If Not bCarrega Then
                ' This line is reached only when both codes have values, so both .Value reads are
                ' safe.
                If Not Me._refCodConduta.CodConduta.Value = _CodConduta.Value Then bCarrega = True
            End If

            If bCarrega Then
                ' With no key there is nothing to load, so a fresh empty BOConduta is returned
                ' instead.
                If Me._CodConduta Is Nothing Then
                    Me._refCodConduta = New BOConduta
                    Me._refCodConduta.CurrentDB = Me._DefaultDB
                Else
                    ' CurrentDB is copied again before loading, because this object's database may
                    ' have changed since the reference was created.
                    Me._refCodConduta.CurrentDB = Me._DefaultDB
                    Me._refCodConduta.Carrega(Me._CodConduta.Value)
                End If
            End If

            Return Me._refCodConduta
        End Get
    End Property

    Public Property CodCts() As Nullable(Of Integer)
        Get
            Return Me._CodCts
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodCts = value
        End Set
    End Property

    Public Property CodTs() As Nullable(Of Integer)
        Get
            Return Me._CodTs
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodTs = value
        End Set
    End Property

    ''' <summary>
    ''' This follows the same rules as Conduta, using CodTs and BOTipoSocorro. For example, changing
    ''' CodTs from 2 to 3 makes the next read call Carrega(3).
    ''' </summary>
    Public ReadOnly Property TipoSocorro() As BOTipoSocorro
        Get
            Dim bCarrega = False
            If Me._refCodTs Is Nothing Then
                Me._refCodTs = New BOTipoSocorro
                Me._refCodTs.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Me._CodTs Is Nothing Then bCarrega = True
            If Not bCarrega And Me._refCodTs.CodTs Is Nothing Then bCarrega = True
            If Not bCarrega Then
                If Not Me._refCodTs.CodTs.Value = _CodTs.Value Then bCarrega = True
            End If

            If bCarrega Then
                If Me._CodTs Is Nothing Then
                    Me._refCodTs = New BOTipoSocorro
                    Me._refCodTs.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodTs.CurrentDB = Me._DefaultDB
                    Me._refCodTs.Carrega(Me._CodTs.Value)
                End If
            End If

            Return Me._refCodTs
        End Get
    End Property

    ''' <summary>
    ''' Clears the cached references along with the keys, so the lazy properties start over.
    ''' </summary>
    Protected Sub ZeraObjeto()

        Me._CodConduta = Nothing
        Me._refCodConduta = Nothing
        Me._CodCts = Nothing
        Me._CodTs = Nothing
        Me._refCodTs = Nothing
    End Sub

    Public Function Carrega(ByVal CodCts As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBCondutaTipoSocorro.Carrega(Me, CodCts, Trans)
        ' The references are dropped after loading because the keys may now point to different
        ' records. Dropping them forces a fresh load on the next access.
        Me._refCodConduta = Nothing
        Me._refCodTs = Nothing
        Return ret
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroCondutaTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCondutaTipoSocorro()
        Return DBCondutaTipoSocorro.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodConduta As Nullable(Of Integer), ByVal CodTs As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
        ' UseDB becomes this object's database before loading, so later reads of Conduta and
        ' TipoSocorro use that same database.
        Me._DefaultDB = UseDB
        Return CBool(DBCondutaTipoSocorro.CarregaAK1(Me, CodConduta, CodTs, Trans))
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCondutaTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBCondutaTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCondutaTipoSocorro, _
        ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBCondutaTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaFKCodConduta(ByVal oList As Object, ByVal CodConduta As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroCondutaTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Dentro and the filter are passed to the data layer unchanged.
        DBCondutaTipoSocorro.CarregaListaFKCodConduta(oList, CodConduta, Dentro, Filtro, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaFKCodTS(ByVal oList As Object, ByVal CodTs As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroCondutaTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBCondutaTipoSocorro.CarregaListaFKCodTs(oList, CodTs, Dentro, Filtro, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub SalvaListaCodConduta(ByVal oList As Object, ByVal CodConduta As Nullable(Of Integer))
        ' Neither list-save method takes a transaction. Each passes only the list and the key.
        DBCondutaTipoSocorro.SalvaListaCodConduta(oList, CodConduta)
    End Sub

    Public Shared Sub SalvaListaCodTS(ByVal oList As Object, ByVal CodTs As Nullable(Of Integer))
        DBCondutaTipoSocorro.SalvaListaCodTs(oList, CodTs)
    End Sub

    ''' <summary>
    ''' Both foreign keys are required before saving, while CodCts is not.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Me._CodConduta Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCondutasTiposSocorrosColCOD_CONDUTA")))
        End If
        If Me._CodTs Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCondutasTiposSocorrosColCOD_TS")))
        End If

        DBCondutaTipoSocorro.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only CodCts is needed to remove a record, unlike BOConduta.Remove, which also requires a
        ' timestamp.
        If Me._CodCts Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular").ToLower))
        End If

        DBCondutaTipoSocorro.Remove(Me, Trans)
    End Sub

End Class
