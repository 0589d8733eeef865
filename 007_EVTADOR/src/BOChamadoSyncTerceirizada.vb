' Creates a call received from an outsourced center inside one database transaction, after
' checking the sending user and the payload. CriaChamadoTerceirizada runs
' ValidaCriaChamadoTerceirizada first, which can also blank client fields on the payload. It then
' saves the call, its origin and destination places, the single patient with evaluations and
' items, and the decisions. After that it saves a progress record built from the last decision and
' a system note. DetalhesChamadoRO and its nested classes carry the incoming data, and patient
' data is read only from Pacientes(0). Any exception rolls the transaction back and is rethrown.
Imports SAPHPBO.Enumeradores
Imports SAPHPBO.Constantes.Bases
Imports SAPHPBO.Constantes
Imports TeldeRex


Public Class BOChamadoSyncTerceirizada
    ''' <summary>
    ''' Plain public fields with no initialisers, so the sender must fill Pacientes and each
    ''' patient's Decisoes and Avaliacoes, since the code below counts or loops over them without
    ''' null checks.
    ''' </summary>
    Public Class DetalhesChamadoRO
        Public CodChamado As Integer
        Public Chamado As BOChamado
        Public Pacientes As List(Of DetalhesPaciente)
        Public Decisoes As List(Of BODecisao)
        Public Origem As BOLocal
        Public Destino As BOLocal

        Public Class DetalhesPaciente
            Public Paciente As BOPaciente
            Public Decisoes As List(Of DetalhesDecisao)
            Public Avaliacoes As List(Of DetalhesAvaliacao)

            Public Class DetalhesAvaliacao
                Public Avaliacao As BOAvaliacao
                Public Itens As List(Of BOAvaliacaoItem)
            End Class

            Public Class DetalhesDecisao
                Public Decisao As BODecisao
                Public Equipe As BOEquipe
                Public HospitalDestino As BOHospital
                Public Local As BOLocal
            End Class
        End Class
    End Class



    ''' <summary>
    ''' Returns an empty string when the payload is accepted, otherwise the first failing localized
    ''' message, checked in this order: user, patient count, parameter-dependent fields, patient
    ''' name, decisions.
    ''' </summary>
    Public Shared Function ValidaCriaChamadoTerceirizada(CodChamadoOriginal As Integer, Usu As BOUsuario, info As DetalhesChamadoRO) As String

        Const cParametroSolicitanteObrigatorio = 9

        Dim solicitante_obrigatorio = BOParametro.CacheValorBit(cParametroSolicitanteObrigatorio, Nothing)

        ' A Nothing user is rejected before CodUsuario.Value is read; otherwise the code must lie
        ' in the inclusive range from IntegracaoterceirizadasFim up to
        ' IntegracaoterceirizadasInicio.
        If Usu Is Nothing OrElse Not (Usu.CodUsuario.Value >= eUsuariosEspeciais.IntegracaoterceirizadasFim AndAlso Usu.CodUsuario.Value <= eUsuariosEspeciais.IntegracaoterceirizadasInicio) Then
            Return ML.Valor("wUsuarioSemPermissao")
        ElseIf info.Pacientes.Count <> 1 Then
            Return ML.Valor("wTerceirizadaRestricaoQtdPacientes")
        End If


        If solicitante_obrigatorio Then

            Const cParametroLiberaSolicitanteNaoInformado = 210
            ' A missing Solicitante is rejected only when parameter 210 is also on.
            If BOParametro.CacheValorBit(cParametroLiberaSolicitanteNaoInformado, Nothing) AndAlso info.Chamado.Solicitante Is Nothing Then
                Return ML.Valor("wTerceirizadaSolicitanteNaoInformado") 'Campo obrigatório para central terceirizada
            End If

            If String.IsNullOrWhiteSpace(info.Pacientes(0).Paciente.CodCliente) Then
                Return ML.Valor("wTerceirizadaCodClienteNaoInformado") '"Campo Cod_Cliente é obrigatório para central terceirizada."
            End If


        Else 'Caso campo Solicitante obrigatório esteja OFF não dar trava de campos nulos/não informado - Criação de chamado integração Terceirizadas

            ' With parameter 9 off, the client identity on the call and the patient is overwritten
            ' with empty text and Geral, so validation changes info and the creation method saves
            ' these blanked values.
            info.Chamado.CodCliente = String.Empty
            info.Chamado.NomeCliente = String.Empty
            info.Chamado.TipoCliente = eTipoCliente.Geral

            info.Pacientes(0).Paciente.Bandeiras = String.Empty
            info.Pacientes(0).Paciente.CodCliente = String.Empty
            info.Pacientes(0).Paciente.CpfCnpj = String.Empty
            info.Pacientes(0).Paciente.NomeCliente = String.Empty
            info.Pacientes(0).Paciente.TipoCliente = eTipoCliente.Geral

        End If

        If String.IsNullOrWhiteSpace(info.Pacientes(0).Paciente.Nome) Then
            Return ML.Valor("wTerceirizadaNomePacienteNaoInformado") '"Campo Nome Paciente é obrigatório para central terceirizada."
        End If

        If info.Pacientes(0).Decisoes.Count = 0 Then
            Return ML.Valor("wTerceirizadaDecisaoNaoInformada")
        End If

        For Each decisao In info.Pacientes(0).Decisoes
            ' A single decision of another type fails the whole payload.
            If decisao.Decisao.TipoDecisao <> eTipoDecisao.Primeira Then
                Return ML.Valor("wTerceirizadaTipoDeDecisaoIncorreto")
            End If
        Next

        Return String.Empty
    End Function

    Public Shared Function CriaChamadoTerceirizada(CodChamadoOriginal As Integer, Usu As BOUsuario, info As DetalhesChamadoRO) As String
        ' Declared outside the Try so the Catch can reach it for rollback.
        Dim TR As Object = Nothing

        Try

            Dim val = ValidaCriaChamadoTerceirizada(CodChamadoOriginal, Usu, info)
            If Not String.IsNullOrWhiteSpace(val) Then Return val


            ' One timestamp is reused for the call start, every decision and the note, so they all
            ' match.
            Dim dtAtual = BOMisc.DataHoraAtual(Nothing, Nothing)


            TR = DBControl.CriaTransacao(eDatabases.Producao)
            info.Chamado.CodUsuario = Usu.CodUsuario
            info.Chamado.HoraInicio = dtAtual
            ' Saved, then reloaded by its new code, so the later steps work from the stored
            ' record.
            info.Chamado.Salva(TR)
            info.Chamado.Carrega(info.Chamado.CodChamado.Value, TR, Nothing)


            If info.Origem IsNot Nothing Then
                info.Origem.CodChamado = info.Chamado.CodChamado
                info.Origem.Salva(TR, False)
                ' CodOrigem and CodDestino are set after the first save, so they reach the
                ' database only through the second info.Chamado.Salva near the end.
                info.Chamado.CodOrigem = info.Origem.CodLocal
            End If


            If info.Destino IsNot Nothing Then
                info.Destino.CodChamado = info.Chamado.CodChamado
                info.Destino.Salva(TR, False)
                info.Chamado.CodDestino = info.Destino.CodLocal
            End If

            Dim paciente = info.Pacientes(0).Paciente
            paciente.CodChamado = info.Chamado.CodChamado
            ' Aberto is applied only when the sender left Situacao empty.
            If Not paciente.Situacao.HasValue Then paciente.Situacao = eSituacaoPaciente.Aberto 'Pré admissão
            paciente.Salva(TR)


            For Each avaliacao In info.Pacientes(0).Avaliacoes
                avaliacao.Avaliacao.CodPaciente = paciente.CodPaciente
                avaliacao.Avaliacao.CodUsuario = Usu.CodUsuario
                avaliacao.Avaliacao.CodEquipe = Nothing
                avaliacao.Avaliacao.Salva(TR)
                For Each item In avaliacao.Itens
                    item.CodAvaliacao = avaliacao.Avaliacao.CodAvaliacao
                    item.Salva(TR)
                Next
            Next


            Dim objDecisao As BODecisao = Nothing
            ' Sorted by the sender's Datahora, where .Value throws if any is missing. Each
            ' decision is then overwritten with MantemRegulacao and dtAtual. For example, times
            ' 10:00 and 09:00 save the 09:00 one first, and the 10:00 one ends as objDecisao.
            For Each decisao In info.Pacientes(0).Decisoes.OrderBy(Function(x) x.Decisao.Datahora.Value)
                objDecisao = decisao.Decisao

                With objDecisao
                    If info.Origem IsNot Nothing Then .CodLocal = info.Origem.CodLocal
                    .CodPaciente = paciente.CodPaciente
                    .CodUsuario = Usu.CodUsuario
                    .Decisao = eDecisoes.MantemRegulacao
                    .Datahora = dtAtual
                    .Salva(TR)
                End With
            Next

            ' The progress record below needs a decision to point to.
            If objDecisao Is Nothing Then Throw New ApplicationException("Paciente sem regulações")


            Dim andamento As New BOAndamento
            With andamento
                ' Uses the first region of the origin's neighbourhood, and CodBairro.Value throws
                ' if the origin has none. With no origin, the region fields stay unset.
                Dim regiao = If(info.Origem IsNot Nothing, BORegiao.RetornaPrimeiraRegiao(info.Origem.CodBairro.Value), Nothing)
                If info.Origem IsNot Nothing Then .Bairro = info.Origem.Bairro.Nome
                If info.Origem IsNot Nothing Then .Cidade = info.Origem.Bairro.Cidade.Nome
                .CodChamado = info.Chamado.CodChamado
                .CodDecisao = objDecisao.CodDecisao
                .CodDestino = info.Chamado.CodDestino
                .CodOrigem = info.Chamado.CodOrigem
                If regiao IsNot Nothing Then
                    .CodRegiao = regiao.CodRegiao
                    .NomeRegiao = regiao.Nome
                End If
                If info.Origem IsNot Nothing Then .DatahoraPrevista = info.Origem.DatahoraPrevista
                .DecisaoStr = BODecisoes.Valor2Texto(objDecisao.Decisao)
                .DecisaoVal = objDecisao.Decisao
                .Descricao = info.Chamado.Descricao
                If info.Origem IsNot Nothing Then .Endereco = info.Origem.Endereco
                .HoraInicio = info.Chamado.HoraInicio
                .HorarioDecisao = objDecisao.Datahora
                ' The same user fills Medico and Tarm: the person's name when linked, else the
                ' login.
                If info.Chamado.Usuario.CodPessoa.HasValue Then
                    .Medico = info.Chamado.Usuario.Pessoa.Nome
                Else
                    .Medico = info.Chamado.Usuario.Login
                End If
                .Motivo = info.Chamado.Motivo
                ' Fixed at 1, matching the single-patient rule enforced in validation.
                .NrPacientes = 1
                If info.Origem IsNot Nothing Then .Numeral = info.Origem.Numeral
                If info.Origem IsNot Nothing Then .Pais = info.Origem.Bairro.Cidade.Estado.Paises.Nome
                If info.Origem IsNot Nothing Then .Referencia = info.Origem.Referencia
                .Situacao = info.Chamado.Situacao
                .SituacaoStr = BOSituacaoChamado.Valor2Texto(info.Chamado.Situacao)
                If info.Chamado.Usuario.CodPessoa.HasValue Then
                    .Tarm = info.Chamado.Usuario.Pessoa.Nome
                Else
                    .Tarm = info.Chamado.Usuario.Login
                End If
                .MontaPaciente1(paciente.Nome, paciente.Sexo, paciente.Idade, paciente.Meses, paciente.IdentIgnorada)

            End With

            andamento.Salva(TR)
            info.Chamado.Salva(TR)


            ' The note is recorded under the SAPHAdmin user as a system note, and its text carries the
            ' call code from the outsourced center.
            Dim obs As New BOObservacao With {
                .CodChamado = info.Chamado.CodChamado,
                .CodUsuario = eUsuariosEspeciais.SAPHAdmin,
                .Datahora = dtAtual,
                .Obs = String.Format(ML.Valor("wObservacaoChamadoRemotoAberto"), CodChamadoOriginal.ToString),
                .TipoObservacao = eTipoObservacao.Sistema
            }
            obs.Salva(TR)

            ' Committed only after every save above has succeeded.
            DBControl.FinalizaTransacao(TR, True)

            Return String.Empty
        Catch ex As Exception
            ' Rollback failures, including TR still Nothing when an early step threw, are
            ' swallowed so the bare Throw rethrows the original exception with its stack.
            Try
                DBControl.FinalizaTransacao(TR, False)
            Catch
            End Try
            Throw
        End Try

    End Function

End Class
