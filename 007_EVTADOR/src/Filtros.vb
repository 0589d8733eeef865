Public Class FiltroNotificacao
    Public CodNotificacao As Integer?
    Public CodNotificacaoI As Integer?
    Public CodNotificacaoF As Integer?
    Public CodCliente As String
    Public Notificacao As String
End Class

Public Class FiltroServicoSolicitante
    Public CodServico As Integer?
    Public CodServicoI As Integer?
    Public CodServicoF As Integer?

    Public CodSolicitante As Integer?
    Public CodSolicitanteI As Integer?
    Public CodSolicitanteF As Integer?

    Public CodSs As Integer?
    Public CodSsI As Integer?
    Public CodSsF As Integer?
    ''' <summary>
    ''' Boolean? has three states, Nothing, True and False, so an unset value stays distinct from
    ''' False.
    ''' </summary>
    Public SolicitanteAtivo As Boolean?
End Class

Public Class FiltroSolicitantesTiposClientes
    Public CodTS As Integer?
    Public CodTSI As Integer?
    Public CodTSF As Integer?

    Public CodSolicitante As Integer?
    Public CodSolicitanteI As Integer?
    Public CodSolicitanteF As Integer?

    ''' <summary>
    ''' VB identifiers are case-insensitive, so these lower-case names can be written as CodTipoCL
    ''' and so on elsewhere; they are still the same fields.
    ''' </summary>
    Public codTipoCL As Integer?
    Public codTipoCLI As Integer?
    Public codTipoCLF As Integer?
End Class

''' <summary>
''' This class is the largest here and has no Clone, so assigning an instance to a second variable
''' shares the one object, and changes made through either variable are seen by both.
''' </summary>
Public Class FiltroLocal
    Public Apresentar As Integer?
    Public ApresentarI As Integer?
    Public ApresentarF As Integer?

    Public CodAmb As Integer?
    Public CodAmbI As Integer?
    Public CodAmbF As Integer?

    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?

    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?

    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?

    Public CodLocal As Integer?
    Public CodLocalI As Integer?
    Public CodLocalF As Integer?

    Public CodSetup As Integer?
    Public CodSetupI As Integer?
    Public CodSetupF As Integer?

    Public CodTranspAereo As Integer?
    Public CodTranspAereoI As Integer?
    Public CodTranspAereoF As Integer?

    Public Contato As String

    Public ContatoFamiliar As Boolean?

    ''' <summary>
    ''' The cost fields are Single? rather than Decimal?, so they hold binary floating-point values.
    ''' </summary>
    Public CustoAerea As Single?
    Public CustoAereaI As Single?
    Public CustoAereaF As Single?

    Public CustoEquipe As Single?
    Public CustoEquipeI As Single?
    Public CustoEquipeF As Single?

    ''' <summary>
    ''' Date? carries both date and time of day, and an unset field is Nothing rather than
    ''' Date.MinValue.
    ''' </summary>
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?

    Public DatahoraPrevista As Date?
    Public DatahoraPrevistaI As Date?
    Public DatahoraPrevistaF As Date?

    Public DatahoraSenhaLeito As Date?
    Public DatahoraSenhaLeitoI As Date?
    Public DatahoraSenhaLeitoF As Date?

    Public Endereco As String

    Public EnderecoConfirmado As Boolean?

    Public EquipesReservadas As Boolean?

    Public Familiar As String

    Public FoneAerea As String

    Public FoneContato As String

    Public FoneEquipe As String

    Public FoneFamiliar As String

    Public FoneMedico As String

    Public FoneRespConfirmado As String

    Public FonteEndereco As Integer?

    Public GpsPrecisao As String

    Public GpsQualidade As Integer?
    Public GpsQualidadeI As Integer?
    Public GpsQualidadeF As Integer?


    Public HoraFim As Date?
    Public HoraFimI As Date?
    Public HoraFimF As Date?

    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?

    Public Leito As String

    Public LeitoConfirmado As Boolean?

    Public Medico As String

    Public Numeral As String

    Public Orientacoes As String

    Public Reagendavel As Boolean?

    Public Referencia As String

    Public RespConfirmado As String

    Public Retornar As Boolean?

    Public UtilizarAerea As Boolean?

    Public UtilizarEquipe As Boolean?

    Public GPSSituacao As Integer?
    Public GPSSituacaoI As Integer?
    Public GPSSituacaoF As Integer?

    ''' <summary>
    ''' Timestamp is one Integer? with no suffixed pair, and it starts as Nothing like the other
    ''' nullable fields.
    ''' </summary>
    Public Timestamp As Integer?
End Class

Public Class FiltroLocalEquipe
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?

    Public CodLocal As Integer?
    Public CodLocalI As Integer?
    Public CodLocalF As Integer?

    Public CodLocalEquipe As Integer?
    Public CodLocalEquipeI As Integer?
    Public CodLocalEquipeF As Integer?

    ''' <summary>
    ''' EquipeRestrita is a three-state Boolean? that sits next to the code triplets.
    ''' </summary>
    Public EquipeRestrita As Boolean?
    Public Timestamp As Integer?
