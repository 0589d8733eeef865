' Turns a completed app chat conversation into the data needed to open a call. GeraDadosAbertura
' builds the call, its origin place and its patient; each part takes what it can from the
' conversation and falls back to a template call read from a JSON parameter and cached for ten
' seconds. DadosOrigem and DadosPaciente append notes to one shared observation list when the
' address is not traced or the name is missing. After the parts are set, TransfereDadosChamado
' runs, and AjustaServico may replace the service with one linked to the neighbourhood's city.
Imports EVTADOR.SuporteOperacoes.Abertura
Imports EVTADOR.SuporteOperacoes
Imports Newtonsoft.Json
Imports TeldeRex

Namespace APP192
Public Class MontadorChamadoChat
  ''' <summary>
  ''' Template call kept in Static locals and shared by all builds. It is deserialized from the
  ''' APP192ChamadoModelo parameter when nothing is cached or more than 10 seconds have passed since
  ''' the last load. A read 8 seconds after loading reuses the cached template, and a read 11
  ''' seconds after loading reloads it.
  ''' </summary>
  Private Shared ReadOnly Property ChamadoPadraoChat() As BOChamado
    Get
      Static chamado As BOChamado = Nothing
      Static ultimoCarregamento As Date = Date.MinValue
      If chamado Is Nothing OrElse (Date.Now.Subtract(ultimoCarregamento).TotalSeconds > 10) Then
        Dim parametro = New BOParametro
        If parametro.CarregaAK1(eParametros.APP192ChamadoModelo) Then
          chamado = DirectCast(JsonConvert.DeserializeObject(parametro.ValorText, GetType(BOChamado)), BOChamado)
          ' Clears the record, origin, destination and client codes so none of the template's
          ' identifiers carry into new calls.
          chamado.CodChamado = Nothing
          chamado.CodOrigem = Nothing
          chamado.CodDestino = Nothing
          chamado.CodCliente = Nothing
          ' Blank template fields get fixed defaults so the fallbacks for these six fields have a
          ' value: "Não informado" for name, patient, address and description, "M" for sex and 99
          ' for age.
          If String.IsNullOrWhiteSpace(chamado.SolicitanteNome) Then
            chamado.SolicitanteNome = "Não informado"
          End If
          If String.IsNullOrWhiteSpace(chamado.Paciente) Then
            chamado.Paciente = "Não informado"
          End If
          If String.IsNullOrWhiteSpace(chamado.Sexo) Then
            chamado.Sexo = "M"
          End If
          If Not chamado.Idade.HasValue Then
            chamado.Idade = 99
          End If
          If String.IsNullOrWhiteSpace(chamado.Endereco) Then
            chamado.Endereco = "Não informado"
          End If
          If String.IsNullOrWhiteSpace(chamado.Descricao) Then
            chamado.Descricao = "Não informado"
          End If
          ' Only a successful load updates the timestamp. When the parameter is missing, an
          ' ApplicationException is thrown even if an older template is still cached.
          ultimoCarregamento = Date.Now
        Else
          Throw New ApplicationException("Parâmetro Chamado modelo para chat não encontrado.")
        End If
      End If
      Return chamado
    End Get
  End Property

  ''' <summary>
  ''' Acts only when a service is set, that service does not ignore city links and the call's
  ''' neighbourhood has a city. In that case, if a BOServicoApoioCidade is found by the city code,
  ''' its CodServico replaces the call's.
  ''' </summary>
  Private Shared Sub AjustaServico(dados As ChamadoAberturaDados)
    If dados.Chamado.CodServico.HasValue Then
      If Not dados.Chamado.Servico.IgnorarVinculosCidades.GetValueOrDefault(False) Then
        If dados.Chamado.Bairro.CodCidade.HasValue Then
          Dim servicoCidade As New BOServicoApoioCidade
          If servicoCidade.CarregaAK1(dados.Chamado.Bairro.CodCidade.Value) Then
            dados.Chamado.CodServico = servicoCidade.CodServico
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Copies name, phone and complaint from the conversation, cut to 50, 12 and 100 characters; each
  ''' falls back to the template when blank, so a 60-character name keeps its first 50. The service
  ''' comes from the template, and the remaining fields are fixed values for a new waiting call
  ''' owned by the user.
  ''' </summary>
  Private Shared Function DadosChamado(conversa As BOAPPConversaCompletada, usuario As BOUsuario) As BOChamado
    Dim chamado = New BOChamado
    chamado.CodServico = ChamadoPadraoChat.CodServico
    If Not String.IsNullOrWhiteSpace(conversa.Nome) Then
      chamado.SolicitanteNome = conversa.Nome.Substring(0, Math.Min(50, conversa.Nome.Length))
    Else
      chamado.SolicitanteNome = ChamadoPadraoChat.SolicitanteNome
    End If
    If Not String.IsNullOrWhiteSpace(conversa.Telefone1) Then
      chamado.Telefone = conversa.Telefone1.Substring(0, Math.Min(12, conversa.Telefone1.Length))
    Else
      chamado.Telefone = ChamadoPadraoChat.Telefone
    End If
    If Not String.IsNullOrWhiteSpace(conversa.Queixa) Then
      chamado.Descricao = conversa.Queixa.Substring(0, Math.Min(100, conversa.Queixa.Length))
    Else
      chamado.Descricao = ChamadoPadraoChat.Descricao
    End If
    chamado.Situacao = eSituacaoChamado.Aguardando
    chamado.Motivo = eMotivo.Socorro
    chamado.MotivoRegistrado = chamado.Motivo
    chamado.Relacao = eRelacaoChamados.NaoInformado
    chamado.TempoRecepcao = 0
    chamado.CodUsuario = usuario.CodUsuario
    Return chamado
  End Function

  ''' <summary>
  ''' Picks the neighbourhood in steps, starting with the template's CodBairro. If the conversation
  ''' names a city and its UF loads a state, it looks for an active city of that state with the same
  ''' name. Among that city's active neighbourhoods it then takes an exact name match, else one
  ''' named centro, else the first listed. Names are compared after ToLower and
  ''' BOMisc.RemoveAcentos, so "CAMPINAS" matches "Campinas".
  ''' </summary>
  Private Shared Function DadosOrigem(conversa As BOAPPConversaCompletada, usuario As BOUsuario, observacoes As List(Of BOObservacao)) As BOLocal
    Dim origem = New BOLocal
    Dim localRastreado As Boolean = False
    Dim bairroRastreado As Boolean = False

    origem.CodBairro = ChamadoPadraoChat.CodBairro
    ' primeiro tenta rastrear os dados da ligacao
    If Not String.IsNullOrWhiteSpace(conversa.Cidade) Then
      Dim estado As New BOEstado
      If estado.CarregaAK2(conversa.UF) Then
        Dim cidade = (From item In BOCidade.CarregaArray(New FiltroCidade With {.Ativo = True, .CodEstado = estado.CodEstado}).ToList
                  Where BOMisc.RemoveAcentos(item.Nome.ToLower) = BOMisc.RemoveAcentos(conversa.Cidade.ToLower)).FirstOrDefault
        If cidade IsNot Nothing Then
          ' A matched city enables GPS below, even when the city has no active neighbourhood.
          localRastreado = True
          Dim bairros = (From item In BOBairro.CarregaArray(New FiltroBairro With {.Ativo = True, .CodCidade = cidade.CodCidade})).ToList
          If bairros.Count > 0 Then
            ' A blank conversation neighbourhood never matches, which leads to the centro or
            ' first-listed fallback.
            Dim bairro = (From item In bairros
                          Where Not String.IsNullOrWhiteSpace(conversa.Bairro) AndAlso BOMisc.RemoveAcentos(item.Nome.ToLower) = BOMisc.RemoveAcentos(conversa.Bairro.ToLower)).FirstOrDefault
            If bairro IsNot Nothing Then
              origem.CodBairro = bairro.CodBairro
              bairroRastreado = True
            Else
              bairro = (From item In bairros
                        Where BOMisc.RemoveAcentos(item.Nome.ToLower) = "centro").FirstOrDefault
              If bairro IsNot Nothing Then
                origem.CodBairro = bairro.CodBairro
              Else
                ' Count > 0 was checked above, so First has an element to return.
                origem.CodBairro = bairros.First.CodBairro
              End If
            End If
          End If
        End If
      End If
    End If

    If Not String.IsNullOrWhiteSpace(conversa.Logradouro) Then
      origem.Endereco = conversa.Logradouro.Substring(0, Math.Min(100, conversa.Logradouro.Length))
    Else
      origem.Endereco = ChamadoPadraoChat.Endereco
      ' Without a street the template address is used and the neighbourhood counts as not traced.
      ' The address observation is then added even after an exact neighbourhood match.
      bairroRastreado = False
    End If

    ' An observation with the full address as typed in the app goes with the call.
    If Not bairroRastreado Then
      ' The text is the label from ML.Valor followed by the conversation's address parts joined
      ' with spaces. Parts that are Nothing still add a separator, and AdicionaObservacao cuts the
      ' whole text to 255 characters.
      observacoes.Add(AdicionaObservacao(String.Format("{0} {1}",
                                       ML.Valor("App192ObservacaoEndereco"),
                                       String.Join(" ", conversa.Logradouro,
                                                   conversa.Numeral,
                                                   conversa.Bairro,
                                                   conversa.Cidade,
                                                   conversa.UF,
                                                   conversa.Referencia)), usuario.CodUsuario.Value))
    End If

    ' Number is cut to 10 characters and reference to 500; one the app left empty becomes empty text.
    Dim numeral As String = If(conversa.Numeral, String.Empty)
    Dim referencia As String = If(conversa.Referencia, String.Empty)
    origem.Numeral = numeral.Substring(0, Math.Min(10, numeral.Length))
    origem.Referencia = referencia.Substring(0, Math.Min(500, referencia.Length))

    ' Uses Latitude.Value and Longitude.Value, so GPS is set only when the city matched and both are present.
    If localRastreado AndAlso conversa.Latitude.HasValue AndAlso conversa.Longitude.HasValue Then
      origem.SetInfoGPS(New BOInfoGPS)
      origem.InfoGPS.Marcador = New BOGPSCoordenada(conversa.Latitude.Value, conversa.Longitude.Value)
      origem.InfoGPS.raio = Geocoder.Raio(eGPSQualidade.AppSamu192)
      origem.GpsQualidade = eGPSQualidade.AppSamu192
      origem.GPSSituacao = eGPSSituacao.AtualizadoApp192
    Else
      origem.GPSSituacao = eGPSSituacao.NãoAtualizado
    End If
    origem.LeitoConfirmado = False
    origem.EquipesReservadas = False
    origem.Reagendavel = False
    origem.Retornar = elocalRetorno.SemRetorno
    Return origem
  End Function

  ''' <summary>
  ''' When OutraPessoa is True, the patient comes from BOPaciente.InicializaNaoIdentificado and
  ''' nothing else from the conversation is used. Otherwise name (up to 100 characters), sex and age
  ''' come from the conversation with template fallbacks, and a missing name adds an observation.
  ''' </summary>
  Private Shared Function DadosPaciente(conversa As BOAPPConversaCompletada, usuario As BOUsuario, observacoes As List(Of BOObservacao)) As BOPaciente
    Dim paciente As BOPaciente
    If conversa.OutraPessoa.GetValueOrDefault(False) = True Then
      paciente = BOPaciente.InicializaNaoIdentificado
    Else
      paciente = New BOPaciente
      paciente.TipoCliente = eTipoCliente.Geral
      If Not String.IsNullOrWhiteSpace(conversa.Nome) Then
        paciente.Nome = conversa.Nome.Substring(0, Math.Min(100, conversa.Nome.Length))
      Else
        paciente.Nome = ChamadoPadraoChat.Paciente
        observacoes.Add(AdicionaObservacao(ML.Valor("App192ObservacaoNomePaciente"), usuario.CodUsuario.Value))
      End If
      If Not String.IsNullOrWhiteSpace(conversa.Sexo) Then
        paciente.Sexo = conversa.Sexo
      Else
        paciente.Sexo = ChamadoPadraoChat.Sexo
      End If
      If conversa.DataNascimento.HasValue Then
        With paciente
          Dim customDataBase As Date = conversa.DataNascimento.Value.Date
          Dim customHoje As Date = Now.Date
          ' Counts whole months between birth and today, minus one when today's day of the month
          ' is before the birth day. For example, birth in month 5 on day 20 and today in month 3
          ' on day 10, 14 years later: 12*14 + (3-5) = 166, minus 1 gives 165, so Idade is 13 and
          ' Meses is 165 - 156 = 9.
          .Meses = (12 * (customHoje.Year - customDataBase.Year)) + (customHoje.Month - customDataBase.Month)
          If customHoje.Day < customDataBase.Day Then
            .Meses -= 1
          End If
          .Idade = Convert.ToInt32(Math.Floor(CDec(.Meses.Value) / 12D))
          .Meses -= (.Idade * 12)
        End With
      Else
        paciente.Idade = ChamadoPadraoChat.Idade
        paciente.Meses = ChamadoPadraoChat.Meses
      End If
    End If
    ' Set in both branches; a Nothing OutraPessoa counts as False.
    paciente.IdentIgnorada = conversa.OutraPessoa.GetValueOrDefault(False)
    Return paciente
  End Function

  ''' <summary>
  ''' Only builds an observation of type 0 for the user, its text cut to the 255 characters the
  ''' OBS column holds. Nothing here persists it.
  ''' </summary>
  Private Shared Function AdicionaObservacao(mensagem As String, codUsuario As Integer) As BOObservacao
    Dim observacao = New BOObservacao
    observacao.CodUsuario = codUsuario
    observacao.Obs = mensagem.Substring(0, Math.Min(255, mensagem.Length))
    observacao.TipoObservacao = eTipoObservacao.Normal
    Return observacao
  End Function

  ''' <summary>
  ''' The observation list must exist before DadosOrigem and DadosPaciente append to it, so an
  ''' address note comes before a name note. AjustaServico runs last, after TransfereDadosChamado,
  ''' and reads the service and neighbourhood of dados.Chamado.
  ''' </summary>
  Public Shared Function GeraDadosAbertura(conversa As BOAPPConversaCompletada, usuario As BOUsuario) As ChamadoAberturaDados
    Dim dados = New ChamadoAberturaDados
    dados.DadosApp = conversa
    dados.Chamado = DadosChamado(conversa, usuario)
    dados.Observacoes = New List(Of BOObservacao)
    dados.Origem = DadosOrigem(conversa, usuario, dados.Observacoes)
    dados.Paciente = DadosPaciente(conversa, usuario, dados.Observacoes)
    dados.TransfereDadosChamado()
    AjustaServico(dados)
    Return dados
  End Function
End Class
End Namespace
