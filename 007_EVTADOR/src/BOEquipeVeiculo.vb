' Holds one team–vehicle record made of nullable codes for a team, a user and a vehicle, plus
' start, end and registration timestamps, and passes loading, listing, saving and removal to
' DBEquipeVeiculo. The Equipe, Usuario and Veiculo properties build their related business objects
' lazily from the matching codes. They reload a related object whenever its code no longer matches
' the stored one. CurrentDB picks the database and is copied to each related object before it
' loads. Carrega clears the cached related objects so the next access rebuilds them from the newly
' loaded codes.
Imports System.Data
Imports System.Data.OleDb
Imports SAPHPBO
Imports TeldeRex

Public Class BOEquipeVeiculo

    ''' <summary>
    ''' Database used by this object and copied into every related object the getters create or
    ''' reload; it starts as Producao until CurrentDB or CarregaAK1 changes it.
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

#Region "Propriedades"
    Protected Friend _CodEquipe As Nullable(Of Integer)
    Public Property CodEquipe() As Nullable(Of Integer)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEquipe = value
        End Set
    End Property

    Protected Friend _refCodEquipe As EVTADOR.BOEquipe
    ''' <summary>
    ''' Reloads when there is no cached team, when CodEquipe is null, when the cached team has no
    ''' code, or when the codes differ. For example, if CodEquipe becomes 5 while the cached team
    ''' holds 3, the getter calls Carrega(5). If CodEquipe is null, it returns a new empty BOEquipe
    ''' and runs no query.
    ''' </summary>
    Public ReadOnly Property Equipe() As EVTADOR.BOEquipe
        Get
            Dim bCarrega As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New EVTADOR.BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            ' VB's And does not short-circuit, so these guards only read HasValue. The Value
            ' comparison is nested below so it runs only when both codes have values.
            If (bCarrega = False) And (_CodEquipe.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) And (_refCodEquipe.CodEquipe.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) Then
                If (_refCodEquipe.CodEquipe.Value <> _CodEquipe.Value) Then
                    bCarrega = True
                End If
            End If
            If (bCarrega) Then
                ' The branch chosen depends only on the stored code, so a cached object with a
                ' code is thrown away and replaced by an empty one once CodEquipe is cleared.
                If (Me._CodEquipe.HasValue = False) Then
                    _refCodEquipe = New EVTADOR.BOEquipe
                    _refCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodEquipe.CurrentDB = _DefaultDB
                    _refCodEquipe.Carrega(Me._CodEquipe.Value)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property
    Protected Friend _CodEv As Nullable(Of Integer)
    Public Property CodEv() As Nullable(Of Integer)
        Get
            Return _CodEv
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEv = value
        End Set
    End Property

    Protected Friend _CodUsuario As Nullable(Of Integer)
    Public Property CodUsuario() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuario = value
        End Set
    End Property

    Protected Friend _refCodUsuario As EVTADOR.BOUsuario
    ''' <summary>
    ''' Same reload rule as Equipe, applied to CodUsuario and BOUsuario. A null CodUsuario gives an
    ''' empty user object without loading it.
    ''' </summary>
    Public ReadOnly Property Usuario() As EVTADOR.BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New EVTADOR.BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If (bCarrega = False) And (_CodUsuario.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) And (_refCodUsuario.CodUsuario.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) Then
                If (_refCodUsuario.CodUsuario.Value <> _CodUsuario.Value) Then
                    bCarrega = True
                End If
            End If
            If (bCarrega) Then
                If (Me._CodUsuario.HasValue = False) Then
                    _refCodUsuario = New EVTADOR.BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(Me._CodUsuario.Value)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property
    Protected Friend _CodVeiculo As Nullable(Of Integer)
    Public Property CodVeiculo() As Nullable(Of Integer)
        Get
            Return _CodVeiculo
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodVeiculo = value
        End Set
    End Property

    Protected Friend _refCodVeiculo As EVTADOR.BOVeiculo
    ''' <summary>
    ''' Same reload rule as Equipe, applied to CodVeiculo and BOVeiculo. A changed CodVeiculo
    ''' triggers Carrega on the cached object with the new code.
    ''' </summary>
    Public ReadOnly Property Veiculo() As EVTADOR.BOVeiculo
        Get
            Dim bCarrega As Boolean = False
            If _refCodVeiculo Is Nothing Then
                _refCodVeiculo = New EVTADOR.BOVeiculo
                _refCodVeiculo.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If (bCarrega = False) And (_CodVeiculo.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) And (_refCodVeiculo.CodVeiculo.HasValue = False) Then
                bCarrega = True
            End If
            If (bCarrega = False) Then
                If (_refCodVeiculo.CodVeiculo.Value <> _CodVeiculo.Value) Then
                    bCarrega = True
                End If
            End If
            If (bCarrega) Then
                If (Me._CodVeiculo.HasValue = False) Then
                    _refCodVeiculo = New EVTADOR.BOVeiculo
                    _refCodVeiculo.CurrentDB = _DefaultDB
                Else
                    _refCodVeiculo.CurrentDB = _DefaultDB
                    _refCodVeiculo.Carrega(Me._CodVeiculo.Value)
                End If
            End If
            Return _refCodVeiculo
        End Get
    End Property
    Protected Friend _Datahora As Nullable(Of Date)
    ''' <summary>
    ''' Has no setter. The value comes through the Protected Friend field, and CarregaAK1 passes it
    ''' with the team code as the lookup key.
    ''' </summary>
    Public ReadOnly Property Datahora() As Nullable(Of Date)
        Get
            Return _Datahora
        End Get
    End Property
    Protected Friend _Datahorafim As Nullable(Of Date)
    Public Property Datahorafim() As Nullable(Of Date)
        Get
            Return _Datahorafim
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Datahorafim = value
        End Set
    End Property

    Protected Friend _DatahoraRegistro As Nullable(Of Date)
    Public Property DatahoraRegistro() As Nullable(Of Date)
        Get
            Return _DatahoraRegistro
        End Get
        Set(ByVal value As Nullable(Of Date))
            _DatahoraRegistro = value
        End Set
    End Property

#End Region

    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Clears every data field and cached related object back to Nothing. CurrentDB and SaveAs keep
    ''' their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodEv = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _CodVeiculo = Nothing
        _refCodVeiculo = Nothing
        _Datahora = Nothing
        _Datahorafim = Nothing
        _DatahoraRegistro = Nothing
    End Sub

