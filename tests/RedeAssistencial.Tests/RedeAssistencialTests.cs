/*
 * Drives the RedeAssistencial Operacoes classes (parameters, referrals to hospitals, restrictions,
 * referrals of patients, habilitations, support services, establishments and age ranges) and the
 * Cnes client against the local server under "/rede" and "/cnes". Both get tokens from "/ids",
 * with the audiences "rede" and "cnes". The Valida tests check model validation offline, using a
 * strings file written to a temporary path. Write tests create records with fresh GUIDs, unique
 * user names or random call numbers, find them by those values and remove them at the end, so
 * reruns and other tests do not see each other's rows.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using RedeAssistencial.Excecoes;
using RedeAssistencial.Modelo.Encaminhamento.V1;
using RedeAssistencial.Modelo.EstabelecimentoSaude.V1;
using RedeAssistencial.Modelo.FaixaEtaria.V1;
using RedeAssistencial.Modelo.Habilitacao.V1;
using RedeAssistencial.Modelo.Referencia.V1;
using RedeAssistencial.Modelo.Restricao.V1;
using RedeAssistencial.Modelo.ServicoApoio.V1;
using RedeAssistencial.Operacoes.V1;
using RedeAssistencial.Utils;
using RedeAssistencial.Utils.IDServerConfig;
using Xunit;

// Through the Operacoes classes against the health-network and CNES stand-ins of stubs/Http (STUB_HTTP_PORT).
public class RedeAssistencialTests
{
    static readonly string Base = $"http://127.0.0.1:{Environment.GetEnvironmentVariable("STUB_HTTP_PORT") ?? "5080"}";
    static readonly string Uri = Base + "/rede";
    /// <summary>
    /// A property, not a field: every access builds a new CredenciaisCliente.
    /// </summary>
    static CredenciaisCliente Credenciais => new CredenciaisCliente(Base + "/ids", "backoffice", "segredo-local", "rede");
    /// <summary>
    /// Cnes has its own CredenciaisCliente type in another namespace, built with the same server
    /// and client but the "cnes" audience.
    /// </summary>
    static Cnes.Operacoes.V1.Operacoes OperacoesCnes =>
        new Cnes.Operacoes.V1.Operacoes(new Cnes.Utils.IDServerConfig.CredenciaisCliente(Base + "/ids", "backoffice", "segredo-local", "cnes"), Base + "/cnes");
    /// <summary>
    /// Id of the entry door the server calls "Emergência Adulto", as the loads of the full
    /// restriction and referral confirm.
    /// </summary>
    static readonly Guid PortaAdulto = new Guid("00000008-0000-0000-0000-000000000001");

    /// <summary>
    /// Each call writes a new temporary file. Keys such as "Restricao.Cnes" give display names, and
    /// the templates with {0} give rule texts, so a failure reads like "'CNES' é obrigatório". A
    /// key missing from the file shows up as its name in brackets.
    /// </summary>
    static StringProvider Textos()
    {
        var arquivo = Path.GetTempFileName();
        File.WriteAllText(arquivo, "{\"Restricao.Cnes\":\"CNES\",\"Restricao.Criacao\":\"Criação\",\"Restricao.PrevisaoFim\":\"Previsão de fim\"," +
            "\"PropriedadeObrigatoria\":\"é obrigatório\",\"PropriedadeDeveSerMaiorQue\":\"deve ser posterior a '{0}'\",\"PropriedadeTamanhoExato\":\"deve ter {0} caracteres\"}");
        return new StringProvider(arquivo);
    }

    /// <summary>
    /// A restriction that passes Valida: PrevisaoFim is one day after Criacao, and a unique
    /// NomeUsuarioCriacao lets a search by it match only this record.
    /// </summary>
    static Restricao NovaRestricao() => new Restricao
    {
        Id = Guid.NewGuid(), Cnes = "0000102", Criacao = new DateTime(2024, 3, 1, 8, 0, 0), PrevisaoFim = new DateTime(2024, 3, 2, 8, 0, 0),
        Justificativa = "Porta de entrada lotada", NomeUsuarioCriacao = "regulador-" + Guid.NewGuid().ToString("N"),
        NivelRestricao = (int)Restricao.NiveisRestricao.Bloqueado, TipoRestricao = (int)Restricao.TiposRestricao.PortaEntrada, IdEsPortaEntrada = PortaAdulto,
    };

    [Fact]
    public void Parametros_BoleanoInteiroETexto()
    {
        var operacoes = new OperacoesParametro(Credenciais, Uri);
        // The three parameter ids are fixed rows on the server, each read with the loader of its
        // own type.
        Assert.True(operacoes.CarregaValorBoleano(new Guid("00000001-0000-0000-0000-000000000001")));
        Assert.Equal(30, operacoes.CarregaValorInteiro(new Guid("00000001-0000-0000-0000-000000000002")));
        Assert.Equal("Central de Regulação Metropolitana", operacoes.CarregaValorTexto(new Guid("00000001-0000-0000-0000-000000000003")));
    }

    [Fact]
    public void PesquisaReferenciaPaciente_PorMunicipio()
    {
        // The search by UF and municipality code must return exactly one reference, with its
        // establishment, habilitation and two entry doors filled in.
        var resultado = new OperacoesReferencia(Credenciais, Uri).PesquisaReferenciaPaciente(new OpcoesPesquisaReferenciaPaciente { Uf = "PE", Municipio = 2611606 });

        var referencia = Assert.Single(resultado.Referencias);
        Assert.Equal("0000101", referencia.PactuacaoDetalhe.Cnes);
        Assert.Equal("Hospital São Lucas do Norte", referencia.NomeES);
        Assert.Equal("0801", referencia.Habilitacao.Codigo);
        Assert.Equal(new[] { "Emergência Adulto", "Emergência Pediátrica" }, referencia.PortasEntrada.Select(p => p.Nome));
    }

    [Fact]
    public void Restricao_InsereCarregaAtualizaRemove()
    {
        var operacoes = new OperacoesRestricao(Credenciais, Uri);
        var restricao = NovaRestricao();
        // Valida throws ValidacaoException on the first broken rule, so reaching the insert means
        // the model is valid.
        restricao.Valida(Textos());
        operacoes.InsereRestricao(restricao);

        var carregada = operacoes.CarregaRestricao(restricao.Id.Value);
        Assert.Equal(restricao.PrevisaoFim, carregada.PrevisaoFim);
        // Searching by the unique creator name must find exactly this restriction.
        Assert.Equal(restricao.Id, Assert.Single(operacoes.CarregaRestricao(new OpcoesPesquisaRestricao { NomeUsuarioCriacao = restricao.NomeUsuarioCriacao })).Id);
        Assert.Equal("Emergência Adulto", operacoes.CarregaRestricaoCompleto(restricao.Id.Value).EsPortaEntrada.Nome);

        carregada.Justificativa = "Porta de entrada reaberta";
        operacoes.AtualizaRestricao(carregada);
        // After AtualizaRestricao, carregada.xmin is one above restricao.xmin, so the update
        // writes the new row version back into the object passed in.
        Assert.Equal(restricao.xmin + 1, carregada.xmin);
        Assert.Equal("Porta de entrada reaberta", operacoes.CarregaRestricao(restricao.Id.Value).Justificativa);

        operacoes.RemoveRestricao(carregada);
        // After removal, the search by the unique creator name comes back empty.
        Assert.Empty(operacoes.CarregaRestricao(new OpcoesPesquisaRestricao { NomeUsuarioCriacao = restricao.NomeUsuarioCriacao }));
    }

    [Fact]
    public void Encaminhamento_InsereCarregaCompletoRemove_CopiaVagaZeroENecessitaCiencia()
    {
        var operacoes = new OperacoesEncaminhamento(Credenciais, Uri);
        // Masking with int.MaxValue clears the sign bit, so the random call number is never
        // negative: a hash of -5 becomes 2147483643.
        var chamado = Guid.NewGuid().GetHashCode() & int.MaxValue;
        var encaminhamento = new Encaminhamento
        {
            Id = Guid.NewGuid(), CnesCentral = "0000102", CnesOrigem = "0000102", CnesDestino = "0000101", Procedimento = "0301060029",
            NomePaciente = "Maria da Silva", Sexo = "F", Chamado = chamado, IdadeAnos = 54, IdEsPortaEntrada = PortaAdulto,
            HorarioEncaminhamento = new DateTime(2024, 3, 7, 9, 5, 0), NecessitaCiencia = true, VagaZero = true,
        };
        encaminhamento.Valida(Textos());
        operacoes.InsereEncaminhamento(encaminhamento);

        var carregado = Assert.Single(operacoes.CarregaEncaminhamento(new OpcoesPesquisaEncaminhamento { Chamado = chamado }));
        var copia = new Encaminhamento();
        // CopiaPropriedades fills the empty object from the loaded one; the booleans VagaZero and
        // NecessitaCiencia must survive the round trip and the copy.
        copia.CopiaPropriedades(carregado);
        Assert.Equal((true, true, "Maria da Silva"), (copia.VagaZero, copia.NecessitaCiencia, copia.NomePaciente));

        // The full load adds the destination name and the entry door, which the plain search does
        // not assert.
        var completo = operacoes.CarregaEncaminhamentoCompleto(encaminhamento.Id.Value);
        Assert.Equal("Hospital São Lucas do Norte", completo.ESNomeDestino);
        Assert.Equal("Emergência Adulto", completo.PortaEntrada.Nome);

        operacoes.RemoveEncaminhamento(encaminhamento);
        // Once removed, the search of the full referral by call number is empty.
        Assert.Empty(operacoes.CarregaEncaminhamentoCompleto(new OpcoesPesquisaEncaminhamento { Chamado = chamado }));
    }

    [Fact]
    public void EspecialidadeHabilitacaoEGrupo_InsereAtualizaCarregaRemove()
    {
        var operacoes = new OperacoesHabilitacao(Credenciais, Uri);
        var especialidade = new Especialidade { Id = Guid.NewGuid(), Ativo = true, Nome = "Neurologia" };
        var habilitacao = new Habilitacao { Id = Guid.NewGuid(), Ativo = true, Codigo = "1601", Descricao = "Unidade de AVC", Competencia = new DateTime(2024, 5, 20) };
        var grupo = new HabilitacaoGrupo { Id = Guid.NewGuid(), Ativo = true, Codigo = "1600", Descricao = "Neurologia" };
        operacoes.InsereEspecialidade(especialidade);
        operacoes.InsereHabilitacao(habilitacao);
        operacoes.InsereHabilitacaoGrupo(grupo);

        especialidade.Nome = "Neurocirurgia";
        operacoes.AtualizaEspecialidade(especialidade);
        Assert.Equal("Neurocirurgia", operacoes.CarregaEspecialidade(especialidade.Id.Value).Nome);
        // Competencia was sent as the 20th of the month but comes back as the first day of that
        // month.
        Assert.Contains(operacoes.CarregaHabilitacao(new OpcoesPesquisaHabilitacao { Codigo = "1601" }), h => h.Id == habilitacao.Id && h.Competencia == new DateTime(2024, 5, 1));
        Assert.Equal("Neurologia", operacoes.CarregaHabilitacaoGrupo(grupo.Id.Value).Descricao);

        operacoes.RemoveEspecialidade(especialidade);
        operacoes.RemoveHabilitacao(habilitacao);
        operacoes.RemoveHabilitacaoGrupo(grupo);
        Assert.DoesNotContain(operacoes.CarregaHabilitacao(new OpcoesPesquisaHabilitacao { Codigo = "1601" }), h => h.Id == habilitacao.Id);
        // The removed group is no longer among the active groups, and the removed habilitation no
        // longer matches its code.
        Assert.DoesNotContain(operacoes.CarregaHabilitacaoGrupo(new OpcoesPesquisaHabilitacaoGrupo { Ativo = true }), g => g.Id == grupo.Id);
    }

    [Fact]
    public void ServicoApoio_AgendaContatoCompletoETipos()
    {
        var operacoes = new OperacoesServicoApoio(Credenciais, Uri);

        var contato = Assert.Single(operacoes.CarregaServicoApoioAgendaContato(new OpcoesPesquisaAgendaContato { MunicipioAtendido = 2611606 }));
        Assert.Equal(("Hemocentro Regional", "8130001000", "Banco de sangue"), (contato.Nome, contato.Telefone, contato.Tipo));
        // A municipality with no support service returns an empty list, not an error.
        Assert.Empty(operacoes.CarregaServicoApoioAgendaContato(new OpcoesPesquisaAgendaContato { MunicipioAtendido = 2607901 }));
        // The full load nests contacts and their time slots; Inicio is an "HH:mm" string.
        Assert.Equal("07:00", operacoes.CarregaServicoApoioCompleto(contato.IdServicoApoio.Value).Contatos[0].Horarios[0].Inicio);
        Assert.Equal("Banco de sangue", Assert.Single(operacoes.CarregaServicoApoioTipo(new OpcoesPesquisaServicoApoioTipo { Ativo = true })).Nome);
    }

    [Fact]
    public void Valida_ModelosCompletosPassam()
    {
        var textos = Textos();
        var servico = new Guid("0000000d-0000-0000-0000-000000000001");
        // Each Valida call throws on failure, so the test passes only if no model throws.
        new ServicoApoio { Id = servico, IdServicoApoioTipo = Guid.NewGuid(), Nome = "Hemocentro", UF = "PE", Municipio = 2611606, Cep = "50050000" }.Valida(textos);
        new ServicoApoioContato { Id = Guid.NewGuid(), IdServicoApoio = servico, Nome = "Plantão", Telefone = "81930001000" }.Valida(textos);
        // Dia 6 with 00:00 to 23:59 is accepted, while the "24:00" start at the end of the next
        // test is rejected.
        new ServicoApoioContatoHorario { Id = Guid.NewGuid(), IdServicoApoioContato = Guid.NewGuid(), Dia = 6, Inicio = "00:00", Fim = "23:59" }.Valida(textos);
        new ServicoApoioLocalizacao { Id = Guid.NewGuid(), IdServicoApoio = servico, Uf = "PE", Municipio = 2611606, Bairro = 1 }.Valida(textos);
        // The two ends of an age range may use different units: 28 DIAS at the start, 2 ANOS at
        // the end.
        new FaixaEtaria { Id = Guid.NewGuid(), Ativo = true, Nome = "Lactente", IdadeInicial = 28, TipoInicial = FaixaEtaria.TipoIdade.DIAS, IdadeFinal = 2, TipoFinal = FaixaEtaria.TipoIdade.ANOS }.Valida(textos);
        new ESNome { Id = Guid.NewGuid(), Cnes = "0000101", Nome = "Hospital São Lucas", Origem = 1, Horario = DateTime.Today }.Valida(textos);
    }

    [Fact]
    public void Valida_CampoAusenteOuForaDaRegra_LancaValidacaoExceptionComOsTextos()
    {
        var textos = Textos();
        var semCnes = NovaRestricao();
        semCnes.Cnes = null;
        // The message is the display name from the strings file, in quotes, followed by the rule
        // text: "'CNES' é obrigatório".
        Assert.Equal("'CNES' é obrigatório", Assert.Throws<ValidacaoException>(() => semCnes.Valida(textos)).Message);

        var fimAntesDoInicio = NovaRestricao();
        fimAntesDoInicio.PrevisaoFim = fimAntesDoInicio.Criacao;
        // PrevisaoFim equal to Criacao fails, so the end must be strictly later; {0} is filled
        // with the display name of Criacao.
        Assert.Equal("'Previsão de fim' deve ser posterior a 'Criação'", Assert.Throws<ValidacaoException>(() => fimAntesDoInicio.Valida(textos)).Message);

        // "160" has 3 characters where exactly 4 are required; the strings file has no
        // "Habilitacao.Codigo" entry, so the key appears in brackets.
        Assert.Equal("'[Habilitacao.Codigo]' deve ter 4 caracteres", Assert.Throws<ValidacaoException>(() =>
            new Habilitacao { Id = Guid.NewGuid(), Ativo = true, Codigo = "160", Descricao = "Unidade de AVC", Competencia = DateTime.Today }.Valida(textos)).Message);
        // A phone number with punctuation is rejected, while the digits-only "81930001000" passed
        // in the test above.
        Assert.Throws<ValidacaoException>(() => new ServicoApoioContato { Id = Guid.NewGuid(), IdServicoApoio = Guid.NewGuid(), Telefone = "(81) 3000-1000" }.Valida(textos));
        Assert.Throws<ValidacaoException>(() => new ServicoApoioContatoHorario { Id = Guid.NewGuid(), IdServicoApoioContato = Guid.NewGuid(), Dia = 1, Inicio = "24:00", Fim = "08:00" }.Valida(textos));
    }

    [Fact]
    public void EstabelecimentosFaixasEtariasECnes()
    {
        var estabelecimentos = new OperacoesEstabelecimentoSaude(Credenciais, Uri);
        Assert.Equal("HOSPITAL SAO LUCAS DO NORTE", Assert.Single(estabelecimentos.CarregaESNome(new OpcoesPesquisaESNome { Cnes = "0000101" })).NomeNormalizado);
        // Establishment "0000101" has two active entry doors, matching the two doors of its
        // reference.
        Assert.Equal(2, estabelecimentos.CarregaESPortaEntrada(new OpcoesPesquisaESPortaEntrada { Cnes = "0000101", Ativo = true }).Count());
        var adulto = Assert.Single(new OperacoesFaixaEtaria(Credenciais, Uri).CarregaFaixaEtaria(new OpcoesPesquisaFaixaEtaria { Nome = "Adulto" }));
        // The "Adulto" range loaded from the server must accept the value 30.
        Assert.True(adulto.Pertence(30, 0));

        var es = OperacoesCnes.CarregaEstabelecimentoSaude("0000101");
        // The Cnes client returns coordinates as strings, compared as text.
        Assert.Equal(("-8.0476", "-34.8770", "Recife"), (es.Latitude, es.Longitude, es.Municipio));
    }

    [Fact]
    public void Cnes_Desconhecido_NotFoundComEstabelecimentoSaudeNaoEncontrado()
    {
        // The synchronous Cnes call wraps the HttpRequestException in an AggregateException; the
        // response body, with its error code, comes back as the inner exception's message.
        var erro = Assert.Throws<AggregateException>(() => OperacoesCnes.CarregaEstabelecimentoSaude("9999999"));
        var http = Assert.IsType<HttpRequestException>(erro.InnerException);
        Assert.Equal("Not Found", http.Message);
        Assert.Contains("EstabelecimentoSaudeNaoEncontrado", http.InnerException.Message);
    }
}