End Class


Public Class FiltroLogCSTA
    Public CodLCSTA As Integer?
    Public CodLCSTAI As Integer?
    Public CodLCSTAF As Integer?

    ''' <summary>
    ''' Only the suffixed pair is declared for DHServidor, and there is no plain DHServidor field,
    ''' unlike the pattern in most classes.
    ''' </summary>
    Public DHServidorI As Date?
    Public DHServidorF As Date?
End Class

Public Class FiltroLogImportacao
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?

    Public CodSingular As Integer?
    Public CodSingularI As Integer?
    Public CodSingularF As Integer?

    Public CodUnidade As Integer?
    Public CodUnidadeI As Integer?
    Public CodUnidadeF As Integer?

    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?

    Public DataHora As Date?
    Public DataHoraI As Date?
    Public DataHoraF As Date?

    Public MesAno As Date?
    Public MesAnoI As Date?
    Public MesAnoF As Date?

    Public NomeArquivo As String

    Public QtdeAtualizados As Integer?
    Public QtdeAtualizadosI As Integer?
    Public QtdeAtualizadosF As Integer?

    Public QtdeErro As Integer?
    Public QtdeErroI As Integer?
    Public QtdeErroF As Integer?

    Public QtdeExcluidos As Integer?
    Public QtdeExcluidosI As Integer?
    Public QtdeExcluidosF As Integer?

    Public QtdeIncluidos As Integer?
    Public QtdeIncluidosI As Integer?
    Public QtdeIncluidosF As Integer?

    Public QtdeLidos As Integer?
    Public QtdeLidosI As Integer?
    Public QtdeLidosF As Integer?

    Public QtdeTotal As Integer?
    Public QtdeTotalI As Integer?
    Public QtdeTotalF As Integer?
End Class


Public Class FiltroLogIntegracaoGTLoc
    Public CodLogIntegracao As Integer?
    Public CodLogIntegracaoI As Integer?
    Public CodLogIntegracaoF As Integer?

    Public CodLigacao As Integer?
    Public CodLigacaoI As Integer?
    Public CodLigacaoF As Integer?

    ''' <summary>
    ''' NumeroTentativa is a lone Integer?, while the two code fields above it each come as a
    ''' triplet.
    ''' </summary>
    Public NumeroTentativa As Integer?

    Public DtHrRequisicaoGtLocI As Date?
    Public DtHrRequisicaoGtLocF As Date?

    Public SucessoGtLoc As Boolean?
    Public SucessoGeoAPI As Boolean?

    Public CodUsuario As Integer?

    Public Timestamp As Integer?
End Class