#Region "Metodos Privados Para Uso DAO - Nao listados nas telas"
    ''' <summary>
    ''' DBEquipeVeiculo fills this object's fields from the given CodEv and returns whether it
    ''' succeeded. The three cached related objects are cleared afterwards so no stale team, user or
    ''' vehicle survives a reload. CurrentDB is left unchanged here.
    ''' </summary>
    Public Function Carrega(ByVal CodEv As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBEquipeVeiculo.Carrega(Me, CodEv, Trans)
        Me._refCodEquipe = Nothing
        Me._refCodUsuario = Nothing
        Me._refCodVeiculo = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Sets CurrentDB from UseDB before loading, so omitting UseDB switches this object back to
    ''' Producao. The lookup uses CodEquipe together with the current Datahora, which must therefore
    ''' already be set on this object.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEquipe As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Boolean
        Me.CurrentDB = UseDB
        Return CType(DBEquipeVeiculo.CarregaAK1(Me, CodEquipe, Datahora, Trans), Boolean)
    End Function

    ''' <summary>
    ''' Shared query that returns matching records as an array. It uses the chosen database and
    ''' transaction, and nMaxReg is passed through unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipeVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOEquipeVeiculo()
        Return DBEquipeVeiculo.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Same filter and options as CarregaArray, but the rows come back as a DataTable.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroEquipeVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        Return DBEquipeVeiculo.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Wraps the CarregaArray result in a List. Its contents and order are those of the array.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal Filtro As FiltroEquipeVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As List(Of BOEquipeVeiculo)
        Dim l_Lista As New List(Of BOEquipeVeiculo)
        l_Lista.AddRange(CarregaArray(Filtro, nMaxReg, Trans, UseDB))
        Return l_Lista
    End Function

    ''' <summary>
    ''' Rejects the save with an ApplicationException before any database call when the team or user
    ''' code is missing. The message text is looked up through ML.Valor. CodVeiculo is not checked
    ''' here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodEquipe.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesVeiculosColCOD_EQUIPE")))
        If Not _CodUsuario.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEquipesVeiculosColCOD_USUARIO")))
        DBEquipeVeiculo.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A null CodEv means the record has not been saved, so removal is refused with a localized
        ' message.
        If Not _CodEv.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabEQUIPES_VEICULOSSingular").ToLower))
        DBEquipeVeiculo.Remove(Me, Trans)
    End Sub
    ''' <summary>
    ''' Shared pass-through that returns the Boolean result of DBEquipeVeiculo.EquipeVeiculoSalva
    ''' for the given object and transaction.
    ''' </summary>
    Public Shared Function EquipeVeiculoSalva(ByVal obj As BOEquipeVeiculo, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEquipeVeiculo.EquipeVeiculoSalva(obj, Trans)
    End Function
#End Region
End Class
