Public Class FiltroAcesso
    Public CodAcesso As Integer?
    Public CodAcessoI As Integer?
    Public CodAcessoF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    ''' <summary>
    ''' Date? lets Nothing stand apart from a real date, whereas an unassigned plain Date field
    ''' would hold Date.MinValue.
    ''' </summary>
    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?
    Public Estacao As String
    Public Obs As String
    Public Operacao As Integer?
    Public OperacaoI As Integer?
    Public OperacaoF As Integer?
    Public NomeUsuario As String
    Public CodPerfil As Integer?
    ''' <summary>
    ''' OrdemDecrescente is a plain Boolean initialised to False, so unlike the nullable fields
    ''' above it always carries a value and cannot be left unset.
    ''' </summary>
    Public OrdemDecrescente As Boolean = False
End Class

Public Class FiltroAeronave
    ''' <summary>
    ''' Ativo is Boolean?, which gives three states: Nothing, True and False.
    ''' </summary>
    Public Ativo As Boolean?
    Public CodNave As Integer?
    Public CodNaveI As Integer?
    Public CodNaveF As Integer?
    Public CodTranspAereo As Integer?
    Public CodTranspAereoI As Integer?
    Public CodTranspAereoF As Integer?
    Public Nome As String
End Class

''' <summary>
''' The fields come in Integer? and Date? trios, plus a single NomePessoa string and a single
''' CodFuncao with no I/F variants.
''' </summary>
Public Class FiltroAfastamento
    Public CodAfastamento As Integer?
    Public CodAfastamentoI As Integer?
    Public CodAfastamentoF As Integer?
    Public CodAfastamentoTipo As Integer?
    Public CodAfastamentoTipoI As Integer?
    Public CodAfastamentoTipoF As Integer?
    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?
    Public DataInicio As Date?
    Public DataInicioI As Date?
    Public DataInicioF As Date?
    Public DiasAfastamento As Integer?
    Public DiasAfastamentoI As Integer?
    Public DiasAfastamentoF As Integer?
    Public NomePessoa As String
    Public CodFuncao As Integer?
    ''' <summary>
    ''' VerificaConflito is a non-nullable Boolean that starts as False, so it has a value even when
    ''' the caller never touches it.
    ''' </summary>
    Public VerificaConflito As Boolean = False
    ''' <summary>
    ''' DataInicioPesquisaI and DataInicioPesquisaF form a pair with no base field, and they are
    ''' separate from the DataInicio, DataInicioI and DataInicioF trio above.
    ''' </summary>
    Public DataInicioPesquisaI As Date?
    Public DataInicioPesquisaF As Date?
End Class

Public Class FiltroAfastamentoTipo
    Public Ativo As Boolean?
    Public CodAfastamentoTipo As Integer?
    Public CodAfastamentoTipoI As Integer?
    Public CodAfastamentoTipoF As Integer?
    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?
    Public DiasConcedidos As Integer?
    Public DiasConcedidosI As Integer?
    Public DiasConcedidosF As Integer?
    Public Motivo As String
End Class

Public Class FiltroAmbulancia
    Public Ativo As Boolean?
    Public CodAmb As Integer?
    Public CodAmbI As Integer?
    Public CodAmbF As Integer?
    Public CodCidade As Integer?
    Public CodCidadeI As Integer?
    Public CodCidadeF As Integer?
    Public Nome As String
    Public Telefone As String
    Public CodPais As Integer?
    Public CodEstado As Integer?
End Class

Public Class FiltroBandeira
    Public CodBand As Integer?
    Public CodBandI As Integer?
    Public CodBandF As Integer?
    Public CodCa As Integer?
    Public Descricao As String
    ''' <summary>
    ''' FlagOff is a String, not a Boolean, so any text can be stored in it.
    ''' </summary>
    Public FlagOff As String
    Public Nome As String
    Public Posicao As Integer?
    Public PosicaoI As Integer?
    Public PosicaoF As Integer?
End Class