Public Class FiltroLogOperacao
    Public CodLo As Integer?
    Public CodLoI As Integer?
    Public CodLoF As Integer?

    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?

    Public Horario As Date?
    Public HorarioI As Date?
    Public HorarioF As Date?

    Public Objeto As Integer?
    Public ObjetoI As Integer?
    Public ObjetoF As Integer?

    Public ObjetoReferencia As Integer?
    Public ObjetoReferenciaI As Integer?
    Public ObjetoReferenciaF As Integer?

    Public Operacao As Integer?
    Public OperacaoI As Integer?
    Public OperacaoF As Integer?

    Public Pk As Integer?
    Public PkI As Integer?
    Public PkF As Integer?

    Public PkReferencia As Integer?
    Public PkReferenciaI As Integer?
    Public PkReferenciaF As Integer?

    Public Texto As String

    ''' <summary>
    ''' QQObjeto and QQPk are single Integer? fields declared apart from the Objeto and Pk triplets,
    ''' so each starts unset independently of those triplets.
    ''' </summary>
    Public QQObjeto As Integer?
    Public QQPk As Integer?

End Class


Public Class FiltroLogperformance
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?

    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?

    Public Codprocesso As Integer?
    Public CodprocessoI As Integer?
    Public CodprocessoF As Integer?

    Public Datahorafinal As Date?
    Public DatahorafinalI As Date?
    Public DatahorafinalF As Date?

    Public Datahorainicial As Date?
    Public DatahorainicialI As Date?
    Public DatahorainicialF As Date?

    Public Equipamento As String

    Public Sessao As Integer?
    Public SessaoI As Integer?
    Public SessaoF As Integer?

    ''' <summary>
    ''' The explicit False matches the default for Boolean. These two fields are non-nullable, so
    ''' unlike the Boolean? fields elsewhere they can never be unset.
    ''' </summary>
    Public MostrarEquipamento As Boolean = False
    Public MostrarHora As Boolean = False
    ''' <summary>
    ''' Faixa1 to Faixa4 are plain Integer fields that start at 0. Because there is no unset state,
    ''' a reader cannot tell an unassigned field from one set to 0.
    ''' </summary>
    Public Faixa1 As Integer
    Public Faixa2 As Integer
    Public Faixa3 As Integer
    Public Faixa4 As Integer
End Class
Public Class FiltroLogradouro
    Public CodLogra As Integer?
    Public CodLograI As Integer?
    Public CodLograF As Integer?

    Public Nome As String
    Public Tipo As String
    Public Titulos As String
End Class

Public Class FiltroLogSaphMovel
    Public AparelhoId As String

    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?

    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?

    Public CodComando As Integer?
    Public CodComandoI As Integer?
    Public CodComandoF As Integer?

    Public DataClique As Date?
    Public DataCliqueI As Date?
    Public DataCliqueF As Date?

    Public DataCliqueDevice As Date?
    Public DataCliqueDeviceI As Date?
    Public DataCliqueDeviceF As Date?

    Public DataEnvio As Date?
    Public DataEnvioI As Date?
    Public DataEnvioF As Date?

    Public DataEnvioDevice As Date?
    Public DataEnvioDeviceI As Date?
    Public DataEnvioDeviceF As Date?

    Public EquipeId As String
    Public TrueId As String
End Class

Public Class FiltroMaterial
    Public CodMaterial As Integer?
    Public CodMaterialI As Integer?
    Public CodMaterialF As Integer?

    Public Descricao As String
End Class

Public Class FiltroMotivoManterRegulacao
    Public CodMotMReg As Integer?
    Public CodMotMRegI As Integer?
    Public CodMotMRegF As Integer?

    Public Nome As String
End Class

Public Class FiltroMotivoSaida
    Public CodMs As Integer?
    Public CodMsI As Integer?
    Public CodMsF As Integer?

    Public CodPerfil As Integer?
    Public CodPerfilI As Integer?
    Public CodPerfilF As Integer?

    Public Motivos As String

    Public CodUsuario As Integer?
