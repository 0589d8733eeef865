' Business object for one evaluation row. It keeps nullable column values, lazily loads the
' referenced team, patient and user objects, and passes single-row loads, list queries, saves and
' removals to DBAvaliacao. GravaAvaliacao runs a full save: it checks the answers against the
' questions and the vital-sign rule, then opens a transaction if the caller gave none. Inside it,
' it rejects duplicate evaluations, optionally saves the patient and updates the progress record,
' then stamps the time and saves the evaluation followed by each answer. It commits or rolls back
' only a transaction it created itself.
Imports SAPHPBO

Public Class BOAvaliacao

#Region " Definição das Propriedades "

    ''' <summary>
    ''' Database that the Equipe, Paciente and Usuario getters copy into the objects they create or
    ''' reload. The shared list methods below do not read it; they use their own UseDB argument or
    ''' Producao.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Banco de dados utilizado no carregamento dos objetos referenciados
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Key of the row; Remove refuses to run while it is empty.
    ''' </summary>
    Protected Friend _CodAvaliacao As Integer?
    ''' <summary>
    ''' Propriedade associada à coluna CodAvaliacao 
    ''' </summary>
    Public Property CodAvaliacao() As Integer?
        Get
            Return _CodAvaliacao
        End Get
        Set
            _CodAvaliacao = value
        End Set
    End Property

    Protected Friend _CodEquipe As Integer?
    ''' <summary>
    ''' Cached team object returned by Equipe; ZeraObjeto clears it, so the next Equipe access
    ''' rebuilds it.
    ''' </summary>
    Protected Friend _refCodEquipe As BOEquipe
    ''' <summary>
    ''' Propriedade associada à coluna CodEquipe 
    ''' </summary>
    Public Property CodEquipe() As Integer?
        Get
            Return _CodEquipe
        End Get
        Set
            _CodEquipe = value
        End Set
    End Property
    ''' <summary>
    ''' Acesso ao objeto referenciado associado a coluna CodEquipe 
    ''' </summary>
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            ' Carregar o objeto se este não estiver carregado
            Dim bCarreg As Boolean = False
            ' The cache is reloaded when it is absent, when CodEquipe is empty, when the cached
            ' object has no code, or when the codes differ. Example: CodEquipe = 5 and cached
            ' CodEquipe = 3 leads to Carrega(5).
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                bCarreg = True
            End If
            ' The flag guards each test, so the .Value comparison below is reached only when both
            ' codes have values.
            If Not bCarreg And Not _CodEquipe.HasValue Then bCarreg = True
            If Not bCarreg And Not _refCodEquipe.CodEquipe.HasValue Then bCarreg = True
            If Not bCarreg Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then bCarreg = True
            End If
            If bCarreg Then
                ' With no CodEquipe, an empty BOEquipe is returned instead of a stale one, so
                ' changing CodEquipe to Nothing also drops the old object.
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe
                    _refCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodEquipe.CurrentDB = _DefaultDB
                    ' CurrentDB is copied again before loading, so a CurrentDB changed after the
                    ' first access is honoured on reload.
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            ' Retornar objeto
            Return _refCodEquipe
        End Get
    End Property

    Protected Friend _CodPaciente As Integer?
    ''' <summary>
    ''' Cached patient object for Paciente, kept in step with CodPaciente in the same way as the
    ''' team cache.
    ''' </summary>
    Protected Friend _refCodPaciente As BOPaciente
    ''' <summary>
    ''' Propriedade associada à coluna CodPaciente 
    ''' </summary>
    Public Property CodPaciente() As Integer?
        Get
            Return _CodPaciente
        End Get
        Set
            _CodPaciente = value
        End Set
    End Property
    ''' <summary>
    ''' Acesso ao objeto referenciado associado a coluna CodPaciente 
    ''' </summary>
    Public ReadOnly Property Paciente() As BOPaciente
        Get
            ' Carregar o objeto se este não estiver carregado
            Dim bCarreg As Boolean = False
            ' Same reload rule as Equipe: reload when the cache is missing, either code is empty,
            ' or the cached CodPaciente differs from _CodPaciente.
            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                _refCodPaciente.CurrentDB = _DefaultDB
                bCarreg = True
            End If
            If Not bCarreg And Not _CodPaciente.HasValue Then bCarreg = True
            If Not bCarreg And Not _refCodPaciente.CodPaciente.HasValue Then bCarreg = True
            If Not bCarreg Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then bCarreg = True
            End If
            If bCarreg Then
                ' An empty CodPaciente yields a fresh, unloaded BOPaciente bound to CurrentDB.
                If Not _CodPaciente.HasValue Then
                    _refCodPaciente = New BOPaciente
                    _refCodPaciente.CurrentDB = _DefaultDB
                Else
                    _refCodPaciente.CurrentDB = _DefaultDB
                    _refCodPaciente.Carrega(_CodPaciente.Value, Nothing)
                End If
            End If
            ' Retornar objeto
            Return _refCodPaciente
        End Get
    End Property

    Protected Friend _CodUsuario As Integer?
    ''' <summary>
    ''' Cached user object for Usuario, kept in step with CodUsuario.
    ''' </summary>
    Protected Friend _refCodUsuario As BOUsuario
    ''' <summary>
    ''' Propriedade associada à coluna CodUsuario 
    ''' </summary>
    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set
            _CodUsuario = value
        End Set
    End Property
    ''' <summary>
    ''' Acesso ao objeto referenciado associado a coluna CodUsuario 
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            ' Carregar o objeto se este não estiver carregado
            Dim bCarreg As Boolean = False
            ' Same reload rule as Equipe and Paciente, keyed on CodUsuario.
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                bCarreg = True
            End If
            If Not bCarreg And Not _CodUsuario.HasValue Then bCarreg = True
            If Not bCarreg And Not _refCodUsuario.CodUsuario.HasValue Then bCarreg = True
            If Not bCarreg Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bCarreg = True
            End If
            If bCarreg Then
                ' An empty CodUsuario yields a fresh, unloaded BOUsuario bound to CurrentDB.
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
                End If
            End If
            ' Retornar objeto
            Return _refCodUsuario
        End Get
    End Property

    ''' <summary>
    ''' GravaAvaliacao overwrites this with the current time just before saving, so any value set by
    ''' a caller is discarded on that path.
    ''' </summary>
    Protected Friend _Datahora As Date?
    ''' <summary>
    ''' Propriedade associada à coluna Datahora 
    ''' </summary>
    Public Property Datahora() As Date?
        Get
            Return _Datahora
        End Get
        Set
            _Datahora = value
        End Set
    End Property

    Protected Friend _Tipo As Integer?
    ''' <summary>
    ''' Propriedade associada à coluna Tipo 
    ''' </summary>
    Public Property Tipo() As Integer?
        Get
            Return _Tipo
        End Get
        Set
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Remove refuses to run while this is empty, together with CodAvaliacao.
    ''' </summary>
    Protected Friend _Tstamp As Integer?
    ''' <summary>
    ''' Propriedade associada à coluna Tstamp 
    ''' </summary>
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set
            _Tstamp = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Zera todos os atributos desta classe
    ''' </summary>
    Protected Sub ZeraObjeto()
        ' Clears the codes and the cached referenced objects together, so the lazy getters cannot
        ' return an object for an old code.
        _CodAvaliacao = Nothing
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Datahora = Nothing
        _Tipo = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Carrega uma instância de BOAvaliacao de acordo com sua chave primária
    ''' </summary>
    Public Function Carrega(ByVal CodAvaliacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Returns DBAvaliacao's Boolean result; the optional Trans lets the read take part in a
        ' caller's transaction.
        Return DBAvaliacao.Carrega(Me, CodAvaliacao, Trans)
    End Function
    ''' <summary>
    ''' Carrega uma instância de BOAvaliacao de acordo com sua chave alternativa
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPaciente As Integer?, ByVal Tipo As Integer?, ByVal Datahora As Date?, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The alternate key is patient, type and date/time; any part may be passed as Nothing.
        Return DBAvaliacao.CarregaAK1(Me, CodPaciente, Tipo, Datahora, Trans)
    End Function
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Same as CarregaListaAK1Excecao with no exception list; both always query Producao,
        ' regardless of any instance's CurrentDB.
        DBAvaliacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, eDatabases.Producao)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAvaliacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBAvaliacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    ''' <summary>
    ''' Carrega objetos de BOAvaliacao de acordo com o filtro
    ''' </summary>
    ''' <param name="Filtro">Objeto contendo os campos a serem filtrados</param>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAvaliacao()
        ' nMaxReg caps the rows returned; GravaAvaliacao passes 1 when it only needs to know
        ' whether any match exists.
        Return DBAvaliacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
    ''' <summary>
    ''' Carrega objetos de BOAvaliacao de acordo com o filtro
    ''' </summary>
    ''' <param name="Filtro">Objeto contendo os campos a serem filtrados</param>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        ' Same filter and limits as CarregaArray, but returns the rows as a DataTable.
        Return DBAvaliacao.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Grava uma instância de BOAvaliacao no banco de dados
    ''' </summary>
    ''' <param name="Trans">Transacao se existir</param>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Validando Relação de Associação
        ' CodPaciente : Associação UI_1_1 com Paciente
        If Not _CodPaciente.HasValue Then Throw New ApplicationException("Paciente : Campo obrigatório não preenchido.")
        ' CodUsuario : Associação UI_1_1 com Usuario
        If Not _CodUsuario.HasValue Then Throw New ApplicationException("Usuario : Campo obrigatório não preenchido.")

        ' Validando atributo Datahora
        If Not _Datahora.HasValue Then Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")

        ' Validando atributo Tipo
        If Not _Tipo.HasValue Then Throw New ApplicationException("Tipo: Campo obrigatório não preenchido.")

        ' Grava objeto
        DBAvaliacao.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Remove uma instância de BOAvaliacao do banco de dados
    ''' </summary>
    ''' <param name="Trans">Transacao se existir</param>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp must be present, so a never-saved instance cannot be removed.
        If Not _CodAvaliacao.HasValue Then Throw New ApplicationException("Este avaliacao ainda não foi salvo no banco de dados para poder ser removido.")
        If Not _Tstamp.HasValue Then Throw New ApplicationException("Este avaliacao ainda não foi salvo no banco de dados para poder ser removido.")
        DBAvaliacao.Remove(Me, Trans)
    End Sub
