' Holds one exit-reason record (code, profile code, reasons text and a timestamp) and passes
' loading, listing, saving and removal to DBMotivoSaida, which reads and writes the protected
' fields directly. The profile is exposed as a BOPerfil that is built lazily from _CodPerfil and
' reloaded whenever the two no longer match. _DefaultDB is passed on to that profile and can be
' changed through CurrentDB or CarregaAK1. Carrega clears the cached profile so that the next
' Perfil access reflects the loaded row. Salva and Remove check the required keys before any
' database call.
Imports TeldeRex

Public Class BOMotivoSaida

#Region "Declarações Internas" '///////////////////////////////////////////////////////////////////

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodMs As Integer?
    Protected Friend _CodPerfil As Integer?
    ''' <summary>
    ''' Cached profile object. Perfil rebuilds it when it is missing or when its CodPerfil differs
    ''' from _CodPerfil. Carrega and ZeraObjeto set it to Nothing.
    ''' </summary>
    Protected Friend _refCodPerfil As BOPerfil
    Protected Friend _Motivos As String
    Protected Friend _Tstamp As Integer?

#End Region

#Region "Propriedades" '//////////////////////////////////////////////////////////////////////////

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal UseDB As eDatabases)
            _DefaultDB = UseDB
        End Set
    End Property

    Public Property CodMs As Integer?
        Get
            Return _CodMs
        End Get
        Set(value As Integer?)
            _CodMs = value
        End Set
    End Property

    Public Property CodPerfil As Integer?
        Get
            Return _CodPerfil
        End Get
        Set(value As Integer?)
            _CodPerfil = value
        End Set
    End Property

    ''' <summary>
    ''' First decides whether the cache is stale (bRet), then either resets it or reloads it.
    ''' Example: _CodPerfil = 5 and the cached profile holds 3, so the value comparison marks the
    ''' cache stale and Carrega(5) reloads the same instance. With _CodPerfil empty, a fresh
    ''' unloaded BOPerfil is returned.
    ''' </summary>
    Public ReadOnly Property Perfil() As BOPerfil
        Get
            Dim bRet As Boolean = False

            If _refCodPerfil Is Nothing Then
                _refCodPerfil = New BOPerfil()
                _refCodPerfil.CurrentDB = _DefaultDB
                bRet = True
            End If

            If Not bRet And Not _CodPerfil.HasValue Then
                bRet = True
            End If

            ' VB's And does not short-circuit, but _refCodPerfil cannot be Nothing here because it
            ' is created just above when it was missing.
            If Not bRet And Not _refCodPerfil.CodPerfil.HasValue Then
                bRet = True
            End If

            If Not bRet Then
                If _refCodPerfil.CodPerfil.Value <> _CodPerfil.Value Then
                    bRet = True
                End If
            End If

            If bRet Then
                If Not _CodPerfil.HasValue Then
                    _refCodPerfil = New BOPerfil()
                    _refCodPerfil.CurrentDB = _DefaultDB
                Else
                    _refCodPerfil.CurrentDB = _DefaultDB
                    _refCodPerfil.Carrega(_CodPerfil.Value, Nothing)
                End If
            End If

            Return _refCodPerfil
        End Get
    End Property

    Public Property Motivos As String
        Get
            Return _Motivos
        End Get
        Set(value As String)
            _Motivos = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region

#Region "Metodos Internos" '//////////////////////////////////////////////////////////////////////

    Protected Sub ZeraObjeto()
        _CodMs = Nothing
        _CodPerfil = Nothing
        _refCodPerfil = Nothing
        _Motivos = String.Empty
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodMs As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The cached profile is dropped after loading because the loaded row may carry a different
        ' CodPerfil. Perfil rebuilds it on the next access.
        Dim bRet As Boolean = DBMotivoSaida.Carrega(Me, CodMs, Trans)
        _refCodPerfil = Nothing
        Return bRet
    End Function

    Public Function CarregaAK1(ByVal CodPerfil As Integer?, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
        ' Unlike Carrega, this switches the object's database before loading, so later Perfil
        ' loads also use UseDB.
        _DefaultDB = UseDB
        Return DBMotivoSaida.CarregaAK1(Me, CodPerfil, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMotivoSaida, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Same as CarregaListaAK1Excecao, with Nothing as the exception list.
        DBMotivoSaida.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMotivoSaida, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBMotivoSaida.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroMotivoSaida, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOMotivoSaida()
        Return DBMotivoSaida.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' Only the profile code is required here; Motivos may be empty.
        If Not _CodPerfil.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmMotivosSaidasColCOD_PERFIL")))
        End If

        DBMotivoSaida.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' A missing CodMs and a missing Tstamp produce the same not-yet-saved message.
        ' DBMotivoSaida.Remove is reached only when both are set.
        If Not _CodMs.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_SAIDASingular").ToLower()))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_SAIDASingular").ToLower()))
        End If

        DBMotivoSaida.Remove(Me, Trans)
    End Sub

#End Region

End Class
