''' <summary>
''' Represents one prescription row: nullable foreign-key codes, two quantities, a Tstamp and a Uid,
''' plus lazy getters that turn each code into a loaded related object. Loading and persistence go
''' through DBPrescricao; this class checks required fields before Salva and the key before Remove.
''' A second constructor copies a BOProtocoloPrescricao into a new, unsaved prescription, which
''' still needs CodPrescricaoProcedimento before it can be saved. Each reference getter keeps its
''' loaded object in a _ref field and reuses it until the code it was loaded for no longer matches.
''' </summary>
Public Class BOPrescricao

    'Variaveis internas para as propriedades da tabela
    Protected Friend _CodApresentacao As Int32?
    ''' <summary>
    ''' Cache for the Apresentacao getter. It is filled lazily and reused only while its own
    ''' CodApresentacao equals _CodApresentacao.
    ''' </summary>
    Protected Friend _refCodApresentacao As BOApresentacao
    Protected Friend _CodMt As Int32?
    ''' <summary>
    ''' _refCodMt and _refCodMtOrigem are both BOMaterialTipo, but they cache separate objects for
    ''' the two separate codes.
    ''' </summary>
    Protected Friend _refCodMt As BOMaterialTipo
    Protected Friend _CodMtOrigem As Int32?
    Protected Friend _refCodMtOrigem As BOMaterialTipo
    Protected Friend _CodMtp As Int32?
    Protected Friend _refCodMtp As BOMaterialTipoPrimario
    Protected Friend _CodPrescricao As Int32?
    Protected Friend _CodPrescricaoProcedimento As Int32?
    Protected Friend _CodUm As Int32?
    Protected Friend _refCodUm As BOUnidadeMetrica
    Protected Friend _CodUmPrescricao As Int32?
    Protected Friend _refCodUmPrescricao As BOUnidadeMetrica
    Protected Friend _Quantidade As Decimal?
    Protected Friend _QuantidadePrescrita As Decimal?
    Protected Friend _Tstamp As Int32?
    Protected Friend _Uid As String