#Region " Tratamentos Especiais "

    Public Shared Sub GravaAvaliacao(avaliacao As BOAvaliacao, questoes As List(Of BOQuestao), respostas As List(Of BOAvaliacaoItem), Optional paciente As BOPaciente = Nothing, Optional trans As Object = Nothing)
        ' Records whether the caller owns the transaction; only when it does not does this method
        ' create, commit or roll back one.
        Dim blnTransAntes As Boolean = (Not trans Is Nothing)

        Try
            ' Tipo is checked first because every later rule depends on the evaluation type.
            If avaliacao.Tipo Is Nothing Then
                Throw New ApplicationException("Tipo de avaliação não informado!")
            End If

            ' Tipo is known to be set here, so this is True for every type except Identificacao.
            Dim blnNaoIdPaciente As Boolean? = If(avaliacao.Tipo Is Nothing, New Boolean?, avaliacao.Tipo <> Enumeradores.BoletimAPH.eAvaliacaoTipo.Identificacao)

            ' A patient object may be passed only with an Identificacao evaluation; with any other
            ' type it is rejected.
            If (If(paciente Is Nothing, False, blnNaoIdPaciente)) Then
                Throw New ApplicationException("Informações do paciente somente são salvas na avaliação de tipo Identificação do Paciente!")
            End If

            ' An answer counts as empty when its text is null or empty and both ValorDecimal and
            ' ValorInt are Nothing. It fails when its question has Obrigatorio True; Nothing
            ' counts as not required.
            If respostas.Any(Function(x) (String.IsNullOrEmpty(x.ValorTexto) And x.ValorDecimal Is Nothing And x.ValorInt Is Nothing) And questoes.Exists(Function(y) x.CodQuestao = y.CodQuestao AndAlso If(y.Obrigatorio, False))) Then
                Throw New ApplicationException("Há respostas obrigatórias não preenchidas!")
            End If

            ' Every answer must match some question by CodQuestao. Questions without answers are
            ' allowed here, unlike ValidaItens.
            If respostas.Any(Function(x) Not questoes.Any(Function(y) x.CodQuestao = y.CodQuestao)) Then
                Throw New ApplicationException("Há respostas para questões que não pertencem a esta avaliação!")
            End If

            ' Without a patient, a non-empty answer list needs at least one filled answer.
            ' Example: three empty answers throws, while zero answers passes.
            If (paciente Is Nothing) AndAlso respostas.Count > 0 AndAlso Not respostas.Exists(Function(x) Not String.IsNullOrEmpty(x.ValorTexto) Or x.ValorDecimal IsNot Nothing Or x.ValorInt IsNot Nothing) Then
                Throw New ApplicationException("Não existem informações nas respostas a serem salvas!")
            End If

            ' Runs before any transaction is opened, so a vital-sign error leaves nothing to roll
            ' back.
            ValidaSinaisVitais(avaliacao, questoes, respostas)

            If Not blnTransAntes Then trans = DBControl.CriaTransacao(eDatabases.Producao)

            ' Only SinaisVitais evaluations may repeat for a patient. For any other type, one
            ' existing row with the same patient and type blocks the save, and the lookup runs
            ' inside the transaction.
            If (If(avaliacao.Tipo Is Nothing, New Boolean?, avaliacao.Tipo <> Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais)) Then
                If CarregaArray(New FiltroAvaliacao With {.CodPaciente = avaliacao.CodPaciente, .Tipo = avaliacao.Tipo}, 1, trans, eDatabases.Producao).Length > 0 Then
                    Throw New ApplicationException("Já existe uma avaliação deste tipo para este paciente!")
                End If
            End If

            Dim objTermoPaciente As New BOTermoPaciente

            ' A patient with a recorded responsibility term cannot receive new evaluations.
            If objTermoPaciente.CarregaAK1(avaliacao.CodPaciente, trans) Then
                Throw New ApplicationException("Já existe um termo de responsabilidade registrado para este paciente!")
            End If

            If Not paciente Is Nothing Then
                ' The patient is saved and then reloaded by its code inside the same transaction,
                ' so the fields read below come from the stored row.
                paciente.Salva(trans)
                paciente.Carrega(paciente.CodPaciente, trans)

                Dim andamento As New BOAndamento

                ' The progress record is looked up by the patient's CodChamado, and its patient
                ' summary is rewritten only if that record exists.
                If andamento.CarregaAK1(paciente.CodChamado.Value, trans) Then
                    andamento.MontaPaciente1(paciente.Nome, paciente.Sexo, paciente.Idade, paciente.Meses, paciente.IdentIgnorada)
                    andamento.Salva(trans)
                End If
            End If

            ' The time is taken through the transaction before Salva, which requires Datahora.
            avaliacao.Datahora = BOMisc.DataHoraAtual(trans, Nothing)

            avaliacao.Salva(trans)

            For Each itemAtual As BOAvaliacaoItem In respostas
                ' CodAvaliacao is read after Salva so that each answer points at the evaluation
                ' just written.
                itemAtual.CodAvaliacao = avaliacao.CodAvaliacao

                itemAtual.Salva(trans)
            Next

            ' Commit happens only after the evaluation and every answer are saved, and only for a
            ' transaction created here.
            If Not blnTransAntes Then DBControl.FinalizaTransacao(trans, True)
        Catch ex As Exception
            Try
                ' A rollback failure is logged rather than thrown, so the caller still receives
                ' the original exception.
                If Not blnTransAntes AndAlso Not trans Is Nothing Then DBControl.FinalizaTransacao(trans, False)
            Catch objErr As Exception
                BOUtil.EventMsg(objErr, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            End Try

            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Checks blood pressure only for SinaisVitais evaluations: the diastolic value must be
    ''' strictly below the systolic one. Example: 80 and 120 passes, while 120 and 120 throws. If
    ''' either answer or its ValorInt is missing, nothing is checked.
    ''' </summary>
    Private Shared Sub ValidaSinaisVitais(avaliacao As BOAvaliacao, questoes As List(Of BOQuestao), respostas As List(Of BOAvaliacaoItem))
        If avaliacao.Tipo = Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais Then
            Dim itemPad As BOAvaliacaoItem = respostas.Where(Function(x) x.CodQuestao = Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica).FirstOrDefault
            Dim itemPas As BOAvaliacaoItem = respostas.Where(Function(x) x.CodQuestao = Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica).FirstOrDefault

            If Not itemPad Is Nothing AndAlso Not itemPas Is Nothing AndAlso itemPad.ValorInt IsNot Nothing AndAlso itemPas.ValorInt IsNot Nothing AndAlso itemPad.ValorInt >= itemPas.ValorInt Then
                Dim quePad As BOQuestao = questoes.Where(Function(x) x.CodQuestao = Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica).FirstOrDefault
                Dim quePas As BOQuestao = questoes.Where(Function(x) x.CodQuestao = Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica).FirstOrDefault

                ' The message uses the questions' own labels when both are in the list; otherwise
                ' it falls back to a fixed text.
                If Not quePad Is Nothing AndAlso Not quePas Is Nothing Then
                    Throw New ApplicationException(String.Format("{0} deve ser menor que {1}.", quePad.LabelPergunta, quePas.LabelPergunta))
                Else
                    Throw New ApplicationException("PAD deve ser menor que PAS.")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires an answer for every question and passes the first matching answer to that
    ''' question's ValidaItem. Answers with no matching question are not looked at here.
    ''' </summary>
    Friend Shared Sub ValidaItens(questoes As List(Of BOQuestao), itens As List(Of BOAvaliacaoItem))
        For Each qAtual As BOQuestao In questoes
            Dim itemAtual As BOAvaliacaoItem = itens.Where(Function(x) x.CodQuestao = qAtual.CodQuestao).FirstOrDefault

            If Not itemAtual Is Nothing Then
                qAtual.ValidaItem(itemAtual)
            Else
                Throw New ApplicationException(String.Format("Resposta não enviada para a questão '{0}'.", qAtual.Nome))
            End If
        Next
    End Sub
#End Region
End Class