End Class

''' <summary>
''' The Serializable attribute lets the .NET runtime serializers handle the object, and every field
''' type in this class is itself serializable.
''' </summary>
<Serializable>
Public Class FiltroMotivoTransporte
    Implements ICloneable

    Public Ativo As Boolean?

    Public CodMotran As Integer?
    Public CodMotranI As Integer?
    Public CodMotranF As Integer?

    Public Nome As String

    ''' <summary>
    ''' Returns False for a Nothing argument. Otherwise it checks Ativo, the three CodMotran fields
    ''' and Nome in declaration order, returns False at the first BOMisc.Mudou call that gives True,
    ''' and returns True only when none does. Every field of the class is listed here, so a field
    ''' added later must also be added here, or differences in it will not affect the result.
    ''' </summary>
    Function EhIgual(ByVal Filtro As FiltroMotivoTransporte) As Boolean
        ' A Nothing argument never counts as equal, so comparing against a filter that was never
        ' created gives False instead of an error.
        If Filtro Is Nothing Then Return False

        If BOMisc.Mudou(Me.Ativo, Filtro.Ativo) Then Return False

        ' Each of the three CodMotran fields is checked on its own. Two filters whose CodMotran
        ' values match but whose CodMotranI values differ are therefore reported as not equal.
        If BOMisc.Mudou(Me.CodMotran, Filtro.CodMotran) Then Return False
        If BOMisc.Mudou(Me.CodMotranI, Filtro.CodMotranI) Then Return False
        If BOMisc.Mudou(Me.CodMotranF, Filtro.CodMotranF) Then Return False

        If BOMisc.Mudou(Me.Nome, Filtro.Nome) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' MemberwiseClone copies every field. The fields here are Boolean?, Integer? and String,
    ''' Nullable values are copied as structures, and a String instance cannot be altered in place,
    ''' so setting a field on the clone leaves the original unchanged. The result is typed Object
    ''' because of ICloneable, so callers cast it back.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class

Public Class FiltroObservacao
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?

    Public CodObs As Integer?
    Public CodObsI As Integer?
    Public CodObsF As Integer?

    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?

    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?

    ''' <summary>
    ''' Obs is the only String field in this class; all the other fields are nullable numeric or
    ''' date values.
    ''' </summary>
    Public Obs As String

    Public TipoObservacao As Integer?
End Class

Public Class FiltroPaciente
    Public Bandeiras As String
    Public CodCa As Integer?
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodCliente As String
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public Idade As Integer?
    Public IdadeI As Integer?
    Public IdadeF As Integer?
    ''' <summary>
    ''' IdentIgnorada is a three-state Boolean?, so leaving it Nothing is distinct from setting it
    ''' to False.
    ''' </summary>
    Public IdentIgnorada As Boolean?
    Public Meses As Integer?
    Public MesesI As Integer?
    Public MesesF As Integer?
    Public Nome As String
    Public NomeCliente As String
    Public Ordem As Integer?
    Public OrdemI As Integer?
    Public OrdemF As Integer?
    Public Sexo As String
    Public Situacao As Integer?
    Public SituacaoI As Integer?
    Public SituacaoF As Integer?
    ''' <summary>
    ''' SituacaoDiferente is a single Integer? declared beside the Situacao triplet, and each one
    ''' starts unset independently.
    ''' </summary>
    Public SituacaoDiferente As Integer?
    Public TipoCliente As Integer?
    Public TipoClienteI As Integer?
    Public TipoClienteF As Integer?

    Public CpfCnpj As String
    Public Timestamp As Integer?

    Public CodEquipe As Integer?

    ''' <summary>
    ''' OrderbyAsc is Boolean?, so it can hold True, False or be left unset as Nothing.
    ''' </summary>
    Public OrderbyAsc As Boolean?
End Class

