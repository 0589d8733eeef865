' Holds one message of a conversation linked to a chamado: its direction, send, receive and read
' times, reader and sender users, an action code, error counters and a timestamp used for
' concurrency. Reads, writes and deletes go through DBConversaMensagem. The Chamado, UsuarioLeitor
' and UsuarioRemetente properties load their related objects on demand and cache them, and they
' reload whenever the stored code no longer matches the cached object. Clone and Carrega clear
' those caches so a copy or a freshly loaded instance never shows a stale related object.
Imports EVTADOR.APP192.DBControl
Namespace APP192
''' <summary>
''' Classe de regras de negócio para a tabela CONVERSA_MENSAGEM.
''' </summary>
Public Class BOConversaMensagem

    ''' <summary>
    ''' Setar Me.SaveAs := True antes de executar o método 'Salva' para forçar INSERT, visto que o objeto não foi criado via 'New' e não contém chave privada.
    ''' </summary>
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Database used by this instance. It is also passed to every related object the lazy getters
    ''' create or reload, so those read from the same database as the message.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB As eDatabases
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
        Get
            Return _DefaultDB
        End Get
    End Property


    Protected Friend _CodConversaMensagem As Guid?
    Protected Friend _CodChamado As Int32?
    ''' <summary>
    ''' Cache for the Chamado getter. It is valid only while its CodChamado equals _CodChamado.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _Sentido As Integer?
    Protected Friend _HorarioRegistro As DateTime?
    Protected Friend _HorarioEnviada As DateTime?
    Protected Friend _HorarioRecebida As DateTime?
    Protected Friend _HorarioLida As DateTime?
    Protected Friend _CodUsuarioLeitor As Int32?
    Protected Friend _refCodUsuarioLeitor As BOUsuario
    Protected Friend _CodUsuarioRemetente As Int32?
    Protected Friend _refCodUsuarioRemetente As BOUsuario
    Protected Friend _Mensagem As String
    Protected Friend _Acao As Integer?
    Protected Friend _Erros As Integer?
    Protected Friend _MensagemUltimoErro As String
    Protected Friend _Tstamp As Int32?

    'CodConversaMensagem (Guid, RowGuid) 
    Public Property CodConversaMensagem As Guid?
        Get
            Return _CodConversaMensagem
        End Get
        Set(ByVal value As Guid?)
            _CodConversaMensagem = value
        End Set
    End Property

    'CodChamado (Int32, Int) 
    Public Property CodChamado As Int32?
        Get
            Return _CodChamado
        End Get
        Set(ByVal value As Int32?)
            _CodChamado = value
        End Set
    End Property

    'refCHAMADOS 
    Public ReadOnly Property Chamado() As BOChamado
        Get
            ' Decides whether to reload. It reloads when there is no cache yet, when _CodChamado
            ' is null, when the cached object has no key, or when the two codes differ. For
            ' example, if _CodChamado is 7 and the cached chamado is 5, it reloads with code 7.
            ' When the codes match, the cached object is returned without touching the database.
            Dim bRecarrega As Boolean = False
            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado() With {.CurrentDB = _DefaultDB}
                bRecarrega = True
            End If
            If (Not bRecarrega) And (Not _CodChamado.HasValue) Then bRecarrega = True
            If (Not bRecarrega) And (Not _refCodChamado.CodChamado.HasValue) Then bRecarrega = True
            If Not bRecarrega Then
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then bRecarrega = True
            End If
            ' With no _CodChamado, the getter returns a fresh empty BOChamado and never calls
            ' Carrega. Otherwise it calls Carrega on the existing cache object, not on a new
            ' instance.
            If bRecarrega Then
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado() With {.CurrentDB = _DefaultDB}
                Else
                    _refCodChamado.CurrentDB = _DefaultDB
                    _refCodChamado.Carrega(_CodChamado.Value)
                End If
            End If
            Return _refCodChamado
        End Get
    End Property

    'Sentido (Int32, Int) 
    Public Property Sentido As Integer?
        Get
            Return _Sentido
        End Get
        Set(ByVal value As Integer?)
            _Sentido = value
        End Set
    End Property

    'HorarioRegistro (DateTime, DateTime) 
    Public Property HorarioRegistro As DateTime?
        Get
            Return _HorarioRegistro
        End Get
        Set(ByVal value As DateTime?)
            _HorarioRegistro = value
        End Set
    End Property

    'HorarioEnviada (DateTime, DateTime) 
    Public Property HorarioEnviada As DateTime?
        Get
            Return _HorarioEnviada
        End Get
        Set(ByVal value As DateTime?)
            _HorarioEnviada = value
        End Set
    End Property

    'HorarioRecebida (DateTime, DateTime) 
    Public Property HorarioRecebida As DateTime?
        Get
            Return _HorarioRecebida
        End Get
        Set(ByVal value As DateTime?)
            _HorarioRecebida = value
        End Set
    End Property

    'HorarioLida (DateTime, DateTime) 
    Public Property HorarioLida As DateTime?
        Get
            Return _HorarioLida
        End Get
        Set(ByVal value As DateTime?)
            _HorarioLida = value
        End Set
    End Property

    'CodUsuarioLeitor (Int32, Int) 
    Public Property CodUsuarioLeitor As Int32?
        Get
            Return _CodUsuarioLeitor
        End Get
        Set(ByVal value As Int32?)
            _CodUsuarioLeitor = value
        End Set
    End Property

    'RefUsuarioLeitor 
    Public ReadOnly Property UsuarioLeitor() As BOUsuario
        Get
            ' Same reload rules as Chamado, keyed on _CodUsuarioLeitor against the cached user's
            ' CodUsuario. A null code gives an empty BOUsuario.
            Dim bRecarrega As Boolean = False
            If _refCodUsuarioLeitor Is Nothing Then
                _refCodUsuarioLeitor = New BOUsuario() With {.CurrentDB = _DefaultDB}
                bRecarrega = True
            End If
            If (Not bRecarrega) And (Not _CodUsuarioLeitor.HasValue) Then bRecarrega = True
            If (Not bRecarrega) And (Not _refCodUsuarioLeitor.CodUsuario.HasValue) Then bRecarrega = True
            If Not bRecarrega Then
                If _refCodUsuarioLeitor.CodUsuario.Value <> _CodUsuarioLeitor.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If Not _CodUsuarioLeitor.HasValue Then
                    _refCodUsuarioLeitor = New BOUsuario() With {.CurrentDB = _DefaultDB}
                Else
                    _refCodUsuarioLeitor.CurrentDB = _DefaultDB
                    _refCodUsuarioLeitor.Carrega(_CodUsuarioLeitor.Value)
                End If
            End If
            Return _refCodUsuarioLeitor
        End Get
    End Property

    'CodUsuarioRemetente (Int32, Int) 
    Public Property CodUsuarioRemetente As Int32?
        Get
            Return _CodUsuarioRemetente
        End Get
        Set(ByVal value As Int32?)
            _CodUsuarioRemetente = value
        End Set
    End Property

    'RefUsuarioRemetente 
    Public ReadOnly Property UsuarioRemetente() As BOUsuario
        Get
            ' Same reload rules again, for the sender, keyed on _CodUsuarioRemetente.
            Dim bRecarrega As Boolean = False
            If _refCodUsuarioRemetente Is Nothing Then
                _refCodUsuarioRemetente = New BOUsuario() With {.CurrentDB = _DefaultDB}
                bRecarrega = True
            End If
            If (Not bRecarrega) And (Not _CodUsuarioRemetente.HasValue) Then bRecarrega = True
            If (Not bRecarrega) And (Not _refCodUsuarioRemetente.CodUsuario.HasValue) Then bRecarrega = True
            If Not bRecarrega Then
                If _refCodUsuarioRemetente.CodUsuario.Value <> _CodUsuarioRemetente.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If Not _CodUsuarioRemetente.HasValue Then
                    _refCodUsuarioRemetente = New BOUsuario() With {.CurrentDB = _DefaultDB}
                Else
                    _refCodUsuarioRemetente.CurrentDB = _DefaultDB
                    _refCodUsuarioRemetente.Carrega(_CodUsuarioRemetente.Value)
                End If
            End If
            Return _refCodUsuarioRemetente
        End Get
    End Property

    'Mensagem (String, Const.) 
    Public Property Mensagem As String
        Get
            Return _Mensagem
        End Get
        Set(ByVal value As String)
            _Mensagem = value
        End Set
    End Property

    Public Property Acao() As Integer?
        Get
            Return _Acao
        End Get
        Set(value As Integer?)
            _Acao = value
        End Set
    End Property

    Public Property Erros() As Integer?
        Get
            Return _Erros
        End Get
        Set(value As Integer?)
            _Erros = value
        End Set
    End Property

    Public Property MensagemUltimoErro() As String
        Get
            Return _MensagemUltimoErro
        End Get
        Set(value As String)
            _MensagemUltimoErro = value
        End Set
    End Property

    ''' <summary>
    ''' TimeStamp é preenchida automaticamente, portanto, of é ReadOnly
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TimeStamp As Int32?
        Get
            ' Has no setter. _Tstamp is written only from inside the assembly, and Remove refuses
            ' to run while it is empty.
            Return _Tstamp
        End Get
    End Property


    ''' <summary>
    ''' Resets every field to Nothing, including the three cached related objects, so the lazy
    ''' getters rebuild them on next access. The SaveAs flag and CurrentDB are not changed.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodConversaMensagem = Nothing
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _Sentido = Nothing
        _HorarioRegistro = Nothing
        _HorarioEnviada = Nothing
        _HorarioRecebida = Nothing
        _HorarioLida = Nothing
        _CodUsuarioLeitor = Nothing
        _refCodUsuarioLeitor = Nothing
        _CodUsuarioRemetente = Nothing
        _refCodUsuarioRemetente = Nothing
        _Mensagem = Nothing
        _Acao = Nothing
        _Erros = Nothing
        _MensagemUltimoErro = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Clona o objeto de mensagem mantendo campos essenciais para envio
    ''' </summary>
    Public Function Clone() As BOConversaMensagem

        ' MemberwiseClone is shallow. The cached BOChamado and BOUsuario objects are dropped from
        ' the clone, so its getters load their own instances and never reload the original's.
        Dim nova As BOConversaMensagem = MemberwiseClone()
        nova._refCodChamado = Nothing
        nova._refCodUsuarioLeitor = Nothing
        nova._refCodUsuarioRemetente = Nothing

        ' Clearing the key and timestamp makes Remove throw on the clone until it has a saved
        ' identity of its own. The message text, chamado, users, times and counters are kept.
        nova._CodConversaMensagem = Nothing
        nova._Tstamp = Nothing

        Return nova
    End Function

    Public Function Carrega(ByVal CodConversaMensagem As Guid, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBConversaMensagem.Carrega(Me, CodConversaMensagem, Trans)
        ' Only the chamado cache is cleared after loading. The user caches are kept, because their
        ' getters already compare codes and reload when the loaded codes differ.
        _refCodChamado = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Shared query. UseDB defaults to Producao on its own and does not follow any instance's
    ''' CurrentDB. OrderByAsc and nMaxReg are passed straight to DBConversaMensagem.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroConversaMensagem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal OrderByAsc As Boolean = True, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOConversaMensagem)
        Return DBConversaMensagem.CarregaArray(Filtro, nMaxReg, OrderByAsc, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Same filter as CarregaArray, but the rows come back as a DataTable instead of business
    ''' objects, with no ordering parameter.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroConversaMensagem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBConversaMensagem.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Grava dados da instância de Conversa_mensagem.
    ''' </summary>
    ''' <param name="Trans">Transação pré-existente. Informe se desejar manter a atomicidade de várias instruções.</param>
    ''' <param name="Force">define se o campo do tipo "tstamp" deve ser ignorado na instrução, forçando a atualização.</param>
    ''' <remarks></remarks>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing, Optional ByVal Force As Boolean = False)
        ' Passes the whole object to DBConversaMensagem. Force, as the summary notes, makes the
        ' timestamp be ignored for this write.
        DBConversaMensagem.Salva(Me, Trans, Force)
    End Sub

    ''' <summary>
    ''' Remove dados da instância de Conversa_mensagem.
    ''' </summary>
    ''' <param name="Trans">Transação pré-existente. Informe se desejar manter a atomicidade de várias instruções.</param>
    ''' <remarks></remarks>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both checks throw the same localized "not saved yet" message. So a message needs a key
        ' and a timestamp, as after Carrega, before it can be deleted.
        If Not _CodConversaMensagem.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCONVERSASSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCONVERSASSingular").ToLower))
        DBConversaMensagem.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Atualiza o campo TimeStamp do objeto, com base em seu valor corrente.
    ''' </summary>
    ''' <param name="Trans">Transação pré-existente. Informe se desejar manter a atomicidade de várias instruções.</param>
    ''' <remarks></remarks>
    Public Sub UpdateStamp(Optional ByVal Trans As Object = Nothing)
        ' DBConversaMensagem receives this instance and refreshes its timestamp. Trans lets that
        ' happen inside a transaction already open for other writes.
        DBConversaMensagem.UpdateStamp(Me, Trans)
    End Sub

End Class
End Namespace
