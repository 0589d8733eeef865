' Represents one call record (chamado) as nullable column fields with length-checked string
' setters and lazily loaded related objects, and gathers the operations that act on a call.
' AbreChamado opens a call: it creates one Producao transaction, runs ChamadoValidadorAbertura,
' then drives the nested CriadorChamado steps in a fixed order so that later steps can use keys
' written by earlier ones, commits, and only afterwards sends team notifications. CopiaChamado
' builds opening data from an existing call through the nested Copiador and hands it to
' AbreChamado. Instance methods such as Carrega, Salva, Remove, EncerraChamado and
' AdicionaPaciente pass persistence to DBChamado and related business objects, and use a caller's
' transaction when one is given. _DefaultDB is the database setting shared with every lazily
' loaded reference.
Imports System.Text

Public Class BOChamado
    Implements ISolicitanteEventos
    ''' <summary>
    ''' Database setting for this object, exposed through CurrentDB; it starts as Producao and is
    ''' copied to each reference object the lazy properties create or reload.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Protected Friend makes these fields reachable from subclasses and from any code in the same
    ''' assembly, so they can be filled without going through the property setters and their length
    ''' checks.
    ''' </summary>
    Protected Friend _Gravidade As System.Nullable(Of Integer)
    Protected Friend _Ciclico As System.Nullable(Of Integer)
    Protected Friend _CodBairro As System.Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind the Bairro property; it is compared with _CodBairro on each read and reloaded
    ''' when the two differ. The other _ref fields below cache Destino, Origem, Solicitante,
    ''' TipoOutroEvento, Usuario and Servico in the same way.
    ''' </summary>
    Protected Friend _refCodBairro As EVTADOR.BOBairro
    Protected Friend _CodChamado As System.Nullable(Of Integer)
    Protected Friend _CodCliente As String
    Protected Friend _CodDestino As System.Nullable(Of Integer)
    Protected Friend _refCodDestino As EVTADOR.BOLocal
    Protected Friend _CodOrigem As System.Nullable(Of Integer)
    Protected Friend _refCodOrigem As EVTADOR.BOLocal
    Protected Friend _CodSolicitante As System.Nullable(Of Integer)
    Protected Friend _refCodSolicitante As EVTADOR.BOSolicitante
    Protected Friend _CodTpoe As System.Nullable(Of Integer)
    Protected Friend _refCodTpoe As EVTADOR.BOTipoOutroEvento
    Protected Friend _CodUsuario As System.Nullable(Of Integer)
    Protected Friend _refCodUsuario As EVTADOR.BOUsuario
    Protected Friend _Descricao As String
    Protected Friend _Endereco As String
    Protected Friend _HoraFim As System.Nullable(Of Date)
    Protected Friend _HoraInicio As System.Nullable(Of Date)
    Protected Friend _Idade As System.Nullable(Of Integer)
    Protected Friend _Meses As System.Nullable(Of Integer)
    Protected Friend _Motivo As System.Nullable(Of Integer)
    Protected Friend _MotivoRegistrado As System.Nullable(Of Integer)
    Protected Friend _NomeCliente As String
    Protected Friend _Numeral As String
    Protected Friend _Paciente As String
    Protected Friend _Periodicidade As System.Nullable(Of Integer)
    Protected Friend _Referencia As String
    Protected Friend _Relacao As System.Nullable(Of Integer)
    Protected Friend _Sexo As String
    Protected Friend _Situacao As System.Nullable(Of Integer)
    Protected Friend _Solicitante As String
    Protected Friend _Telefone As String
    Protected Friend _TempoRecepcao As System.Nullable(Of Single)
    Protected Friend _TempoTotal As System.Nullable(Of Single)
    Protected Friend _TipoCliente As System.Nullable(Of Integer)
    Protected Friend _TipoTransporte As System.Nullable(Of Integer)
    ''' <summary>
    ''' Remove refuses to run while this is empty, and AvaliaSocorroMultiplo copies it back after
    ''' saving through a separate object.
    ''' </summary>
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _Valor As System.Nullable(Of Decimal)
    Protected Friend _CodServico As System.Nullable(Of Integer)
    Protected Friend _refCodServico As EVTADOR.BOServicoApoio
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Opens a call in three gated stages: create the transaction, validate, then save everything.
    ''' Sucesso stays Nothing while a stage passes, and each later stage runs only while it is still
    ''' Nothing. Every path ends with Sucesso set to True or False, and CodChamado is filled only on
    ''' success.
    ''' </summary>
    Public Shared Function AbreChamado(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados) As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaResposta
        Dim resposta As New EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaResposta
        Dim trans As Object = Nothing
        Dim fde As BOEvento.FabricaDeEventos = Nothing

        Try
            ' If the transaction can't be created, Sucesso becomes False here, so both later
            ' stages are skipped.
            trans = DBControl.CriaTransacao(eDatabases.Producao)
        Catch ex As Exception
            DBControl.FinalizaTransacao(trans, False)
            resposta.Sucesso = False
            resposta.CodChamado = Nothing
            resposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {
                .Escopo = "BOChamado.AbreChamado",
                .Mensagem = ex.Message
            })
        End Try

        If Not resposta.Sucesso.HasValue Then
            Try
                Dim controlador As New SuporteOperacoes.Abertura.ChamadoValidadorAbertura(dados)
                ' ValidaRegras replaces the message list, and any message at all counts as a rule
                ' failure that ends the transaction. If it returns Nothing, the ?. comparison
                ' yields Nothing, which the If treats as False, so the open goes on.
                resposta.Mensagens = controlador.ValidaRegras(trans)
                If resposta.Mensagens?.Count > 0 Then
                    DBControl.FinalizaTransacao(trans, False)
                    resposta.Sucesso = False
                End If
            Catch ex As Exception
                ' When ValidaRegras throws, the assignment above never happened, so the exception
                ' text goes into the list the response already held.
                resposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "BOChamado.AbreChamado",
                    .Mensagem = ex.Message
                })
                DBControl.FinalizaTransacao(trans, False)
                resposta.Sucesso = False
                resposta.CodChamado = Nothing
            End Try
        End If

        If Not resposta.Sucesso.HasValue Then
            Try
                ' One timestamp is taken here and handed to both SalvaDadosChamado and
                ' SalvaDecisao, so the call's HoraInicio and the decision's Datahora are equal.
                Dim agora = BOMisc.DataHoraAtual(Nothing, Nothing)
                ' Each step returns Nothing on success or a single message, and a non-Nothing erro
                ' skips every later step. The order carries dependencies: SalvaDadosChamado
                ' assigns the CodChamado used by all the others, Origem and Destino are saved
                ' before SalvaReferenciasLocais copies their CodLocal, SalvaDadosPaciente runs
                ' before SalvaSinaisVitais and SalvaDecisao read CodPaciente, and SalvaDecisao
                ' runs before SalvaAndamento reads CodDecisao.
                Dim erro As SuporteOperacoes.RegraMensagemValidacao = CriadorChamado.SalvaDadosChamado(dados, agora, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosApp(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosOrigem(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosDestino(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaReferenciasLocais(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosPaciente(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaSinaisVitais(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosFaturamento(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaQuestionarioRecepcao(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDecisao(dados, agora, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaObservacoes(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaMensagensChat(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaAndamento(dados, trans)
                ' fde is passed ByRef. CriaEventos creates it only when the decision names a team;
                ' otherwise it stays Nothing and the ?. call below sends nothing.
                If erro Is Nothing Then erro = CriadorChamado.CriaEventos(dados, fde, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaIdAbertura(dados, trans)
                If erro Is Nothing Then erro = CriadorChamado.SalvaDadosChamadoGtLoc(dados, trans)
                If erro Is Nothing Then
                    ' The commit comes before notifications, so a failure while notifying can no
                    ' longer undo the saved call.
                    DBControl.FinalizaTransacao(trans, True)
                    resposta.Sucesso = True
                    resposta.CodChamado = dados.Chamado.CodChamado
                    Try
                        fde?.EnviaNotificacoes()
                    Catch ex As Exception
                        ' A notification failure only adds a message. Sucesso stays True and
                        ' CodChamado is kept, so a non-empty Mensagens does not by itself mean the
                        ' open failed.
                        resposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {
                            .Escopo = "BOChamado.AbreChamado",
                            .Mensagem = $"O chamado foi aberto com sucesso porém houve um problema ao notificar a equipe: {ex.Message}"
                        })
                    End Try
                Else
                    ' Because the chain stops at the first error, only the failing step's message
                    ' is reported.
                    DBControl.FinalizaTransacao(trans, False)
                    resposta.Sucesso = False
                    resposta.CodChamado = Nothing
                    resposta.Mensagens.Add(erro)
                End If
            Catch ex As Exception
                ' This handler covers exceptions raised outside the steps' own handlers, for
                ' example from DataHoraAtual or from the commit call, and ends the transaction
                ' with False.
                resposta.Mensagens.Add(New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "BOChamado.AbreChamado",
                    .Mensagem = ex.Message
                })
                DBControl.FinalizaTransacao(trans, False)
                resposta.Sucesso = False
                resposta.CodChamado = Nothing
            End Try
        End If

        Return resposta
    End Function

    ''' <summary>
    ''' Opens a new call from an existing one under codUsuario. The copied call, origin, destination
    ''' and first patient come from Copiador, and a system observation records the model's code.
    ''' Every outcome, including exceptions, comes back as a ChamadoAberturaResposta instead of
    ''' being thrown.
    ''' </summary>
    Public Shared Function CopiaChamado(codUsuario As Integer, chamadoModelo As BOChamado, inverterOrigemDestino As Boolean) As SuporteOperacoes.Abertura.ChamadoAberturaResposta
        Dim resposta As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaResposta
        Try
            ' A model is rejected only when its Motivo is not Transporte and its Situacao is not
            ' Encerrado. So a closed call of any motive can be copied, and so can a transport call
            ' in any situation. An empty Motivo reads as 0 and so counts as non-transport.
            If chamadoModelo.Motivo.GetValueOrDefault(0) <> eMotivo.Transporte AndAlso chamadoModelo.Situacao.GetValueOrDefault(1) <> eSituacaoChamado.Encerrado Then
                resposta = New EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaResposta With {
                    .Sucesso = False,
                    .Mensagens = New List(Of EVTADOR.SuporteOperacoes.RegraMensagemValidacao) From {
                        New SuporteOperacoes.RegraMensagemValidacao With {
                            .Escopo = "ChamadoModelo",
                            .Mensagem = "Somente chamados de transporte podem ser copiados sem estarem encerrados!"
                        }
                    }
                }
            Else
                ' With inverterOrigemDestino set, the model's destination becomes the new origin.
                ' All reads use the model's CurrentDB, while Copiador switches each copy to
                ' Producao, so a model read from another database is reopened in production.
                Dim dadosOperacao As New EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados With {
                    .Chamado = Copiador.CopiaDadosChamado(chamadoModelo.CodChamado, chamadoModelo.CurrentDB, codUsuario),
                    .Origem = Copiador.CopiaDadosLocal(If(inverterOrigemDestino, chamadoModelo.CodDestino, chamadoModelo.CodOrigem), chamadoModelo.CurrentDB),
                    .Paciente = Copiador.CopiaDadosPaciente(chamadoModelo.CodChamado, chamadoModelo.CurrentDB),
                    .Observacoes = New List(Of BOObservacao) From {Copiador.CopiaObservacao(chamadoModelo.CodChamado, codUsuario)}
                }
                ' Only transport calls get a destination. For any other motive Destino stays
                ' Nothing and SalvaDadosDestino skips it. An empty Motivo makes this comparison
                ' Nothing, which the If treats as False.
                If chamadoModelo.Motivo = eMotivo.Transporte Then
                    dadosOperacao.Destino = Copiador.CopiaDadosLocal(If(inverterOrigemDestino, chamadoModelo.CodOrigem, chamadoModelo.CodDestino), chamadoModelo.CurrentDB)
                End If
                ' Validation, saving and notification all happen inside AbreChamado, so its
                ' response is returned unchanged.
                resposta = BOChamado.AbreChamado(dadosOperacao)
            End If
        Catch ex As Exception
            ' Exceptions raised while building the copy, such as Copiador failing to load the
            ' model, end up here as a failed response with the exception text.
            resposta = New EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaResposta With {
                .Sucesso = False,
                .Mensagens = New List(Of EVTADOR.SuporteOperacoes.RegraMensagemValidacao) From {
                    New SuporteOperacoes.RegraMensagemValidacao With {
                        .Escopo = "ChamadoModelo",
                        .Mensagem = ex.Message
                    }
                }
            }
        End Try

        Return resposta
    End Function

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property Gravidade() As System.Nullable(Of Integer)
        Get
            Return _Gravidade
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Gravidade = value
        End Set
    End Property
    Public Property Ciclico() As System.Nullable(Of Integer)
        Get
            Return _Ciclico
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Ciclico = value
        End Set
    End Property
    Public Property CodBairro() As System.Nullable(Of Integer)
        Get
            Return _CodBairro
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodBairro = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loads the neighbourhood for _CodBairro and reuses the cached object while its code
    ''' still matches. Trace: the first read with CodBairro 5 creates a BOBairro and loads 5; a
    ''' second read returns it without loading; after CodBairro is set to 7 the next read reloads
    ''' the same instance with 7; with CodBairro empty it returns a fresh unloaded BOBairro.
    ''' Destino, Origem, Solicitante, TipoOutroEvento, Usuario and Servico repeat this pattern.
    ''' </summary>
    Public ReadOnly Property Bairro() As EVTADOR.BOBairro
        Get
            Dim bCarrega As Boolean = False

            If _refCodBairro Is Nothing Then
                _refCodBairro = New EVTADOR.BOBairro
                _refCodBairro.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            ' Each later check runs only while bCarrega is still False, so a decision made by an
            ' earlier check is never undone.
            If Not bCarrega And Not _CodBairro.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodBairro.CodBairro.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                ' Reaching this comparison means both codes have values, so neither .Value can
                ' throw.
                If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodBairro.HasValue Then
                    _refCodBairro = New EVTADOR.BOBairro
                    _refCodBairro.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is copied again before every load, so the load follows this
                    ' object's current database even if CurrentDB changed after the first read.
                    _refCodBairro.CurrentDB = _DefaultDB
                    _refCodBairro.Carrega(_CodBairro.Value)
                End If
            End If

            Return _refCodBairro
        End Get
    End Property
    Public Property CodChamado() As System.Nullable(Of Integer)
        Get
            Return _CodChamado
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodChamado = value
        End Set
    End Property
    Public Property CodCliente() As String
        Get
            Return _CodCliente
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                ' Nothing is accepted. A string longer than 25 characters throws an
                ' ApplicationException whose localized text names the column, the limit and the
                ' rejected value. The other string setters follow this pattern with their own
                ' limits.
                If value.Length > 25 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColCOD_CLIENTE"), "25", value))
            End If
            _CodCliente = value
        End Set
    End Property
    Public Property CodDestino() As System.Nullable(Of Integer)
        Get
            Return _CodDestino
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodDestino = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loaded BOLocal for _CodDestino, cached and reloaded on a code change exactly like
    ''' Bairro.
    ''' </summary>
    Public ReadOnly Property Destino() As EVTADOR.BOLocal
        Get
            Dim bCarrega As Boolean = False

            If _refCodDestino Is Nothing Then
                _refCodDestino = New EVTADOR.BOLocal
                _refCodDestino.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodDestino.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodDestino.CodLocal.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodDestino.CodLocal.Value <> _CodDestino.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodDestino.HasValue Then
                    _refCodDestino = New EVTADOR.BOLocal
                    _refCodDestino.CurrentDB = _DefaultDB
                Else
                    _refCodDestino.CurrentDB = _DefaultDB
                    _refCodDestino.Carrega(_CodDestino.Value)
                End If
            End If

            Return _refCodDestino
        End Get
    End Property
    Public Property CodOrigem() As System.Nullable(Of Integer)
        Get
            Return _CodOrigem
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodOrigem = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loaded BOLocal for _CodOrigem, following the Bairro pattern;
    ''' SinalizaRegulacaoEmAndamento reads Retornar through it.
    ''' </summary>
    Public ReadOnly Property Origem() As EVTADOR.BOLocal
        Get
            Dim bCarrega As Boolean = False

            If _refCodOrigem Is Nothing Then
                _refCodOrigem = New EVTADOR.BOLocal
                _refCodOrigem.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodOrigem.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodOrigem.CodLocal.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodOrigem.CodLocal.Value <> _CodOrigem.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodOrigem.HasValue Then
                    _refCodOrigem = New EVTADOR.BOLocal
                    _refCodOrigem.CurrentDB = _DefaultDB
                Else
                    _refCodOrigem.CurrentDB = _DefaultDB
                    _refCodOrigem.Carrega(_CodOrigem.Value)
                End If
            End If

            Return _refCodOrigem
        End Get
    End Property
    Public Property CodSolicitante() As System.Nullable(Of Integer)
        Get
            Return _CodSolicitante
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodSolicitante = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loaded BOSolicitante matched on its CodSolicitante, following the Bairro pattern.
    ''' </summary>
    Public ReadOnly Property Solicitante() As EVTADOR.BOSolicitante
        Get
            Dim bCarrega As Boolean = False

            If _refCodSolicitante Is Nothing Then
                _refCodSolicitante = New EVTADOR.BOSolicitante
                _refCodSolicitante.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodSolicitante.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodSolicitante.CodSolicitante.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodSolicitante.CodSolicitante.Value <> _CodSolicitante.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodSolicitante.HasValue Then
                    _refCodSolicitante = New EVTADOR.BOSolicitante
                    _refCodSolicitante.CurrentDB = _DefaultDB
                Else
                    _refCodSolicitante.CurrentDB = _DefaultDB
                    _refCodSolicitante.Carrega(_CodSolicitante.Value)
                End If
            End If

            Return _refCodSolicitante
        End Get
    End Property
    Public Property CodTpoe() As System.Nullable(Of Integer)
        Get
            Return _CodTpoe
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodTpoe = value
        End Set
    End Property
    Public ReadOnly Property TipoOutroEvento() As EVTADOR.BOTipoOutroEvento
        Get
            Dim bCarrega As Boolean = False

            If _refCodTpoe Is Nothing Then
                _refCodTpoe = New EVTADOR.BOTipoOutroEvento
                _refCodTpoe.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodTpoe.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodTpoe.CodTpoe.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodTpoe.CodTpoe.Value <> _CodTpoe.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodTpoe.HasValue Then
                    _refCodTpoe = New EVTADOR.BOTipoOutroEvento
                    _refCodTpoe.CurrentDB = _DefaultDB
                Else
                    _refCodTpoe.CurrentDB = _DefaultDB
                    _refCodTpoe.Carrega(_CodTpoe.Value)
                End If
            End If

            Return _refCodTpoe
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
    ''' <summary>
    ''' Lazily loaded BOUsuario for _CodUsuario; SalvaAndamento reads the person's name or the login
    ''' through it.
    ''' </summary>
    Public ReadOnly Property Usuario() As EVTADOR.BOUsuario
        Get
            Dim bCarrega As Boolean = False

            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New EVTADOR.BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodUsuario.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodUsuario.CodUsuario.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New EVTADOR.BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If

            Return _refCodUsuario
        End Get
    End Property
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                If value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColDESCRICAO"), "100", value))
            End If
            _Descricao = value
        End Set
    End Property
    Public Property Endereco() As String
        Get
            Return _Endereco
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColENDERECO"), "100", value))
            _Endereco = value
        End Set
    End Property
    Public Property HoraFim() As System.Nullable(Of Date)
        Get
            Return _HoraFim
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            _HoraFim = value
        End Set
    End Property
    Public Property HoraInicio() As System.Nullable(Of Date)
        Get
            Return _HoraInicio
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            _HoraInicio = value
        End Set
    End Property
    Public Property Idade() As System.Nullable(Of Integer)
        Get
            Return _Idade
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Idade = value
        End Set
    End Property
    Public Property Meses() As System.Nullable(Of Integer)
        Get
            Return _Meses
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Meses = value
        End Set
    End Property
    Public Property Motivo() As System.Nullable(Of Integer)
        Get
            Return _Motivo
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Motivo = value
        End Set
    End Property
    Public Property MotivoRegistrado() As System.Nullable(Of Integer)
        Get
            Return _MotivoRegistrado
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _MotivoRegistrado = value
        End Set
    End Property
    Public Property NomeCliente() As String
        Get
            Return _NomeCliente
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                If value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColNOME_CLIENTE"), "100", value))
            End If
            _NomeCliente = value
        End Set
    End Property
    Public Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(ByVal value As String)
            If value.Length > 10 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColNUMERAL"), "10", value))
            _Numeral = value
        End Set
    End Property
    Public Property Paciente() As String
        Get
            Return _Paciente
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColpaciente"), "100", value))
            _Paciente = value
        End Set
    End Property
    Public Property Periodicidade() As System.Nullable(Of Integer)
        Get
            Return _Periodicidade
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Periodicidade = value
        End Set
    End Property
    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal value As String)
            If value.Length > 500 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColREFERENCIA"), "500", value))
            _Referencia = value
        End Set
    End Property
    Public Property Relacao() As System.Nullable(Of Integer)
        Get
            Return _Relacao
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Relacao = value
        End Set
    End Property
    Public Property Sexo() As String
        Get
            Return _Sexo
        End Get
        Set(ByVal value As String)
            ' With ?., a Nothing value makes the comparison Nothing, which the If treats as False,
            ' so Nothing is stored; only strings longer than 1 character throw.
            If value?.Length > 1 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColsexo"), "1", value))
            _Sexo = value
        End Set
    End Property
    Public Property Situacao() As System.Nullable(Of Integer)
        Get
            Return _Situacao
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Situacao = value
        End Set
    End Property
    ''' <summary>
    ''' Backs _Solicitante, the free-text requester name, which is separate from the Solicitante
    ''' property that returns the loaded BOSolicitante.
    ''' </summary>
    Public Property SolicitanteNome() As String
        Get
            Return _Solicitante
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColSOLICITANTE"), "50", value))
            _Solicitante = value
        End Set
    End Property
    Public Property Telefone() As String
        Get
            Return _Telefone
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmChamadosColTELEFONE"), "12", value))
            _Telefone = value
        End Set
    End Property
    Public Property TempoRecepcao() As System.Nullable(Of Single)
        Get
            Return _TempoRecepcao
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _TempoRecepcao = value
        End Set
    End Property
    Public Property TempoTotal() As System.Nullable(Of Single)
        Get
            Return _TempoTotal
        End Get
        Set(ByVal value As System.Nullable(Of Single))
            _TempoTotal = value
        End Set
    End Property
    Public Property TipoCliente() As System.Nullable(Of Integer)
        Get
            Return _TipoCliente
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _TipoCliente = value
        End Set
    End Property
    Public Property TipoTransporte() As System.Nullable(Of Integer)
        Get
            Return _TipoTransporte
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _TipoTransporte = value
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
    Public Property Valor() As System.Nullable(Of Decimal)
        Get
            Return _Valor
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            _Valor = value
        End Set
    End Property
    Public Property CodServico() As System.Nullable(Of Integer)
        Get
            Return _CodServico
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _CodServico = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily loaded BOServicoApoio for _CodServico, following the Bairro pattern.
    ''' </summary>
    Public ReadOnly Property Servico() As EVTADOR.BOServicoApoio
        Get
            Dim bCarrega As Boolean = False

            If _refCodServico Is Nothing Then
                _refCodServico = New EVTADOR.BOServicoApoio
                _refCodServico.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not _CodServico.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega And Not _refCodServico.CodServico.HasValue Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If _refCodServico.CodServico.Value <> _CodServico.Value Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If Not _CodServico.HasValue Then
                    _refCodServico = New EVTADOR.BOServicoApoio
                    _refCodServico.CurrentDB = _DefaultDB
                Else
                    _refCodServico.CurrentDB = _DefaultDB
                    _refCodServico.Carrega(_CodServico.Value)
                End If
            End If

            Return _refCodServico
        End Get
    End Property

    ''' <summary>
    ''' Clears every column field and cached reference. Strings go to String.Empty rather than
    ''' Nothing, and _DefaultDB and SaveAs keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Gravidade = Nothing
        _Ciclico = Nothing
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodChamado = Nothing
        _CodCliente = String.Empty
        _CodDestino = Nothing
        _refCodDestino = Nothing
        _CodOrigem = Nothing
        _refCodOrigem = Nothing
        _CodSolicitante = Nothing
        _refCodSolicitante = Nothing
        _CodTpoe = Nothing
        _refCodTpoe = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Descricao = String.Empty
        _Endereco = String.Empty
        _HoraFim = Nothing
        _HoraInicio = Nothing
        _Idade = Nothing
        _Meses = Nothing
        _Motivo = Nothing
        _MotivoRegistrado = Nothing
        _NomeCliente = String.Empty
        _Numeral = String.Empty
        _Paciente = String.Empty
        _Periodicidade = Nothing
        _Referencia = String.Empty
        _Relacao = Nothing
        _Sexo = String.Empty
        _Situacao = Nothing
        _Solicitante = String.Empty
        _Telefone = String.Empty
        _TempoRecepcao = Nothing
        _TempoTotal = Nothing
        _TipoCliente = Nothing
        _TipoTransporte = Nothing
        _Tstamp = Nothing
        _Valor = Nothing
        _CodServico = Nothing
        _refCodServico = Nothing
    End Sub
    Public Function Carrega(ByVal CodChamado As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDatabase As eDatabases? = Nothing) As Boolean
        ' DBChamado fills the fields, and the result it returns is passed back unchanged.
        Carrega = DBChamado.Carrega(Me, CodChamado, Trans, oDatabase)
        ' The cached references are dropped after every load, so the next read of Bairro, Origem
        ' and the others reloads from the codes just read, even when a code number is unchanged.
        _refCodBairro = Nothing
        _refCodDestino = Nothing
        _refCodOrigem = Nothing
        _refCodSolicitante = Nothing
        _refCodTpoe = Nothing
        _refCodUsuario = Nothing
        _refCodServico = Nothing
    End Function
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The seven required fields are checked in turn before anything reaches the database, and
        ' the first empty one throws a localized message naming its column.
        If Not _CodUsuario.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColCOD_USUARIO")))
        End If
        ' VB string equality treats Nothing as equal to String.Empty, so a Nothing description is
        ' rejected as well.
        If _Descricao = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColDESCRICAO")))
        End If
        If Not _HoraInicio.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColHORA_INICIO")))
        End If
        If Not _Motivo.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColMOTIVO")))
        End If
        If Not _MotivoRegistrado.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColMOTIVO_REGISTRADO")))
        End If
        If Not _Relacao.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColRELACAO")))
        End If
        If Not _Situacao.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmChamadosColSITUACAO")))
        End If
        DBChamado.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Runs in its own Producao transaction and asks each unfinished patient of the call to forward
    ''' the decision to nursing. Returns True when at least one patient's
    ''' DecisaoEncaminharParaEnfermagem returned True. Any exception ends the transaction with False
    ''' and is rethrown to the caller.
    ''' </summary>
    Public Shared Function DecisaoEncaminharParaEnfermagem(CodChamado As Integer, CodUsuario As Integer) As Boolean
        Dim Trans As Object = Nothing
        Dim bRetorno As Boolean = False
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            Dim chamadoTerceirizada As New BOChamadoTerceirizada
            ' A call that already has an outsourced-service record is refused before any patient
            ' is touched; the throw goes through the Catch, so nothing is committed.
            If chamadoTerceirizada.CarregaAK1(CodChamado, Trans) Then
                Throw New ApplicationException(TeldeRex.ML.Valor("OperacaoNaoExecutadaChamadoEncaminhadoParaTerceirizada"))
            End If
            Dim oChamado As New BOChamado
            If oChamado.Carrega(CodChamado, Trans) Then
                Dim aPaciente As BOPaciente() = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = CodChamado}, , Trans)
                For Each oPaciente As BOPaciente In aPaciente
                    ' Patients in Finalizado are skipped, and a patient with no Situacao reads as
                    ' 0, so it is processed.
                    If oPaciente.Situacao.GetValueOrDefault(0) <> eSituacaoPaciente.Finalizado Then
                        If oPaciente.DecisaoEncaminharParaEnfermagem(CodUsuario, Trans) Then
                            bRetorno = True
                        End If
                    End If
                Next
            End If
            ' The commit also runs when the call could not be loaded or no patient changed; the
            ' result is then False.
            DBControl.FinalizaTransacao(Trans, True)
            DecisaoEncaminharParaEnfermagem = bRetorno
        Catch ex As Exception
            If Trans IsNot Nothing Then DBControl.FinalizaTransacao(Trans, False)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Needs both CodChamado and Tstamp, which a record read through Carrega carries; the same
    ''' localized "not saved yet" message is thrown when either is missing.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodChamado.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCHAMADOSSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCHAMADOSSingular").ToLower))
        End If
        DBChamado.Remove(Me, Trans)
    End Sub
    Public Shared Function CarregaDT(ByVal Filtro As FiltroChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBChamado.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Shared Function UpdateTimstamp(ByVal CodChamado As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        UpdateTimstamp = DBChamado.UpdateTS(CodChamado, Trans)
    End Function
    ''' <summary>
    ''' Closes the call only when none of its patients is still open, and returns True when it
    ''' closed it. On close it sets HoraFim, Situacao and TempoTotal, updates the progress record,
    ''' posts the chat closing message and may run the materials check, all inside Trans.
    ''' </summary>
    Public Function EncerraChamado(Optional ByVal Trans As Object = Nothing, Optional ByVal Force As Boolean = False) As Boolean
        Dim oFiltroPaciente As New FiltroPaciente
        Dim vSemPendencia As Object = True
        Dim oAndamento As New BOAndamento

        ' When CodChamado is empty or the motive rule below is not met, the function reaches its
        ' end without a Return and yields the Boolean default, False.
        If Me.CodChamado.HasValue Then
            ' Calls whose motive is OutrosEventos, or that have no motive, close only with Force.
            ' Force skips just this motive check, not the patient check.
            If (Me.Motivo.HasValue AndAlso Me.Motivo <> eMotivo.OutrosEventos) Or Force Then

                ' antes de encerrar vamos conferir se existem pacientes ligados a esse chamado
                ' que não estão com a situação encerrado.

                oFiltroPaciente.CodChamado = Me.CodChamado.Value
                ' Patient Situacao 3 is treated as closed. One patient in any other situation
                ' blocks the close. An empty patient list leaves vSemPendencia True, so a call with no
                ' patients closes.
                Dim lstPacientes As New List(Of BOPaciente)(BOPaciente.CarregaArray(oFiltroPaciente, , Trans))

                ' The first patient not in Finalizado is enough to block the close, so the loop
                ' stops there.
                For Each p As BOPaciente In lstPacientes
                    If p.Situacao.GetValueOrDefault(0) <> eSituacaoPaciente.Finalizado Then
                        vSemPendencia = False
                        Exit For
                    End If
                Next p

                If vSemPendencia Then
                    ' desde que todos os pacientes ligados a esse chamado estejam com a situação 
                    ' igual a encerrado é que podemos fechar o chamado.

                    _HoraFim = BOMisc.DataHoraAtual
                    ' These fields change only in memory. This method never calls Salva for this
                    ' object, so storing the new HoraFim, Situacao and TempoTotal is left to
                    ' whoever calls it.
                    _Situacao = eSituacaoChamado.Encerrado
                    ' Reception time is divided by 60 and added to the minutes between start and
                    ' end. Example: TempoRecepcao 90 gives 1.5; HoraInicio 10:00 and HoraFim 10:30
                    ' give 30; TempoTotal is 31.5.
                    _TempoTotal = (_TempoRecepcao.GetValueOrDefault(0) / 60.0) +
                        (Me.HoraFim.Value.Subtract(Me.HoraInicio.Value).TotalMinutes)
                    ' The progress record is updated only when one exists for this call; without
                    ' one the close still goes ahead.
                    If oAndamento.CarregaAK1(Me.CodChamado, Trans) Then
                        oAndamento.Situacao = _Situacao
                        oAndamento.Salva(Trans)
                    End If
                    EVTADOR.APP192.OperacoesChamadoChat.MensagemEncerramento(-1, Me.CodChamado, Trans)
                    ' Both parameters must be set for the check to run. Its failures are only
                    ' logged, so they never stop the close or roll back Trans.
                    Try
                        If (BOParametro.CacheValorBit(eParametros.CDOPApuraConsumoMateriais)) Then
                            If (BOParametro.CacheValorBit(eParametros.CDOPApuraConsumoMateriaisEncerramento)) Then
                                BOConferenciaConsumoMateriais.ChecagemAutomaticaConsumo(Trans, lstPacientes)
                            End If
                        End If
                    Catch ex As Exception
                        BOUtil.EventMsg(New ApplicationException("Falha na avaliação do consumo de materiais.", ex), EventLogEntryType.Error, BOUtil.eEventID.Materiais_ChecagemAutomaticaConsumo)
                    End Try
                End If

                ' vSemPendencia is True when no patient blocked the close, including when the call
                ' has no patients at all.
                Return vSemPendencia
            End If
        End If
    End Function

    Public Shared Sub CarregaNodoDatas(ByVal oNodoPai As Object, ByVal CodPai As Date, ByVal Nivel As System.Nullable(Of Integer))
        DBChamado.CarregaNodoDatas(oNodoPai, CodPai, Nivel)
    End Sub
    Public Shared Sub CarregaNodoHoras(ByVal oNodoPai As Object, ByVal Nivel As System.Nullable(Of Integer), Optional ByVal ComSubnivel As Boolean = True)
        DBChamado.CarregaNodoHoras(oNodoPai, Nivel, ComSubnivel)
    End Sub
    Public Shared Sub CarregaDataMinMax(ByRef DataMin As Date, ByRef DataMax As Date)
        ' Both dates are passed ByRef, so DBChamado writes the range straight into the caller's
        ' variables.
        DBChamado.CarregaDataMinMax(DataMin, DataMax)
    End Sub

    ''' <summary>
    ''' Turns a completed chat conversation into opening data and opens the call. A failed open
    ''' becomes an ApplicationException carrying the first validation message, or a fixed text when
    ''' there is none.
    ''' </summary>
    Public Shared Sub AbreSolicitacaoSocorroChat(usuario As BOUsuario, conversa As APP192.BOAPPConversaCompletada)
        Try
            Dim resposta As SuporteOperacoes.Abertura.ChamadoAberturaResposta = BOChamado.AbreChamado(APP192.MontadorChamadoChat.GeraDadosAbertura(conversa, usuario))

            ' AbreChamado sets Sucesso on every path, so this Not works on a definite Boolean.
            If Not resposta.Sucesso Then
                If resposta.Mensagens?.Count > 0 Then
                    Throw New ApplicationException(resposta.Mensagens.First.Mensagem)
                Else
                    Throw New ApplicationException("Não foi possível abrir o chamado")
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Public Shared Function ManagerMigracaoChamados(ByVal nCodChamado As Integer, ByVal bPodeTransporteSemDestino As Boolean, ByVal Tipo As eSituacaoChamado, ByVal logs As List(Of System.Tuple(Of String, EventLogEntryType)), ByRef HoraChamado As System.DateTime, ByRef iqtd As Integer, ByRef nMaxSucessos As Integer) As Boolean
        ' HoraChamado, iqtd and nMaxSucessos are ByRef, so the worker's changes reach the caller's
        ' variables.
        Return ManagerMigracaoChamadosWorker.Executa(nCodChamado, bPodeTransporteSemDestino, Tipo, logs, HoraChamado, iqtd, nMaxSucessos)
    End Function

    ''' <summary>
    ''' Adds a patient to this call. When trans is Nothing the method opens, commits and, on error,
    ''' ends its own Producao transaction; otherwise the caller's transaction is used and left open.
    ''' Returns the patient that was added.
    ''' </summary>
    Public Function AdicionaPaciente(ByVal codUsuario As Integer, ByVal paciente As BOPaciente, Optional ByVal trans As Object = Nothing) As EVTADOR.BOPaciente
        ' bTransacaoPropria is True when the caller passed no transaction. Only then does this method open,
        ' commit and roll back its own transaction; otherwise the caller owns it.
        Dim bTransacaoPropria As Boolean = (trans Is Nothing)

        Try
            If (bTransacaoPropria) Then trans = DBControl.CriaTransacao(eDatabases.Producao)

            Dim c As New BOChamado

            ' The call is reloaded into a separate object using this object's CodChamado, so the
            ' stored situation is checked rather than this object's in-memory value.
            If (Not c.Carrega(CodChamado, trans)) Then
                Throw New ApplicationException("Chamado não encontrado!")
            End If

            ' Closed or interrupted calls can't take new patients; an empty situation reads as 0
            ' and passes this check.
            If ({eSituacaoChamado.Encerrado, eSituacaoChamado.Interrompido}.Contains(CType(c.Situacao.GetValueOrDefault(0), eSituacaoChamado))) Then
                Throw New ApplicationException(String.Format("Chamado {0} não pode receber novos pacientes.", EVTADOR.BOSituacaoChamado.Valor2Texto(CType(c.Situacao.GetValueOrDefault(0), eSituacaoChamado))))
            End If

            ' With no patient given, an unidentified patient is created for this call.
            If (paciente Is Nothing) Then paciente = BOPaciente.InicializaNaoIdentificado(Me, trans)

            paciente.AdicionaPaciente(codUsuario, Me, trans)

            ' tratar a situação de socorro multiplo
            AvaliaSocorroMultiplo(trans)

            ' Runs after AvaliaSocorroMultiplo, so the progress adjustment sees the motive as it
            ' stands after any change to SocorroMultiplo.
            BOAndamento.AjustaAndamentoChamadoNovoPaciente(Me, paciente, trans)

            If (bTransacaoPropria) Then DBControl.FinalizaTransacao(trans, True)

            Return paciente
        Catch
            If (bTransacaoPropria) Then DBControl.FinalizaTransacao(trans, False)

            Throw
        End Try
    End Function

    ''' <summary>
    ''' When this object's motive is Socorro, a fresh copy of the call is loaded, switched to
    ''' SocorroMultiplo, saved and reloaded, so only the motive changes in storage and this object's
    ''' other in-memory fields are left alone. Motivo and Tstamp are then copied back so this object
    ''' matches the stored row. After the first switch the motive is no longer Socorro, so later
    ''' patients change nothing.
    ''' </summary>
    Private Sub AvaliaSocorroMultiplo(ByVal trans As Object)
        If (Me.Motivo.GetValueOrDefault(0) = eMotivo.Socorro) Then
            Dim cAtualizado As New EVTADOR.BOChamado

            cAtualizado.Carrega(CodChamado, trans)
            cAtualizado.Motivo = eMotivo.SocorroMultiplo

            cAtualizado.Salva(trans)
            cAtualizado.Carrega(CodChamado, trans)

            Motivo = cAtualizado.Motivo
            Tstamp = cAtualizado.Tstamp
        End If
    End Sub

    ''' <summary>
    ''' Overload without a patient, which makes AdicionaPaciente create an unidentified one.
    ''' </summary>
    Public Function AdicionaPaciente(ByVal CodUsuario As Integer, Optional ByVal trans As Object = Nothing) As EVTADOR.BOPaciente
        Return AdicionaPaciente(CodUsuario, Nothing, trans)
    End Function

    ''' <summary>
    ''' Unlike most loaders in this class, this one defaults to DataWarehouse.
    ''' </summary>
    Public Shared Function CarregaDatas(Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse) As Dictionary(Of String, Date)
        Return DBChamado.CarregaDatas(UseDB)
    End Function

    ''' <summary>
    ''' First tries Carrega without naming a database, then retries against DataWarehouse. The
    ''' object is returned whether or not either load found the call, so callers can check
    ''' CodChamado.
    ''' </summary>
    Public Shared Function BuscaChamado(CodChamado As Integer) As BOChamado
        Dim oChamado As New BOChamado
        If Not oChamado.Carrega(CodChamado) Then
            oChamado.Carrega(CodChamado, , eDatabases.DataWarehouse)
        End If
        Return oChamado
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOChamado()
        Return DBChamado.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Shared Function RetornaEquipesEmMissaoVinculadosAoChamado(ByVal CodChamado As Integer, Optional ByVal Trans As Object = Nothing) As String
        Return DBChamado.RetornaEquipesEmMissaoVinculadosAoChamado(CodChamado, Trans)
    End Function
    ''' <summary>
    ''' For a transport call with Ciclico 2, swaps origin and destination and sets Ciclico to 1. Any
    ''' other state leaves the object unchanged.
    ''' </summary>
    Public Sub DesinvertendoOrigemDestino()
        If Me.Motivo.Value = eMotivo.Transporte Then
            If Me.Ciclico.HasValue AndAlso Me.Ciclico = 2 Then
                Dim codOrig As Integer = Me.CodOrigem
                Dim codDest As Integer = Me.CodDestino

                Me.CodOrigem = codDest
                Me.CodDestino = codOrig
                Me.Ciclico = 1
            End If
        End If
    End Sub
    Public Shared Function ConsultaChamadoDT(ByVal Filtro As FiltroChamado, _
                                             ByVal Opcoes As BOOpcoes, _
                                             Optional ByVal MaxReg As Integer = 0) As DataTable

        ConsultaChamadoDT = DBChamado.ConsultaChamadoDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Returns True together with a message listing the teams on mission for the call when there
    ''' are any; otherwise it returns False with an empty string.
    ''' </summary>
    Public Shared Function VerificaEquipesVinculadaAoChamado(CodigoChamado As Integer, Optional oTrans As Object = Nothing) As KeyValuePair(Of Boolean, String)
        Dim sbPendencia As New System.Text.StringBuilder
        Dim bTemEquipe As Boolean = False 'false mesmo, só ativar se chamado tiver equipes ligada a ele
        Dim sListagemEquipes As String = RetornaEquipesEmMissaoVinculadosAoChamado(CodigoChamado, oTrans)
        If Not String.IsNullOrEmpty(sListagemEquipes) Then
            sbPendencia.Append(String.Format("{0}Não será possível encerrar o chamado.{0}As seguintes equipes estão atendendo este chamado.{0}", Environment.NewLine))
            sbPendencia.Append(sListagemEquipes)
            bTemEquipe = True
        End If
        Return New KeyValuePair(Of Boolean, String)(bTemEquipe, sbPendencia.ToString)
    End Function

    ''' <summary>
    ''' Returns the service colour of the call's CodServico, built with FromArgb so it is fully
    ''' opaque. When the call is Nothing, has no service, the service does not load, or any of CorR,
    ''' CorG or CorB is empty, the default Color value is returned.
    ''' </summary>
    Public Shared Function RetornaCorServico(_Chamado As BOChamado) As System.Drawing.Color
        Dim objServico As EVTADOR.BOServicoApoio
        Dim retornaCor As System.Drawing.Color

        If _Chamado IsNot Nothing Then
            objServico = New BOServicoApoio
            objServico.CurrentDB = _Chamado.CurrentDB
            If _Chamado.CodServico.HasValue Then
                If objServico.Carrega(_Chamado.CodServico) Then
                    ' All three components must have values; And evaluates all three HasValue
                    ' checks even when one is already False.
                    If objServico.CorR.HasValue And objServico.CorG.HasValue And objServico.CorB.HasValue Then
                        retornaCor = System.Drawing.Color.FromArgb(objServico.CorR.Value, objServico.CorG.Value, objServico.CorB.Value)
                    End If
                End If
            End If
        End If
        Return retornaCor
    End Function

    ''' <summary>
    ''' Same colour rule for a bare service code; codes of 0 or below skip the load and return the
    ''' default Color.
    ''' </summary>
    Public Shared Function RetornaCorServico(_CodServico As Integer, UseDB As eDatabases) As System.Drawing.Color
        Dim objServico As EVTADOR.BOServicoApoio
        Dim retornaCor As System.Drawing.Color

        objServico = New BOServicoApoio
        objServico.CurrentDB = UseDB
        If _CodServico > 0 Then
            If objServico.Carrega(_CodServico) Then
                If objServico.CorR.HasValue And objServico.CorG.HasValue And objServico.CorB.HasValue Then
                    retornaCor = System.Drawing.Color.FromArgb(objServico.CorR.Value, objServico.CorG.Value, objServico.CorB.Value)
                End If
            End If
        End If
        Return retornaCor
    End Function

    ''' <summary>
    ''' Returns the service name only for a call that has a CodChamado and a CodServico; otherwise
    ''' it returns an empty string.
    ''' </summary>
    Public Shared Function RetornaNomeServico(_Chamado As BOChamado, UseDB As eDatabases) As String
        Dim retornaNome As String = String.Empty

        If _Chamado IsNot Nothing Then
            If _Chamado.CodChamado.HasValue Then
                If _Chamado.CodServico.HasValue Then
                    retornaNome = BuscaServico(_Chamado.CodServico.Value, UseDB).Nome
                End If
            End If
        End If
        Return retornaNome
    End Function

    ''' <summary>
    ''' Codes of 0 or below return an empty string without loading.
    ''' </summary>
    Public Shared Function RetornaNomeServico(CodServico As Integer, UseDB As eDatabases) As String
        Dim retornaNome As String = String.Empty
        If CodServico > 0 Then
            retornaNome = BuscaServico(CodServico, UseDB).Nome
        End If
        Return retornaNome
    End Function

    ''' <summary>
    ''' Returns Nothing for codes of 0 or below, which is why both RetornaNomeServico overloads
    ''' check the code first. Otherwise the object is returned whether or not Carrega found the
    ''' service.
    ''' </summary>
    Private Shared Function BuscaServico(CodServico As Integer, UseDB As eDatabases) As BOServicoApoio
        Dim _Servico As BOServicoApoio = Nothing
        If CodServico > 0 Then
            _Servico = New BOServicoApoio
            _Servico.CurrentDB = UseDB
            _Servico.Carrega(CodServico)
        End If
        Return _Servico
    End Function

    ''' <summary>
    ''' Lists the items a team's prehospital bulletin still lacks for its current patient and
    ''' returns them as one string; an empty string means nothing is missing or the check doesn't
    ''' apply. It returns empty early when the team doesn't load, has no event, its event has no
    ''' decision, or no Alocar_Equipe event exists for that team on the patient's call.
    ''' </summary>
    Public Shared Function BoletimAPHConsisteRetorno(codEquipe As Integer) As String
        Dim retorno As String = String.Empty

        Dim _equipe As New BOEquipe
        If Not _equipe.Carrega(codEquipe, Nothing) Then
            Return retorno
        End If
        If Not _equipe.CodEvento.HasValue Then
            Return retorno
        End If
        If _equipe.Evento.CodDecisao Is Nothing Then
            Return retorno
        End If
        ' Only the number of Alocar_Equipe events matters here; zero means the team was never
        ' allocated to this call, so no check is made.
        Dim eventos As Integer = BOEvento.CarregaArray(New FiltroEvento With {.CodChamado = _equipe.Evento.Decisao.Paciente.CodChamado,
                                                                        .CodEquipe = codEquipe, .Evento = SAPHPBO.Enumeradores.eEventos.Alocar_Equipe}).Count
        If eventos = 0 Then Return retorno
        Dim avaliacoes As List(Of BOAvaliacao) = BOAvaliacao.CarregaArray(New FiltroAvaliacao With {.CodPaciente = _equipe.Evento.Decisao.CodPaciente}).ToList
        If Not avaliacoes.Exists(Function(x) x.Tipo.GetValueOrDefault(0) = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.Identificacao) Then
            ' Each missing item is appended as space, CRLF, space, name. Starting from an empty
            ' string, a missing identification gives " " + vbCrLf + " Identificação", and the next
            ' missing item is added after that in the same way.
            retorno = String.Format("{0} {1} {2}", retorno, vbCrLf, "Identificação")
        End If
        If Not avaliacoes.Exists(Function(x) x.Tipo.GetValueOrDefault(0) = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais) Then
            retorno = String.Format("{0} {1} {2}", retorno, vbCrLf, "Sinais Vitais")
        End If
        ' The initial assessment is demanded only for Socorro and SocorroMultiplo calls; an empty
        ' motive reads as 0 and skips it.
        Select Case CType(_equipe.Evento.Decisao.Paciente.Chamado.Motivo.GetValueOrDefault(0), eMotivo)
            Case eMotivo.Socorro, eMotivo.SocorroMultiplo
                If Not avaliacoes.Exists(Function(x) x.Tipo.GetValueOrDefault(0) = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.Inicial) Then
                    retorno = String.Format("{0} {1} {2}", retorno, vbCrLf, "Avaliação Inicial")
                End If
        End Select
        ' The printing and responsibility-term checks apply only when the patient has no second
        ' decision of type Cirurgica.
        Dim decisaoCirurgica As Integer = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = _equipe.Evento.Decisao.CodPaciente,
                                                .TipoDecisao = eTipoDecisao.Segunda, .Decisao = SAPHPBO.Enumeradores.eDecisoes.Cirurgica}).Count
        If decisaoCirurgica = 0 Then
            Dim impressao As New BOImpressaoBoletim
            If Not impressao.CarregaAK1(_equipe.Evento.Decisao.CodPaciente, Nothing) Then
                retorno = String.Format("{0} {1} {2}", retorno, vbCrLf, "Impressão")
            End If
            ' The query is capped at one row because only whether any active term exists matters;
            ' with no active term, the patient's term is not demanded.
            Dim termos As Integer = BOTermoBoletim.CarregaArray(New FiltroTermoBoletim With {.Ativo = True}, 1).Count
            If termos > 0 Then
                Dim termoPaciente As New BOTermoPaciente
                If Not termoPaciente.CarregaAK1(_equipe.Evento.Decisao.CodPaciente, Nothing) Then
                    retorno = String.Format("{0} {1} {2}", retorno, vbCrLf, "Termo Responsabilidade")
                End If
            End If
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Runs every notifier of the event factory for its team when the team's identifiers allow it.
    ''' Exceptions are logged under the SAPHMovel notification event and never reach the caller.
    ''' </summary>
    Public Sub Notifica(ByVal fde As EVTADOR.BOEvento.FabricaDeEventos) Implements ISolicitanteEventos.Notifica
        Try
            ' And binds tighter than Or, so notifiers run only when GPSId is set and at least one
            ' of GPSIP, GcmRegistrationId or FcmRegistrationId is present. Example: GPSId set,
            ' GPSIP empty and only FcmRegistrationId present still notifies; an empty GPSId never
            ' does.
            If Not (String.IsNullOrEmpty(fde.Equipe.GPSId) Or String.IsNullOrEmpty(fde.Equipe.GPSIP) And String.IsNullOrWhiteSpace(fde.Equipe.GcmRegistrationId) And String.IsNullOrWhiteSpace(fde.Equipe.FcmRegistrationId)) Then
                For Each n As Notifier In fde.Notifiers
                    n.Run_TRUE()
                Next
            End If
        Catch ex As Exception
            BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.SAPHMovel_Notificacao)
        End Try
    End Sub

    ''' <summary>
    ''' Checks in order: a right to regulate with a local or mobile team, access to the call's
    ''' service, then region access. VerTodasRegioes grants the region step at once. Otherwise the
    ''' call's progress record must exist, have a region and that region must be linked to the
    ''' user's person. Any failed step returns False.
    ''' </summary>
    Public Function PodeRegular(usuario As BOUsuario) As Boolean

        If Not (usuario.PossuiDireito(eDireitos.RegularChamadoEqLocal) OrElse
                usuario.PossuiDireito(eDireitos.RegularChamadoEqMovel)) Then
            Return False
        End If

        '--- testando se o usuário pode acessar o serviço do chamado...
        Dim oPS As New BOPessoaServico
        If Not oPS.CarregaAK1(usuario.CodPessoa, Me.CodServico) Then
            Return False
        End If

        '--- testando se o usuário pode acessar a região associada ao chamado...
        If usuario.PossuiDireito(eDireitos.VerTodasRegioes) Then
            Return True
        End If

        Dim oAnd As New BOAndamento
        If Not oAnd.CarregaAK1(Me.CodChamado) Then
            Return False
        End If

        If Not oAnd.CodRegiao.HasValue Then
            Return False
        End If

        Dim oObj As New BOPessoaRegiao
        If Not oObj.CarregaAK1(usuario.CodPessoa, oAnd.CodRegiao) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' For a waiting call or a transport call, marks regulation as under way in its own Producao
    ''' transaction. A waiting call moves to Regulacao and is saved and reloaded. The progress
    ''' record then takes the call's situation and the user's name as physician. Any exception ends
    ''' the transaction with False and is rethrown.
    ''' </summary>
    Public Sub SinalizaRegulacaoEmAndamento(usuario As BOUsuario)
        If (Me.Situacao.Value = eSituacaoChamado.Aguardando) Or (Me.Motivo.Value = eMotivo.Transporte) Then
            Dim trans As Object = Nothing

            Try
                trans = DBControl.CriaTransacao(eDatabases.Producao)

                ' Situacao is read again because a transport call in any situation passes the
                ' outer test, and only a waiting call changes situation here.
                If (Me.Situacao.GetValueOrDefault(2) = eSituacaoChamado.Aguardando) Then
                    Me.Situacao = eSituacaoChamado.Regulacao ' em missão (no chamado)

                    Me.Salva(trans)
                    ' The reload after Salva also drops the cached references, so Origem below is
                    ' read fresh.
                    Me.Carrega(Me.CodChamado.Value, trans)
                End If

                Dim andAtual As New BOAndamento

                andAtual.CarregaAK1(Me.CodChamado.Value, trans)
                andAtual.Situacao = Me.Situacao.Value
                andAtual.Medico = usuario.Pessoa.Nome

                If (Me.Motivo.Value = eMotivo.Transporte) Then ' está em ciclico
                    If (Me.Situacao.Value = eSituacaoChamado.FaltandoSegunda) Then
                        ' For a transport call still in FaltandoSegunda, the progress text shows
                        ' the origin's return setting, read through the lazy Origem property.
                        andAtual.SituacaoStr = EVTADOR.BOLocalEnumRetorno.Valor2Texto(Me.Origem.Retornar.Value)
                    End If
                End If

                andAtual.Salva(trans)

                DBControl.FinalizaTransacao(trans, True)
            Catch ex As Exception
                DBControl.FinalizaTransacao(trans, False)

                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Holds the save steps AbreChamado chains inside one transaction. Each Friend step catches its
    ''' own exceptions and returns a single RegraMensagemValidacao whose Escopo names the step, or
    ''' Nothing on success. Steps write their records' foreign keys from dados.Chamado.CodChamado
    ''' and mutate the objects in dados in place.
    ''' </summary>
    Friend Class CriadorChamado
        ''' <summary>
        ''' An Interrompido call keeps that situation. Otherwise: no decision gives Aguardando; a
        ''' decision without a team gives Regulacao; a decision with a team gives NoLocal when that
        ''' team has the regulation time-out parameter set to true, and Missao when it does not or
        ''' the parameter is missing.
        ''' </summary>
        Private Shared Function AvaliaSituacao(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados) As eSituacaoChamado
            If dados.Chamado.Situacao.GetValueOrDefault(1) <> eSituacaoChamado.Interrompido Then
                If dados.Decisao Is Nothing Then
                    Return eSituacaoChamado.Aguardando
                End If

                If dados.Decisao.CodEquipe.HasValue Then
                    Dim parametro As New BOParametroEquipe
                    If parametro.CarregaAK1(BOParametroEquipe.eParametrosEquipe.EquipeUtlizaoTimeOutRegulacao, dados.Decisao.CodEquipe) Then
                        If parametro.ValorBit Then
                            Return eSituacaoChamado.NoLocal
                        End If
                    End If
                    Return eSituacaoChamado.Missao
                End If

                Return eSituacaoChamado.Regulacao
            End If

            Return CType(dados.Chamado.Situacao, eSituacaoChamado)
        End Function
        ''' <summary>
        ''' Fixes HoraInicio and the derived situation, then saves. The Carrega right after uses
        ''' CodChamado.Value, so it relies on Salva having filled CodChamado; the reload also drops
        ''' the cached references.
        ''' </summary>
        Friend Shared Function SalvaDadosChamado(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, agora As Date, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                dados.Chamado.HoraInicio = agora
                dados.Chamado.Situacao = AvaliaSituacao(dados)
                dados.Chamado.Salva(trans)
                dados.Chamado.Carrega(dados.Chamado.CodChamado.Value, trans)
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Chamado",
                    .Mensagem = ex.Message
                    }
            End Try
            Return Nothing
        End Function
        Friend Shared Function SalvaDadosOrigem(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                ' The origin is required: every opening saves one, and its flags left empty
                ' default to False and SemRetorno before saving.
                dados.Origem.CodChamado = dados.Chamado.CodChamado
                If Not dados.Origem.LeitoConfirmado.HasValue Then dados.Origem.LeitoConfirmado = False
                If Not dados.Origem.Retornar.HasValue Then dados.Origem.Retornar = elocalRetorno.SemRetorno
                If Not dados.Origem.EquipesReservadas.HasValue Then dados.Origem.EquipesReservadas = False
                If Not dados.Origem.Reagendavel.HasValue Then dados.Origem.Reagendavel = False
                dados.Origem.Salva(trans, False)
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Origem",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' The destination is optional; when given it gets the same defaults as the origin.
        ''' </summary>
        Friend Shared Function SalvaDadosDestino(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Destino IsNot Nothing Then
                    dados.Destino.CodChamado = dados.Chamado.CodChamado
                    If Not dados.Destino.LeitoConfirmado.HasValue Then dados.Destino.LeitoConfirmado = False
                    If Not dados.Destino.Retornar.HasValue Then dados.Destino.Retornar = elocalRetorno.SemRetorno
                    If Not dados.Destino.EquipesReservadas.HasValue Then dados.Destino.EquipesReservadas = False
                    If Not dados.Destino.Reagendavel.HasValue Then dados.Destino.Reagendavel = False
                    dados.Destino.Salva(trans, True)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Destino",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' The call is saved a second time because the local records only get their CodLocal after
        ''' being saved in the two steps before this one.
        ''' </summary>
        Friend Shared Function SalvaReferenciasLocais(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                dados.Chamado.CodOrigem = dados.Origem.CodLocal
                If Not dados.Destino Is Nothing Then dados.Chamado.CodDestino = dados.Destino.CodLocal
                dados.Chamado.Salva(trans)
                dados.Chamado.Carrega(dados.Chamado.CodChamado.Value, trans)
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Chamado",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' The opening patient always gets Ordem 0. It starts in Atendimento when the decision
        ''' names a team, otherwise Aberto; with no decision the ?. yields Nothing, which If treats
        ''' as False, giving Aberto.
        ''' </summary>
        Friend Shared Function SalvaDadosPaciente(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Paciente IsNot Nothing Then
                    dados.Paciente.CodChamado = dados.Chamado.CodChamado
                    dados.Paciente.Ordem = 0
                    dados.Paciente.Situacao = If(dados.Decisao?.CodEquipe.HasValue, eSituacaoPaciente.Atendimento, eSituacaoPaciente.Aberto)
                    dados.Paciente.Salva(trans)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Paciente",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Records the vital signs as one SinaisVitais assessment by the call's user. It needs
        ''' dados.Paciente, whose CodPaciente was set by SalvaDadosPaciente.
        ''' </summary>
        Friend Shared Function SalvaSinaisVitais(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.SinaisVitais IsNot Nothing Then
                    Dim avaliacao As New BOAvaliacao
                    avaliacao.CodUsuario = dados.Chamado.CodUsuario
                    avaliacao.Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais
                    avaliacao.CodPaciente = dados.Paciente.CodPaciente
                    ' Every item's CodAvaliacaoItem is cleared before GravaAvaliacao receives the
                    ' list.
                    dados.SinaisVitais.ForEach(Sub(x) x.CodAvaliacaoItem = Nothing)
                    Dim avaliacoes As List(Of EVTADOR.BOQuestao) = BOQuestao.CarregaArray(New EVTADOR.FiltroQuestao With {
                        .Ativo = True,
                        .CodQuestaoF = 0,
                        .CodQuestaoGrupo = -1}).ToList
                    EVTADOR.BOAvaliacao.GravaAvaliacao(avaliacao, avaliacoes, dados.SinaisVitais, Nothing, trans)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "SinaisVitais",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Billing is saved through BOOpcoes with an explicit Producao database so it joins the
        ''' same transaction.
        ''' </summary>
        Friend Shared Function SalvaDadosFaturamento(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Faturamento IsNot Nothing Then
                    dados.Faturamento.CodChamado = dados.Chamado.CodChamado
                    dados.Faturamento.Salva(New BOOpcoes With {.Trans = trans, .UseDB = eDatabases.Producao})
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Faturamento",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Every reception answer gets the new call's code before being saved; an exception on one
        ''' answer stops the rest and reports the step.
        ''' </summary>
        Friend Shared Function SalvaQuestionarioRecepcao(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Respostas IsNot Nothing Then
                    For Each _questao In dados.Respostas
                        _questao.CodChamado = dados.Chamado.CodChamado
                        _questao.Salva(trans)
                    Next
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Respostas",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Stamps the decision with the opening time, the origin local and the patient, then saves
        ''' and reloads it. With a team, the team data for the decision is generated from the
        ''' reloaded CodDecisao, CodEquipe and CodUsuario.
        ''' </summary>
        Friend Shared Function SalvaDecisao(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, agora As Date, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Decisao IsNot Nothing Then
                    dados.Decisao.Datahora = agora
                    dados.Decisao.CodLocal = dados.Origem.CodLocal
                    dados.Decisao.CodPaciente = dados.Paciente.CodPaciente
                    dados.Decisao.Salva(trans)
                    dados.Decisao.Carrega(dados.Decisao.CodDecisao.Value, trans)
                    If dados.Decisao.CodEquipe.HasValue Then
                        BOInfoEquipe.GeraDadosDecisao(dados.Decisao.CodDecisao.Value, dados.Decisao.CodEquipe.Value, dados.Decisao.CodUsuario.Value, trans)
                    End If
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Decisao",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Each observation is dated with the call's HoraInicio, so all of them share the opening
        ''' time.
        ''' </summary>
        Friend Shared Function SalvaObservacoes(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Observacoes IsNot Nothing Then
                    For Each _observacao In dados.Observacoes
                        _observacao.CodChamado = dados.Chamado.CodChamado
                        _observacao.Datahora = dados.Chamado.HoraInicio
                        _observacao.Salva(trans)
                    Next
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Observacoes",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        Friend Shared Function SalvaMensagensChat(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Mensagem IsNot Nothing Then
                    dados.Mensagem.CodChamado = dados.Chamado.CodChamado
                    dados.Mensagem.Salva(trans, False)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Mensagem",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds and saves the progress record for the new call from the call, origin,
        ''' destination, patient and decision. Interrupted calls get none.
        ''' </summary>
        Friend Shared Function SalvaAndamento(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If Not dados.Chamado.Situacao = eSituacaoChamado.Interrompido Then
                    Dim _andamento As New BOAndamento
                    With _andamento
                        .CodChamado = dados.Chamado.CodChamado
                        .HoraInicio = dados.Chamado.HoraInicio
                        .Motivo = dados.Chamado.Motivo
                        .Situacao = dados.Chamado.Situacao
                        ' Ciclico calls show the origin's return setting as their situation text;
                        ' the others show the call's situation.
                        If .Motivo = eMotivo.Ciclico Then
                            .SituacaoStr = BOLocalEnumRetorno.Valor2Texto(dados.Origem.Retornar.Value)
                        Else
                            .SituacaoStr = BOSituacaoChamado.Valor2Texto(dados.Chamado.Situacao.Value)
                        End If
                        ' The operator field shows the person's name when the user is linked to a
                        ' person, otherwise the login.
                        If dados.Chamado.Usuario.CodPessoa.HasValue Then
                            .Tarm = dados.Chamado.Usuario.Pessoa.Nome
                        Else
                            .Tarm = dados.Chamado.Usuario.Login
                        End If
                        .Descricao = dados.Chamado.Descricao
                        Dim oFatoCausador As New BOFatoCausador
                        ' When the description matches a causal-fact record, the progress text
                        ' shows that fact's emergency type, or its CID-10 entry when it has no
                        ' type, instead of the raw description.
                        If oFatoCausador.CarregaAK1(dados.Chamado.Descricao) Then
                            If oFatoCausador.CodTS.HasValue Then
                                .Descricao = oFatoCausador.TipoSocorro.ToString
                            ElseIf oFatoCausador.CodCid10.HasValue Then
                                .Descricao = oFatoCausador.Cid10.ToString
                            End If
                        End If
                        .Bairro = dados.Origem.Bairro.Nome
                        .Cidade = dados.Origem.Bairro.Cidade.Nome
                        .CodOrigem = dados.Origem.CodLocal
                        .DatahoraPrevista = dados.Origem.DatahoraPrevista
                        .Endereco = dados.Origem.Endereco
                        .Numeral = dados.Origem.Numeral
                        .Pais = dados.Origem.Bairro.Cidade.Estado.Paises.Nome
                        .Referencia = dados.Origem.Referencia
                        .NomeRegiao = String.Empty
                        ' RetornaRegiao fills NomeRegiao through its second argument, which is why
                        ' it is set to String.Empty first.
                        .CodRegiao = BORegiao.RetornaRegiao(dados.Origem.CodBairro.Value, .NomeRegiao)
                        .EquipeReservada = dados.Origem.EquipesReservadas
                        ' GPS quality is copied only when the origin has both a GPS situation and
                        ' a precision text.
                        If dados.Origem.GPSSituacao.HasValue AndAlso Not String.IsNullOrEmpty(dados.Origem.GpsPrecisao) Then
                            _andamento.GpsQualidade = dados.Origem.GpsQualidade
                        End If
                        If dados.Destino IsNot Nothing Then
                            .CodDestino = dados.Destino.CodLocal
                        End If
                        If dados.Paciente IsNot Nothing Then
                            .NrPacientes = 1
                            ' An opening carries at most one patient, so the count is 1 or 0.
                            .MontaPaciente1(dados.Paciente.Nome, dados.Paciente.Sexo, dados.Paciente.Idade, dados.Paciente.Meses, dados.Paciente.IdentIgnorada)
                        Else
                            .NrPacientes = 0
                        End If
                        If dados.Decisao IsNot Nothing Then
                            .CodDecisao = dados.Decisao.CodDecisao
                            .DecisaoStr = BODecisoes.Valor2Texto(dados.Decisao.Decisao)
                            .DecisaoVal = dados.Decisao.Decisao
                            .Gravidade = dados.Decisao.Gravidade
                            .HorarioDecisao = dados.Decisao.Datahora
                            ' With a team, the team and its current event fill the team fields.
                            ' For decisions made by the SAPHMovel special user, the team name also
                            ' stands in as physician.
                            If dados.Decisao.CodEquipe.HasValue Then
                                Dim oEquipe As New BOEquipe
                                oEquipe.Carrega(dados.Decisao.CodEquipe, trans)
                                Dim oEvento As New BOEvento
                                oEvento.Carrega(oEquipe.CodEvento, trans)
                                _andamento.NrEquipes = 1
                                _andamento.Equipe = oEquipe.Nome
                                _andamento.Evento = EVTADOR.BOEventos.Valor2Texto(oEvento.Evento)
                                _andamento.HorarioEvento = oEvento.Datahora
                                _andamento.DescEvento = oEvento.Descricao
                                If dados.Decisao.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel Then
                                    _andamento.Medico = oEquipe.Nome
                                End If
                            End If
                            ' For any other decision user, the physician is the call's user, by
                            ' person name or else login.
                            If Not dados.Decisao.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel Then
                                If dados.Chamado.Usuario.CodPessoa.HasValue Then
                                    .Medico = dados.Chamado.Usuario.Pessoa.Nome
                                Else
                                    .Medico = dados.Chamado.Usuario.Login
                                End If
                            End If
                        Else
                            ' Without a decision, the gravity comes from the call itself.
                            .Gravidade = dados.Chamado.Gravidade
                        End If
                    End With
                    _andamento.Salva(trans)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Andamento",
                    .Mensagem = ex.Message
                    }
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' When an opening id is given, a row linking it to the new call is inserted.
        ''' </summary>
        Friend Shared Function SalvaIdAbertura(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.IdAbertura.HasValue Then
                    Dim torviliaLink As New EVTADOR.Torvilia.BOTorviliaChamado With {
                        .CodChamado = dados.Chamado.CodChamado,
                        .IdAbertura = dados.IdAbertura
                    }
                    torviliaLink.Insere(trans)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "IdAbertura",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Links the opening channel to the new call. A chat conversation is inserted, linked and
        ''' gets the initial message from a parameter; an app call or SOS call is only linked. Any
        ''' other type, or none, is left alone.
        ''' </summary>
        Friend Shared Function SalvaDadosApp(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If Not dados.DadosApp Is Nothing Then
                    If TypeOf dados.DadosApp Is EVTADOR.APP192.BOAPPConversaCompletada Then
                        Dim app192 As EVTADOR.APP192.BOAPPConversaCompletada = CType(dados.DadosApp, EVTADOR.APP192.BOAPPConversaCompletada)
                        ' A second chat call is refused while the same identifier still has an
                        ' open chat call; one row is enough to decide, hence the cap of 1.
                        If EVTADOR.APP192.BOAPPChamado.CarregaArray(New EVTADOR.APP192.FiltroAPPChamado With {.Identificador = app192.Identificador, .ChamadoAberto = True, .CodAppConversaCompletadaI = 0}, 1, eDatabases.Producao, trans).Count > 0 Then
                            Throw New ApplicationException(String.Format("Este identificador {0} possui um chamado aberto por chat que ainda não encerrado.", app192.Identificador))
                        End If
                        app192.Insere(trans)
                        Dim app192chamado As New EVTADOR.APP192.BOAPPChamado
                        app192chamado.CodChamado = dados.Chamado.CodChamado
                        app192chamado.CodAppConversaCompletada = app192.CodAPPConversaCompletada
                        app192chamado.Identificador = app192.Identificador
                        app192chamado.Salva(trans)
                        Dim conversa As New EVTADOR.APP192.BOConversaMensagem
                        conversa.Acao = 0
                        conversa.Erros = 0
                        conversa.CodUsuarioRemetente = dados.Chamado.CodUsuario
                        conversa.HorarioRegistro = dados.Chamado.HoraInicio
                        conversa.CodChamado = dados.Chamado.CodChamado
                        conversa.Mensagem = EVTADOR.BOParametro.ExtraiValorTexto(EVTADOR.eParametros.APP192MensagemInicial)
                        conversa.Sentido = 2 'O sentido 2 é para central, o 1 é para chamador
                        conversa.Salva(trans, False)
                    ElseIf TypeOf dados.DadosApp Is EVTADOR.APP192.BOAPPLigacaoCompletada Then
                        Dim appLigacao As EVTADOR.APP192.BOAPPLigacaoCompletada = CType(dados.DadosApp, EVTADOR.APP192.BOAPPLigacaoCompletada)
                        Dim Chamado As New EVTADOR.APP192.BOAPPChamado
                        Chamado.CodChamado = dados.Chamado.CodChamado
                        Chamado.CodAppLigacaoCompletada = appLigacao.CodAPPLigacaoCompletada
                        Chamado.Identificador = appLigacao.Identificador
                        Chamado.Salva(trans)
                    ElseIf TypeOf dados.DadosApp Is EVTADOR.SOSDaldaren.BOSOSLigacaoCompletada Then
                        Dim SosLigacao As EVTADOR.SOSDaldaren.BOSOSLigacaoCompletada = CType(dados.DadosApp, EVTADOR.SOSDaldaren.BOSOSLigacaoCompletada)
                        Dim Chamado As New EVTADOR.SOSDaldaren.BOSOSChamado
                        Chamado.CodChamado = dados.Chamado.CodChamado
                        Chamado.CodSosLigacaoCompletada = SosLigacao.CodSosLigacaoCompletada
                        Chamado.Identificador = SosLigacao.Identificador
                        Chamado.Salva(trans)
                    End If
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "DadosApp",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Creates the dispatch events when the decision names a team, and passes the factory back
        ''' through fde for notification after the commit. Decisions by the SAPHMovel special user
        ''' use the SAPHMovelService origin, get a Selecionado event first and, when the team's
        ''' time-out parameter is true, an Alocar_Equipe event after the move; other users use
        ''' SAPHUS and get only the move event.
        ''' </summary>
        Friend Shared Function CriaEventos(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, ByRef fde As BOEvento.FabricaDeEventos, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.Decisao?.CodEquipe.HasValue Then
                    Dim oEquipe As New BOEquipe
                    oEquipe.Carrega(dados.Decisao.CodEquipe.Value, trans)
                    fde = New BOEvento.FabricaDeEventos
                    Dim eOrigem As eOrigensEventos
                    If dados.Decisao.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel Then
                        eOrigem = eOrigensEventos.SAPHMovelService
                    Else
                        eOrigem = eOrigensEventos.SAPHUS
                    End If
                    If dados.Decisao.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel Then
                        fde.CriaSelecionado(oEquipe, dados.Decisao, dados.Decisao.Usuario, eOrigem, trans, Nothing)
                    End If
                    fde.CriaDeslocar(
                        dados.Chamado,
                        oEquipe,
                        dados.Decisao,
                        dados.Chamado.CodUsuario.Value,
                        eOrigem,
                        dados.Origem.CodLocal,
                        dados.Origem,
                        False,
                        BOEvento.eChamador.PopulaClasse,
                        trans,
                        Nothing)
                    If dados.Decisao.CodUsuario = SAPHPBO.Enumeradores.eUsuariosEspeciais.SAPHMovel Then
                        Dim parametro As New BOParametroEquipe
                        If parametro.CarregaAK1(BOParametroEquipe.eParametrosEquipe.EquipeUtlizaoTimeOutRegulacao, oEquipe.CodEquipe) Then
                            If parametro.ValorBit Then
                                fde.Cria(dados.Chamado, oEquipe, dados.Decisao.CodUsuario, eOrigem, SAPHPBO.Enumeradores.eEventos.Alocar_Equipe, "", "", "", Date.MinValue, False, 0, 0, Nothing, trans, Nothing)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "Evento",
                    .Mensagem = ex.Message
                    }
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' When extra location data is present, it gets the new call's code and is saved last in
        ''' the chain.
        ''' </summary>
        Friend Shared Function SalvaDadosChamadoGtLoc(dados As EVTADOR.SuporteOperacoes.Abertura.ChamadoAberturaDados, trans As Object) As EVTADOR.SuporteOperacoes.RegraMensagemValidacao
            Try
                If dados.ChamadoGtLoc IsNot Nothing Then
                    dados.ChamadoGtLoc.CodChamado = dados.Chamado.CodChamado
                    dados.ChamadoGtLoc.Salva(trans)
                End If
            Catch ex As Exception
                Return New SuporteOperacoes.RegraMensagemValidacao With {
                    .Escopo = "ChamadoGtLoc",
                    .Mensagem = ex.Message
                }
            End Try
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' As decisões registradas para este chamado.
    ''' </summary>
    Public Function ArrayDecisoes(Optional ByVal Trans As Object = Nothing) As BODecisao()
        Return BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = _CodChamado}, 0, Trans)
    End Function

    ''' <summary>
    ''' Builds detached copies of a model call's records for CopiaChamado. Every copy is switched to
    ''' Producao and has its keys cleared, so it carries no identity of the model.
    ''' </summary>
    Public Class Copiador
        ''' <summary>
        ''' Loads the model from currentDB and throws when it can't be found. The copy restarts as
        ''' Aguardando under the new user, with end time, both time counters and both local codes
        ''' cleared.
        ''' </summary>
        Friend Shared Function CopiaDadosChamado(codChamado As Integer, currentDB As eDatabases, codUsuario As Integer) As BOChamado
            Dim regChamado As New BOChamado With {.CurrentDB = currentDB}
            If Not regChamado.Carrega(codChamado) Then Throw New ApplicationException("Não foi possível carregar o chamado modelo para cópia.")
            regChamado.CurrentDB = eDatabases.Producao
            regChamado.Situacao = eSituacaoChamado.Aguardando
            regChamado.CodUsuario = codUsuario
            regChamado.HoraFim = Nothing
            regChamado.TempoRecepcao = Nothing
            regChamado.TempoTotal = Nothing
            regChamado.CodOrigem = Nothing
            regChamado.CodDestino = Nothing
            regChamado.CodChamado = Nothing
            Return regChamado
        End Function
        ''' <summary>
        ''' Returns Nothing when the model has no local for that side. Otherwise the copy keeps the
        ''' address but drops GPS data, the scheduled time and Apresentar, and Retornar is reset to
        ''' SemRetorno.
        ''' </summary>
        Friend Shared Function CopiaDadosLocal(codLocal As Integer?, currentDB As eDatabases) As BOLocal
            Dim regLocal As BOLocal = Nothing
            If codLocal.HasValue Then
                regLocal = New BOLocal With {.CurrentDB = currentDB}
                If Not regLocal.Carrega(codLocal.Value) Then Throw New ApplicationException("Não foi possível carregar o local do chamado modelo para cópia.")
                regLocal.GPSSituacao = Nothing
                regLocal.GpsPrecisao = String.Empty
                regLocal.GpsQualidade = Nothing
                regLocal.SetInfoGPS(Nothing)
                regLocal.DatahoraPrevista = Nothing
                regLocal.Apresentar = Nothing
                regLocal.Retornar = elocalRetorno.SemRetorno
                regLocal.CurrentDB = eDatabases.Producao
                regLocal.CodLocal = Nothing
                regLocal.CodChamado = Nothing
            End If
            Return regLocal
        End Function
        ''' <summary>
        ''' Only the model's first patient is copied, since the query is capped at one row; a model
        ''' with no patients gives Nothing and the new call opens without one.
        ''' </summary>
        Friend Shared Function CopiaDadosPaciente(codChamado As Integer, currentDB As eDatabases) As BOPaciente
            Dim paciente As BOPaciente = BOPaciente.CarregaArray(New FiltroPaciente With {.CodChamado = codChamado}, 1, , currentDB).FirstOrDefault
            If paciente IsNot Nothing Then
                paciente.CurrentDB = eDatabases.Producao
                paciente.Situacao = eSituacaoPaciente.Aberto
                paciente.CodPaciente = Nothing
                paciente.CodChamado = Nothing
            End If
            Return paciente
        End Function
        ''' <summary>
        ''' Builds a system observation by codUsuario that names the model's call code;
        ''' SalvaObservacoes later ties it to the new call.
        ''' </summary>
        Friend Shared Function CopiaObservacao(codChamado As Integer, codUsuario As Integer)
            Dim observacao As New BOObservacao With
                    {
                        .CodUsuario = codUsuario,
                        .Obs = $"Este chamado foi cópia do chamado {codChamado}",
                        .TipoObservacao = eTipoObservacao.Sistema
                    }
            Return observacao
        End Function
    End Class

End Class
