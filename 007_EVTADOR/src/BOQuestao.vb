' Represents one questionnaire question, with its group, type, labels, numeric limits and accepted
' values, and passes all loading, saving, removal and order checks to DBQuestao. Salva enforces
' required fields, a free display order within the group, a block on changes once answers exist,
' and type-specific title rules before it writes anything. ValidaItem checks one answer item
' against the question's type and limits. The linked BOQuestaoGrupo is loaded lazily and reloaded
' whenever CodQuestaoGrupo no longer matches it. Every public field is Nullable or a String, so
' Nothing means "not filled", and Salva relies on that.
Imports TeldeRex
Imports SAPHPBO.Enumeradores.BoletimAPH

Public Class BOQuestao

#Region "Properties"
    ''' <summary>
    ''' Database selector for this object; QuestaoGrupo copies it into the group object it creates
    ''' or reloads, so set it before the first read of QuestaoGrupo.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
#End Region

#Region "Dados internos"
    ' Variaveis locais 
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Protected Friend _CodQuestao As System.Nullable(Of Integer)
    Protected Friend _CodQuestaoGrupo As System.Nullable(Of Integer)
    ''' <summary>
    ''' Cached group object behind QuestaoGrupo; it is kept apart from _CodQuestaoGrupo so that
    ''' changing the code alone makes the next read reload the group.
    ''' </summary>
    Protected Friend _refCodQuestaoGrupo As BOQuestaoGrupo
    Protected Friend _ExibirLabel As System.Nullable(Of Boolean)
    Protected Friend _ImprimeBoletim As System.Nullable(Of Boolean)
    Protected Friend _MaiorValor As System.Nullable(Of Decimal)
    Protected Friend _MenorValor As System.Nullable(Of Decimal)
    Protected Friend _NaoObrigatorio As System.Nullable(Of Boolean)
    Protected Friend _NaoTitulo As String
    Protected Friend _Nome As String
    Protected Friend _Obrigatorio As System.Nullable(Of Boolean)
    Protected Friend _Ordem As System.Nullable(Of Integer)
    Protected Friend _SimObrigatorio As System.Nullable(Of Boolean)
    Protected Friend _SimTitulo As String
    Protected Friend _Tipo As System.Nullable(Of Integer)
    ''' <summary>
    ''' Remove requires this to be filled as well as CodQuestao, so a question that was never loaded
    ''' or saved cannot be removed.
    ''' </summary>
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    ''' <summary>
    ''' Holds the accepted options separated by carriage returns (vbCr); ValidaItem splits on that
    ''' character for Combo, Radio and SelecaoMultipla answers.
    ''' </summary>
    Protected Friend _ValoresAceitos As String
#End Region

#Region "Properties Publicas"

    Public Property Ativo() As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property


    Public Property CodQuestao() As System.Nullable(Of Integer)
        Get
            Return _CodQuestao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodQuestao = Value
        End Set
    End Property


    Public Property CodQuestaoGrupo() As System.Nullable(Of Integer)
        Get
            Return _CodQuestaoGrupo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodQuestaoGrupo = Value
        End Set
    End Property

    ''' <summary>
    ''' Lazy, self-correcting view of the group: the cache is rebuilt whenever it is missing, has no
    ''' code, or has a code different from CodQuestaoGrupo. For example, with a cached group of code
    ''' 3 and CodQuestaoGrupo set to 5, the third test flags a reload and group 5 is loaded into the
    ''' same object.
    ''' </summary>
    Public ReadOnly Property QuestaoGrupo() As BOQuestaoGrupo
        Get
            Dim rCarrega As Boolean = False

            ' A first read always creates the holder and forces the reload branch.
            If _refCodQuestaoGrupo Is Nothing Then
                _refCodQuestaoGrupo = New BOQuestaoGrupo
                _refCodQuestaoGrupo.CurrentDB = _DefaultDB
                rCarrega = True
            End If

            ' These checks only run when nothing forced a reload yet, and the Value reads below
            ' are reached only after both HasValue checks pass.
            If rCarrega = False And _CodQuestaoGrupo.HasValue = False Then rCarrega = True
            If rCarrega = False And _refCodQuestaoGrupo.CodQuestaoGrupo.HasValue = False Then rCarrega = True
            If rCarrega = False Then
                If _refCodQuestaoGrupo.CodQuestaoGrupo.Value <> _CodQuestaoGrupo.Value Then rCarrega = True
            End If

            If rCarrega Then
                ' With no group code, a fresh empty BOQuestaoGrupo replaces the cache rather than
                ' loading anything, so callers still get a non-Nothing object.
                If _CodQuestaoGrupo.HasValue = False Then
                    _refCodQuestaoGrupo = New BOQuestaoGrupo()
                    _refCodQuestaoGrupo.CurrentDB = _DefaultDB
                Else
                    _refCodQuestaoGrupo.CurrentDB = _DefaultDB
                    _refCodQuestaoGrupo.Carrega(_CodQuestaoGrupo.Value)
                End If
            End If

            Return _refCodQuestaoGrupo

        End Get
    End Property

    Public Property ImprimeBoletim() As System.Nullable(Of Boolean)
        Get
            Return _ImprimeBoletim
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _ImprimeBoletim = Value
        End Set
    End Property

    Public Property ExibirLabel() As System.Nullable(Of Boolean)
        Get
            Return _ExibirLabel
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _ExibirLabel = Value
        End Set
    End Property


    Public Property MaiorValor() As System.Nullable(Of Decimal)
        Get
            Return _MaiorValor
        End Get
        Set(ByVal Value As System.Nullable(Of Decimal))
            _MaiorValor = Value
        End Set
    End Property


    Public Property MenorValor() As System.Nullable(Of Decimal)
        Get
            Return _MenorValor
        End Get
        Set(ByVal Value As System.Nullable(Of Decimal))
            _MenorValor = Value
        End Set
    End Property


    Public Property NaoObrigatorio() As System.Nullable(Of Boolean)
        Get
            Return _NaoObrigatorio
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _NaoObrigatorio = Value
        End Set
    End Property


    ''' <summary>
    ''' Like Nome and SimTitulo, this setter caps the text at 50 characters: a 51-character value
    ''' raises ApplicationException and the old value is kept.
    ''' </summary>
    Public Property NaoTitulo() As String
        Get
            Return _NaoTitulo
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format("{0} só pode aceitar valores de até 50 caracteres. O valor '{1}' não é válido.", ML.Valor("frmQuestoesColNAO_TITULO"), Value))
            End If
            _NaoTitulo = Value
        End Set
    End Property


    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format("Nome só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Nome = Value
        End Set
    End Property

    ''' <summary>
    ''' Display caption for the question, marked with a trailing asterisk when answering is
    ''' required; an Obrigatorio of Nothing counts as not required. For example, Nome "Idade" with
    ''' Obrigatorio True gives "Idade*".
    ''' </summary>
    Public ReadOnly Property LabelPergunta() As String
        Get
            If Obrigatorio.GetValueOrDefault(False) Then
                Return String.Format("{0}*", Nome)
            Else
                Return Nome
            End If
        End Get
    End Property

    Public Property Obrigatorio() As System.Nullable(Of Boolean)
        Get
            Return _Obrigatorio
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _Obrigatorio = Value
        End Set
    End Property


    Public Property Ordem() As System.Nullable(Of Integer)
        Get
            Return _Ordem
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Ordem = Value
        End Set
    End Property


    Public Property SimObrigatorio() As System.Nullable(Of Boolean)
        Get
            Return _SimObrigatorio
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _SimObrigatorio = Value
        End Set
    End Property


    Public Property SimTitulo() As String
        Get
            Return _SimTitulo
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New System.ApplicationException(String.Format("{0} só pode aceitar valores de até 50 caracteres. O valor '{1}' não é válido.", ML.Valor("frmQuestoesColSIM_TITULO"), Value))
            End If
            _SimTitulo = Value
        End Set
    End Property


    Public Property Tipo() As System.Nullable(Of Integer)
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tipo = Value
        End Set
    End Property


    Public Property Tstamp() As System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property


    ''' <summary>
    ''' The 1000-character cap covers the whole carriage-return-separated list, not each option.
    ''' </summary>
    Public Property ValoresAceitos() As String
        Get
            Return _ValoresAceitos
        End Get
        Set(ByVal Value As String)
            If Value.Length > 1000 Then
                Throw New System.ApplicationException(String.Format("ValoresAceitos só pode aceitar valores de até 1000 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _ValoresAceitos = Value
        End Set
    End Property



#End Region

#Region "Métodos de Instancia"

    ''' <summary>
    ''' Returns the object to its unloaded state. Strings go to String.Empty rather than Nothing, so
    ''' Salva's Nome check catches a cleared name and the title checks see them as empty. Clearing
    ''' _refCodQuestaoGrupo makes the next QuestaoGrupo read build a new group.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodQuestao = Nothing
        _CodQuestaoGrupo = Nothing
        _refCodQuestaoGrupo = Nothing
        _ExibirLabel = Nothing
        _ImprimeBoletim = Nothing
        _MaiorValor = Nothing
        _MenorValor = Nothing
        _NaoObrigatorio = Nothing
        _NaoTitulo = String.Empty
        _Nome = String.Empty
        _Obrigatorio = Nothing
        _Ordem = Nothing
        _SimObrigatorio = Nothing
        _SimTitulo = String.Empty
        _Tipo = Nothing
        _Tstamp = Nothing
        _ValoresAceitos = String.Empty
    End Sub

    ''' <summary>
    ''' Fills this instance from the record with the given code through DBQuestao; the Boolean
    ''' result comes from DBQuestao.Carrega, and Trans passes through so the read can join a
    ''' caller's transaction.
    ''' </summary>
    Public Function Carrega(ByVal CodQuestao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestao.Carrega(Me, CodQuestao, Trans)
    End Function

    ''' <summary>
    ''' Alternate load by group plus name filter, also delegated to DBQuestao with this instance as
    ''' the target.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodQuestaoGrupo As System.Nullable(Of Integer), ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestao.CarregaAK1(Me, CodQuestaoGrupo, FiltroNome, Trans)
    End Function

    ''' <param name="oList">List(Of BOQuestao)</param>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        ' Same as CarregaListaAK1Excecao with no exception list, so the DBQuestao routine is
        ' shared by both entry points.
        DBQuestao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        DBQuestao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' CarregaArray and CarregaDT are static queries that go straight to DBQuestao with the
    ''' caller's filter, row limit (default 0), transaction and database; they never touch an
    ''' instance.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroQuestao, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOQuestao()
        Return DBQuestao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDT(Filtro As FiltroQuestao, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        Return DBQuestao.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Validates, then persists through DBQuestao.Salva, which is reached only when every check
    ''' below passes. The checks run in this order: required fields, free order within the group, no
    ''' changes under existing answers, then type rules. The first failure throws
    ''' ApplicationException and nothing is written.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Ativo Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColAtivo")))
        End If
        If _CodQuestaoGrupo Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColQuestoesGrupo")))
        End If
        If _ExibirLabel Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColExibirLabel")))
        End If
        ' Compared with String.Empty rather than Nothing: VB string equality treats Nothing as
        ' equal to an empty string, so an unset name fails here too.
        If _Nome = String.Empty Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColNome")))
        End If
        If _Ordem Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColOrdem")))
        End If
        If _Tipo Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColTipo")))
        End If
        If Obrigatorio Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColObrigatorio")))
        End If
        If ImprimeBoletim Is Nothing Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmQuestoesColImprimeBoletim")))
        End If

        ' Both values are already known to be filled at this point; the filter also carries the
        ' question's own code, which is Nothing for a new question. A True from CheckOrdem is
        ' treated as a conflict.
        If _Ordem.HasValue AndAlso _CodQuestaoGrupo.HasValue Then
            If CheckOrdem(New FiltroQuestao() With {.Ordem = _Ordem, .CodQuestaoGrupo = _CodQuestaoGrupo, .CodQuestao = _CodQuestao}, Trans) Then
                ' The group is loaded only to put its Nome into the error text; it is created with
                ' the default CurrentDB.
                Dim grupo As New BOQuestaoGrupo
                grupo.Carrega(_CodQuestaoGrupo.Value)
                Throw New System.ApplicationException(String.Format(ML.Valor("frmQuestoes.msg.001"), _Ordem.Value, grupo.Nome))
            End If
        End If

        ' Only existing questions are compared against their stored copy; a new question has no
        ' answers that could be affected.
        If _CodQuestao.HasValue Then
            Dim anterior As New BOQuestao
            anterior.Carrega(_CodQuestao.Value, Trans)
            ' When BOMisc.Mudou reports a difference in type, name, group or either title, the
            ' save is refused if any BOAvaliacaoItem already refers to this question. Other
            ' fields, such as Ordem or limits, can still change freely.
            If BOMisc.Mudou(_Tipo, anterior.Tipo) OrElse BOMisc.Mudou(_Nome, anterior.Nome) OrElse BOMisc.Mudou(_CodQuestaoGrupo, anterior.CodQuestaoGrupo) OrElse BOMisc.Mudou(_NaoTitulo, anterior.NaoTitulo) OrElse BOMisc.Mudou(_SimTitulo, anterior.SimTitulo) Then
                Dim itensRelacionados = BOAvaliacaoItem.CarregaArray(New FiltroAvaliacaoItem() With {.CodQuestao = _CodQuestao}).ToList
                If itensRelacionados IsNot Nothing AndAlso itensRelacionados.Count > 0 Then
                    Throw New System.ApplicationException(ML.Valor("frmQuestoes.msg.002"))
                End If
            End If
        End If

        ' BitDetalhado needs at least one of the two titles, and a Sim or Não obligation flag only
        ' alongside its title. Every other type must leave both titles empty and both flags
        ' Nothing.
        Select Case _Tipo
            Case eQuestaoTipo.BitDetalhado
                If String.IsNullOrEmpty(_NaoTitulo) AndAlso String.IsNullOrEmpty(_SimTitulo) Then Throw New System.ApplicationException("Pelo menos um título deve ser preenchido para este tipo de questão.")

                ' For example, NaoTitulo empty with NaoObrigatorio True throws, while an empty
                ' NaoTitulo with NaoObrigatorio Nothing or False passes.
                If String.IsNullOrEmpty(_NaoTitulo) And _NaoObrigatorio.GetValueOrDefault(False) Then Throw New System.ApplicationException(String.Format("{0} não pode ser marcado sem um título.", ML.Valor("frmQuestoesColNaoObrigatorio")))
                If String.IsNullOrEmpty(_SimTitulo) And _SimObrigatorio.GetValueOrDefault(False) Then Throw New System.ApplicationException(String.Format("{0} não pode ser marcado sem um título.", ML.Valor("frmQuestoesColSimObrigatorio")))
            Case Else
                If String.IsNullOrEmpty(_NaoTitulo) = False Then Throw New System.ApplicationException(String.Format("{0} não pode ser preenchido para este tipo de questão.", ML.Valor("frmQuestoesColNaoTitulo")))
                If String.IsNullOrEmpty(_SimTitulo) = False Then Throw New System.ApplicationException(String.Format("{0} não pode ser preenchido para este tipo de questão.", ML.Valor("frmQuestoesColSimTitulo")))
                ' Any value counts as filled here, False included, so a Texto question with
                ' NaoObrigatorio False is rejected.
                If _NaoObrigatorio Is Nothing = False Then Throw New System.ApplicationException(String.Format("{0} não pode ser preenchido para este tipo de questão.", ML.Valor("frmQuestoesColNaoObrigatorio")))
                If _SimObrigatorio Is Nothing = False Then Throw New System.ApplicationException(String.Format("{0} não pode ser preenchido para este tipo de questão.", ML.Valor("frmQuestoesColSimObrigatorio")))
        End Select

        DBQuestao.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Refuses to delete unless both the code and the timestamp are present, then delegates to
    ''' DBQuestao.Remove with the optional transaction.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _CodQuestao Is Nothing Then
            Throw New System.ApplicationException("Este questao ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        If _Tstamp Is Nothing Then
            Throw New System.ApplicationException("Este questao ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBQuestao.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Static order check exposed for reuse; Salva calls it with the group, order and code of the
    ''' question being saved.
    ''' </summary>
    Public Shared Function CheckOrdem(ByVal Filtro As FiltroQuestao, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestao.CheckOrdem(Filtro, Trans)
    End Function

    ''' <summary>
    ''' Validates one answer item against this question and throws ApplicationException with a
    ''' user-facing message on the first problem. Tipo must be filled, because Tipo.Value throws
    ''' otherwise. Types not listed in the cases are accepted without checks.
    ''' </summary>
    Friend Sub ValidaItem(item As BOAvaliacaoItem)
        Select Case CType(Tipo.Value, eQuestaoTipo)
            Case eQuestaoTipo.Decimal
                ' Limits are inclusive and each one is optional. With MenorValor 1 and MaiorValor
                ' 10, answers 1 and 10 pass and 12 fails the maximum test. A missing value is an
                ' error only when Obrigatorio is True.
                If item.ValorDecimal IsNot Nothing Then
                    If MenorValor IsNot Nothing AndAlso MenorValor > item.ValorDecimal Then
                        Throw New System.ApplicationException(String.Format("O menor valor aceito para o campo {0} é {1}.", Nome, BOMisc.Texto(MenorValor)))
                    End If
                    If MaiorValor IsNot Nothing AndAlso MaiorValor < item.ValorDecimal Then
                        Throw New System.ApplicationException(String.Format("O maior valor aceito para o campo {0} é {1}.", Nome, BOMisc.Texto(MaiorValor)))
                    End If
                Else
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If
                End If
            ' Same bounds test as Decimal, but on ValorInt, compared against the Decimal limits.
            Case eQuestaoTipo.Inteiro
                If item.ValorInt IsNot Nothing Then
                    If MenorValor IsNot Nothing AndAlso MenorValor > item.ValorInt Then
                        Throw New System.ApplicationException(String.Format("O menor valor aceito para o campo {0} é {1}.", Nome, BOMisc.Texto(MenorValor)))
                    End If
                    If MaiorValor IsNot Nothing AndAlso MaiorValor < item.ValorInt Then
                        Throw New System.ApplicationException(String.Format("O maior valor aceito para o campo {0} é {1}.", Nome, BOMisc.Texto(MaiorValor)))
                    End If
                Else
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If
                End If
            ' The answer must match one option exactly (case-sensitive, whitespace included). With
            ' ValoresAceitos "A" & vbCr & "B", the answer "B" passes and "C" fails. A blank or
            ' whitespace-only answer counts as unanswered.
            Case eQuestaoTipo.Combo, eQuestaoTipo.Radio
                If Not String.IsNullOrWhiteSpace(item.ValorTexto) Then
                    If Not ValoresAceitos.Split(New Char() {vbCr}).Contains(item.ValorTexto) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} não possui um valor válido.", Nome))
                    End If
                Else
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If
                End If
            ' Free text has no content rule; only the required flag is enforced.
            Case eQuestaoTipo.Texto, eQuestaoTipo.TextoLongo
                If String.IsNullOrWhiteSpace(item.ValorTexto) Then
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If
                End If
            ' Every selected entry, split on vbCr, must itself be one of the accepted options; one
            ' unknown entry rejects the whole answer.
            Case eQuestaoTipo.SelecaoMultipla
                If Not String.IsNullOrWhiteSpace(item.ValorTexto) Then
                    Dim selecionados = item.ValorTexto.Split(New Char() {vbCr})
                    For Each sel In selecionados
                        If Not ValoresAceitos.Split(New Char() {vbCr}).Contains(sel) Then
                            Throw New System.ApplicationException(String.Format("O campo {0} possui um valor inválido selecionado.", Nome))
                        End If
                    Next
                Else
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If

                End If
            ' Plain yes/no stored as 0 or 1 in ValorInt; any other number is rejected by the two
            ' range tests.
            Case eQuestaoTipo.Bit
                If item.ValorInt IsNot Nothing Then
                    If 0 > item.ValorInt Then
                        Throw New System.ApplicationException(String.Format("O menor valor aceito para o campo {0} é 0.", Nome))
                    End If
                    If 1 < item.ValorInt Then
                        Throw New System.ApplicationException(String.Format("O maior valor aceito para o campo {0} é 1.", Nome))
                    End If
                Else
                    If Obrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("O campo {0} é de preenchimento obrigatório.", Nome))
                    End If
                End If
            ' No presence check here: if ValorInt is Nothing, each comparison yields Nothing,
            ' which If treats as False, so none of these rules fire.
            Case eQuestaoTipo.BitDetalhado
                If 0 > item.ValorInt Then
                    Throw New System.ApplicationException(String.Format("O menor valor aceito para o campo {0} é 0.", Nome))
                End If
                If 1 < item.ValorInt Then
                    Throw New System.ApplicationException(String.Format("O maior valor aceito para o campo {0} é 1.", Nome))
                End If

                ' 0 is the Não side and 1 the Sim side. Each side needs text when its obligation
                ' flag is set, and refuses text when that side has no title. For example, ValorInt
                ' 1 with text while SimTitulo is empty throws.
                If item.ValorInt = 0 Then
                    If String.IsNullOrEmpty(item.ValorTexto) AndAlso NaoObrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("Resposta obrigatória para {0} em {1}.", NaoTitulo, Nome))
                    End If
                    If String.IsNullOrEmpty(item.ValorTexto) = False AndAlso String.IsNullOrEmpty(NaoTitulo) Then
                        Throw New System.ApplicationException(String.Format("Resposta de texto não configurada para Não em {0}.", Nome))
                    End If
                End If
                If item.ValorInt = 1 Then
                    If String.IsNullOrEmpty(item.ValorTexto) AndAlso SimObrigatorio.GetValueOrDefault(False) Then
                        Throw New System.ApplicationException(String.Format("Resposta obrigatória para {0} em {1}.", SimTitulo, Nome))
                    End If
                    If String.IsNullOrEmpty(item.ValorTexto) = False AndAlso String.IsNullOrEmpty(SimTitulo) Then
                        Throw New System.ApplicationException(String.Format("Resposta de texto não configurada para Sim em {0}.", Nome))
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tells a caller whether MenorValor and MaiorValor apply to a type: True only for Inteiro and
    ''' Decimal, the two types whose answers ValidaItem tests against those limits; Nothing gives
    ''' False.
    ''' </summary>
    Public Shared Function HabilitaLimites(tipo As eTipoQuestao?) As Boolean
        If tipo.HasValue Then
            Return New eTipoQuestao() {eTipoQuestao.Inteiro, eTipoQuestao.Decimal}.Contains(tipo.Value)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only for Radio, Combo and SelecaoMultipla, the types whose answers ValidaItem matches
    ''' against ValoresAceitos; Nothing gives False.
    ''' </summary>
    Public Shared Function HabilitaValoresAceitos(tipo As eTipoQuestao?) As Boolean
        If tipo.HasValue Then
            Return New eTipoQuestao() {eTipoQuestao.Radio, eTipoQuestao.Combo, eTipoQuestao.SelecaoMultipla}.Contains(tipo.Value)
        Else
            Return False
        End If
    End Function
#End Region

End Class
