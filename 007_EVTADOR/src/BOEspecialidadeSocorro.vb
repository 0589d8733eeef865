' Links three codes, CodCid10, CodEspecialidade and CodTs, in one record that has its own key
' CodEspSocorro and a timestamp, and delegates persistence to DBEspecialidadeSocorro. Each code
' has a read-only property that lazily builds and loads the matching BOCid10, BOEspecialidade or
' BOTipoSocorro on this record's database and caches it in a _ref field. A cached object is reused
' only while its own code equals the stored one. Carrega, the two CarregaTop1 loaders and
' ZeraObjeto clear the _ref fields so the next access resolves them again. Salva requires only
' CodEspecialidade.
Imports TeldeRex

Public Class BOEspecialidadeSocorro
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Protected Friend _CodCid10 As Nullable(Of Integer)
    Public Property CodCid10() As Nullable(Of Integer)
        Get
            Return _CodCid10
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodCid10 = value
        End Set
    End Property


    ''' <summary>
    ''' Cached BOCid10 for _CodCid10. When no code is set it may be an empty object.
    ''' </summary>
    Protected Friend _refCodCid10 As BOCid10
    ''' <summary>
    ''' Reloads when the cache is new, when either code is missing, or when the two codes differ.
    ''' For example, if the cached object holds 5 and CodCid10 is then set to 7, Carrega(7) runs on
    ''' the same object. If CodCid10 is set back to Nothing, a fresh empty BOCid10 replaces the
    ''' cached one. While both codes stay at 5, the cached object is returned without a query.
    ''' </summary>
    Public ReadOnly Property Cid10() As BOCid10
        Get
            Dim bLoad As Boolean = False
            If _refCodCid10 Is Nothing Then
                _refCodCid10 = New BOCid10
                _refCodCid10.CurrentDB = Me._DefaultDB
                bLoad = True
            End If

            ' These checks are reached only when _refCodCid10 is not Nothing. The nested If keeps
            ' .Value from being read unless both codes have values.
            If Not bLoad And Not _CodCid10.HasValue Then bLoad = True
            If Not bLoad And Not _refCodCid10.CodCid10.HasValue Then bLoad = True
            If Not bLoad Then If _refCodCid10.CodCid10.Value <> Me._CodCid10.Value Then bLoad = True
            If bLoad Then
                ' With no code set, a new empty object is returned instead of the old one, so data
                ' from an earlier code is not shown.
                If Not _CodCid10.HasValue Then
                    _refCodCid10 = New BOCid10
                    _refCodCid10.CurrentDB = Me._DefaultDB
                Else
                    ' CurrentDB is copied again before loading, so a reload picks up a change to
                    ' this record's database made after the cache was built.
                    _refCodCid10.CurrentDB = Me._DefaultDB
                    _refCodCid10.Carrega(_CodCid10.Value)
                End If
            End If
            Return _refCodCid10
        End Get
    End Property

    Protected Friend _CodEspSocorro As Nullable(Of Integer)
    Public Property CodEspSocorro() As Nullable(Of Integer)
        Get
            Return _CodEspSocorro
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEspSocorro = value
        End Set
    End Property


    Protected Friend _CodEspecialidade As Nullable(Of Integer)
    Public Property CodEspecialidade() As Nullable(Of Integer)
        Get
            Return _CodEspecialidade
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEspecialidade = value
        End Set
    End Property


    Protected Friend _refCodEspecialidade As BOEspecialidade
    ''' <summary>
    ''' Follows the same lazy rule as Cid10, applied to CodEspecialidade. A query runs only when the
    ''' cached BOEspecialidade is new, lacks a code, or holds a code different from
    ''' _CodEspecialidade.
    ''' </summary>
    Public ReadOnly Property Especialidade() As BOEspecialidade
        Get
            Dim bLoad As Boolean = False
            If _refCodEspecialidade Is Nothing Then
                _refCodEspecialidade = New BOEspecialidade
                _refCodEspecialidade.CurrentDB = Me._DefaultDB
                bLoad = True
            End If

            If Not bLoad And Not _CodEspecialidade.HasValue Then bLoad = True
            If Not bLoad And Not _refCodEspecialidade.CodEspecialidade.HasValue Then bLoad = True
            If Not bLoad Then If _refCodEspecialidade.CodEspecialidade.Value <> Me._CodEspecialidade.Value Then bLoad = True
            If bLoad Then
                If Not _CodEspecialidade.HasValue Then
                    _refCodEspecialidade = New BOEspecialidade
                    _refCodEspecialidade.CurrentDB = Me._DefaultDB
                Else
                    _refCodEspecialidade.CurrentDB = Me._DefaultDB
                    _refCodEspecialidade.Carrega(_CodEspecialidade.Value)
                End If
            End If
            Return _refCodEspecialidade
        End Get
    End Property

    Protected Friend _CodTs As Nullable(Of Integer)
    Public Property CodTs() As Nullable(Of Integer)
        Get
            Return _CodTs
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodTs = value
        End Set
    End Property


    Protected Friend _refCodTs As BOTipoSocorro
    ''' <summary>
    ''' Follows the same lazy rule for CodTs and BOTipoSocorro. Callers receive the cached instance
    ''' itself, so changes made through it stay on it until the cache is cleared or reloaded.
    ''' </summary>
    Public ReadOnly Property TipoSocorro() As BOTipoSocorro
        Get
            Dim bLoad As Boolean = False
            If _refCodTs Is Nothing Then
                _refCodTs = New BOTipoSocorro
                _refCodTs.CurrentDB = Me._DefaultDB
                bLoad = True
            End If

            If Not bLoad And Not _CodTs.HasValue Then bLoad = True
            If Not bLoad And Not _refCodTs.CodTs.HasValue Then bLoad = True
            If Not bLoad Then If _refCodTs.CodTs.Value <> Me._CodTs.Value Then bLoad = True
            If bLoad Then
                If Not _CodTs.HasValue Then
                    _refCodTs = New BOTipoSocorro
                    _refCodTs.CurrentDB = Me._DefaultDB
                Else
                    _refCodTs.CurrentDB = Me._DefaultDB
                    _refCodTs.Carrega(_CodTs.Value)
                End If
            End If
            Return _refCodTs
        End Get
    End Property

    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the cached objects together with their codes, so no reference property returns data
    ''' from an earlier record.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodCid10 = Nothing
        _refCodCid10 = Nothing
        _CodEspSocorro = Nothing
        _CodEspecialidade = Nothing
        _refCodEspecialidade = Nothing
        _CodTs = Nothing
        _refCodTs = Nothing
        _Tstamp = Nothing
    End Sub
    ''' <summary>
    ''' The _ref fields are cleared after the load, not before. The next access to Cid10,
    ''' Especialidade or TipoSocorro therefore reloads from the codes just read, even when they
    ''' equal the old ones.
    ''' </summary>
    Public Function Carrega(ByVal CodEspSocorro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBEspecialidadeSocorro.Carrega(Me, CodEspSocorro, Trans)
        _refCodCid10 = Nothing
        _refCodEspecialidade = Nothing
        _refCodTs = Nothing
    End Function
    ''' <summary>
    ''' Fills this object through DBEspecialidadeSocorro.CarregaTop1TS from a CodTs value, then
    ''' drops the cached references as Carrega does.
    ''' </summary>
    Public Function CarregaTop1TS(ByVal CodTS As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaTop1TS = DBEspecialidadeSocorro.CarregaTop1TS(Me, CodTS, Trans)
        _refCodCid10 = Nothing
        _refCodEspecialidade = Nothing
        _refCodTs = Nothing
    End Function
    Public Function CarregaTop1CID(ByVal CodCID As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaTop1CID = DBEspecialidadeSocorro.CarregaTop1CID(Me, CodCID, Trans)
        _refCodCid10 = Nothing
        _refCodEspecialidade = Nothing
        _refCodTs = Nothing
    End Function
    ''' <summary>
    ''' Unlike Carrega and the two CarregaTop1 loaders, this does not clear the _ref fields. A
    ''' cached object is still replaced on access when its code differs from the newly loaded one.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodCid10 As Nullable(Of Integer), ByVal CodEspecialidade As Nullable(Of Integer), ByVal CodTs As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEspecialidadeSocorro.CarregaAK1(Me, CodCid10, CodEspecialidade, CodTs, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEspecialidadeSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEspecialidadeSocorro.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEspecialidadeSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEspecialidadeSocorro.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' CodEspecialidade is the only value required here; CodCid10 and CodTs may be left without
        ' a value.
        If Not _CodEspecialidade.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEspecialidadesSocorrosColCOD_ESPECIALIDADE")))
        End If


        DBEspecialidadeSocorro.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and the timestamp are needed, and one message covers either one missing.
        If Not _CodEspSocorro.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESPECIALIDADES_SOCORROSSingular").ToLower))
        End If


        DBEspecialidadeSocorro.Remove(Me, Trans)
    End Sub


    ''' <summary>
    ''' Shared query that returns an Integer array straight from DBEspecialidadeSocorro. It takes no
    ''' row limit, transaction or database argument, and neither does the similar function below.
    ''' </summary>
    Public Shared Function CarregaArrayCidFKEspecialidade(ByVal Filtro As FiltroEspecialidadeSocorro) As Integer()
        Return DBEspecialidadeSocorro.CarregaArrayCidFKEspecialidade(Filtro)
    End Function


    Public Shared Function CarregaArrayTSFKEspecialidade(ByVal Filtro As FiltroEspecialidadeSocorro) As Integer()
        Return DBEspecialidadeSocorro.CarregaArrayTSFKEspecialidade(Filtro)
    End Function

End Class