Public Class FiltroBase
    Public CodPais As Integer?
    Public CodEstado As Integer?
    Public CodCidade As Integer?
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodBase As Integer?
    Public CodBaseI As Integer?
    Public CodBaseF As Integer?
    Public CodRegiao As Integer?
    Public CodRegiaoI As Integer?
    Public CodRegiaoF As Integer?
    Public Endereco As String
    Public Nome As String
    Public Numeral As String
    ''' <summary>
    ''' Timestamp is an Integer?, not a Date, here and in the other classes that declare it.
    ''' </summary>
    Public Timestamp As Integer?
    Public InfoGPS As Boolean?
    Public Ativo As Boolean?
End Class

Public Class FiltroCentral
    Public Ativo As Boolean?
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?
    Public Endereco As String
    Public Nome As String
    Public Numeral As String
    ''' <summary>
    ''' Padrao and InfoGPS are Boolean?, so either can be left as Nothing as well as set to True or
    ''' False.
    ''' </summary>
    Public Padrao As Boolean?
    Public Telefone As String
    Public CNPJ As String
    Public IE As String
    Public RazaoSocial As String
    Public Cnes As String
    Public Timestamp As Integer?
    Public InfoGPS As Boolean?
End Class


''' <summary>
''' FiltroAndamento is the widest filter in the file. It mixes Integer? and Date? trios with single
''' strings, nullable flags, one plain Boolean and three integer lists.
''' </summary>
Public Class FiltroAndamento
    Public Bairro As String
    Public Cidade As String
    Public CodAndamento As Integer?
    Public CodAndamentoI As Integer?
    Public CodAndamentoF As Integer?
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodDecisao As Integer?
    Public CodDecisaoI As Integer?
    Public CodDecisaoF As Integer?
    Public CodDestino As Integer?
    Public CodDestinoI As Integer?
    Public CodDestinoF As Integer?
    Public CodLigacao As Integer?
    Public CodLigacaoI As Integer?
    Public CodLigacaoF As Integer?
    Public CodConversa As Integer?
    Public CodConversaI As Integer?
    Public CodConversaF As Integer?
    Public CodOrigem As Integer?
    Public CodOrigemI As Integer?
    Public CodOrigemF As Integer?
    Public CodRegiao As Integer?
    Public CodRegiaoI As Integer?
    Public CodRegiaoF As Integer?
    Public DatahoraPrevista As Date?
    Public DatahoraPrevistaI As Date?
    Public DatahoraPrevistaF As Date?
    Public DecisaoStr As String
    ''' <summary>
    ''' DecisaoVal and its I/F variants are Integer?, while DecisaoStr just above is a separate
    ''' String field. The two are not tied together in this class.
    ''' </summary>
    Public DecisaoVal As Integer?
    Public DecisaoValI As Integer?
    Public DecisaoValF As Integer?
    Public DescEvento As String
    Public Descricao As String
    Public Endereco As String
    Public Equipe As String
    Public EquipeReservada As Boolean?
    Public Evento As String
    Public GpsPrecisao As String
    Public GpsQualidade As Integer?
    Public GpsQualidadeI As Integer?
    Public GpsQualidadeF As Integer?
    Public Gravidade As Integer?
    Public GravidadeI As Integer?
    Public GravidadeF As Integer?
    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?
    Public HorarioDecisao As Date?
    Public HorarioDecisaoI As Date?
    Public HorarioDecisaoF As Date?
    Public HorarioEvento As Date?
    Public HorarioEventoI As Date?
    Public HorarioEventoF As Date?
    Public Medico As String
    Public Motivo As Integer?
    Public MotivoI As Integer?
    Public MotivoF As Integer?
    Public NomeRegiao As String
    Public NrEquipes As Integer?
    Public NrEquipesI As Integer?
    Public NrEquipesF As Integer?
    Public NrPacientes As Integer?
    Public NrPacientesI As Integer?
    Public NrPacientesF As Integer?
    Public Numeral As String
    Public Paciente1 As String
    Public Pais As String
    Public Referencia As String
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
    Public SituacaoStr As String
    Public Tarm As String
    Public TipoTransferencia As Integer?
    Public TipoTransferenciaI As Integer?
    Public TipoTransferenciaF As Integer?
    Public CodCentral As Integer?
    Public Timestamp As Integer?
    Public MotivosAndamento As String
    Public ExibirAgendados As Boolean?
    ''' <summary>
    ''' Destino is a single Integer?, separate from the CodDestino trio above.
    ''' </summary>
    Public Destino As Integer?
    Public UltimosNDias As Integer?
    Public CodUsuario As Integer?
    ''' <summary>
    ''' CancelarLogicasObrigatorias is a plain Boolean with no initialiser, so it defaults to False
    ''' and cannot be Nothing.
    ''' </summary>
    Public CancelarLogicasObrigatorias As Boolean
    Public CodCidade As Integer?
    Public CodServico As Integer?
    ''' <summary>
    ''' ListaCidades, ListaRegioes and ListaServicos start as Nothing because they have no
    ''' initialiser. A caller must assign a list to one of them before adding to it, or the call
    ''' fails with a NullReferenceException.
    ''' </summary>
    Public ListaCidades As Generic.List(Of Integer)
    Public ListaRegioes As Generic.List(Of Integer)
    Public ListaServicos As Generic.List(Of Integer)
    Public OrderbyData As Boolean?
End Class


Public Class FiltroAnexo
    Public CodAnexo As Integer?
    Public CodAnexoI As Integer?
    Public CodAnexoF As Integer?
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    ''' <summary>
    ''' Origem is a single Integer? with no I/F variants, unlike CodAnexo and CodChamado.
    ''' </summary>
    Public Origem As Integer?
    Public Data As Date?
    Public DataI As Date?
    Public DataF As Date?
    Public NomeAnexo As String
    Public MessageID As String
    ''' <summary>
    ''' CodChamadoNull is a Boolean? flag kept beside the CodChamado trio. Both can be set at the
    ''' same time, because nothing in the class links them.
    ''' </summary>
    Public CodChamadoNull As Boolean?
    Public Visualizado As Boolean?
