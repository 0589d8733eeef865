' Models a link between a user and a profile: nullable keys for the link, the user and the
' profile, plus a Tstamp. The Usuario and Perfil properties load and cache BOUsuario and BOPerfil
' objects on demand from those keys. Loading, listing, saving and removal are passed to
' DBUsuarioPerfil, along with an optional Trans object. Salva and Remove first check required keys
' and throw localized ApplicationExceptions when they are missing.
Imports TeldeRex

Public Class BOUsuarioPerfil
    Protected Friend _CodUsuario As Nullable(Of Integer)
    Protected Friend _refCodUsuario As BOUsuario
    Public Property CodUsuario() As Nullable(Of Integer)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuario = value
        End Set
    End Property
    ''' <summary>
    ''' Reloads only when needed: when no object is cached, when either key is missing, or when the
    ''' keys differ. For example, a cached user with CodUsuario 5 while _CodUsuario is 7 triggers
    ''' Carrega(7). Matching keys return the cached object without a query.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim Carrega As Boolean = False
            'testa existenia refencia
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                Carrega = True
            End If
            'testa se existe chave para carregar
            If Not Carrega And Not _CodUsuario.HasValue Then
                Carrega = True
            End If
            'testa se referencia já esta carregada com a mesma CODIGO da chave do objeto
            If Not Carrega And Not _refCodUsuario.CodUsuario.HasValue Then
                Carrega = True
            End If
            'testa se ja nao carrego o objeto referencia, 
            If Not Carrega Then
                ' Only reached when both keys have values, so reading .Value here cannot throw.
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                ' With no key, the cached object is replaced by an empty BOUsuario instead of
                ' being loaded.
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                Else
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property

    Protected Friend _CodUsuarioPerfil As Nullable(Of Integer)
    Public Property CodUsuarioPerfil() As Nullable(Of Integer)
        Get
            Return _CodUsuarioPerfil
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodUsuarioPerfil = value
        End Set
    End Property

    Protected Friend _CodPerfil As Nullable(Of Integer)
    Protected Friend _refCodPerfil As BOPerfil
    Public Property CodPerfil() As Nullable(Of Integer)
        Get
            Return _CodPerfil
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodPerfil = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same cache-and-reload steps as Usuario, keyed on _CodPerfil and loading a BOPerfil.
    ''' </summary>
    Public ReadOnly Property Perfil() As BOPerfil
        Get
            Dim Carrega As Boolean = False
            'testa existenia refencia
            If _refCodPerfil Is Nothing Then
                _refCodPerfil = New BOPerfil
                Carrega = True
            End If
            'testa se existe chave para carregar
            If Not Carrega And Not _CodPerfil.HasValue Then
                Carrega = True
            End If
            'testa se referencia já esta carregada com a mesma CODIGO da chave do objeto
            If Not Carrega And Not _refCodPerfil.CodPerfil.HasValue Then
                Carrega = True
            End If
            'testa se ja nao carrego o objeto referencia, 
            If Not Carrega Then
                If _refCodPerfil.CodPerfil.Value <> _CodPerfil.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _CodPerfil.HasValue Then
                    _refCodPerfil = New BOPerfil
                Else
                    _refCodPerfil.Carrega(_CodPerfil.Value)
                End If
            End If
            Return _refCodPerfil
        End Get
    End Property

    ''' <summary>
    ''' Remove requires a Tstamp, so a record must be loaded or saved before it can be removed.
    ''' </summary>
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
    ''' Sets every key, the timestamp and both cached references back to Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodUsuario = Nothing
        _refCodUsuario = Nothing 'Limpando Referencia
        _CodUsuarioPerfil = Nothing
        _CodPerfil = Nothing
        _refCodPerfil = Nothing 'Limpando Referencia
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Returns DBUsuarioPerfil's result. Clearing both references afterwards makes the next read of
    ''' Usuario or Perfil load them again, even when the loaded keys are unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodUsuarioPerfil As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBUsuarioPerfil.Carrega(Me, CodUsuarioPerfil, Trans)
        'Limpa Referencias 
        _refCodUsuario = Nothing
        _refCodPerfil = Nothing
    End Function
    ''' <summary>
    ''' Does not clear the cached references, but the lazy properties still reload when the new keys
    ''' differ from the cached ones.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodUsuario As Nullable(Of Integer), ByVal CodPerfil As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBUsuarioPerfil.CarregaAK1(Me, CodUsuario, CodPerfil, Trans)
    End Function
    ''' <summary>
    ''' Calls the exception-list variant with Nothing as the exception list; nMaxReg and Trans are
    ''' passed through unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBUsuarioPerfil.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuarioPerfil, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBUsuarioPerfil.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOUsuarioPerfil()
        Return DBUsuarioPerfil.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBUsuarioPerfil.CarregaListaFKCodUsuario(oList, CodUsuario, Dentro, Filtro, nMaxReg, Trans)
    End Sub


    Public Shared Sub CarregaListaFKCodPerfil(ByVal oList As Object, ByVal CodPerfil As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroUsuarioPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBUsuarioPerfil.CarregaListaFKCodPerfil(oList, CodPerfil, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Only this save-list call takes a TipoDireito; the profile-keyed version below does not.
    ''' </summary>
    Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal TipoDireito As eTipoDireito)
        DBUsuarioPerfil.SalvaListaCodUsuario(oList, CodUsuario, TipoDireito)
    End Sub

    Shared Sub SalvaListaCodPerfil(ByVal oList As Object, ByVal CodPerfil As Nullable(Of Integer))
        DBUsuarioPerfil.SalvaListaCodPerfil(oList, CodPerfil)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both foreign keys are checked before any database call. CodUsuarioPerfil is not
        ' required, so a record that has no key yet can be saved.
        If Not _CodUsuario.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_USUARIO")))
        If Not _CodPerfil.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosPerfisColCOD_PERFIL")))
        DBUsuarioPerfil.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A missing key and a missing Tstamp produce the same message, naming the singular table
        ' text in lower case.
        If Not _CodUsuarioPerfil.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))
        DBUsuarioPerfil.Remove(Me, Trans)
    End Sub
End Class