Public Class FiltroPais
    Public Ativo As Boolean?

    Public CodPais As Integer?
    Public CodPaisI As Integer?
    Public CodPaisF As Integer?

    Public Nome As String
End Class

''' <summary>
''' This class has no members, so an instance carries no values.
''' </summary>
Public Class FiltroParametro

End Class

Public Class FiltroParametroEstacao
    Public CodPe As Integer?
    Public CodPeI As Integer?
    Public CodPeF As Integer?

    Public Descricao As String

    Public Estacao As String

    Public Nome As String

    Public TipoParametro As Integer?
    Public TipoParametroI As Integer?
    Public TipoParametroF As Integer?

    Public TipoValor As Integer?
    Public TipoValorI As Integer?
    Public TipoValorF As Integer?

    Public Unico As Boolean?

    Public ValorBit As Boolean?

    Public ValorDate As Date?
    Public ValorDateI As Date?
    Public ValorDateF As Date?

    Public ValorInt As Integer?
    Public ValorIntI As Integer?
    Public ValorIntF As Integer?

    Public ValorString As String

    ''' <summary>
    ''' Initializing to Nothing gives the same result as the default for Boolean?, so a new instance
    ''' starts with this field unset.
    ''' </summary>
    Public OrdernarPorValorString As Boolean? = Nothing
End Class

Public Class FiltroParametroServico
    Public CodCentral As Integer?

    Public CodHospital As Integer?

    Public CodPS As Integer?
    Public CodPSI As Integer?
    Public CodPSF As Integer?

    Public CodServico As Integer?

    Public Descricao As String

    Public Nome As String

    Public TipoParametro As Integer?
    Public TipoParametroI As Integer?
    Public TipoParametroF As Integer?

    Public TipoValor As Integer?
    Public TipoValorI As Integer?
    Public TipoValorF As Integer?

    Public ValorBit As Boolean?

    Public ValorDate As Date?
    Public ValorDateI As Date?
    Public ValorDateF As Date?

    ''' <summary>
    ''' ValorDecimal uses Decimal?, so its triplet keeps base-10 precision, unlike the Single? cost
    ''' fields in FiltroLocal.
    ''' </summary>
    Public ValorDecimal As Decimal?
    Public ValorDecimalI As Decimal?
    Public ValorDecimalF As Decimal?

    Public ValorInt As Integer?
    Public ValorIntI As Integer?
    Public ValorIntF As Integer?

    Public ValorString As String

    ''' <summary>
    ''' CodHospitalNull is a Boolean? declared next to the Integer? CodHospital. The two are
    ''' independent fields, and setting one does not change the other.
    ''' </summary>
    Public CodHospitalNull As Boolean?
End Class

Public Class FiltroPerfil
    Public CodPerfil As Integer?
    Public CodPerfilI As Integer?
    Public CodPerfilF As Integer?

    Public Nome As String

    Public TipoDireito As Integer?
End Class

Public Class FiltroPessoa
    Public Celular As String

    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?

    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?

    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?

    Public Endereco As String

    Public CodFP As Integer?
    Public CodFPI As Integer?
    Public CodFPF As Integer?
    ''' <summary>
    ''' CodFPs is a List reference that starts as Nothing. A Nothing list and an empty list are
    ''' different states to any code that reads the field. ListaCodFP below is a separate String
    ''' field.
    ''' </summary>
    Public CodFPs As List(Of Integer)

    Public Nome As String

    Public NumRegistro As String

    Public Numeral As String

    Public OrgaoEmissor As String

    Public Telefone As String

    Public UfEmissor As String

    Public CodCidade As Integer?

    Public Ativo As Boolean?

    Public Email As String

    Public GerarEscalas As Boolean?
    Public EmTreinamento As Boolean?

    ''' <summary>
    ''' PesoNotNull and Peso are separate fields, so either can be set while the other stays
    ''' Nothing.
    ''' </summary>
    Public PesoNotNull As Boolean?
    Public Peso As Integer?

    Public Timestamp As Integer?
    Public ListaCodFP As String

    Public UsuarioVinculado As Boolean?

    ''' <summary>
    ''' ListaCodPessoa also starts as Nothing and is not copied by any method here, so an assigned
    ''' list is shared with whoever created it.
    ''' </summary>
    Public ListaCodPessoa As List(Of Integer)
    ''' <summary>
    ''' These three flags are plain Boolean and start as False, so unlike the Boolean? fields above
    ''' they have no unset state.
    ''' </summary>
    Public SemRegiaoVinculada As Boolean
    Public SemServicoVinculado As Boolean
    Public SemTodasRegioesCadastradasAtivas As Boolean