End Class

Public Class FiltroBairro
    Public Ativo As Boolean?
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodCidade As Integer?
    Public CodCidadeI As Integer?
    Public CodCidadeF As Integer?
    Public Nome As String
    Public CodEstado As Integer?
    Public CodPais As Integer?
    ''' <summary>
    ''' EmRegiaoExistente is a Boolean? flag, and FiltroCidade below declares a field with the same
    ''' name and type.
    ''' </summary>
    Public EmRegiaoExistente As Boolean?
    Public CodPessoa As Integer?
    ''' <summary>
    ''' UF and NomeCidade are Strings, while the related CodCidade and CodEstado fields above are
    ''' Integer?.
    ''' </summary>
    Public UF As String
    Public NomeCidade As String
    Public Timestamp As Integer?
End Class

Public Class FiltroCidade
    Public Ativo As Boolean?
    Public CodCidade As Integer?
    Public CodCidadeI As Integer?
    Public CodCidadeF As Integer?
    Public CodEstado As Integer?
    Public CodEstadoI As Integer?
    Public CodEstadoF As Integer?
    Public Nome As String
    Public CodPais As Integer?
    Public EmRegiaoExistente As Boolean?
    ''' <summary>
    ''' ContemBairroAtivo and CidadeContemBairroValido are independent Boolean? flags, so any
    ''' combination of Nothing, True and False is allowed.
    ''' </summary>
    Public ContemBairroAtivo As Boolean?
    Public CidadeContemBairroValido As Boolean?
    Public CodPessoa As Integer?
    Public Timestamp As Integer?
    Public SOSDaldaren As Boolean?
End Class

