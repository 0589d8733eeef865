' Represents one link between a right and a profile, identified by its own code CodDp, and exposes
' the linked BODireito and BOPerfil as lazily loaded objects. Loads, saves, list fills and
' existence checks all go to DBDireitoPerfil, which receives this instance and works on its
' Protected Friend fields. The Direito and Perfil getters keep a cached object in step with
' CodDireito and CodPerfil, and load it again whenever the codes differ.
Imports TeldeRex
Imports System.Collections.Generic
Imports SAPHPBO.Enumeradores

Public Class BODireitoPerfil

#Region " Protected Vars "

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodDireito As Nullable(Of Integer)
    Protected Friend _refCodDireito As BODireito
    Protected Friend _CodDp As Nullable(Of Integer)
    Protected Friend _CodPerfil As Nullable(Of Integer)
    Protected Friend _refCodPerfil As BOPerfil

#End Region

#Region " Public Properties "

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodDireito() As Nullable(Of Integer)
        Get
            Return _CodDireito
        End Get
        Set(value As Nullable(Of Integer))
            _CodDireito = value
        End Set
    End Property

    Public ReadOnly Property Direito() As BODireito
        Get
            ' A reload is needed when no object is cached, when this link has no right code, when
            ' the cached object has no code, or when both codes exist but differ. The And operands
            ' do not short-circuit, but each one only reads HasValue.
            Dim bReload As Boolean = False
            If _refCodDireito Is Nothing Then
                _refCodDireito = New BODireito
                _refCodDireito.CurrentDB = _DefaultDB
                bReload = True
            End If
            If Not bReload And Not _CodDireito.HasValue Then bReload = True
            If Not bReload And Not _refCodDireito.CodDireito.HasValue Then bReload = True
            If Not bReload Then
                ' This line runs only when both codes have values, so reading Value cannot fail.
                ' For example, _CodDireito 5 with a cached code of 3 sets bReload, and the object
                ' is then loaded with 5.
                If _refCodDireito.CodDireito.Value <> _CodDireito.Value Then bReload = True
            End If

            If bReload Then
                ' With no right code, the cache becomes a blank BODireito on the current database.
                ' Otherwise the existing object is pointed at _DefaultDB and loaded, so a change
                ' of CurrentDB also takes effect on the next reload.
                If Not _CodDireito.HasValue Then
                    _refCodDireito = New BODireito
                    _refCodDireito.CurrentDB = _DefaultDB
                Else
                    _refCodDireito.CurrentDB = _DefaultDB
                    _refCodDireito.Carrega(_CodDireito.Value)
                End If
            End If
            Return _refCodDireito
        End Get
    End Property

    Public Property CodDp() As Nullable(Of Integer)
        Get
            Return _CodDp
        End Get
        Set(value As Nullable(Of Integer))
            _CodDp = value
        End Set
    End Property

    Public Property CodPerfil() As Nullable(Of Integer)
        Get
            Return _CodPerfil
        End Get
        Set(value As Nullable(Of Integer))
            _CodPerfil = value
        End Set
    End Property

    Public ReadOnly Property Perfil() As BOPerfil
        Get
            ' Same rules as Direito, applied to the profile code and the BOPerfil cache. For
            ' example, a cached profile whose CodPerfil matches _CodPerfil is returned without a
            ' database call.
            Dim bReload As Boolean = False
            If _refCodPerfil Is Nothing Then
                _refCodPerfil = New BOPerfil
                _refCodPerfil.CurrentDB = _DefaultDB
                bReload = True
            End If
            If Not bReload And Not _CodPerfil.HasValue Then bReload = True
            If Not bReload And Not _refCodPerfil.CodPerfil.HasValue Then bReload = True
            If Not bReload Then
                If _refCodPerfil.CodPerfil.Value <> _CodPerfil.Value Then bReload = True
            End If

            If bReload Then
                If Not _CodPerfil.HasValue Then
                    _refCodPerfil = New BOPerfil
                    _refCodPerfil.CurrentDB = _DefaultDB
                Else
                    _refCodPerfil.CurrentDB = _DefaultDB
                    _refCodPerfil.Carrega(_CodPerfil.Value)
                End If
            End If
            Return _refCodPerfil
        End Get
    End Property

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Clears the codes and both cached references, so the next Direito or Perfil access starts
    ''' from a new object.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodDireito = Nothing
        _refCodDireito = Nothing
        _CodDp = Nothing
        _CodPerfil = Nothing
        _refCodPerfil = Nothing
    End Sub

#End Region

#Region " Public Methods "


    Public Function Carrega(ByVal CodDp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Clearing the cached references after the load forces the next Direito and Perfil access
        ' to reload, even when a code is unchanged.
        Carrega = DBDireitoPerfil.Carrega(Me, CodDp, Trans)
        _refCodDireito = Nothing
        _refCodPerfil = Nothing
    End Function

    ''' <summary>
    ''' Looks the link up by its right and profile pair. The caches are not cleared here, but the
    ''' getters still reload whenever the loaded codes differ from the cached objects' codes.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodDireito As Nullable(Of Integer), ByVal CodPerfil As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDireitoPerfil.CarregaAK1(Me, CodDireito, CodPerfil, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroDireitoPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireitoPerfil.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroDireitoPerfil, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireitoPerfil.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Overloads Shared Sub CarregaListaFKCodDireito(ByVal oList As Object, ByVal CodDireito As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroDireitoPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireitoPerfil.CarregaListaFKCodDireito(oList, CodDireito, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Overloads Shared Sub CarregaListaFKCodPerfil(ByVal oList As Object, ByVal CodPerfil As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroDireitoPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireitoPerfil.CarregaListaFKCodPerfil(oList, CodPerfil, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' UseDB defaults to production and lets the array be read from another database without an
    ''' instance.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroDireitoPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BODireitoPerfil()
        Return DBDireitoPerfil.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Unlike the other writes, this method takes no transaction object; the list and the code go
    ''' straight to DBDireitoPerfil.
    ''' </summary>
    Public Shared Sub SalvaListaCodDireito(ByVal oList As Object, ByVal CodDireito As Nullable(Of Integer))
        DBDireitoPerfil.SalvaListaCodDireito(oList, CodDireito)
    End Sub

    Public Shared Sub SalvaListaCodPerfil(ByVal oList As Object, ByVal CodPerfil As Nullable(Of Integer))
        DBDireitoPerfil.SalvaListaCodPerfil(oList, CodPerfil)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both sides of the link must be set before saving. The right is checked first, so when
        ' both are missing the message names the right's field.
        If Not _CodDireito.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDireitosPerfisColCOD_DIREITO")))
        If Not _CodPerfil.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDireitosPerfisColCOD_PERFIL")))
        DBDireitoPerfil.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal needs the link's own code CodDp, not the right code or the profile code.
        If Not _CodDp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabDIREITOS_PERFISSingular").ToLower))
        DBDireitoPerfil.Remove(Me, Trans)
    End Sub

    Public Shared Function Existe(ByVal Filtro As FiltroDireitoPerfil, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDireitoPerfil.Existe(Filtro, Trans)
    End Function
#End Region

End Class