End Class

Public Class FiltroPessoaRegiao
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?

    Public CodPessoaRegiao As Integer?
    Public CodPessoaRegiaoI As Integer?
    Public CodPessoaRegiaoF As Integer?

    Public CodRegiao As Integer?
    Public CodRegiaoI As Integer?
    Public CodRegiaoF As Integer?
End Class

Public Class FiltroPessoaServico
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?

    Public CodPessoaServico As Integer?
    Public CodPessoaServicoI As Integer?
    Public CodPessoaServicoF As Integer?

    Public CodServico As Integer?
    Public CodServicoI As Integer?
    Public CodServicoF As Integer?

    ''' <summary>
    ''' PessoaAtivo and ServicoAtivo are separate three-state flags that follow the three code
    ''' triplets.
    ''' </summary>
    Public PessoaAtivo As Boolean?
    Public ServicoAtivo As Boolean?
End Class

Public Class FiltroPositionhistory
    Public IiposAccountnumber As Integer?
    Public IiposAccountnumberI As Integer?
    Public IiposAccountnumberF As Integer?

    Public IiposExternalsensoralarm As Integer?
    Public IiposExternalsensoralarmI As Integer?
    Public IiposExternalsensoralarmF As Integer?

    Public IiposId As Integer?
    Public IiposIdI As Integer?
    Public IiposIdF As Integer?

    Public IiposLandmark As String

    Public IiposMctaddress As Integer?
    Public IiposMctaddressI As Integer?
    Public IiposMctaddressF As Integer?

    Public IiposMctname As String

    Public IiposTimeposition As Date?
    Public IiposTimepositionI As Date?
    Public IiposTimepositionF As Date?

    Public IiposVehicleignition As Integer?
    Public IiposVehicleignitionI As Integer?
    Public IiposVehicleignitionF As Integer?
End Class

Public Class FiltroProcedimento
    Public CodProcedimento As Integer?
    Public CodProcedimentoI As Integer?
    Public CodProcedimentoF As Integer?

    Public Descricao As String
End Class

