''' <summary>
''' Represents one prescribed procedure for a patient, with a lazily loaded procedure type,
''' free-text notes, a Uid and a Lido date-time, and hands all database work to
''' DBPrescricaoProcedimento. Salva needs CodPaciente and CodProcedimentoTipo, Remove needs
''' CodPrescricaoProcedimento, and UpdateLido forwards the whole object. The constructor taking a
''' BOProtocoloProcedimento seeds the conduct, type and notes from a protocol item, and the patient
''' code must still be set before saving. BOPrescricao rows point at this record through their
''' CodPrescricaoProcedimento.
''' </summary>
Public Class BOPrescricaoProcedimento

    'Variaveis internas para as propriedades da tabela
    Protected Friend _CodConduta As Int32?
    Protected Friend _CodDecisao As Int32?
    Protected Friend _CodEquipe As Int32?
    Protected Friend _CodPaciente As Int32?
    Protected Friend _CodPrescricaoProcedimento As Int32?
    Protected Friend _CodProcedimentoTipo As Int32?
    ''' <summary>
    ''' Cache for ProcedimentoTipo, reused only while its CodProcedimentoTipo equals
    ''' _CodProcedimentoTipo.
    ''' </summary>
    Protected Friend _refCodProcedimentoTipo As BOProcedimentoTipo
    Protected Friend _Observacoes As String
    Protected Friend _Tstamp As Int32?
    Protected Friend _Uid As String
    Protected Friend _Lido As DateTime?

#Region "Propriedades"

    Public Property CodConduta() As Int32?
        Get
            Return _CodConduta
        End Get
        Set(ByVal value As Int32?)
            _CodConduta = value
        End Set
    End Property

    Public Property CodDecisao() As Int32?
        Get
            Return _CodDecisao
        End Get
        Set(ByVal value As Int32?)
            _CodDecisao = value
        End Set
    End Property

    Public Property CodEquipe() As Int32?
        Get
            Return _CodEquipe
        End Get
        Set(ByVal value As Int32?)
            _CodEquipe = value
        End Set
    End Property

    Public Property CodPaciente() As Int32?
        Get
            Return _CodPaciente
        End Get
        Set(ByVal value As Int32?)
            _CodPaciente = value
        End Set
    End Property

    Public Property CodPrescricaoProcedimento() As Int32?
        Get
            Return _CodPrescricaoProcedimento
        End Get
        Set(ByVal value As Int32?)
            _CodPrescricaoProcedimento = value
        End Set
    End Property

    Public Property CodProcedimentoTipo() As Int32?
        Get
            Return _CodProcedimentoTipo
        End Get
        Set(ByVal value As Int32?)
            _CodProcedimentoTipo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached type when the codes match: with code 3 cached as 3, no query is made.
    ''' Changing the code to 4 triggers Carrega(4) into the same instance. An unset code yields a
    ''' new empty object on every read.
    ''' </summary>
    Public ReadOnly Property ProcedimentoTipo() As BOProcedimentoTipo
        Get
            Dim recarrega As Boolean = False
            If _refCodProcedimentoTipo Is Nothing Then
                _refCodProcedimentoTipo = New BOProcedimentoTipo
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodProcedimentoTipo.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodProcedimentoTipo.CodProcedimentoTipo.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodProcedimentoTipo.CodProcedimentoTipo.Value <> _CodProcedimentoTipo.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodProcedimentoTipo.HasValue Then
                    _refCodProcedimentoTipo = New BOProcedimentoTipo
                Else
                    _refCodProcedimentoTipo.Carrega(_CodProcedimentoTipo.Value)
                End If
            End If
            Return _refCodProcedimentoTipo
        End Get
    End Property

    Public Property Observacoes() As String
        Get
            Return _Observacoes
        End Get
        Set(ByVal value As String)
            ' The limit is 500 characters. A 501-character value throws, and the message repeats
            ' the full rejected value.
            If value.Length > 500 Then
                Throw New System.ApplicationException(String.Format("Observacoes só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Observacoes = value
        End Set
    End Property

    Public Property Tstamp() As Int32?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Int32?)
            _Tstamp = value
        End Set
    End Property

    Public Property Uid() As String
        Get
            Return _Uid
        End Get
        Set(ByVal value As String)
            ' The limit is 36 characters. A longer value throws, with the value quoted in the
            ' message.
            If value.Length > 36 Then
                Throw New System.ApplicationException(String.Format("Uid só pode aceitar valores de até 36 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Uid = value
        End Set
    End Property

    Public Property Lido() As DateTime?
        Get
            Return _Lido
        End Get
        Set(ByVal value As DateTime?)
            _Lido = value
        End Set
    End Property

#End Region

    Public Sub New()
        'não remova este construtor
    End Sub

    ''' <summary>
    ''' The values go through the property setters, so a protocol note over 500 characters makes
    ''' construction throw. CodPaciente stays Nothing, so Salva refuses this object until the
    ''' patient is set.
    ''' </summary>
    Public Sub New(ByVal procedimento As BOProtocoloProcedimento)
        CodConduta = procedimento.CodConduta
        CodProcedimentoTipo = procedimento.CodProcedimentoTipo
        Observacoes = procedimento.Observacoes
    End Sub

    ''' <summary>
    ''' Observacoes is reset to an empty string rather than Nothing, unlike the other fields reset
    ''' here.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodConduta = Nothing
        _CodDecisao = Nothing
        _CodEquipe = Nothing
        _CodPaciente = Nothing
        _CodPrescricaoProcedimento = Nothing
        _CodProcedimentoTipo = Nothing
        _refCodProcedimentoTipo = Nothing
        _Observacoes = String.Empty
        _Tstamp = Nothing
        _Lido = Nothing
    End Sub

    Public Function Carrega(ByVal CodPrescricaoProcedimento As Int32, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBPrescricaoProcedimento.Carrega(Me, CodPrescricaoProcedimento, Opcoes)
    End Function

    Public Shared Function Existe(ByVal Filtro As FiltroPrescricaoProcedimento, _
                             Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBPrescricaoProcedimento.Existe(Filtro, Opcoes)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoProcedimento, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing, _
                            Optional ByVal MaxReg As Integer = 0) As BOPrescricaoProcedimento()
        Return DBPrescricaoProcedimento.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBPrescricaoProcedimento.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Forwards the whole object with no checks of its own; what gets written is decided in
    ''' DBPrescricaoProcedimento.
    ''' </summary>
    Public Sub UpdateLido(Optional ByVal Opcoes As BOOpcoes = Nothing)
        DBPrescricaoProcedimento.UpdateLido(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Checks the patient first and then the procedure type; the first missing one throws before
    ''' any database call.
    ''' </summary>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        'Valida campos que não podem ser nulos no banco de dados.
        If Not _CodPaciente.HasValue Then
            Throw New System.ApplicationException("Cod Paciente: Campo obrigatório não preenchido.")
        End If
        If Not _CodProcedimentoTipo.HasValue Then
            Throw New System.ApplicationException("Procedimento Tipo : Campo obrigatório não preenchido.")
        End If
        'Rotinas de INSERT/UPDATE alteradas para herdar transação.
        DBPrescricaoProcedimento.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' CodPrescricaoProcedimento is the key; without it the record is taken as never saved and is
    ''' refused.
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        'Validação da chave
        If Not _CodPrescricaoProcedimento.HasValue Then
            Throw New System.ApplicationException("Esta prescrição de procedimento ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBPrescricaoProcedimento.Remove(Me, Opcoes)
    End Sub

End Class
