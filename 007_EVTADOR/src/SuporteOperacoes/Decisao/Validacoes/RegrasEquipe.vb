' Validates the team side of a decision as one rule in the decision pipeline. AplicaRegra stores
' the working data in _dados and then runs the private checks in a fixed order. It stops at the
' first check that returns a message, so a call returns at most one message and later checks can
' assume the earlier ones passed. Several checks are confirmations: each returns a cancelable
' message with a CodigoConfirmacao and is skipped once _dados.Respondido reports that code as
' answered, so re-running the rule after each answer reaches the next question. When every check
' passes the method returns Nothing, not an empty list.
Imports EVTADOR.SuporteOperacoes.Enumeradores
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Validacoes

    Public Class RegrasEquipe
        Implements IRegraValidacaoDecisao

        Public Property Ordem As Integer Implements IRegraValidacaoDecisao.Ordem

        ''' <summary>
        ''' Set at the start of each AplicaRegra call and read by every private check, so none of
        ''' those checks may run before it is set.
        ''' </summary>
        Private _dados As RegistroDecisaoDadosTrabalho

        Public Function AplicaRegra(dados As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IRegraValidacaoDecisao.AplicaRegra

            _dados = dados

            Dim mensagem As RegraMensagemValidacao = Nothing

            mensagem = AvaliaObrigatoriedade()

            If mensagem Is Nothing Then
                mensagem = EquipePodeRemover()
            End If

            If mensagem Is Nothing Then
                mensagem = DecisaoApoioAMissao()
            End If

            If mensagem Is Nothing Then
                mensagem = EquipeSemDespacho()
            End If

            If mensagem Is Nothing Then
                mensagem = AvaliaSemMeios()
            End If

            If mensagem Is Nothing Then
                mensagem = AvaliaMedicalizada()
            End If

            If mensagem Is Nothing Then
                mensagem = AvaliaReserva()
            End If

            If mensagem Is Nothing Then
                mensagem = AvaliaMunicipioDiferente()
            End If

            ' Wraps the single message found in a one-item list.
            If mensagem IsNot Nothing Then
                Return New List(Of RegraMensagemValidacao)({mensagem})
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Dispatch and removal-update decisions need both a team and an activation code. The team
        ''' is checked first, so a decision missing both reports CodEquipe. Decisao.Decisao.Value
        ''' throws when it is unset, so a missing decision must be rejected before this rule runs,
        ''' as RegrasGerais does.
        ''' </summary>
        Private Function AvaliaObrigatoriedade() As RegraMensagemValidacao

            If {eDecisoes.DecisaoDespacho, eDecisoes.AtualizaRemocao}.Contains(CType(_dados.Decisao.Decisao.Value, eDecisoes)) Then
                If Not _dados.Decisao.CodEquipe.HasValue Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .Mensagem = TeldeRex.ML.Valor("frmChDecisao.msg.008")}
                ElseIf Not _dados.Decisao.CodigoAcionamento.HasValue Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodigoAcionamento", .Mensagem = TeldeRex.ML.Valor("frmChDecisao.msg.008")}
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Blocks a removal update for a team whose DecisaoEquipeNaoRemove parameter loads with
        ''' ValorBit true. A parameter that does not load, or that has a null bit, lets the removal
        ''' through.
        ''' </summary>
        Private Function EquipePodeRemover() As RegraMensagemValidacao

            If _dados.Decisao.Decisao = eDecisoes.AtualizaRemocao AndAlso _dados.Decisao.CodEquipe.HasValue Then
                Dim parametro = New BOParametroEquipe
                If parametro.CarregaAK1(BOParametroEquipe.eParametrosEquipe.DecisaoEquipeNaoRemove, _dados.Decisao.CodEquipe, Nothing) AndAlso parametro.ValorBit.GetValueOrDefault(False) Then
                    Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .Mensagem = "Equipe configurada para não realizar remoções!"}
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Asks the user to confirm that the team will not be dispatched. On a first decision the
        ''' question comes when the team differs from the current one, except for an information
        ''' decision on an incident local whose conduct is UnidadeDestino. On a second decision it
        ''' comes for any decision other than DecisaoDespacho. For example, a second decision of
        ''' AtualizaRemocao with a team set raises the question until it is answered.
        ''' </summary>
        Private Function EquipeSemDespacho() As RegraMensagemValidacao

            If Not _dados.Respondido(eConfirmacoesDecisao.DecisaoSemDespacho) Then

                Dim semDespacho As Boolean = False

                If _dados.Decisao.CodEquipe.HasValue Then
                    'Despacho automático de equipes disponíveis
                    If _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira Then
                        ' The excluded case matches the exception in DecisaoApoioAMissao, which
                        ' runs first and already lets that combination through.
                        If _dados.EhEquipeDiferente() AndAlso Not (_dados.Decisao.Decisao = eDecisoes.Informação AndAlso _dados.Decisao.CodIncidenteLocal.HasValue AndAlso _dados.IncidenteLocal.TipoConduta.GetValueOrDefault() = eIncidenteLocais.UnidadeDestino) Then semDespacho = True
                    End If
                    If _dados.Decisao.TipoDecisao = eTipoDecisao.Segunda AndAlso _dados.Decisao.Decisao <> eDecisoes.DecisaoDespacho Then semDespacho = True
                End If

                If semDespacho Then
                    Return New RegraMensagemValidacao With {.Escopo = "Validacao", .TipoConfirmacao = eTipoConfirmacao.Cancelavel, .CodigoConfirmacao = eConfirmacoesDecisao.DecisaoSemDespacho, .Mensagem = TeldeRex.ML.Valor("frmchdecisao.msg.031")}
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Refuses a first decision on an incident local with conduct UnidadeDestino, unless it is
        ''' an information decision for a different team. This check sets no confirmation code and
        ''' does not consult Respondido, so the message keeps appearing until the data changes.
        ''' </summary>
        Private Function DecisaoApoioAMissao() As RegraMensagemValidacao

            If _dados.Decisao.TipoDecisao = eTipoDecisao.Primeira AndAlso _dados.Decisao.CodIncidenteLocal.HasValue AndAlso _dados.IncidenteLocal.TipoConduta = eIncidenteLocais.UnidadeDestino AndAlso Not (_dados.Decisao.CodEquipe.HasValue AndAlso _dados.Decisao.Decisao = eDecisoes.Informação AndAlso _dados.EhEquipeDiferente()) Then
                Return New RegraMensagemValidacao With {.Escopo = "Decisao.Decisao", .Mensagem = TeldeRex.ML.Valor("frmchdecisao.msg.013")}
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Holds two confirmations in sequence. A dispatch with a chosen team first asks about the
        ''' team's transport, and only after that question is answered can the available-teams
        ''' warning below be reached.
        ''' </summary>
        Private Function AvaliaSemMeios() As RegraMensagemValidacao

            'Se selecionou uma equipe sem meios de transporte adequado.
            If Not _dados.Respondido(eConfirmacoesDecisao.EquipeSelecionadaSemMeios) Then
                If _dados.Decisao.Decisao = eDecisoes.Despacho AndAlso _dados.Decisao.CodEquipe.HasValue Then
                    Return New RegraMensagemValidacao With {.Escopo = "Validacao", .CodigoConfirmacao = eConfirmacoesDecisao.EquipeSelecionadaSemMeios, .TipoConfirmacao = eTipoConfirmacao.Cancelavel, .Mensagem = TeldeRex.ML.Valor("frmchdecisao.msg.049")}
                End If
            End If

            'Se não existem equipes sem meios de transporte adequado e com equipes disponíveis no regime e serviço.
            If Not _dados.Respondido(eConfirmacoesDecisao.EquipesDisponiveis) Then
                If _dados.Decisao.Decisao = eDecisoes.Despacho Then
                    ' A BaseDespachoRegiao that is zero or missing skips the count entirely. A
                    ' value of 1 counts teams in the region of the origin neighborhood, and any
                    ' other positive value passes region 0.
                    Dim iBaseDespachoRegiao As Integer = BOParametro.ExtraiValorInt(eParametros.BaseDespachoRegiao, Nothing, Nothing).GetValueOrDefault(0)
                    If iBaseDespachoRegiao > 0 Then
                        Dim iRegiao As Integer = 0

                        If iBaseDespachoRegiao = 1 Then
                            ' Both Origem.CodBairro and the returned region are read with .Value,
                            ' so both must be set when the parameter is 1.
                            iRegiao = BORegiao.RetornaRegiao(_dados.Origem.CodBairro.Value, "").Value
                        End If

                        ' The same parameter object is reloaded for both lists. Each list falls
                        ' back to a fixed parenthesized list of codes when its parameter does not
                        ' load.
                        Dim parametro = New BOParametro
                        Dim stParametro As String
                        If parametro.CarregaAK1(eParametros.EquipeEspecializadaServico, Nothing, Nothing) Then
                            stParametro = parametro.ValorString
                        Else
                            stParametro = String.Format("({0}, {1}, {2}, {3})", 7, 8, 15, 26)
                        End If
                        Dim stParametroGeral As String
                        If parametro.CarregaAK1(eParametros.EquipeGeralServico, Nothing, Nothing) Then
                            stParametroGeral = parametro.ValorString
                        Else
                            stParametroGeral = String.Format("({0}, {1}, {2}, " & vbCrLf &
                                "                                    {3}, {4}, {5}, {6}," & vbCrLf &
                                "                                    {7}, {8}, {9}, " & vbCrLf &
                                "                                    {10}, {11}, {12}, {13})",
                                6, 9, 10, 11, 12, 13, 14, 16, 17, 20, 22, 23, 24, 25)
                        End If

                        Dim existEquipeEsp As Integer = 0
                        Dim existEquipe As Integer = 0
                        ' Each count comes from CarregaDTAdvertenciaEquipes for the region and the
                        ' code list; a blank list leaves its count at zero.
                        If Not String.IsNullOrWhiteSpace(stParametro) Then existEquipeEsp = BOEvento.CarregaDTAdvertenciaEquipes(iRegiao, stParametro, 0, Nothing, eDatabases.Producao)

                        If Not String.IsNullOrWhiteSpace(stParametroGeral) Then existEquipe = BOEvento.CarregaDTAdvertenciaEquipes(iRegiao, stParametroGeral, 0, Nothing, eDatabases.Producao)

                        ' Only the specialized count decides whether the warning appears. With 2
                        ' specialized and 3 general teams the message uses msg.037 with both
                        ' counts; with 2 and 0 it uses msg.037a. With 0 specialized teams nothing
                        ' is shown, whatever the general count.
                        If existEquipeEsp > 0 Then
                            Dim mensagem As String
                            If existEquipe > 0 Then
                                mensagem = String.Format(TeldeRex.ML.Valor("frmChDecisao.msg.037"), existEquipeEsp.ToString, existEquipe.ToString)
                            Else
                                mensagem = String.Format(TeldeRex.ML.Valor("frmChDecisao.msg.037a"), existEquipeEsp.ToString)
                            End If
                            Return New RegraMensagemValidacao With {.Escopo = "Validacao", .CodigoConfirmacao = eConfirmacoesDecisao.EquipesDisponiveis, .TipoConfirmacao = eTipoConfirmacao.Cancelavel, .Mensagem = mensagem}
                        End If

                    End If
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Asks for confirmation when a medicalized team has no doctor. The check applies only when
        ''' the patient is not in Obito and the decision is a removal update, a dispatch or a change
        ''' of destination.
        ''' </summary>
        Private Function AvaliaMedicalizada() As RegraMensagemValidacao

            If Not _dados.Respondido(eConfirmacoesDecisao.EquipeSemMedico) Then

                If _dados.Paciente.Situacao <> eSituacaoPaciente.Obito AndAlso _dados.Decisao.CodEquipe.HasValue AndAlso _dados.Decisao.CodEquipe.HasValue AndAlso _dados.Decisao.Equipe.TipoEquipe.Medicalizada.GetValueOrDefault(False) AndAlso (_dados.Decisao.Decisao = eDecisoes.AtualizaRemocao OrElse _dados.EhDespacho() OrElse _dados.EhDestinoDiferente()) Then

                    If Not BOEquipe.VerificaEquipePossuiMedico(_dados.Decisao.CodEquipe.Value, Nothing) Then
                        Return New RegraMensagemValidacao With {.Escopo = "Validacao", .CodigoConfirmacao = eConfirmacoesDecisao.EquipeSemMedico, .TipoConfirmacao = eTipoConfirmacao.Cancelavel, .Mensagem = TeldeRex.ML.Valor("frmChDecisao.msg.011")}
                    End If
                End If
            End If

            Return Nothing
        End Function

        Private Function AvaliaReserva() As RegraMensagemValidacao

            ' For a dispatch with a team, requires a selected event that BOMisc.Mudou does not
            ' flag against the team's own CodEventoSelecao. A missing selected event always fails,
            ' and this check has no confirmation code.
            If _dados.Decisao.CodEquipe.HasValue AndAlso _dados.EhDespacho() AndAlso (Not _dados.CodEventoSelecao.HasValue OrElse BOMisc.Mudou(_dados.CodEventoSelecao, _dados.Equipe.CodEventoSelecao)) Then
                Return New RegraMensagemValidacao With {.Escopo = "CodEventoSelecao", .Mensagem = TeldeRex.ML.Valor("frmChDecisao.msg.014")}
            End If

            Return Nothing
        End Function

        Private Function AvaliaMunicipioDiferente() As RegraMensagemValidacao

            ' Asks for confirmation when a dispatched team's base city differs from the origin
            ' city and the call reason appears in the MotivoIntermunicipal parameter. If that
            ' parameter does not load or is null, the check is skipped.
            If Not _dados.Respondido(eConfirmacoesDecisao.EquipeMunicipioDiferente) Then
                If _dados.Decisao.CodEquipe.HasValue AndAlso _dados.EhDespacho() Then
                    Dim parametro As New BOParametro
                    If parametro.CarregaAK1(eParametros.MotivoIntermunicipal, Nothing, Nothing) AndAlso parametro.ValorString IsNot Nothing Then
                        ' The list is split on non-digit runs and compared whole, so motive 1 does
                        ' not match "10" or "12". MotivoChamado is read with .Value and must be set.
                        If System.Text.RegularExpressions.Regex.Split(parametro.ValorString, "\D+").Contains(CStr(_dados.MotivoChamado.Value)) AndAlso BOMisc.Mudou(_dados.Equipe.Base.Bairro.CodCidade, _dados.Origem.Bairro.CodCidade) Then
                            Return New RegraMensagemValidacao With {.Escopo = "Decisao.CodEquipe", .CodigoConfirmacao = eConfirmacoesDecisao.EquipeMunicipioDiferente, .TipoConfirmacao = eTipoConfirmacao.Cancelavel, .Mensagem = TeldeRex.ML.Valor("frmchdecisao.msg.047")}
                        End If
                    End If
                End If
            End If

            Return Nothing
        End Function

    End Class

End Namespace
