' Represents one allocation of a person to a scale, optionally with a person in training, for a
' scale generation. It keeps nullable integer keys beside lazily resolved BOEscala and BOPessoa
' references, which are fetched from the caches of the owning BOEscalaGeracao. Loading, saving,
' bulk saving and removal are passed to shared DBEscalaAlocacao methods. Salva checks the scale
' and person keys first, and Remove checks the allocation key first.
Imports TeldeRex

Public Class BOEscalaAlocacao

    ''' <summary>
    ''' Starts as Producao and is read and written only through CurrentDB.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region "Campos"
    Protected Friend _CodEscalas As Nullable(Of Integer)
    ''' <summary>
    ''' Cached scale for _CodEscalas. Carrega and ZeraObjeto set it to Nothing so that the Escala
    ''' property looks it up again.
    ''' </summary>
    Protected Friend _refCodEscalas As BOEscala
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodEscalas() As Nullable(Of Integer)
        Get
            Return _CodEscalas
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodEscalas = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the cached reference if one exists. Otherwise it returns Nothing when there is no
    ''' key, or fetches the scale from the generation's CacheEscala and keeps it. Setting CodEscalas
    ''' later does not clear the cached reference.
    ''' </summary>
    Public ReadOnly Property Escala() As BOEscala
        Get
            If _refCodEscalas Is Nothing Then
                If Not _CodEscalas.HasValue Then Return Nothing
                _refCodEscalas = _theEscalaGeneration.CacheEscala(_CodEscalas)
            End If
            Return _refCodEscalas
        End Get
    End Property

    Protected Friend _CodEscalasAlocacao As Nullable(Of Integer)

    Public Property CodEscalasAlocacao() As Nullable(Of Integer)
        Get
            Return _CodEscalasAlocacao
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodEscalasAlocacao = Value
        End Set
    End Property
    Protected Friend _CodPessoa As Nullable(Of Integer)
    Protected Friend _refCodPessoa As BOPessoa
    Public Property CodPessoa() As Nullable(Of Integer)
        Get
            Return _CodPessoa
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPessoa = Value
        End Set
    End Property
    Protected Friend _CodPessoaEmTreinamento As Nullable(Of Integer)
    Protected Friend _CodEscalaAbreviatura As Nullable(Of Integer)
    Public Property CodPessoaEmTreinamento() As Nullable(Of Integer)
        Get
            Return _CodPessoaEmTreinamento
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPessoaEmTreinamento = Value
        End Set
    End Property
    Public Property CodEscalaAbreviatura() As Nullable(Of Integer)
        Get
            Return _CodEscalaAbreviatura
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodEscalaAbreviatura = Value
        End Set
    End Property
    Protected Friend _refCodPessoaEmTreinamento As BOPessoa
    ''' <summary>
    ''' The getter resolves lazily through CachePessoas. The setter keeps the key in step with the
    ''' object: Nothing clears CodPessoaEmTreinamento, and any other person copies its CodPessoa.
    ''' </summary>
    Public Property PessoaEmTreinamento As BOPessoa
        Get
            If _refCodPessoaEmTreinamento Is Nothing Then
                If Not CodPessoaEmTreinamento.HasValue Then Return Nothing
                _refCodPessoaEmTreinamento = _theEscalaGeneration.CachePessoas(CodPessoaEmTreinamento.Value)
            End If
            Return _refCodPessoaEmTreinamento
        End Get
        Set(value As BOPessoa)
            _refCodPessoaEmTreinamento = value
            If value Is Nothing Then Me.CodPessoaEmTreinamento = Nothing Else Me.CodPessoaEmTreinamento = value.CodPessoa
        End Set
    End Property

    ''' <summary>
    ''' Uses the same lazy lookup as Escala, but through the generation's CachePessoas with
    ''' CodPessoa.
    ''' </summary>
    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            If _refCodPessoa Is Nothing Then
                If Not CodPessoa.HasValue Then Return Nothing
                _refCodPessoa = _theEscalaGeneration.CachePessoas(CodPessoa.Value)
            End If
            Return _refCodPessoa
        End Get
    End Property
    Protected Friend _Descricao As String

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            ' Accepts up to 1000 characters. A 1001-character value throws an ApplicationException
            ' whose localized message carries the column label, the limit "1000" and the rejected
            ' value.
            If Value.Length > 1000 Then _
               Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEscalasAlocacoesColDESCRICAO"), "1000", Value))

            _Descricao = Value
        End Set
    End Property
    ''' <summary>
    ''' The owning generation, whose caches every lazy getter uses. Only the single-argument
    ''' constructor assigns it.
    ''' </summary>
    Protected Friend _theEscalaGeneration As BOEscalaGeracao
#End Region  'Campos
    ''' <summary>
    ''' Clears the scale and person keys and references and the allocation key, and sets the
    ''' description to an empty string. The trainee and abbreviation fields are left as they are.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEscalas = Nothing
        _refCodEscalas = Nothing
        _CodEscalasAlocacao = Nothing
        _CodPessoa = Nothing
        _refCodPessoa = Nothing
        _Descricao = String.Empty
    End Sub



    ''' <summary>
    ''' Hands the whole array and the generation code to the data layer in one call.
    ''' </summary>
    Public Shared Sub BulkSave(ByVal theEscalasAlocacaoToSave As BOEscalaAlocacao(), ByVal CodEscalaGeracao As Integer)
        DBEscalaAlocacao.BulkSave(theEscalasAlocacaoToSave, CodEscalaGeracao)
    End Sub

    ''' <summary>
    ''' After the data layer fills this object, the cached references are cleared so that Escala,
    ''' Pessoa and PessoaEmTreinamento resolve from the newly loaded keys. The data layer's Boolean
    ''' result is returned unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodEscalasAlocacao As Integer, theEscalaPai As BOEscalaGeracao, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBEscalaAlocacao.Carrega(Me, theEscalaPai, CodEscalasAlocacao, Trans)
        _refCodEscalas = Nothing
        _refCodPessoa = Nothing
        _refCodPessoaEmTreinamento = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' nMaxReg defaults to 0 and, like the filter and transaction, is passed to the data layer
    ''' untouched.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaAlocacao, ByRef theEscalaPai As BOEscalaGeracao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaAlocacao()
        Return DBEscalaAlocacao.CarregaArray(Filtro, theEscalaPai, nMaxReg, Trans)

    End Function
    Public Shared Function CarregaTreinamentos(ByVal CodPessoa As Integer) As BOEscalaAlocacao()
        Return DBEscalaAlocacao.CarregaTreinamentos(CodPessoa)
    End Function

    ''' <summary>
    ''' The scale key is checked before the person key. Whichever is missing first throws a
    ''' localized required-field exception, and nothing is sent to the data layer.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If Not _CodEscalas.HasValue Then _
           Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEscalasAlocacoesColCOD_ESCALAS")))

        If Not _CodPessoa.HasValue Then _
           Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmEscalasAlocacoesColCOD_PESSOA")))

        DBEscalaAlocacao.Salva(Me, Trans)

    End Sub

    ''' <summary>
    ''' A missing allocation key means the record was never saved, so removal is refused with a
    ''' localized message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        If Not _CodEscalasAlocacao.HasValue Then _
           Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), TeldeRex.ML.Valor("TabESCALAS_ALOCACAOSingular").ToLower))

        DBEscalaAlocacao.Remove(Me, Trans)

    End Sub

    Public Sub New(ByVal theEscalaGeracao As BOEscalaGeracao)
        _theEscalaGeneration = theEscalaGeracao
    End Sub

    ''' <summary>
    ''' Stores each supplied reference together with its key, so these getters do not need the
    ''' generation cache. The trainee is assigned through the property setter so that its key is
    ''' filled too.
    ''' </summary>
    Public Sub New(ByVal thePessoa As BOPessoa, ByVal theEscala As BOEscala, ByVal theDescricao As String, ByVal theEscalaAbreviatura As Integer, Optional thePessoaToTreinamento As BOPessoa = Nothing)
        If Not thePessoa Is Nothing Then
            _refCodPessoa = thePessoa
            _CodPessoa = thePessoa.CodPessoa
        End If
        If Not theEscala Is Nothing Then
            _refCodEscalas = theEscala
            _CodEscalas = theEscala.CodEscalas
        End If
        _Descricao = theDescricao
        _CodEscalaAbreviatura = theEscalaAbreviatura
        If Not thePessoaToTreinamento Is Nothing Then PessoaEmTreinamento = thePessoaToTreinamento
    End Sub
    ''' <summary>
    ''' Builds "name em key". For example, person name N and scale key K give "N em K", a person
    ''' alone gives just N, and neither gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim strNome As String = ""
        If Not Pessoa Is Nothing Then strNome = Pessoa.Nome
        If Not Escala Is Nothing Then strNome &= " em " & Escala.Chave
        Return strNome
    End Function
End Class
