' Represents an observation on a schedule, with a type, a responsible person and a description of
' up to 1000 characters. Both constructors set a BOEscalaGeracao. The Escala and Pessoa properties
' resolve their objects from that generation's CacheEscala and CachePessoas rather than from the
' database, while the type is loaded through BOEscalaObservacaoTipo. Loading, listing, saving and
' removal go to DBEscalaObservacao, and loads and lists also receive the generation.
Imports TeldeRex

Public Class BOEscalaObservacao
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region " Declaração de Campos "

    Protected Friend _CodEscala As Integer?
    Protected Friend _refCodEscala As BOEscala

    Protected Friend _CodEscalasObservacoes As Integer?

    Protected Friend _CodObservacaoTipo As Integer?
    Protected Friend _refCodObservacaoTipo As BOEscalaObservacaoTipo

    Protected Friend _CodPessoaResponsavel As Integer?
    Protected Friend _refCodPessoaResponsavel As BOPessoa

    Protected Friend _Descricao As String

    ''' <summary>
    ''' Generation whose caches supply Escala and Pessoa. Only the constructors set it, and
    ''' ZeraObjeto does not clear it.
    ''' </summary>
    Protected Friend _theEscalaGeracao As BOEscalaGeracao

#End Region

#Region " Métodos estáticos "

    ''' <summary>
    ''' EscalaPai is passed ByRef to DBEscalaObservacao together with the filter. nMaxReg and Trans
    ''' default to 0 and Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroEscalaObservacao, ByRef EscalaPai As BOEscalaGeracao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaObservacao()
        Return DBEscalaObservacao.CarregaArray(Filtro, EscalaPai, nMaxReg, Trans)
    End Function

#End Region

#Region " Propriedades de Banco de Dados "

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#End Region

#Region " Propriedades "

    Public Property CodEscala() As Integer?
        Get
            Return _CodEscala
        End Get
        Set(ByVal value As Integer?)
            _CodEscala = value
        End Set
    End Property

    Public ReadOnly Property Escala() As BOEscala
        Get
            If _refCodEscala Is Nothing Then
                ' Resolved from the generation's CacheEscala only while nothing is cached. After
                ' that the same reference is returned even if CodEscala changes, until Carrega or
                ' ZeraObjeto clears it.
                _refCodEscala = _theEscalaGeracao.CacheEscala(_CodEscala)
            End If
            Return _refCodEscala
        End Get
    End Property


    Public Property CodEscalasObservacoes() As Integer?
        Get
            Return _CodEscalasObservacoes
        End Get
        Set(ByVal value As Integer?)
            _CodEscalasObservacoes = value
        End Set
    End Property

    Public Property CodObservacaoTipo() As Integer?
        Get
            Return _CodObservacaoTipo
        End Get
        Set(ByVal value As Integer?)
            _CodObservacaoTipo = value
        End Set
    End Property

    ''' <summary>
    ''' An existing type object is reused only when its code equals _CodObservacaoTipo. Otherwise it
    ''' is reloaded through Carrega, or replaced by an empty BOEscalaObservacaoTipo when the code is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property EscalaObservacaoTipo() As BOEscalaObservacaoTipo
        Get
            Dim bCarrega As Boolean = False
            If _refCodObservacaoTipo Is Nothing Then
                _refCodObservacaoTipo = New BOEscalaObservacaoTipo()
                _refCodObservacaoTipo.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If (Not bCarrega) And (_CodObservacaoTipo Is Nothing) Then bCarrega = True
            If (Not bCarrega) And (_refCodObservacaoTipo.CodObservacaoTipo Is Nothing) Then bCarrega = True
            If (Not bCarrega) Then
                If _refCodObservacaoTipo.CodObservacaoTipo <> _CodObservacaoTipo Then
                    bCarrega = True
                End If
            End If
            If bCarrega Then
                If _CodObservacaoTipo Is Nothing Then
                    _refCodObservacaoTipo = New BOEscalaObservacaoTipo()
                    _refCodObservacaoTipo.CurrentDB = _DefaultDB
                Else
                    _refCodObservacaoTipo.CurrentDB = _DefaultDB
                    _refCodObservacaoTipo.Carrega(CType(_CodObservacaoTipo, Integer))
                End If
            End If
            Return _refCodObservacaoTipo
        End Get
    End Property

    Public Property CodPessoaResponsavel() As Integer?
        Get
            Return _CodPessoaResponsavel
        End Get
        Set(ByVal value As Integer?)
            _CodPessoaResponsavel = value
        End Set
    End Property

    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            If _refCodPessoaResponsavel Is Nothing Then

                ' Looked up in the generation's CachePessoas by the responsible code on the first
                ' read only. No database read happens here.
                _refCodPessoaResponsavel = _theEscalaGeracao.CachePessoas(_CodPessoaResponsavel)

            End If
            Return _refCodPessoaResponsavel
        End Get
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasObservacoesColDESCRICAO"), "1000", value))
            End If
            _Descricao = value
        End Set
    End Property

#End Region

#Region " Construtores "

    ''' <summary>
    ''' Binds the observation to a generation with no schedule yet. Neither constructor is
    ''' parameterless, so one of these two arguments is always passed.
    ''' </summary>
    Public Sub New(TheEscalaGEracao As BOEscalaGeracao)
        _theEscalaGeracao = TheEscalaGEracao
    End Sub

    ''' <summary>
    ''' Takes the schedule, its code and its Geracao together. Passing Nothing leaves all three
    ''' unset.
    ''' </summary>
    Public Sub New(_TheEscalas As BOEscala)
        If _TheEscalas IsNot Nothing Then
            _refCodEscala = _TheEscalas
            _CodEscala = _TheEscalas.CodEscalas
            _theEscalaGeracao = _TheEscalas.Geracao
        End If
    End Sub

#End Region

#Region " Métodos de Instância "

    Protected Sub ZeraObjeto()
        _CodEscala = Nothing
        _refCodEscala = Nothing
        _CodEscalasObservacoes = Nothing
        _CodObservacaoTipo = Nothing
        _refCodObservacaoTipo = Nothing
        _CodPessoaResponsavel = Nothing
        _refCodPessoaResponsavel = Nothing
        _Descricao = String.Empty

    End Sub

#Region " Métodos de Acesso a Dados "

    Public Function Carrega(ByVal CodEscalasObservacoes As Integer, ByRef EscalaPai As BOEscalaGeracao, Optional ByVal Trans As Object = Nothing) As Boolean

        Carrega = DBEscalaObservacao.Carrega(Me, EscalaPai, CodEscalasObservacoes, Trans)

        ' The cached schedule, type and person are dropped after loading so the getters resolve
        ' them again from the new codes.
        _refCodEscala = Nothing
        _refCodObservacaoTipo = Nothing
        _refCodPessoaResponsavel = Nothing

    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If _CodEscala Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasObservacoesColCOD_ESCALA")))
        If _CodPessoaResponsavel Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasObservacoesColCOD_PESSOA_RESPONSAVEL")))
        ' Nothing also fails this check, because VB string equality treats it as String.Empty.
        If _Descricao = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasObservacoesColDESCRICAO")))

        DBEscalaObservacao.Salva(Me, Trans)

    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        If _CodEscalasObservacoes Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_OBSERVACOESSingular").ToLower))

        DBEscalaObservacao.Remove(Me, Trans)

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Reading EscalaObservacaoTipo may load the type first. Its description and this description
    ''' are joined with " - ", so "A" and "B" give "A - B".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.EscalaObservacaoTipo.Descricao & " - " & Me.Descricao
    End Function
End Class
