' Represents one row that ties a QuestaoGrupo record to a TipoSocorro record under a Decisao
' value. Persistence goes through the static methods of DBQuestaoGrupoTipoSocorro. CodQuestaoGrupo
' and CodTs hold the foreign keys. The QuestaoGrupo and TipoSocorro properties turn those keys
' into cached objects and reload them when a key changes. Salva rejects the object while any of
' the three alternate-key fields is empty. Remove accepts only an object that carries its primary
' key and Tstamp.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports SAPHDB

Public Class BOQuestaoGrupoTipoSocorro

#Region " Declaracao de Campos "


    ''' <summary>
    ''' Foreign key read by the QuestaoGrupo property to decide whether _refCodQuestaoGrupo is still
    ''' current.
    ''' </summary>
    Protected Friend _CodQuestaoGrupo As Nullable(Of Int32)
    Protected Friend _refCodQuestaoGrupo As BOQuestaoGrupo
    Protected Friend _CodQuestaoGrupoTipoSocorro As Nullable(Of Int32)
    Protected Friend _CodTs As Nullable(Of Int32)
    Protected Friend _refCodTs As BOTipoSocorro
    Protected Friend _Decisao As Nullable(Of Int32)
    Protected Friend _Tstamp As Nullable(Of Int32)


#End Region

#Region " Declaracao de Propriedades "

    Public Property CodQuestaoGrupo() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupo
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupo = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds or refreshes the related BOQuestaoGrupo. A fresh object is created when nothing is
    ''' cached. It is reloaded when the cached key is empty or differs from _CodQuestaoGrupo. When
    ''' _CodQuestaoGrupo itself is empty, it is swapped for an empty object. Example: changing
    ''' CodQuestaoGrupo from 7 to 9 makes the next read call Carrega(9) on the cached instance.
    ''' </summary>
    Public ReadOnly Property QuestaoGrupo As BOQuestaoGrupo
        Get
            Dim bRecarrega As Boolean = False
            If _refCodQuestaoGrupo Is Nothing Then
                _refCodQuestaoGrupo = New BOQuestaoGrupo
                bRecarrega = True
            End If
            If (Not bRecarrega And Not _CodQuestaoGrupo.HasValue) Then bRecarrega = True
            If (Not bRecarrega And Not _refCodQuestaoGrupo.CodQuestaoGrupo.HasValue) Then bRecarrega = True
            If (Not bRecarrega) Then
                ' This line runs only when both codes have values, so .Value is safe to read here.
                If _refCodQuestaoGrupo.CodQuestaoGrupo.Value <> _CodQuestaoGrupo.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If (Not _CodQuestaoGrupo.HasValue) Then
                    _refCodQuestaoGrupo = New BOQuestaoGrupo
                Else
                    ' The Boolean from Carrega is ignored, so the cached instance is returned even
                    ' if the load reported no row.
                    _refCodQuestaoGrupo.Carrega(_CodQuestaoGrupo.Value)
                End If
            End If
            Return _refCodQuestaoGrupo
        End Get
    End Property

    Public Property CodQuestaoGrupoTipoSocorro() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupoTipoSocorro
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupoTipoSocorro = Value
        End Set
    End Property

    Public Property CodTs() As Nullable(Of Int32)
        Get
            Return _CodTs
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodTs = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same lazy-load rules for BOTipoSocorro, keyed on _CodTs and the cached object's
    ''' CodTs. Example: _CodTs = 2 with nothing cached creates a BOTipoSocorro and calls Carrega(2).
    ''' </summary>
    Public ReadOnly Property TipoSocorro As BOTipoSocorro
        Get
            Dim bRecarrega As Boolean = False
            If _refCodTs Is Nothing Then
                _refCodTs = New BOTipoSocorro
                bRecarrega = True
            End If
            If (Not bRecarrega And Not _CodTs.HasValue) Then bRecarrega = True
            If (Not bRecarrega And Not _refCodTs.CodTs.HasValue) Then bRecarrega = True
            If (Not bRecarrega) Then
                If _refCodTs.CodTs.Value <> _CodTs.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If (Not _CodTs.HasValue) Then
                    _refCodTs = New BOTipoSocorro
                Else
                    _refCodTs.Carrega(_CodTs.Value)
                End If
            End If
            Return _refCodTs
        End Get
    End Property

    Public Property Decisao() As Nullable(Of Int32)
        Get
            Return _Decisao
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _Decisao = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

#End Region

#Region " Metodo ZeraObjeto "

    ''' <summary>
    ''' Clears both cached references along with the keys, so later reads of QuestaoGrupo and
    ''' TipoSocorro rebuild from scratch.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodQuestaoGrupo = Nothing
        _refCodQuestaoGrupo = Nothing
        _CodQuestaoGrupoTipoSocorro = Nothing
        _CodTs = Nothing
        _refCodTs = Nothing
        _Decisao = Nothing
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Metodos da PK "

    ''' <summary>
    ''' Passes this instance and the primary key to DBQuestaoGrupoTipoSocorro.Carrega and returns
    ''' its Boolean result.
    ''' </summary>
    Public Function Carrega(ByVal CodQuestaoGrupoTipoSocorro As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBQuestaoGrupoTipoSocorro.Carrega(Me, CodQuestaoGrupoTipoSocorro, Trans)
    End Function

#End Region

#Region " Metodos de Chaves Alternativas "

    ''' <summary>
    ''' Loads by the alternate key of QuestaoGrupo code, TipoSocorro code and Decisao; each part is
    ''' passed as a nullable value.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodQuestaoGrupo As Nullable(Of Int32), ByVal CodTs As Nullable(Of Int32), ByVal Decisao As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBQuestaoGrupoTipoSocorro.CarregaAK1(Me, CodQuestaoGrupo, CodTs, Decisao, Trans)
    End Function
    ''' <summary>
    ''' Calls the exception-list variant with Nothing, so both list loaders share one data-layer
    ''' method.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupoTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupoTipoSocorro.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Shared, so no instance is needed; the array comes from the data layer for Filtro, with
    ''' nMaxReg defaulting to 0.
    ''' </summary>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoTipoSocorro()
        CarregaArray = DBQuestaoGrupoTipoSocorro.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        CarregaDT = DBQuestaoGrupoTipoSocorro.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Metodos de Alteracao "

    ''' <summary>
    ''' The required fields are QuestaoGrupo, TipoSocorro and Decisao, checked in that order; the
    ''' first one empty throws before DBQuestaoGrupoTipoSocorro.Salva runs.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodQuestaoGrupo.HasValue Then
            Throw New ApplicationException("Questao Grupo : Campo obrigatório não preenchido.")
        End If
        If Not _CodTs.HasValue Then
            Throw New ApplicationException("Tipo Socorro : Campo obrigatório não preenchido.")
        End If
        If Not _Decisao.HasValue Then
            Throw New ApplicationException("Decisao: Campo obrigatório não preenchido.")
        End If

        DBQuestaoGrupoTipoSocorro.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both checks throw the same message; the delete reaches the data layer only when the primary
    ''' key and Tstamp are both set.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodQuestaoGrupoTipoSocorro.HasValue Then
            Throw New ApplicationException("Esta questaogrupotiposocorro ainda não foi salva no banco de dados para poder ser removida.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Esta questaogrupotiposocorro ainda não foi salva no banco de dados para poder ser removida.")
        End If
        DBQuestaoGrupoTipoSocorro.Remove(Me, Trans)
    End Sub

#End Region

End Class