Public Class FiltroProcesso
    Public Cod As Integer?
    Public CodI As Integer?
    Public CodF As Integer?

    Public Descricao As String

    ''' <summary>
    ''' Logar is Boolean? and can be left unset.
    ''' </summary>
    Public Logar As Boolean?

    Public Ts As Integer?
    Public TsI As Integer?
    Public TsF As Integer?
End Class

''' <summary>
''' Serializable and ICloneable are applied here as in FiltroMotivoTransporte, and every field is
''' again a nullable value or a String.
''' </summary>
<Serializable>
Public Class FiltroQuestionario
    Implements ICloneable

    Public Ativo As Boolean?

    Public CodQuestionario As Integer?
    Public CodQuestionarioI As Integer?
    Public CodQuestionarioF As Integer?

    Public Nome As String

    Public Ordem As Integer?
    Public OrdemI As Integer?
    Public OrdemF As Integer?

    Public Tipo As Integer?
    Public TipoI As Integer?
    Public TipoF As Integer?

    Public Funcao As Integer?

    Public PesoGravidade As Integer?
    Function EhIgual(ByVal Filtro As FiltroQuestionario) As Boolean
        If Filtro Is Nothing Then Return False

        If BOMisc.Mudou(Me.Ativo, Filtro.Ativo) Then Return False

        If BOMisc.Mudou(Me.CodQuestionario, Filtro.CodQuestionario) Then Return False
        If BOMisc.Mudou(Me.CodQuestionarioI, Filtro.CodQuestionarioI) Then Return False
        If BOMisc.Mudou(Me.CodQuestionarioF, Filtro.CodQuestionarioF) Then Return False

        If BOMisc.Mudou(Me.Nome, Filtro.Nome) Then Return False

        If BOMisc.Mudou(Me.Ordem, Filtro.Ordem) Then Return False
        If BOMisc.Mudou(Me.OrdemI, Filtro.OrdemI) Then Return False
        If BOMisc.Mudou(Me.OrdemF, Filtro.OrdemF) Then Return False

        If BOMisc.Mudou(Me.Tipo, Filtro.Tipo) Then Return False
        If BOMisc.Mudou(Me.TipoI, Filtro.TipoI) Then Return False
        If BOMisc.Mudou(Me.TipoF, Filtro.TipoF) Then Return False

        If BOMisc.Mudou(Me.Funcao, Filtro.Funcao) Then Return False

        ' PesoGravidade is the last field checked, so the method returns True only after it passes
        ' as well.
        If BOMisc.Mudou(Me.PesoGravidade, Filtro.PesoGravidade) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' This is a shallow copy through MemberwiseClone. Since every field is a nullable value or a
    ''' String, later assignments on the copy do not reach the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function


End Class

Public Class FiltroRegiao
    Public CodCentral As Integer?

    Public CodRegiao As Integer?

    Public Nome As String

    Public Timestamp As Integer?

    ''' <summary>
    ''' CodPessoa is a single Integer? in this class, while FiltroPessoaRegiao declares it as a
    ''' triplet.
    ''' </summary>
    Public CodPessoa As Integer?


End Class