''' <summary>
''' FiltroCliente holds only fields and no logic. Most of its width comes from ten numbered groups
''' of Date? trios and from generically numbered Campo fields of mixed types.
''' </summary>
Public Class FiltroCliente
#Region " Propriedades "
    Public Alergias As String
    Public Altura As String
    Public Bandeiras As String
    Public BandeirasVigencia As Boolean?
    ''' <summary>
    ''' Each numbered group from 1 to 10 has a DataInclusao trio and a DataExclusao trio, which
    ''' makes six Date? fields per number and sixty in total. A new group would need all six fields
    ''' added by hand.
    ''' </summary>
    Public DataInclusao_Band1 As Date?
    Public DataInclusao_Band1I As Date?
    Public DataInclusao_Band1F As Date?
    Public DataExclusao_Band1 As Date?
    Public DataExclusao_Band1I As Date?
    Public DataExclusao_Band1F As Date?
    Public DataInclusao_Band2 As Date?
    Public DataInclusao_Band2I As Date?
    Public DataInclusao_Band2F As Date?
    Public DataExclusao_Band2 As Date?
    Public DataExclusao_Band2I As Date?
    Public DataExclusao_Band2F As Date?
    Public DataInclusao_Band3 As Date?
    Public DataInclusao_Band3I As Date?
    Public DataInclusao_Band3F As Date?
    Public DataExclusao_Band3 As Date?
    Public DataExclusao_Band3I As Date?
    Public DataExclusao_Band3F As Date?
    Public DataInclusao_Band4 As Date?
    Public DataInclusao_Band4I As Date?
    Public DataInclusao_Band4F As Date?
    Public DataExclusao_Band4 As Date?
    Public DataExclusao_Band4I As Date?
    Public DataExclusao_Band4F As Date?
    Public DataInclusao_Band5 As Date?
    Public DataInclusao_Band5I As Date?
    Public DataInclusao_Band5F As Date?
    Public DataExclusao_Band5 As Date?
    Public DataExclusao_Band5I As Date?
    Public DataExclusao_Band5F As Date?
    Public DataInclusao_Band6 As Date?
    Public DataInclusao_Band6I As Date?
    Public DataInclusao_Band6F As Date?
    Public DataExclusao_Band6 As Date?
    Public DataExclusao_Band6I As Date?
    Public DataExclusao_Band6F As Date?
    Public DataInclusao_Band7 As Date?
    Public DataInclusao_Band7I As Date?
    Public DataInclusao_Band7F As Date?
    Public DataExclusao_Band7 As Date?
    Public DataExclusao_Band7I As Date?
    Public DataExclusao_Band7F As Date?
    Public DataInclusao_Band8 As Date?
    Public DataInclusao_Band8I As Date?
    Public DataInclusao_Band8F As Date?
    Public DataExclusao_Band8 As Date?
    Public DataExclusao_Band8I As Date?
    Public DataExclusao_Band8F As Date?
    Public DataInclusao_Band9 As Date?
    Public DataInclusao_Band9I As Date?
    Public DataInclusao_Band9F As Date?
    Public DataExclusao_Band9 As Date?
    Public DataExclusao_Band9I As Date?
    Public DataExclusao_Band9F As Date?
    Public DataInclusao_Band10 As Date?
    Public DataInclusao_Band10I As Date?
    Public DataInclusao_Band10F As Date?
    Public DataExclusao_Band10 As Date?
    Public DataExclusao_Band10I As Date?
    Public DataExclusao_Band10F As Date?
    ''' <summary>
    ''' The Campo fields do not share one type. Campo1, Campo2 and Campo8 to Campo12 are Strings,
    ''' Campo3 is an Integer? trio, and Campo4 to Campo7 are Date? trios.
    ''' </summary>
    Public Campo1 As String
    Public Campo2 As String
    Public Campo8 As String
    Public Campo9 As String
    Public Campo10 As String
    Public Campo11 As String
    Public Campo12 As String
    Public Campo3 As Integer?
    Public Campo3I As Integer?
    Public Campo3F As Integer?
    Public Campo4 As Date?
    Public Campo4I As Date?
    Public Campo4F As Date?
    Public Campo5 As Date?
    Public Campo5I As Date?
    Public Campo5F As Date?
    Public Campo6 As Date?
    Public Campo6I As Date?
    Public Campo6F As Date?
    Public Campo7 As Date?
    Public Campo7I As Date?
    Public Campo7F As Date?
    ''' <summary>
    ''' CodSingular has the usual I/F variants, and sListaCodSingular below holds a String alongside
    ''' them.
    ''' </summary>
    Public CodSingular As Integer?
    Public CodSingularI As Integer?
    Public CodSingularF As Integer?
    Public CirurgiasRealizadas As String
    Public CodCl As Integer?
    Public CodClI As Integer?
    Public CodClF As Integer?
    ''' <summary>
    ''' CodCliente is a String here, while CodCl and CodTipoCl are Integer? trios.
    ''' </summary>
    Public CodCliente As String
    Public CodTipoCl As Integer?
    Public CodTipoClI As Integer?
    Public CodTipoClF As Integer?
    Public CpfCnpj As String
    Public DataAtualizacao As Date?
    Public DataAtualizacaoI As Date?
    Public DataAtualizacaoF As Date?
    Public DataExclusao As Date?
    Public DataExclusaoI As Date?
    Public DataExclusaoF As Date?
    ''' <summary>
    ''' DataExclusaoFF and DataExclusaoFX add two more Date? variants beyond the usual I/F pair, and
    ''' DataInclusaoFF below does the same for DataInclusao.
    ''' </summary>
    Public DataExclusaoFF As Date?
    Public DataExclusaoFX As Date?
    Public DataInclusao As Date?
    Public DataInclusaoI As Date?
    Public DataInclusaoF As Date?
    Public DataInclusaoFF As Date?
    Public DataNasc As Date?
    Public DataNascI As Date?
    Public DataNascF As Date?
    Public Doencas As String
    Public EstCivil As String
    Public FiliacaoMae As String
    Public FiliacaoPai As String
    Public HospitaisAtendimento As String
    Public Hospitalizacao As String
    Public MedicamentosUso As String
    Public MedicosAtendimento As String
    Public Nome As String
    Public NomeAlt As String
    Public NroVidas As Integer?
    Public NroVidasI As Integer?
    Public NroVidasF As Integer?
    Public Peso As String
    Public Profissao As String
    Public Religiao As String
    Public Sexo As String
    ''' <summary>
    ''' PF and PJ are separate Boolean? fields, so both can be True, both False or both Nothing at
    ''' once.
    ''' </summary>
    Public PF As Boolean?
    Public PJ As Boolean?
    Public Ativos As Boolean?
    Public sListaCodSingular As String
    ''' <summary>
    ''' The three PesquisaPelo flags are independent Boolean? fields, and no combination of them is
    ''' enforced.
    ''' </summary>
    Public PesquisaPeloDiaNascimento As Boolean?
    Public PesquisaPeloMesNascimento As Boolean?
    Public PesquisaPeloAnoNascimento As Boolean?
    Public FESCAtivoTransportePeriodo As Date?
