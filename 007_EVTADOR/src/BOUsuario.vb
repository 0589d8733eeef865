Imports EVTADOR.SyleNia
Imports TeldeRex

Public Class BOUsuario

#Region "Declarações de variáveis internas"
  ''' <summary>
  ''' Database selector, defaulting to Producao. The Pessoa property copies it onto the related
  ''' BOPessoa before loading it.
  ''' </summary>
  Friend _DefaultDB As eDatabases = eDatabases.Producao
  Friend _Ativo As System.Nullable(Of Boolean)
  Friend _CodPerfil As System.Nullable(Of Integer)
  Friend _refCodPerfil As BOPerfil
  Friend _CodPessoa As System.Nullable(Of Integer)
  Friend _refCodPessoa As BOPessoa
  Friend _CodUsuario As System.Nullable(Of Integer)
  Friend _Login As String
  Friend _Senha As String
  ''' <summary>
  ''' Holds the password value written by the last Salva on this object. Salva compares against it
  ''' to decide whether _Senha still needs encrypting.
  ''' </summary>
  Friend _SenhaGravada As String
  Friend _Tstamp As System.Nullable(Of Integer)
#End Region

#Region "Declarções de propriedades"
  Public Property CurrentDB() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set
      _DefaultDB = Value
    End Set
  End Property

  Public Property Ativo() As System.Nullable(Of Boolean)
    Get
      Return _Ativo
    End Get
    Set(ByVal value As System.Nullable(Of Boolean))
      _Ativo = value
    End Set
  End Property

  Public Property CodPessoa() As System.Nullable(Of Integer)
    Get
      Return _CodPessoa
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodPessoa = value
    End Set
  End Property
  Public ReadOnly Property Pessoa() As BOPessoa
    Get
      Dim bCarrega As Boolean = False

      ' This uses the same reload rules as a layout reference: no cached object, an empty
      ' CodPessoa, a cached object with no CodPessoa, or a code mismatch. CurrentDB is copied each
      ' time so the person is read from the same database as this user.
      If _refCodPessoa Is Nothing Then
        _refCodPessoa = New BOPessoa
        _refCodPessoa.CurrentDB = _DefaultDB

        bCarrega = True
      End If
      If Not bCarrega And Not _CodPessoa.HasValue Then bCarrega = True
      If Not bCarrega And Not _refCodPessoa.CodPessoa.HasValue Then bCarrega = True
      If Not bCarrega Then
        If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then bCarrega = True
      End If
      If bCarrega Then
        If Not _CodPessoa.HasValue Then
          _refCodPessoa = New BOPessoa
          _refCodPessoa.CurrentDB = _DefaultDB
        Else
          _refCodPessoa.CurrentDB = _DefaultDB
          _refCodPessoa.Carrega(_CodPessoa.Value)
        End If
      End If

      Return _refCodPessoa
    End Get
  End Property

  Public Property CodUsuario() As System.Nullable(Of Integer)
    Get
      Return _CodUsuario
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodUsuario = value
    End Set
  End Property
  Public Property Login() As String
    Get
      Return _Login
    End Get
    Set(ByVal value As String)
      ' Messages come from ML.Valor lookups filled with the field label, the limit and the
      ' rejected value. A Nothing value throws on Length before the check.
      If value.Length > 100 Then
        Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmUsuariosColLOGIN"), "100", value))
      Else
        _Login = value
      End If
    End Set
  End Property
  Public Property Senha() As String
    Get
      Return _Senha
    End Get
    Set(ByVal value As String)
      If value.Length > 400 Then
        Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmUsuariosColSENHA"), "400", value))
      Else
        _Senha = value
      End If
    End Set
  End Property
  Public Property Tstamp() As System.Nullable(Of Integer)
    Get
      Return _Tstamp
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _Tstamp = value
    End Set
  End Property

  Public ReadOnly Property Perfis(tipoDireito As eTipoDireito) As List(Of BOPerfil)
    Get
      ' Returns an empty list when the user has no CodUsuario, without querying.
      Dim oResult As New List(Of BOPerfil)

      If Me.CodUsuario.HasValue Then
        ' Each link row for this user and right type triggers a separate BOPerfil load. A link
        ' whose profile fails to load is skipped rather than reported. A link with an empty
        ' CodPerfil throws on Value.
        For Each oPU In BOUsuarioPerfil.CarregaArray(New FiltroUsuarioPerfil() With {.CodUsuario = Me.CodUsuario, .TipoDireito = tipoDireito}).ToList
          Dim oPerfil As New BOPerfil
          If oPerfil.Carrega(oPU.CodPerfil.Value) Then
            oResult.Add(oPerfil)
          End If
        Next

      End If
      Return oResult
    End Get
  End Property

#End Region