''' <summary>
''' Every field in this class is Integer?, so a copy made with MemberwiseClone shares no changeable
''' state with the original.
''' </summary>
<Serializable>
Public Class FiltroRegiaoLocal
    Implements ICloneable

    Public CodBairro As Integer?

    Public CodRegiao As Integer?

    Public CodRegiaoLocal As Integer?

    Public CodCidade As Integer?
    Public CodEstado As Integer?
    Public CodPais As Integer?

    ''' <summary>
    ''' Checks all six Integer? fields in declaration order and stops with False at the first one
    ''' BOMisc.Mudou flags. A Nothing argument also gives False.
    ''' </summary>
    Function EhIgual(ByVal Filtro As FiltroRegiaoLocal) As Boolean
        If Filtro Is Nothing Then Return False

        If BOMisc.Mudou(Me.CodBairro, Filtro.CodBairro) Then Return False
        If BOMisc.Mudou(Me.CodRegiao, Filtro.CodRegiao) Then Return False

        If BOMisc.Mudou(Me.CodRegiaoLocal, Filtro.CodRegiaoLocal) Then Return False

        If BOMisc.Mudou(Me.CodCidade, Filtro.CodCidade) Then Return False
        If BOMisc.Mudou(Me.CodEstado, Filtro.CodEstado) Then Return False
        If BOMisc.Mudou(Me.CodPais, Filtro.CodPais) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' This returns a field-by-field copy of the six Integer? values as Object, which callers cast
    ''' back to FiltroRegiaoLocal.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class


Public Class FiltroReturnmessage
    Public IirtnAccountnumber As Integer?
    Public IirtnAccountnumberI As Integer?
    Public IirtnAccountnumberF As Integer?

    Public IirtnBinarydatatype As Integer?
    Public IirtnBinarydatatypeI As Integer?
    Public IirtnBinarydatatypeF As Integer?

    Public IirtnExternalsensoralarm As Integer?
    Public IirtnExternalsensoralarmI As Integer?
    Public IirtnExternalsensoralarmF As Integer?

    Public IirtnGrmn As Integer?
    Public IirtnGrmnI As Integer?
    Public IirtnGrmnF As Integer?

    Public IirtnLandmark As String

    Public IirtnMacronumber As Integer?
    Public IirtnMacronumberI As Integer?
    Public IirtnMacronumberF As Integer?

    Public IirtnMacroversion As Integer?
    Public IirtnMacroversionI As Integer?
    Public IirtnMacroversionF As Integer?

    Public IirtnMctaddres As Integer?
    Public IirtnMctaddresI As Integer?
    Public IirtnMctaddresF As Integer?

    Public IirtnMessagetime As Date?
    Public IirtnMessagetimeI As Date?
    Public IirtnMessagetimeF As Date?

    Public IirtnMsgpriority As Integer?
    Public IirtnMsgpriorityI As Integer?
    Public IirtnMsgpriorityF As Integer?

    Public IirtnMsgsubtype As Integer?
    Public IirtnMsgsubtypeI As Integer?
    Public IirtnMsgsubtypeF As Integer?

    Public IirtnMsgtag As String

    Public IirtnPositiontime As Date?
    Public IirtnPositiontimeI As Date?
    Public IirtnPositiontimeF As Date?

    Public IirtnReplygfmn As Integer?
    Public IirtnReplygfmnI As Integer?
    Public IirtnReplygfmnF As Integer?

    Public IirtnText As String

    Public IirtnVehicleignition As Integer?
    Public IirtnVehicleignitionI As Integer?
    Public IirtnVehicleignitionF As Integer?
End Class


Public Class FiltroSaphVersoesdb
    ''' <summary>
    ''' Every field here is a String except the Dh triplet, which uses Date?.
    ''' </summary>
    Public Arquivo As String

    Public Conexao As String

    Public Descricao As String

    Public Dh As Date?
    Public DhI As Date?
    Public DhF As Date?

    Public Resultado As String

    Public Versao As String
End Class

Public Class FiltroConsultaRegistrosConsumo
    ''' <summary>
    ''' Nullable(Of Integer) is the same type as the Integer? used elsewhere in these classes; only
    ''' the spelling differs.
    ''' </summary>
    Public CodChamado As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodJCP As Nullable(Of Integer)
    Public Motivo As Nullable(Of Integer)
    Public Inicio As Nullable(Of Date)
    Public Fim As Nullable(Of Date)
    Public ComPendencias As Nullable(Of Boolean)
    ''' <summary>
    ''' ListaCodPaciente is a List reference that starts as Nothing, which is distinct from an empty
    ''' list.
    ''' </summary>
    Public ListaCodPaciente As List(Of Integer)
End Class

Public Class FiltroQuestaoGrupo
    ''' <summary>
    ''' Nullable(Of Boolean) is the same as Boolean?, so each of these flags can be True, False or
    ''' left unset as Nothing.
    ''' </summary>
    Public Ativo As Nullable(Of Boolean)
    Public Cid101 As Nullable(Of Boolean)
    Public Cid102 As Nullable(Of Boolean)
    Public CodQuestaoGrupo As Nullable(Of Integer)
    Public CodQuestaoGrupoI As Nullable(Of Integer)
    Public CodQuestaoGrupoF As Nullable(Of Integer)
    Public Decisoes As String
    Public Motivos As String
    Public Nome As String
    Public Ordem As Nullable(Of Integer)
    Public OrdemI As Nullable(Of Integer)
    Public OrdemF As Nullable(Of Integer)
    Public Sexo As String
    Public TipoSocorro1 As Nullable(Of Boolean)
    Public TipoSocorro2 As Nullable(Of Boolean)
    Public TiposAvaliacoes As String
    Public Timestamp As Nullable(Of Integer)
End Class