#End Region

End Class

''' <summary>
''' Serializable marks every field of FiltroConduta for serialization. All of them are Nullable
''' value types or Strings.
''' </summary>
<Serializable()>
Public Class FiltroConduta
    Implements ICloneable
    Public Ativo As Boolean?
    Public CodConduta As Integer?
    Public CodCondutaI As Integer?
    Public CodCondutaF As Integer?
    Public Nome As String
    Public UrlHelp As String
    Public sListaCodConduta As String

    ''' <summary>
    ''' EhIgual returns False for a Nothing argument before reading any field. It then checks the
    ''' seven fields in declaration order and stops at the first Mudou call that returns True, which
    ''' makes the result False. It returns True only after all seven checks pass. A field added to
    ''' the class is ignored by this comparison until a matching ElseIf branch is added. For
    ''' example, two filters that differ only in UrlHelp pass the first five checks and return False
    ''' at the sixth.
    ''' </summary>
    Public Function EhIgual(Filtro As FiltroConduta) As Boolean
        If Filtro Is Nothing Then
            ' Assigning to the function name sets the return value, and that value is returned
            ' when execution reaches End Function.
            EhIgual = False
        ElseIf Mudou(Ativo, Filtro.Ativo) Then
            EhIgual = False
        ElseIf Mudou(CodConduta, Filtro.CodConduta) Then
            EhIgual = False
        ElseIf Mudou(CodCondutaI, Filtro.CodCondutaI) Then
            EhIgual = False
        ElseIf Mudou(CodCondutaF, Filtro.CodCondutaF) Then
            EhIgual = False
        ElseIf Mudou(Nome, Filtro.Nome) Then
            EhIgual = False
        ElseIf Mudou(UrlHelp, Filtro.UrlHelp) Then
            EhIgual = False
        ElseIf Mudou(sListaCodConduta, Filtro.sListaCodConduta) Then
            EhIgual = False
        Else
            EhIgual = True
        End If
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy of all seven fields. Assigning a field on the copy does
    ''' not change the source object. The result is typed Object, so callers must convert it back to
    ''' FiltroConduta.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Clone = MemberwiseClone()
    End Function
End Class