#Region "Propriedades"

    Public Property CodApresentacao() As Int32?
        Get
            Return _CodApresentacao
        End Get
        Set(ByVal value As Int32?)
            _CodApresentacao = value
        End Set
    End Property

    ''' <summary>
    ''' Traced example: with _CodApresentacao = 5 and a cached object whose CodApresentacao is 5,
    ''' the cache is returned with no query. After CodApresentacao is set to 8, the comparison 5
    ''' &lt;&gt; 8 forces a reload. An empty cache is first filled with a new object, which is then
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property Apresentacao() As BOApresentacao
        Get
            Dim recarrega As Boolean = False
            If _refCodApresentacao Is Nothing Then
                _refCodApresentacao = New BOApresentacao
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodApresentacao.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodApresentacao.CodApresentacao.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodApresentacao.CodApresentacao.Value <> _CodApresentacao.Value Then recarrega = True
            End If
            If recarrega Then
                ' When the code is Nothing, a fresh empty BOApresentacao replaces the cache on
                ' every read, so changes made to the returned object are lost between reads.
                If Not _CodApresentacao.HasValue Then
                    _refCodApresentacao = New BOApresentacao
                Else
                    ' Carrega fills the existing cached instance in place, so a reference handed
                    ' out earlier sees the newly loaded data.
                    _refCodApresentacao.Carrega(_CodApresentacao.Value)
                End If
            End If
            Return _refCodApresentacao
        End Get
    End Property

    Public Property CodMt() As Int32?
        Get
            Return _CodMt
        End Get
        Set(ByVal value As Int32?)
            _CodMt = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same cache-and-compare logic as Apresentacao, comparing _CodMt with the cached
    ''' object's CodMt.
    ''' </summary>
    Public ReadOnly Property MaterialTipo() As BOMaterialTipo
        Get
            Dim recarrega As Boolean = False
            If _refCodMt Is Nothing Then
                _refCodMt = New BOMaterialTipo
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodMt.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodMt.CodMt.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodMt.CodMt.Value <> _CodMt.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodMt.HasValue Then
                    _refCodMt = New BOMaterialTipo
                Else
                    _refCodMt.Carrega(_CodMt.Value)
                End If
            End If
            Return _refCodMt
        End Get
    End Property

    Public Property CodMtOrigem() As Int32?
        Get
            Return _CodMtOrigem
        End Get
        Set(ByVal value As Int32?)
            _CodMtOrigem = value
        End Set
    End Property

    ''' <summary>
    ''' The origin material type has its own cache, separate from MaterialTipo. When CodMt and
    ''' CodMtOrigem are equal, each getter still loads its own copy once.
    ''' </summary>
    Public ReadOnly Property MaterialTipoOrigem() As BOMaterialTipo
        Get
            Dim recarrega As Boolean = False
            If _refCodMtOrigem Is Nothing Then
                _refCodMtOrigem = New BOMaterialTipo
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodMtOrigem.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodMtOrigem.CodMt.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodMtOrigem.CodMt.Value <> _CodMtOrigem.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodMtOrigem.HasValue Then
                    _refCodMtOrigem = New BOMaterialTipo
                Else
                    _refCodMtOrigem.Carrega(_CodMtOrigem.Value)
                End If
            End If
            Return _refCodMtOrigem
        End Get
    End Property

    Public Property CodMtp() As Int32?
        Get
            Return _CodMtp
        End Get
        Set(ByVal value As Int32?)
            _CodMtp = value
        End Set
    End Property

    ''' <summary>
    ''' Compares _CodMtp with BOMaterialTipoPrimario.CodMtp and follows the same reload rules as the
    ''' other reference getters.
    ''' </summary>
    Public ReadOnly Property MaterialTipoPrimario() As BOMaterialTipoPrimario
        Get
            Dim recarrega As Boolean = False
            If _refCodMtp Is Nothing Then
                _refCodMtp = New BOMaterialTipoPrimario
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodMtp.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodMtp.CodMtp.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodMtp.CodMtp.Value <> _CodMtp.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodMtp.HasValue Then
                    _refCodMtp = New BOMaterialTipoPrimario
                Else
                    _refCodMtp.Carrega(_CodMtp.Value)
                End If
            End If
            Return _refCodMtp
        End Get
    End Property

    Public Property CodPrescricao() As Int32?
        Get
            Return _CodPrescricao
        End Get
        Set(ByVal value As Int32?)
            _CodPrescricao = value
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

    Public Property CodUm() As Int32?
        Get
            Return _CodUm
        End Get
        Set(ByVal value As Int32?)
            _CodUm = value
        End Set
    End Property

    ''' <summary>
    ''' Both unit getters load a BOUnidadeMetrica, but from different codes: CodUm here, and
    ''' CodUmPrescricao in UnidadeMetricaPrescricao, each with its own cache.
    ''' </summary>
    Public ReadOnly Property UnidadeMetrica() As BOUnidadeMetrica
        Get
            Dim recarrega As Boolean = False
            If _refCodUm Is Nothing Then
                _refCodUm = New BOUnidadeMetrica
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodUm.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodUm.CodUm.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodUm.CodUm.Value <> _CodUm.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodUm.HasValue Then
                    _refCodUm = New BOUnidadeMetrica
                Else
                    _refCodUm.Carrega(_CodUm.Value)
                End If
            End If
            Return _refCodUm
        End Get
    End Property

    Public Property CodUmPrescricao() As Int32?
        Get
            Return _CodUmPrescricao
        End Get
        Set(ByVal value As Int32?)
            _CodUmPrescricao = value
        End Set
    End Property

    Public ReadOnly Property UnidadeMetricaPrescricao() As BOUnidadeMetrica
        Get
            Dim recarrega As Boolean = False
            If _refCodUmPrescricao Is Nothing Then
                _refCodUmPrescricao = New BOUnidadeMetrica
                recarrega = True
            End If
            If Not recarrega Then
                If Not _CodUmPrescricao.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If Not _refCodUmPrescricao.CodUm.HasValue Then recarrega = True
            End If
            If Not recarrega Then
                If _refCodUmPrescricao.CodUm.Value <> _CodUmPrescricao.Value Then recarrega = True
            End If
            If recarrega Then
                If Not _CodUmPrescricao.HasValue Then
                    _refCodUmPrescricao = New BOUnidadeMetrica
                Else
                    _refCodUmPrescricao.Carrega(_CodUmPrescricao.Value)
                End If
            End If
            Return _refCodUmPrescricao
        End Get
    End Property

    Public Property Quantidade() As Decimal?
        Get
            Return _Quantidade
        End Get
        Set(ByVal value As Decimal?)
            _Quantidade = value
        End Set
    End Property

    Public Property QuantidadePrescrita() As Decimal?
        Get
            Return _QuantidadePrescrita
        End Get
        Set(ByVal value As Decimal?)
            _QuantidadePrescrita = value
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
            ' The limit is 36 characters, and a 37-character value throws with the value quoted in
            ' the message. Nothing is accepted and clears the field.
            If value IsNot Nothing AndAlso value.Length > 36 Then
                Throw New System.ApplicationException(String.Format("Uid só pode aceitar valores de até 36 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Uid = value
        End Set
    End Property

#End Region

    Public Sub New()
        'não remova este construtor
    End Sub

    ''' <summary>
    ''' Copies only codes and quantities from the protocol item. The protocol's QuantidadeSugerida
    ''' becomes QuantidadePrescrita, while Quantidade is copied as is. CodPrescricao,
    ''' CodPrescricaoProcedimento, CodMtOrigem, Tstamp and Uid stay Nothing, so the caller must at
    ''' least set CodPrescricaoProcedimento before Salva.
    ''' </summary>
    Public Sub New(ByVal prescricao As BOProtocoloPrescricao)
        CodApresentacao = prescricao.CodApresentacao
        CodMt = prescricao.CodMt
        CodMtp = prescricao.CodMtp
        CodUm = prescricao.CodUm
        CodUmPrescricao = prescricao.CodUmPrescricao
        QuantidadePrescrita = prescricao.QuantidadeSugerida
        Quantidade = prescricao.Quantidade
    End Sub

    ''' <summary>
    ''' Resets each code together with its cached reference, so no stale related object survives
    ''' into the next load.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodApresentacao = Nothing
        _refCodApresentacao = Nothing
        _CodMt = Nothing
        _refCodMt = Nothing
        _CodMtOrigem = Nothing
        _refCodMtOrigem = Nothing
        _CodMtp = Nothing
        _refCodMtp = Nothing
        _CodPrescricao = Nothing
        _CodPrescricaoProcedimento = Nothing
        _CodUm = Nothing
        _refCodUm = Nothing
        _CodUmPrescricao = Nothing
        _refCodUmPrescricao = Nothing
        _Quantidade = Nothing
        _QuantidadePrescrita = Nothing
        _Tstamp = Nothing
        _Uid = Nothing
    End Sub

    Public Function Carrega(ByVal CodPrescricao As Int32, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBPrescricao.Carrega(Me, CodPrescricao, Opcoes)
    End Function

    ''' <summary>
    ''' Passes the filter straight to DBPrescricao and returns its answer unchanged.
    ''' </summary>
    Public Shared Function Existe(ByVal Filtro As FiltroPrescricao, _
                             Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBPrescricao.Existe(Filtro, Opcoes)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricao, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing, _
                            Optional ByVal MaxReg As Integer = 0) As BOPrescricao()
        Return DBPrescricao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBPrescricao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' The checks run in this order, and the first missing value throws before any database work.
    ''' CodMt, CodMtOrigem, CodApresentacao and CodMtp are not required here. For example, a
    ''' protocol-built object with no CodPrescricaoProcedimento fails the first check even when
    ''' every other field is set.
    ''' </summary>
    Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
        'Valida campos que não podem ser nulos no banco de dados.
        If Not _CodPrescricaoProcedimento.HasValue Then
            Throw New System.ApplicationException("Cod Prescricao Procedimento: Campo obrigatório não preenchido.")
        End If
        If Not _CodUm.HasValue Then
            Throw New System.ApplicationException("Unidade Metrica : Campo obrigatório não preenchido.")
        End If
        ' This check uses the same message text as the CodUm check, so the message alone does not
        ' say which of the two unit codes is missing.
        If Not _CodUmPrescricao.HasValue Then
            Throw New System.ApplicationException("Unidade Metrica : Campo obrigatório não preenchido.")
        End If
        If Not _Quantidade.HasValue Then
            Throw New System.ApplicationException("Quantidade: Campo obrigatório não preenchido.")
        End If
        If Not _QuantidadePrescrita.HasValue Then
            Throw New System.ApplicationException("Quantidade Prescrita: Campo obrigatório não preenchido.")
        End If
        'Rotinas de INSERT/UPDATE alteradas para herdar transação.
        DBPrescricao.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' CodPrescricao is treated as the key: an object without it is taken as never saved and is
    ''' refused.
    ''' </summary>
    Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
        'Validação da chave
        If Not _CodPrescricao.HasValue Then
            Throw New System.ApplicationException("Este prescricao ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBPrescricao.Remove(Me, Opcoes)
    End Sub

End Class
