' Holds one item linked to a protocol procedure, with two quantities, two measurement-unit keys
' and optional keys for a presentation, a material type and a primary material type. Each foreign
' key has a read-only property that returns a matching business object, cached in a _ref field.
' That object is loaded through its own Carrega only when the cache is missing or its key no
' longer matches. Key setters never touch the cache; the getter's key comparison keeps the two in
' step. Loading, listing, existence checks, saving and removal go to DBProtocoloPrescricao, after
' Salva checks four required fields.
Imports System.Data.SqlClient
Imports System.Data.OleDb


Public Class BOProtocoloPrescricao
    '==============================================================================
    'Atributos para otimização
    '==============================================================================
    Protected Friend _Clone As BOProtocoloPrescricao
    '==============================================================================
    'Atributos estruturais para o banco de dados...
    '==============================================================================
    Protected Friend _CodApresentacao As Nullable(Of Int32)
    ''' <summary>
    ''' Cache for the object looked up from _CodApresentacao; it can still hold the record for an
    ''' older key until Apresentacao is read again.
    ''' </summary>
    Protected Friend _refCodApresentacao As BOApresentacao
    Protected Friend _CodMt As Nullable(Of Int32)
    Protected Friend _refCodMt As BOMaterialTipo
    Protected Friend _CodMtp As Nullable(Of Int32)
    Protected Friend _refCodMtp As BOMaterialTipoPrimario
    Protected Friend _CodProtocoloProcedimento As Nullable(Of Int32)
    Protected Friend _refCodProtocoloProcedimento As BOProtocoloProcedimento
    Protected Friend _CodProtocoloPrescricao As Nullable(Of Int32)
    Protected Friend _CodUm As Nullable(Of Int32)
    Protected Friend _refCodUm As BOUnidadeMetrica
    Protected Friend _CodUmPrescricao As Nullable(Of Int32)
    Protected Friend _refCodUmPrescricao As BOUnidadeMetrica
    Protected Friend _Quantidade As Nullable(Of Decimal)
    Protected Friend _QuantidadeSugerida As Nullable(Of Decimal)
    Protected Friend _Tstamp As Nullable(Of Int32)
    '==============================================================================
    'Construtores...
    '==============================================================================
    Public Sub New()

    End Sub
    '==============================================================================
    'Propriedades públicas...
    '==============================================================================

    Public Property CodApresentacao() As Nullable(Of Int32)
        Get
            Return _CodApresentacao
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodApresentacao = Value
        End Set
    End Property
    ''' <summary>
    ''' Reloads when the cache is Nothing, when either key is unset, or when the two keys differ;
    ''' otherwise the cached object is returned with no load. With _CodApresentacao = 7 and a cached
    ''' CodApresentacao of 7, nothing is loaded. After CodApresentacao is set to 9, the next read
    ''' calls Carrega(9) on the same cached object.
    ''' </summary>
    Public ReadOnly Property Apresentacao() As BOApresentacao
        Get
            Dim bAtualiza As Boolean = False
            If _refCodApresentacao Is Nothing Then
                _refCodApresentacao = New BOApresentacao()
                bAtualiza = True
            End If
            ' And evaluates both sides here, which does no harm because HasValue cannot throw; by
            ' this point _refCodApresentacao is never Nothing, thanks to the block above.
            If (Not bAtualiza) And (Not _CodApresentacao.HasValue) Then bAtualiza = True
            If (Not bAtualiza) And (Not _refCodApresentacao.CodApresentacao.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                ' Reached only when both keys have values, so neither .Value can throw.
                If _refCodApresentacao.CodApresentacao.Value <> _CodApresentacao.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                ' With no key, a fresh empty object replaces the cache instead of attempting a
                ' load.
                If Not _CodApresentacao.HasValue Then
                    _refCodApresentacao = New BOApresentacao()
                Else
                    ' The Boolean from Carrega is discarded, so a key with no matching row still
                    ' returns the cached object in whatever state Carrega leaves it.
                    _refCodApresentacao.Carrega(_CodApresentacao.Value)
                End If
            End If
            Return _refCodApresentacao
        End Get
    End Property
    Public Property CodMt() As Nullable(Of Int32)
        Get
            Return _CodMt
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodMt = Value
        End Set
    End Property
    ''' <summary>
    ''' Same cache-and-reload rule as Apresentacao, comparing the cached object's CodMt with _CodMt.
    ''' </summary>
    Public ReadOnly Property MaterialTipo() As BOMaterialTipo
        Get
            Dim bAtualiza As Boolean = False
            If _refCodMt Is Nothing Then
                _refCodMt = New BOMaterialTipo()
                bAtualiza = True
            End If
            If (Not bAtualiza) And (Not _CodMt.HasValue) Then bAtualiza = True
            If (Not bAtualiza) And (Not _refCodMt.CodMt.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                If _refCodMt.CodMt.Value <> _CodMt.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                If Not _CodMt.HasValue Then
                    _refCodMt = New BOMaterialTipo()
                Else
                    _refCodMt.Carrega(_CodMt.Value)
                End If
            End If
            Return _refCodMt
        End Get
    End Property
    Public Property CodMtp() As Nullable(Of Int32)
        Get
            Return _CodMtp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodMtp = Value
        End Set
    End Property
    ''' <summary>
    ''' Same rule again, keyed by _CodMtp against the cached object's CodMtp.
    ''' </summary>
    Public ReadOnly Property MaterialTipoPrimario() As BOMaterialTipoPrimario
        Get
            Dim bAtualiza As Boolean = False
            If _refCodMtp Is Nothing Then
                _refCodMtp = New BOMaterialTipoPrimario()
                bAtualiza = True
            End If
            If (Not bAtualiza) And (Not _CodMtp.HasValue) Then bAtualiza = True
            If (Not bAtualiza) And (Not _refCodMtp.CodMtp.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                If _refCodMtp.CodMtp.Value <> _CodMtp.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                If Not _CodMtp.HasValue Then
                    _refCodMtp = New BOMaterialTipoPrimario()
                Else
                    _refCodMtp.Carrega(_CodMtp.Value)
                End If
            End If
            Return _refCodMtp
        End Get
    End Property
    Public Property CodProtocoloProcedimento() As Nullable(Of Int32)
        Get
            Return _CodProtocoloProcedimento
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodProtocoloProcedimento = Value
        End Set
    End Property
    ''' <summary>
    ''' Same rule for the procedure reference, which Salva requires to have a key.
    ''' </summary>
    Public ReadOnly Property ProtocoloProcedimento() As BOProtocoloProcedimento
        Get
            Dim bAtualiza As Boolean = False
            If _refCodProtocoloProcedimento Is Nothing Then
                _refCodProtocoloProcedimento = New BOProtocoloProcedimento()
                bAtualiza = True
            End If
            If (Not bAtualiza) And (Not _CodProtocoloProcedimento.HasValue) Then bAtualiza = True
            If (Not bAtualiza) And (Not _refCodProtocoloProcedimento.CodProtocoloProcedimento.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                If _refCodProtocoloProcedimento.CodProtocoloProcedimento.Value <> _CodProtocoloProcedimento.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                If Not _CodProtocoloProcedimento.HasValue Then
                    _refCodProtocoloProcedimento = New BOProtocoloProcedimento()
                Else
                    _refCodProtocoloProcedimento.Carrega(_CodProtocoloProcedimento.Value)
                End If
            End If
            Return _refCodProtocoloProcedimento
        End Get
    End Property
    Public Property CodProtocoloPrescricao() As Nullable(Of Int32)
        Get
            Return _CodProtocoloPrescricao
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodProtocoloPrescricao = Value
        End Set
    End Property
    Public Property CodUm() As Nullable(Of Int32)
        Get
            Return _CodUm
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodUm = Value
        End Set
    End Property
    ''' <summary>
    ''' Same rule, comparing the cached unit's CodUm with _CodUm.
    ''' </summary>
    Public ReadOnly Property UnidadeMetrica() As BOUnidadeMetrica
        Get
            Dim bAtualiza As Boolean = False
            If _refCodUm Is Nothing Then
                _refCodUm = New BOUnidadeMetrica()
                bAtualiza = True
            End If
            If (Not bAtualiza) And (Not _CodUm.HasValue) Then bAtualiza = True
            If (Not bAtualiza) And (Not _refCodUm.CodUm.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                If _refCodUm.CodUm.Value <> _CodUm.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                If Not _CodUm.HasValue Then
                    _refCodUm = New BOUnidadeMetrica()
                Else
                    _refCodUm.Carrega(_CodUm.Value)
                End If
            End If
            Return _refCodUm
        End Get
    End Property
    Public Property CodUmPrescricao() As Nullable(Of Int32)
        Get
            Return _CodUmPrescricao
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodUmPrescricao = Value
        End Set
    End Property
    ''' <summary>
    ''' Keeps a second BOUnidadeMetrica cache, separate from UnidadeMetrica, and compares its CodUm
    ''' with _CodUmPrescricao, so the two unit keys can refer to different units without evicting
    ''' each other. When both keys are equal, each cache still loads its own copy.
    ''' </summary>
    Public ReadOnly Property UnidadeMetricaPrescricao() As BOUnidadeMetrica
        Get
            Dim bAtualiza As Boolean = False
            If _refCodUmPrescricao Is Nothing Then
                _refCodUmPrescricao = New BOUnidadeMetrica()
                bAtualiza = True
            End If
            If (Not bAtualiza) And (Not _CodUmPrescricao.HasValue) Then bAtualiza = True
            ' The cached unit's key property is CodUm even here, because the cache holds the same
            ' BOUnidadeMetrica type as UnidadeMetrica.
            If (Not bAtualiza) And (Not _refCodUmPrescricao.CodUm.HasValue) Then bAtualiza = True
            If (Not bAtualiza) Then
                If _refCodUmPrescricao.CodUm.Value <> _CodUmPrescricao.Value Then bAtualiza = True
            End If
            If bAtualiza Then
                If Not _CodUmPrescricao.HasValue Then
                    _refCodUmPrescricao = New BOUnidadeMetrica()
                Else
                    _refCodUmPrescricao.Carrega(_CodUmPrescricao.Value)
                End If
            End If
            Return _refCodUmPrescricao
        End Get
    End Property
    Public Property Quantidade() As Nullable(Of Decimal)
        Get
            Return _Quantidade
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            _Quantidade = Value
        End Set
    End Property
    Public Property QuantidadeSugerida() As Nullable(Of Decimal)
        Get
            Return _QuantidadeSugerida
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            _QuantidadeSugerida = Value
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
    '==============================================================================
    'Métodos públicos...
    '==============================================================================
    Protected Sub ZeraObjeto()
        ' Each key is cleared together with its cached object, so the next read of any reference
        ' property starts from a new empty object rather than a stale one.
        _CodApresentacao = Nothing
        _refCodApresentacao = Nothing
        _CodMt = Nothing
        _refCodMt = Nothing
        _CodMtp = Nothing
        _refCodMtp = Nothing
        _CodProtocoloProcedimento = Nothing
        _refCodProtocoloProcedimento = Nothing
        _CodProtocoloPrescricao = Nothing
        _CodUm = Nothing
        _refCodUm = Nothing
        _CodUmPrescricao = Nothing
        _refCodUmPrescricao = Nothing
        _Quantidade = Nothing
        _QuantidadeSugerida = Nothing
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub

    ''' <summary>
    ''' Loads by the given key and returns the data-access Boolean. Cached reference objects are not
    ''' cleared here, but each reference property rechecks its key on its next read.
    ''' </summary>
    Public Function Carrega(ByVal CodProtocoloPrescricao As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProtocoloPrescricao.Carrega(Me, CodProtocoloPrescricao, Opcoes)
    End Function

    ''' <summary>
    ''' Answers whether any record matches Filtro by returning the data-access Boolean, without
    ''' loading anything into an instance.
    ''' </summary>
    Public Shared Function Existe(ByVal Filtro As FiltroProtocoloPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProtocoloPrescricao.Existe(Filtro, Opcoes)
    End Function

    ''' <summary>
    ''' MaxReg defaults to 0 and is forwarded with the filter and options unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloPrescricao()
        Return DBProtocoloPrescricao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBProtocoloPrescricao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Required fields are checked in this order, and the first unset one throws. With CodUm
        ' and Quantidade both unset, only the Unidade Metrica message appears. CodApresentacao,
        ' CodMt, CodMtp, QuantidadeSugerida and the record's own key are not required here.
        If Not _CodProtocoloProcedimento.HasValue Then Throw New ApplicationException("Protocolo Procedimento : Campo obrigatório não preenchido.")
        If Not _CodUm.HasValue Then Throw New ApplicationException("Unidade Metrica : Campo obrigatório não preenchido.")
        If Not _CodUmPrescricao.HasValue Then Throw New ApplicationException("Unidade Metrica Prescrição : Campo obrigatório não preenchido.")
        If Not _Quantidade.HasValue Then Throw New ApplicationException("Quantidade: Campo obrigatório não preenchido.")
        DBProtocoloPrescricao.Salva(Me, Opcoes)
    End Sub
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Removal depends only on the record's own key, not on the fields Salva requires.
        If Not _CodProtocoloPrescricao.HasValue Then Throw New ApplicationException("Este protocoloprescricao ainda não foi salvo no banco de dados para poder ser removido.")
        DBProtocoloPrescricao.Remove(Me, Opcoes)
    End Sub
End Class