''' <summary>
''' FiltroChamado follows the same pattern of nullable trios and single fields, and adds Single?
''' trios for times and values plus two integer lists.
''' </summary>
Public Class FiltroChamado
#Region " Propriedades "
    Public Ciclico As Integer?
    Public CiclicoI As Integer?
    Public CiclicoF As Integer?
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodDestino As Integer?
    Public CodDestinoI As Integer?
    Public CodDestinoF As Integer?
    Public CodOrigem As Integer?
    Public CodOrigemI As Integer?
    Public CodOrigemF As Integer?
    Public CodSolicitante As Integer?
    Public CodSolicitanteI As Integer?
    Public CodSolicitanteF As Integer?
    Public CodTerceirizada As Integer?
    Public CodTpoe As Integer?
    Public CodTpoeI As Integer?
    Public CodTpoeF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Descricao As String
    Public Endereco As String
    Public HoraFim As Date?
    Public HoraFimI As Date?
    Public HoraFimF As Date?
    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?
    Public Idade As Integer?
    Public IdadeI As Integer?
    Public IdadeF As Integer?
    Public Meses As Integer?
    Public MesesI As Integer?
    Public MesesF As Integer?
    Public Motivo As Integer?
    Public MotivoI As Integer?
    Public MotivoF As Integer?
    Public MotivoRegistrado As Integer?
    Public MotivoRegistradoI As Integer?
    Public MotivoRegistradoF As Integer?
    Public Numeral As String
    Public Paciente As String
    Public Periodicidade As Integer?
    Public PeriodicidadeI As Integer?
    Public PeriodicidadeF As Integer?
    Public Referencia As String
    Public Relacao As Integer?
    Public RelacaoI As Integer?
    Public RelacaoF As Integer?
    Public Sexo As String
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
    Public SolicitanteNome As String
    Public Telefone As String
    ''' <summary>
    ''' TempoRecepcao, TempoTotal and Valor are Single? trios, while FiltroContaItem below uses
    ''' Double? for its values.
    ''' </summary>
    Public TempoRecepcao As Single?
    Public TempoRecepcaoI As Single?
    Public TempoRecepcaoF As Single?
    Public TempoTotal As Single?
    Public TempoTotalI As Single?
    Public TempoTotalF As Single?
    Public TipoTransporte As Integer?
    Public TipoTransporteI As Integer?
    Public TipoTransporteF As Integer?
    Public Valor As Single?
    Public ValorI As Single?
    Public ValorF As Single?
    Public NomeUsuario As String
    Public CodCidade As Integer?
    Public CodEstado As Integer?
    Public CodPais As Integer?
    Public Solicitante2 As String
    Public CodRegiao As Integer?
    Public Timestamp As Integer?
    Public CodCliente As String
    Public CpfCnpj As String
    Public PacienteNome As String
    Public PacienteIdade As Integer?
    Public PacienteSexo As String
    ''' <summary>
    ''' SituacaoDiferente is a single Integer? kept separate from the Situacao trio above, and the
    ''' two can both be set.
    ''' </summary>
    Public SituacaoDiferente As Integer?
    Public MotivosAndamento As String
    Public ExibirAgendados As Boolean?
    ''' <summary>
    ''' DataHoraPrevistaI and DataHoraPrevistaF are a pair with no base field.
    ''' </summary>
    Public DataHoraPrevistaI As Date?
    Public DataHoraPrevistaF As Date?
    Public Decisao As Integer?
    Public UsuarioDecisao As Integer?
    Public PacienteDecisao As String
    Public NomeUsuarioDecisao As String
    Public CodCentral As Integer?
    Public OrdemReversa As Boolean?
    Public SomenteNecSemMeios As Boolean?
    Public CodServico As Integer?
    ''' <summary>
    ''' CodsServicos and RegioesPermitidas have no initialiser, so they start as Nothing and must be
    ''' assigned a list before items can be added.
    ''' </summary>
    Public CodsServicos As Generic.List(Of Integer)
    Public ClienteIdentificado As Boolean?
    Public TipoCliente As Integer?
    Public TipoClienteI As Integer?
    Public TipoClienteF As Integer?
    ''' <summary>
    ''' DataHoraDecisaoInicio and DataHoraDecisaoFim use Inicio/Fim suffixes instead of I/F, and no
    ''' base DataHoraDecisao field exists.
    ''' </summary>
    Public DataHoraDecisaoInicio As Date?
    Public DataHoraDecisaoFim As Date?
    Public CodHospitalOrigem As Integer?
    Public CodHospitalDestino As Integer?
    Public Gravidade As Integer?
    Public RegioesPermitidas As Generic.List(Of Integer)
#End Region
End Class

Public Class FiltroChamadoTicket
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodCt As Integer?
    Public CodCtI As Integer?
    Public CodCtF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Ticket As Date?
    Public TicketI As Date?
    Public TicketF As Date?
End Class

Public Class FiltroCid10
    Public CodCid10 As Integer?
    Public CodCid10I As Integer?
    Public CodCid10F As Integer?
    Public CodPai As Integer?
    Public CodPaiI As Integer?
    Public CodPaiF As Integer?
    Public Codigo As String
    Public Descricao As String
    Public SelecionarRegLocal As Boolean?
    Public SelecionarRegTelefone As Boolean?
    Public SelecionarTransporte As Boolean?
    ''' <summary>
    ''' SistemaCruz is Char?, so it holds at most one character or Nothing.
    ''' </summary>
    Public SistemaCruz As Char?
    Public VisualizarRegLocal As Boolean?
    Public VisualizarRegTelefone As Boolean?
    Public VisualizarTransporte As Boolean?
    Public DescricaoOuCodigo As String
    ''' <summary>
    ''' CodPaiNull (Integer?) and CodPaiIsNull (Boolean?) are separate fields beside the CodPai
    ''' trio, and any of them may be set independently.
    ''' </summary>
    Public CodPaiNull As Integer?
    Public CodPaiIsNull As Boolean?
    Public bInserirVazioNoCombo As Boolean?
    ''' <summary>
    ''' ListaCodCid10 starts as Nothing and must be assigned before items are added.
    ''' </summary>
    Public ListaCodCid10 As Generic.List(Of Integer)
End Class

Public Class FiltroClassificacao
    Public CodClassificacao As Integer?
    Public CodClassificacaoI As Integer?
    Public CodClassificacaoF As Integer?
    Public Nome As String
    ''' <summary>
    ''' Ocorrencia is a single Integer? with no I/F variants.
    ''' </summary>
    Public Ocorrencia As Integer?
