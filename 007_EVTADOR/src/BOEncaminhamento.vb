Imports SAPHPBO
Imports System.Data.SqlClient
''' <summary>
''' Representa um Encaminhamento
''' </summary>
Public Class BOEncaminhamento

#Region "Atributos Privados"

    ''' <summary>
    ''' Every instance starts on the production database until CurrentDB is set.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodChamado As Integer?
    Protected Friend _CodEncaminhamento As Integer?
    Protected Friend _CodHospitalDestino As Integer?
    Protected Friend _CodHospitalOrigem As Integer?
    Protected Friend _CodPaciente As Integer?
    Protected Friend _CodServico As Integer?
    Protected Friend _Consciencia As String
    Protected Friend _DatahoraEvento As Date?
    Protected Friend _DatahoraInclusao As Date?
    Protected Friend _Descricao As String
    Protected Friend _Equipe As String
    Protected Friend _Evento As String
    Protected Friend _Exposicao As String
    Protected Friend _Idade As Integer?
    Protected Friend _NomeHospitalDestino As String
    Protected Friend _NomePaciente As String
    Protected Friend _Pulso As String
    Protected Friend _Sexo As String
    Protected Friend _TipoEquipe As String
    Protected Friend _TsDescricao As String
    Protected Friend _ViasAereas As String
    Protected Friend _Gravidade As String
    Protected Friend _NomeCentral As String
    Protected Friend _Removido As String
    Protected Friend _EmVagaZero As Boolean?
#End Region

#Region "Atributos Públicos"

    ''' <summary>
    ''' Código do Chamado relacionado ao encaminhamento
    ''' </summary>
    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal value As Integer?)
            _CodChamado = value
        End Set
    End Property

    ''' <summary>
    ''' Código do encaminhamento
    ''' </summary>
    Public Property CodEncaminhamento() As Integer?
        Get
            Return _CodEncaminhamento
        End Get
        Set(ByVal value As Integer?)
            _CodEncaminhamento = value
        End Set
    End Property

    ''' <summary>
    ''' Hospital de destino
    ''' </summary>
    Public Property CodHospitalDestino() As Integer?
        Get
            Return _CodHospitalDestino
        End Get
        Set(ByVal value As Integer?)
            _CodHospitalDestino = value
        End Set
    End Property

    ''' <summary>
    ''' Hospital de origem
    ''' </summary>
    Public Property CodHospitalOrigem() As Integer?
        Get
            Return _CodHospitalOrigem
        End Get
        Set(ByVal value As Integer?)
            _CodHospitalOrigem = value
        End Set
    End Property

    ''' <summary>
    ''' Código do paciente
    ''' </summary>
    Public Property CodPaciente() As Integer?
        Get
            Return _CodPaciente
        End Get
        Set(ByVal value As Integer?)
            _CodPaciente = value
        End Set
    End Property


    ''' <summary>
    ''' Código do Serviço
    ''' </summary>
    Public Property CodServico() As Integer?
        Get
            Return _CodServico
        End Get
        Set(ByVal value As Integer?)
            _CodServico = value
        End Set
    End Property

    ''' <summary>
    ''' consciência do paciente
    ''' </summary>
    Public Property Consciencia() As String
        Get
            Return _Consciencia
        End Get
        Set(ByVal value As String)
            ' The value must not be Nothing: Length is read before the limit check, so
            ' clearing this field, or any other text field below, requires String.Empty. The
            ' limit is inclusive, so a 30-character value is accepted and a 31-character value
            ' throws.
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("Consciencia só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _Consciencia = value
        End Set
    End Property

    ''' <summary>
    ''' Data e hora do evento
    ''' </summary>
    Public Property DatahoraEvento() As Date?
        Get
            Return _DatahoraEvento
        End Get
        Set(ByVal value As Date?)
            _DatahoraEvento = value
        End Set
    End Property

    ''' <summary>
    ''' Data e hora de inclusão no banco
    ''' </summary>
    Public Property DatahoraInclusao() As Date?
        Get
            Return _DatahoraInclusao
        End Get
        Set(ByVal value As Date?)
            _DatahoraInclusao = value
        End Set
    End Property

    ''' <summary>
    ''' Descrição
    ''' </summary>
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            If value.Length > 200 Then _
                Throw New ApplicationException(String.Format("Descricao só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 200, value))
            _Descricao = value
        End Set
    End Property

    ''' <summary>
    ''' Identificação da equipe
    ''' </summary>
    Public Property Equipe() As String
        Get
            Return _Equipe
        End Get
        Set(ByVal value As String)
            If value.Length > 20 Then _
                Throw New ApplicationException(String.Format("Equipe só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 20, value))
            _Equipe = value
        End Set
    End Property

    ''' <summary>
    ''' nome do evento
    ''' </summary>
    Public Property Evento() As String
        Get
            Return _Evento
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("Evento só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _Evento = value
        End Set
    End Property

    ''' <summary>
    ''' Exposição do paciente
    ''' </summary>
    Public Property Exposicao() As String
        Get
            Return _Exposicao
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("Exposicao só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _Exposicao = value
        End Set
    End Property

    ''' <summary>
    ''' Idade do paciente
    ''' </summary>
    Public Property Idade() As Integer?
        Get
            Return _Idade
        End Get
        Set(ByVal value As Integer?)
            _Idade = value
        End Set
    End Property

    ''' <summary>
    ''' Nome do hospital
    ''' </summary>
    Public Property NomeHospitalDestino() As String
        Get
            Return _NomeHospitalDestino
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then _
                Throw New ApplicationException(String.Format("NomeHospitalDestino só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 60, value))
            _NomeHospitalDestino = value
        End Set
    End Property

    ''' <summary>
    ''' Nome do paciente
    ''' </summary>
    Public Property NomePaciente() As String
        Get
            Return _NomePaciente
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then _
                Throw New ApplicationException(String.Format("NomePaciente só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 100, value))
            _NomePaciente = value
        End Set
    End Property

    ''' <summary>
    ''' Pulso do paciente
    ''' </summary>
    Public Property Pulso() As String
        Get
            Return _Pulso
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("Pulso só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _Pulso = value
        End Set
    End Property

    ''' <summary>
    ''' Sexo do paciente
    ''' </summary>
    Public Property Sexo() As String
        Get
            Return _Sexo
        End Get
        Set(ByVal value As String)
            ' One character at most. Salva also rejects an empty value, so a saved referral
            ' always carries exactly one character here.
            If value.Length > 1 Then _
                Throw New ApplicationException(String.Format("Sexo só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 1, value))
            _Sexo = value
        End Set
    End Property

    ''' <summary>
    ''' Tipo de equipe móvel
    ''' </summary>
    Public Property TipoEquipe() As String
        Get
            Return _TipoEquipe
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("TipoEquipe só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _TipoEquipe = value
        End Set
    End Property

    ''' <summary>
    ''' Descrição do Tipo de Socorro
    ''' </summary>
    Public Property TsDescricao() As String
        Get
            Return _TsDescricao
        End Get
        Set(ByVal value As String)
            If value.Length > 300 Then _
                Throw New ApplicationException(String.Format("TsDescricao só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 300, value))
            _TsDescricao = value
        End Set
    End Property

    ''' <summary>
    ''' Vias Áreas do paciente
    ''' </summary>
    Public Property ViasAereas() As String
        Get
            Return _ViasAereas
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("ViasAereas só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _ViasAereas = value
        End Set
    End Property

    ''' <summary>
    ''' A gravidade do caso
    ''' </summary>
    Public Property Gravidade() As String
        Get
            Return _Gravidade
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then _
                Throw New ApplicationException(String.Format("Gravidade só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 30, value))
            _Gravidade = value
        End Set
    End Property

    ''' <summary>
    ''' Nome da Central
    ''' </summary>
    Public Property NomeCentral() As String
        Get
            Return _NomeCentral
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then _
                Throw New ApplicationException(String.Format("Nome Central só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 100, value))
            _NomeCentral = value
        End Set
    End Property

    ''' <summary>
    ''' Indica se o encaminhamento está removido
    ''' </summary>
    Public Property Removido() As String
        Get
            Return _Removido
        End Get
        Set(ByVal value As String)
            ' Holds "1" for a removed referral and "0" otherwise, per AtualizaEncaminhamentos.
            If value.Length > 1 Then _
                Throw New ApplicationException(String.Format("Removido só pode aceitar valores de até {0} caracteres. O valor '{1}' não é válido.", 1, value))
            _Removido = value
        End Set
    End Property

    ''' <summary>
    ''' Indica se o encaminhamento está em Vaga Zero
    ''' </summary>
    Public Property EmVagaZero() As Boolean?
        Get
            Return _EmVagaZero
        End Get
        Set(ByVal value As Boolean?)
            _EmVagaZero = value
        End Set
    End Property


#End Region

#Region "Propriedades"

    ''' <summary>
    ''' Informa em qual database o objeto deve buscar/salvar informações
    ''' </summary>
    ''' <remarks>Este objeto não usa a propriedade CurrentDB. Ele deve ser 
    ''' estabelecido nas declarações de propriedade nos Novos, nos carregamentos, etc
    ''' </remarks>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Desaloca as variáveis para iniciar um novo cadastro ou inicializar um cadastro carregado
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodChamado = Nothing
        _CodEncaminhamento = Nothing
        _CodHospitalDestino = Nothing
        _CodHospitalOrigem = Nothing
        _CodPaciente = Nothing
        _CodServico = Nothing
        _Consciencia = String.Empty
        _DatahoraEvento = Nothing
        _DatahoraInclusao = Nothing
        _Descricao = String.Empty
        _Equipe = String.Empty
        _Evento = String.Empty
        _Exposicao = String.Empty
        _Idade = Nothing
        _NomeHospitalDestino = String.Empty
        _NomePaciente = String.Empty
        _Pulso = String.Empty
        _Sexo = String.Empty
        _TipoEquipe = String.Empty
        _TsDescricao = String.Empty
        _ViasAereas = String.Empty
        _Gravidade = String.Empty
        _NomeCentral = String.Empty
        _Removido = String.Empty

    End Sub

#End Region

#Region "Carregamento"

    ''' <summary>
    ''' Retorna uma instância de Encaminhamento carregada com os dados do registro selecionado.
    ''' </summary>
    ''' <param name="CodEncaminhamento">Código do Encaminhamento a ser carregado</param>
    ''' <param name="Trans">Transação caso a leitura ocorra dentro de uma transação</param>
    ''' <returns>True se carregou com sucesso</returns>
    Public Function Carrega(ByVal CodEncaminhamento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEncaminhamento.Carrega(Me, CodEncaminhamento, Trans)
    End Function

    ''' <summary>
    ''' Carrega os dados de um encaminhamento com base na chave alternativa (CodChamado,CodPaciente)
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChamado As Integer?, ByVal CodPaciente As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
        ' (CodChamado, CodPaciente) is the alternate key used by RemocaoLogica and
        ' AtualizaEncaminhamentos to find an existing referral.
        Return DBEncaminhamento.CarregaAK1(Me, CodChamado, CodPaciente, Trans)
    End Function

    ''' <summary>
    ''' Retorna um array de instâncias de encaminhamentos carregadas com os dados dos registros que satisfazem o critério
    ''' </summary>
    ''' <param name="Filtro">Estrutura contendo os parâmetros de carregamento</param>
    ''' <param name="nMaxReg">Número máximo de registros. Zero ou valor não informado indica nenhum limite</param>
    ''' <param name="Trans">Transação caso a leitura ocorra dentro de uma transação</param>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEncaminhamento, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) _
                                        As BOEncaminhamento()
        Return DBEncaminhamento.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Retorna um DataTable com os dados dos registros que satisfazem o critério
    ''' </summary>
    ''' <param name="Filtro">Estrutura contendo os parâmetros de carregamento</param>
    ''' <param name="nMaxReg">Número máximo de registros. Zero ou valor não informado indica nenhum limite</param>
    ''' <param name="Trans">Transação caso a leitura ocorra dentro de uma transação</param>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroEncaminhamento, _
                                     Optional ByVal nMaxReg As Integer = 0, _
                                     Optional ByVal Trans As Object = Nothing) _
                                     As DataTable
        Return DBEncaminhamento.CarregaDT(Filtro, nMaxReg, Trans)
    End Function


    ''' <summary>
    ''' Retorna um DataTable com totais de encaminhamento por TS/CID, Hospital e Especialidade
    ''' </summary>
    Public Shared Function CarregaDTPorEspecialidade(ByVal CodTS As Integer?, ByVal CodCID10 As Integer?, ByVal CodRegiao As Integer?, _
                                                     Optional ByVal nCodHospital As Integer = 0, Optional ByVal nMaxReg As Integer = 0, _
                                                     Optional ByVal Trans As Object = Nothing, Optional CodEspecialidade As Integer? = Nothing) As DataTable
        Return DBEncaminhamento.CarregaDTPorEspecialidade(CodTS, CodCID10, CodRegiao, nCodHospital, nMaxReg, Trans, CodEspecialidade:=CodEspecialidade)
    End Function
    ''' <summary>
    ''' Retorna um DataTable com totais de encaminhamento por TS/CID, Hospital e Especialidade
    ''' </summary>
    Public Shared Function CarregaDTPorEspecialidadeDetalhes(ByVal nCodHospital As Integer, ByVal dtAux As Date, _
                                                           Optional ByVal nMaxReg As Integer = 0, _
                                                           Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEncaminhamento.CarregaDTPorEspecialidadeDetalhes(nCodHospital, dtAux, nMaxReg, Trans)
    End Function
    ''' <summary>
    ''' Retorna um DataTable com totais de encaminhamento por TS/CID e Hospital
    ''' </summary>
    Public Shared Function CarregaDTTotalHospital(ByVal CodTS As Integer?, ByVal CodCID10 As Integer?, ByVal CodRegiao As Integer?, _
                                                     Optional ByVal nMaxReg As Integer = 0, _
                                                     Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBEncaminhamento.CarregaDTTotalHospital(CodTS, CodCID10, CodRegiao, nMaxReg, Trans)
    End Function
#End Region

#Region "Alteração"

    ''' <summary>
    ''' Salva os dados de um encaminhamento
    ''' </summary>
    ''' <param name="Trans">Transação caso a inclusão ocorra dentro de uma transação</param>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' All required fields are checked before DBEncaminhamento.Salva is called, so a
        ' rejected referral writes nothing. The order of the checks decides which message is
        ' raised first when several fields are missing.
        If Not _CodChamado.HasValue Then _
            Throw New ApplicationException("Cod Chamado: Campo obrigatório não preenchido.")

        If Not _CodPaciente.HasValue Then _
            Throw New ApplicationException("Cod Paciente: Campo obrigatório não preenchido.")

        If Not _DatahoraEvento.HasValue Then _
            Throw New ApplicationException("Datahora Evento: Campo obrigatório não preenchido.")

        If Not _DatahoraInclusao.HasValue Then _
            Throw New ApplicationException("Datahora Inclusao: Campo obrigatório não preenchido.")

        ' A new instance leaves _Sexo as Nothing unless ZeraObjeto ran. The VB = operator
        ' treats Nothing as equal to String.Empty, so an unset Sexo is also rejected. Together
        ' with the 1-character setter limit, this means Sexo must be exactly one character.
        If _Sexo = String.Empty Then _
            Throw New ApplicationException("Sexo: Campo obrigatório não preenchido.")

        DBEncaminhamento.Salva(Me, Trans)

    End Sub

    ''' <summary>
    ''' Realiza a remoção lógica de um encaminhamento que tenha uma chamado e um paciente específicos.
    ''' </summary>
    ''' <param name="CodChamado">Código do chamado</param>
    ''' <param name="CodPaciente">Código do Paciente</param>
    ''' <param name="Trans">Transação caso a remoção ocorra dentro de uma transação</param>
    Public Shared Sub RemocaoLogica(ByVal Usuario As String, ByVal Senha As String,
                                    ByVal CodChamado As Integer, ByVal CodPaciente As Integer, ByVal Remover As Boolean, Optional ByVal Trans As Object = Nothing)
        Dim oEncaminhamento As New BOEncaminhamento

        ' When the credentials are not accepted, the method returns without raising an error
        ' and changes nothing.
        If BOUsuario.ValidaUsuarioViewer(Usuario, Senha) IsNot Nothing Then
            ' Both codes must be positive for a lookup. Otherwise, or when CarregaAK1 finds
            ' nothing (its result is not checked), an unloaded instance is passed to
            ' DBEncaminhamento.RemocaoLogica.
            If CodPaciente > 0 AndAlso CodChamado > 0 Then
                oEncaminhamento.CarregaAK1(CodChamado, CodPaciente)
            End If
            DBEncaminhamento.RemocaoLogica(oEncaminhamento, Remover, Trans)
        End If
    End Sub

    ''' <summary>
    ''' Remove o encaminhamento do banco de dados. Utilizado apenas para pruebas
    ''' </summary>
    ''' <param name="Trans">Transação caso a remoção ocorra dentro de uma transação</param>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Only a referral that was loaded or saved has a code, so a new unsaved instance
        ' cannot be removed.
        If Not _CodEncaminhamento.HasValue Then _
            Throw New ApplicationException("Este encaminhamento ainda não foi salvo no banco de dados para poder ser removido.")

        DBEncaminhamento.Remove(Me, Trans)

    End Sub

    ''' <summary>
    ''' Retorna um array de instâncias de encaminhamentos carregadas com os dados dos registros que possuem todas as informações relevantes a serem sincronizadas
    ''' </summary>
    ''' <param name="Filtro">Estrutura contendo os parâmetros de carregamento</param>
    ''' <param name="Trans">Transação caso a leitura ocorra dentro de uma transação</param>
    Public Shared Function CarregaArrayEncaminhamentosAtualizados(ByVal Filtro As FiltroEncaminhamento, _
                                                                  Optional ByVal Trans As Object = Nothing) _
                                                                  As BOEncaminhamento()
        Return DBEncaminhamento.CarregaArrayEncaminhamentosAtualizados(Filtro, Trans)
    End Function

    ''' <summary>
    ''' Gera e salva um encaminhamento a partir do chamado, paciente e decisão do médico
    ''' </summary>
    Public Shared Sub GeraESalvaEncaminhamento(ByVal chamado As BOChamado, ByVal paciente As BOPaciente, ByVal decisao As BODecisao,
                                               ByVal trans As Object)
        Dim Encaminhamento As New BOEncaminhamento
        With Encaminhamento
            .CodEncaminhamento = Nothing
            .CodPaciente = paciente.CodPaciente
            .CodChamado = chamado.CodChamado
            ' The inclusion time is read through the same transaction used for the save.
            .DatahoraInclusao = BOMisc.DataHoraAtual(trans)
            ' The integer 0 converts to the string "0", the value this class uses for a
            ' referral that is not removed. "1" marks a removed one.
            .Removido = 0

            .NomePaciente = paciente.Nome
            .Idade = paciente.Idade
            .Sexo = paciente.Sexo
            If decisao.CodCid10.HasValue Then
                ' A CID-10 decision takes precedence over a TS decision, formatted as code, a
                ' space, then description, for example "X99 Description". When the decision
                ' has neither, TsDescricao is left unset. The combined text must fit the
                ' 300-character limit or the setter throws.
                .TsDescricao = String.Format("{0} {1}", decisao.Cid10.Codigo, decisao.Cid10.Descricao)
            ElseIf decisao.CodTs.HasValue Then
                .TsDescricao = decisao.TipoSocorro.Descricao
            End If

            Dim origem As New BOLocal
            Dim destino As New BOLocal

            If chamado.CodOrigem.HasValue Then
                origem.Carrega(chamado.CodOrigem, trans)
            End If
            If chamado.CodDestino.HasValue Then
                destino.Carrega(chamado.CodDestino, trans)
            End If
            .CodHospitalOrigem = origem.CodHospital
            .CodHospitalDestino = decisao.CodHospitalDestino
            ' The hospital chosen in the decision takes precedence. Only when it has none is
            ' the hospital of the call's destination location used.
            If Not .CodHospitalDestino.HasValue Then .CodHospitalDestino = destino.CodHospital
            ' The hospital name is looked up only when a destination code was found; otherwise
            ' NomeHospitalDestino stays unset.
            If .CodHospitalDestino.HasValue Then
                Dim hospital As New BOHospital
                hospital.Carrega(.CodHospitalDestino, trans)
                .NomeHospitalDestino = hospital.Nome
            End If
            .EmVagaZero = decisao.EmVagaZero
            .CodServico = chamado.CodServico
            .Gravidade = BOGravidades.Valor2Texto(decisao.Gravidade)
            ' Each of these four setters accepts at most 30 characters, so any exception here
            ' stops the referral before it is saved.
            .Consciencia = QuestionarioNome(decisao.CodConsciencia, trans)
            .Exposicao = QuestionarioNome(decisao.CodExposicao, trans)
            .ViasAereas = QuestionarioNome(decisao.CodVias, trans)
            .Pulso = QuestionarioNome(decisao.CodPulso, trans)
            If decisao.CodEquipe.HasValue Then
                Dim equipe As New BOEquipe
                ' Team, central and event fields are filled only when the team loads. When it
                ' does not, they keep their unset values and the referral is still saved,
                ' subject to the checks in Salva.
                If equipe.Carrega(decisao.CodEquipe, trans) Then
                    .TipoEquipe = equipe.TipoEquipe.Nome
                    .Equipe = equipe.Nome
                    .NomeCentral = equipe.Central.Nome
                    If equipe.CodEvento.HasValue Then
                        Dim evento As New BOEvento
                        If evento.Carrega(equipe.CodEvento, trans) Then
                            .Evento = BOEventos.Valor2Texto(evento.Evento)
                            ' DatahoraEvento is only filled here. Without a loaded team that
                            ' has a loadable event it stays empty, and Salva then rejects the
                            ' referral with "Datahora Evento".
                            .DatahoraEvento = evento.Datahora
                            .Descricao = evento.Descricao
                        End If
                    End If
                End If
            End If
            .Salva(trans)
        End With
    End Sub

    ''' <summary>
    ''' Returns "Não Informado" when no code was given, "Indisponível" when a code was given but
    ''' the questionnaire did not load, and the questionnaire name otherwise. Both fixed texts
    ''' are 12 to 13 characters long, within the 30-character limit of the fields they fill. A
    ''' longer questionnaire name makes the setter throw before Salva is reached.
    ''' </summary>
    Private Shared Function QuestionarioNome(ByVal cod As Integer?, ByVal trans As Object) As String
        If cod.HasValue Then
            Dim questionario As New BOQuestionario
            If questionario.Carrega(cod, trans) Then
                Return questionario.Nome
            End If
            Return "Indisponível"
        End If
        Return "Não Informado"
    End Function

    ''' <summary>
    ''' Gera e salva novos encaminhamentos a partir de um chamado
    ''' </summary>
    Public Shared Sub GeraESalvaEncaminhamentos(ByVal chamado As BOChamado, ByVal paciente As BOPaciente, ByVal trans As Object)
        ' One referral is generated per decision of the call. An exception from any decision
        ' stops the loop, while referrals already saved stay inside trans, so the caller
        ' decides whether to roll them back.
        For Each decisao As BODecisao In chamado.ArrayDecisoes()
            BOEncaminhamento.GeraESalvaEncaminhamento(chamado, paciente, decisao, trans)
        Next
    End Sub


    Public Shared Sub AtualizaEncaminhamentos(ByVal oFiltro As FiltroEncaminhamento, ByVal bAtivarLimpeza As Boolean, Optional ByVal Trans As Object = Nothing)
        Dim oEncaminhamento As BOEncaminhamento
        Dim nDiasManterConcluidos As Integer
        Dim oEncaminhamentoLeitura As New BOEncaminhamento
        ' Only referrals that carry all the information to be synchronized are read here. Each
        ' one is then matched against the stored referral by call and patient.
        Dim oArray As BOEncaminhamento() = BOEncaminhamento.CarregaArrayEncaminhamentosAtualizados(oFiltro, Trans)
        For Each oEncaminhamentoLeitura In oArray
            oEncaminhamento = New BOEncaminhamento
            ' When the pair (CodChamado, CodPaciente) has no stored referral yet, a fresh
            ' referral is built from the keys of the read one, with CodEncaminhamento empty
            ' and Removido set to "0". This means the removal branch below is only reached for
            ' referrals that were actually loaded and so carry a CodEncaminhamento, which
            ' Remove requires.
            If Not oEncaminhamento.CarregaAK1(oEncaminhamentoLeitura.CodChamado, oEncaminhamentoLeitura.CodPaciente, Trans) Then
                oEncaminhamento.CodEncaminhamento = Nothing
                oEncaminhamento.CodPaciente = oEncaminhamentoLeitura.CodPaciente
                oEncaminhamento.CodChamado = oEncaminhamentoLeitura.CodChamado
                oEncaminhamento.DatahoraInclusao = oEncaminhamentoLeitura.DatahoraInclusao
                ' Same "0" marker as in GeraESalvaEncaminhamento, so a newly built referral is
                ' never treated as removed below.
                oEncaminhamento.Removido = 0
            End If

            ' A referral marked "1" is deleted from the table instead of being updated with
            ' the incoming data, and only when bAtivarLimpeza is set; otherwise it stays as it is.
            If oEncaminhamento.Removido = "1" Then
                If bAtivarLimpeza AndAlso nDiasManterConcluidos > 0 Then
                    Dim dtAux As Date = BOMisc.DataHoraAtual
                    If dtAux.Subtract(oEncaminhamento.DatahoraEvento.Value).TotalDays >= nDiasManterConcluidos Then
                        oEncaminhamento.Remove(Trans)
                    End If
                ElseIf bAtivarLimpeza Then
                    oEncaminhamento.Remove(Trans)
                End If
            Else
                ' Apart from the four fields tested for emptiness, every field is overwritten
                ' with the incoming value, so the read referral takes precedence over what was
                ' stored.
                oEncaminhamento.NomePaciente = oEncaminhamentoLeitura.NomePaciente
                oEncaminhamento.Idade = oEncaminhamentoLeitura.Idade
                oEncaminhamento.Sexo = oEncaminhamentoLeitura.Sexo
                oEncaminhamento.TsDescricao = oEncaminhamentoLeitura.TsDescricao
                oEncaminhamento.CodHospitalOrigem = oEncaminhamentoLeitura.CodHospitalOrigem
                oEncaminhamento.CodHospitalDestino = oEncaminhamentoLeitura.CodHospitalDestino
                oEncaminhamento.NomeHospitalDestino = oEncaminhamentoLeitura.NomeHospitalDestino
                ' Consciencia, Exposicao, ViasAereas and Pulso keep their stored value when
                ' the incoming one is empty. The VB string comparison treats Nothing as equal
                ' to String.Empty, so a Nothing source also leaves the stored value in place.
                If oEncaminhamentoLeitura.Consciencia <> String.Empty Then
                    oEncaminhamento.Consciencia = oEncaminhamentoLeitura.Consciencia
                End If
                If oEncaminhamentoLeitura.Exposicao <> String.Empty Then
                    oEncaminhamento.Exposicao = oEncaminhamentoLeitura.Exposicao
                End If
                If oEncaminhamentoLeitura.ViasAereas <> String.Empty Then
                    oEncaminhamento.ViasAereas = oEncaminhamentoLeitura.ViasAereas
                End If
                If oEncaminhamentoLeitura.Pulso <> String.Empty Then
                    oEncaminhamento.Pulso = oEncaminhamentoLeitura.Pulso
                End If
                oEncaminhamento.TipoEquipe = oEncaminhamentoLeitura.TipoEquipe
                oEncaminhamento.Equipe = oEncaminhamentoLeitura.Equipe
                oEncaminhamento.Evento = oEncaminhamentoLeitura.Evento
                oEncaminhamento.DatahoraEvento = oEncaminhamentoLeitura.DatahoraEvento
                oEncaminhamento.Descricao = oEncaminhamentoLeitura.Descricao
                oEncaminhamento.Gravidade = oEncaminhamentoLeitura.Gravidade
                oEncaminhamento.NomeCentral = oEncaminhamentoLeitura.NomeCentral
                oEncaminhamento.EmVagaZero = oEncaminhamentoLeitura.EmVagaZero
                oEncaminhamento.CodServico = oEncaminhamentoLeitura.CodServico
                oEncaminhamento.Salva(Trans)
            End If
        Next
    End Sub

#End Region

    Public Shared Function VerificaExistenciaAtributoEmVagaZero() As Boolean
        ' Always checks the production database, regardless of CurrentDB.
        Return DBEncaminhamento.ExisteAtributoEmVagaZero(Nothing, eDatabases.Producao)
    End Function

    Public Shared Function CarregaDTVagaZero() As DataTable
        Return DBEncaminhamento.CarregaDTVagaZero()
    End Function

End Class 'BOEncaminhamento