#Region "Métodos e Funções"
  ''' <summary>
  ''' Clears the person reference but leaves _SenhaGravada and the profile fields untouched.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _CodPessoa = Nothing
    _refCodPessoa = Nothing
    _CodUsuario = Nothing
    _Login = String.Empty
    _Senha = String.Empty
    _Tstamp = Nothing
  End Sub
  Public Function Carrega(ByVal CodUsuario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Carrega = DBUsuario.Carrega(Me, CodUsuario, Trans)
    ' Forces the Pessoa property to reload for the newly loaded CodPessoa.
    _refCodPessoa = Nothing
  End Function
  Public Function CarregaAK1(ByVal FiltroLogin As String, Optional ByVal Trans As Object = Nothing) As Boolean
    CarregaAK1 = DBUsuario.CarregaAK1(Me, FiltroLogin, Trans)
  End Function
  Public Function CarregaAK2(ByVal CodPessoa As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    CarregaAK2 = DBUsuario.CarregaAK2(Me, CodPessoa, Trans)
  End Function
  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    DBUsuario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
  End Sub
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    DBUsuario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
  End Sub
  Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    DBUsuario.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
  End Sub
  Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    DBUsuario.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
  End Sub
  Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOUsuario()
    CarregaArray = DBUsuario.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
  End Function
  Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    If Not _Ativo.HasValue Then
      Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosColATIVO")))
    End If
    If Not _CodPessoa.HasValue Then
      Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosColCOD_PESSOA")))
    End If
    If _Login = String.Empty Then
      Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosColLOGIN")))
    End If
    '-- Verifica se a senha informada é uma nova senha
    If _Senha <> String.Empty AndAlso _Senha <> _SenhaGravada Then
      Dim cryptObject As New Cryptography
      cryptObject.SetPassword = _Login.ToLower
      _Senha = cryptObject.EncryptString(_Senha)
    End If
    DBUsuario.Salva(Me, Trans)
    ' Recorded after the database call, so if DBUsuario.Salva throws, the next Salva retries the
    ' same encryption check.
    _SenhaGravada = _Senha
  End Sub
  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    If Not _CodUsuario.HasValue Then
      Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOSSingular").ToLower))
    End If
    If Not _Tstamp.HasValue Then
      Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabUSUARIOSSingular").ToLower))
    End If
    DBUsuario.Remove(Me, Trans)
  End Sub
  ''' <summary>
  ''' Expects the candidate already encrypted with the same login-derived key. Both values are
  ''' decrypted and their plaintexts compared, so two different ciphertexts of the same password
  ''' still match. An empty input returns False without touching the cipher.
  ''' </summary>
  Public Function ValidaSenhaEncrypt(ByVal EncryptedPwd As String) As Boolean
    Dim sDBPwd As String = String.Empty
    Dim sPwd As String = String.Empty
    '-- Valida se foi fornecida uma senha
    If EncryptedPwd <> String.Empty Then
      Dim cryptObject As New Cryptography
      cryptObject.SetPassword = _Login.ToLower
      sDBPwd = cryptObject.DecryptString(_Senha)
      sPwd = cryptObject.DecryptString(EncryptedPwd)

      Return sDBPwd.Equals(sPwd)
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Compares plain text typed by the user against the decrypted stored password. It relies on
  ''' _Login and _Senha being loaded first.
  ''' </summary>
  Public Function ValidaSenha(ByVal SenhaDigitada As String) As Boolean
    Dim sDBPwd As String = String.Empty
    '-- Valida se foi fornecida uma senha
    If SenhaDigitada <> String.Empty Then
      Dim cryptObject As New Cryptography
      cryptObject.SetPassword = _Login.ToLower
      sDBPwd = cryptObject.DecryptString(_Senha)
      Return sDBPwd.Equals(SenhaDigitada)
    Else
      Return False
    End If
  End Function
#End Region

#Region "Declarção geral de rotinas de manipulação do BD"
  ''' <summary>
  ''' The user is returned only when every check passes in order: found by login, password matches,
  ''' active, not using the default password, holding the viewer right, and linked to at least one
  ''' hospital. Any failure yields Nothing. Ativo.Value throws if Ativo is empty, and the Catch
  ''' rethrows it unchanged.
  ''' </summary>
  Public Shared Function ValidaUsuarioViewer(ByVal sUsuario As String, ByVal sSenha As String) As BOUsuario
    Dim oUser As New BOUsuario
    Try
      If oUser.CarregaAK1(sUsuario) Then
        If oUser.ValidaSenhaEncrypt(sSenha) Then
          If oUser.Ativo.Value Then
            If Not oUser.ValidaSenha("123456") Then
              If oUser.PossuiDireito(eDireitos.VisualizarEncaminhamentos) Then
                If BOHospital.CarregaArray(New FiltroHospital With {.CodUsuario = oUser.CodUsuario}).Length > 0 Then
                  Return oUser
                End If
              End If
            End If
          End If
        End If
      End If
    Catch ex As Exception
      Throw
    End Try
    Return Nothing
  End Function
  ''' <summary>
  ''' Runs the same checks as ValidaUsuarioViewer but reports the first failing step as
  ''' "code;message". For example, a correct password on an inactive account gives "5;…" and success
  ''' gives "2;…". Exceptions become code 9 with the full exception text instead of propagating.
  ''' </summary>
  Public Shared Function ValidaUsuarioViewerDebug(ByVal sUsuario As String, ByVal sSenha As String) As String
    Dim sResult As String = String.Empty
    Dim oUser As New BOUsuario
    Try
      If oUser.CarregaAK1(sUsuario) Then
        If oUser.ValidaSenhaEncrypt(sSenha) Then
          If oUser.Ativo.Value Then
            If Not oUser.ValidaSenha("123456") Then
              If oUser.PossuiDireito(eDireitos.VisualizarEncaminhamentos) Then
                If BOHospital.CarregaArray(New FiltroHospital With {.CodUsuario = oUser.CodUsuario}).Length > 0 Then
                  sResult = "2;Usuário válido"
                Else
                  sResult = "8;Usuario inválido: Sem Hospital vinculado"
                End If
              Else
                sResult = "7;Usuário inválido: Sem direitos"
              End If
            Else
              sResult = "6;Usuário inválido: Senha default"
            End If
          Else
            sResult = "5;Usuário inválido: cadastro inativo"
          End If
        Else
          sResult = "4;Usuário inválido: Senha não confere"
        End If
      Else
        sResult = "3;Usuário inválido: cadastro não encontrado"
      End If
    Catch ex As Exception
      sResult = String.Format("9;Usuário inválido por Exception: {0}", ex)
    End Try
    Return sResult
  End Function
  Public Function PossuiDireito(direito As eDireitos, Optional trans As Object = Nothing) As Boolean
    ' An unsaved user has no rights, so this returns False without querying.
    If Not CodUsuario.HasValue Then Return False
    Dim filtro As New FiltroDireitoPerfil With {.CodDireito = direito, .CodUsuario = CodUsuario}
    ' Any matching right-profile row counts as holding the right.
    Return BODireitoPerfil.CarregaArray(filtro, , trans).Length > 0
  End Function
  ''' <summary>
  ''' Shared form for callers that have only a user code and no loaded object.
  ''' </summary>
  Public Shared Function PossuiDireito(codUsuario As Integer, direito As eDireitos, Optional trans As Object = Nothing) As Boolean
    Dim filtro As New FiltroDireitoPerfil With {.CodDireito = direito, .CodUsuario = codUsuario}
    Return BODireitoPerfil.CarregaArray(filtro, , trans).Length > 0
  End Function

  Public Function CarregaDireitos(Optional tipoDireito As eTipoDireito? = Nothing) As HashSet(Of Integer)
    ' Returns an empty set for an unsaved user. A Nothing tipoDireito is passed straight into the
    ' filter. A row with an empty CodDireito throws on Value.
    If Not Me.CodUsuario.HasValue Then Return New HashSet(Of Integer)

    Dim ofiltro As New FiltroDireitoPerfil With {.CodUsuario = Me.CodUsuario}
    ofiltro.TipoDireito = tipoDireito
    Dim oResult = BODireitoPerfil.CarregaArray(ofiltro)

    Return New HashSet(Of Integer)(oResult.Select(Function(x) x.CodDireito.Value).Distinct)
  End Function

  ''' <summary>
  ''' Uses the same chain as ValidaUsuarioViewer up to the rights check, but requires the
  ''' web-service query right and has no hospital link requirement.
  ''' </summary>
  Public Shared Function ValidaConsultaChamadosWebServiceSAPHUS(ByVal sUsuario As String, ByVal sSenha As String) As BOUsuario
    Dim oUser As New BOUsuario
    Try
      If oUser.CarregaAK1(sUsuario) Then
        If oUser.ValidaSenhaEncrypt(sSenha) Then
          If oUser.Ativo.Value Then
            If Not oUser.ValidaSenha("123456") Then
              If oUser.PossuiDireito(eDireitos.ConsultaChamadosViaWebService) Then
                Return oUser
              End If
            End If
          End If
        End If
      End If
    Catch ex As Exception
      Throw
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Either returns True or throws, so callers detect a bad configuration by catching. Reading
  ''' Pessoa can trigger its lazy database load.
  ''' </summary>
  Public Shared Function ValidaConfiguracaoUsuario(oUser As BOUsuario) As Boolean
    Try
      If Not oUser.CodPessoa.HasValue Then
        Throw New ApplicationException("O login do usuário não associado a uma pessoa!")
      End If
      If Not oUser.Pessoa Is Nothing AndAlso Not oUser.Pessoa.Central Is Nothing AndAlso Not oUser.Pessoa.Central.Ativo.HasValue OrElse Not oUser.Pessoa.Central.Ativo.Value Then
        Throw New ApplicationException("A central vinculada a pessoa do usuário está inativa!")
      End If
    Catch ex As Exception
      Throw
    End Try
    Return True
  End Function
  ''' <summary>
  ''' True for the special API user, or for any user linked to at least one hospital. The query is
  ''' capped at one record because only existence matters. A Nothing code returns False.
  ''' </summary>
  Friend Shared Function EhUnidadeDeSaude(codUsuario As Integer?) As Boolean
    If codUsuario.HasValue Then
      If codUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHUSAPI Then Return True
      If BOHospital.CarregaArray(New FiltroHospital With {.CodUsuario = codUsuario}, 1).Count > 0 Then Return True
    End If
    Return False
  End Function
#End Region

End Class