End Class

Public Class FiltroClassificacaoChamado
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodClassChamado As Integer?
    Public CodClassChamadoI As Integer?
    Public CodClassChamadoF As Integer?
    Public CodClassificacao As Integer?
    Public CodClassificacaoI As Integer?
    Public CodClassificacaoF As Integer?
End Class

Public Class FiltroConta
    Public CodApropriacao As Integer?
    Public CodApropriacaoI As Integer?
    Public CodApropriacaoF As Integer?
    ''' <summary>
    ''' CodCliente is a String, as in FiltroCliente and FiltroChamado, while CodPaciente and
    ''' CodTipoCl are Integer? trios.
    ''' </summary>
    Public CodCliente As String
    Public CodConta As Integer?
    Public CodContaI As Integer?
    Public CodContaF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public CodTipoCl As Integer?
    Public CodTipoClI As Integer?
    Public CodTipoClF As Integer?
    Public Nome As String
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
End Class

Public Class FiltroContaApropriacao
    Public CodApropriacao As Integer?
    Public CodApropriacaoI As Integer?
    Public CodApropriacaoF As Integer?
    ''' <summary>
    ''' The brackets mark an escaped identifier, so the field is still named Data, like the
    ''' unbracketed Data field in FiltroAnexo.
    ''' </summary>
    Public [Data] As Date?
    Public DataI As Date?
    Public DataF As Date?
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
End Class

Public Class FiltroContaItem
    Public Apropriado As Boolean?
    Public CodConta As Integer?
    Public CodContaI As Integer?
    Public CodContaF As Integer?
    Public CodContaItem As Integer?
    Public CodContaItemI As Integer?
    Public CodContaItemF As Integer?
    Public CodValor As Integer?
    Public CodValorI As Integer?
    Public CodValorF As Integer?
    ''' <summary>
    ''' Valor and ValorOriginal are Double? trios.
    ''' </summary>
    Public Valor As Double?
    Public ValorI As Double?
    Public ValorF As Double?
    Public ValorOriginal As Double?
    Public ValorOriginalI As Double?
    Public ValorOriginalF As Double?
    Public Cnes As String
End Class

''' <summary>
''' CacheListItemInfo has no logic. Every field starts at its type's default: Nothing for the array,
''' nMaxTS and Filtro, and DateTime.MinValue for the non-nullable dtUltimaChecagem.
''' </summary>
Public Class CacheListItemInfo
    Public oaItems As SyleNia.ListItem()
    Public nMaxTS As Integer?
    Public dtUltimaChecagem As DateTime
    ''' <summary>
    ''' Filtro is typed Object, so it can hold an instance of any class, and reading its fields
    ''' needs a conversion to the concrete filter type.
    ''' </summary>
    Public Filtro As Object
End Class
