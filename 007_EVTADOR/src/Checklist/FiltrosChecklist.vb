' Declares the checklist module's filter classes: plain classes of public fields, with no methods,
' each carrying a nullable Timestamp. Value fields are Integer?, Boolean? or DateTime?, so a new
' instance has every field Nothing. A criterion left unset therefore cannot be mistaken for zero,
' False or a date. String fields are reference types, so their unset state is also Nothing rather
' than an empty string.
Imports SAPHPBO.Login
Imports SAPHPBO.Empresa
Imports SAPHPBO.AtendimentoOcorrencia
Imports SAPHPBO.Historico

Namespace Checklist

#Region "Filtros"

    ''' <summary>
    ''' Datahora, DatahoraI and DatahoraF are three separate DateTime? fields, so any combination of
    ''' them can be set at once.
    ''' </summary>
    Public Class FiltroChecklistAcao
        Public CodChecklistAcao As Integer?
        Public CodChecklistResposta As Integer?
        Public CodUsuario As Integer?
        Public TipoAcao As Integer?
        Public Datahora As DateTime?
        Public DatahoraI As DateTime?
        Public DatahoraF As DateTime?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistAvaliacao
        Public CodChecklistAvaliacao As Integer?
        Public CodChecklistTipo As Integer?
        Public CodEquipe As Integer?
        Public CodUsuario As Integer?
        Public CodVeiculo As Integer?
        ''' <summary>
        ''' Unlike the same-named fields in FiltroChecklistAcao, these three are Integer?, so they
        ''' hold integers rather than DateTime values.
        ''' </summary>
        Public Datahora As Integer?
        Public DatahoraI As Integer?
        Public DatahoraF As Integer?
        ''' <summary>
        ''' Being Boolean?, SemPendencias has three distinct states: True, False and unset.
        ''' </summary>
        Public SemPendencias As Boolean?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistArquivo
        Public CodChecklistArquivo As Integer?
        Public CodChecklistResposta As Integer?
        ''' <summary>
        ''' ConteudoNull is a flag of its own, independent of CodChecklistArquivo, Nome and Tipo.
        ''' </summary>
        Public ConteudoNull As Boolean?
        Public Nome As String
        Public Tipo As Integer?
        Public Timestamp As Integer?
        Public CodChecklistAvaliacao As Integer?
    End Class

    Public Class FiltroChecklistResposta
        Public CodChecklistAvaliacaoGrupo As Integer?
        Public CodChecklistQuestao As Integer?
        Public CodChecklistResposta As Integer?
        Public Comentario As String
        Public Conforme As Boolean?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistAvaliacaoGrupo
        Public CodChecklistAvaliacao As Integer?
        Public CodChecklistAvaliacaoGrupo As Integer?
        Public CodChecklistGrupo As Integer?
        ''' <summary>
        ''' Lacrado and Lacre are independent fields; a caller may set either, both or neither.
        ''' </summary>
        Public Lacrado As Boolean?
        Public Lacre As String
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistQuestaoGrupo
        Public CodChecklistGrupo As Integer?
        Public CodChecklistQuestao As Integer?
        Public CodChecklistQuestaoGrupo As Integer?
        Public Ordem As Integer?
        ''' <summary>
        ''' OrdemI and OrdemF sit beside Ordem as separate Integer? fields, the same pattern
        ''' FiltroChecklistGrupoTipo uses.
        ''' </summary>
        Public OrdemI As Integer?
        Public OrdemF As Integer?
        Public Timestamp As Integer?
        Public QuestaoAtiva As Boolean?
    End Class

    Public Class FiltroChecklistPermissaoUsuario
        Public CodChecklistPermissao As Integer?
        Public CodChecklistPermissaoUsuario As Integer?
        Public CodCidade As Integer?
        Public CodRegiao As Integer?
        Public CodUsuario As Integer?
        Public Integrante As Boolean?
        Public Timestamp As Integer?
        Public TipoPermissao As Integer?
        ''' <summary>
        ''' CodCidadeNulo and CodRegiaoNulo are Boolean? flags held apart from CodCidade and
        ''' CodRegiao, so the flags and the values can be set independently.
        ''' </summary>
        Public CodCidadeNulo As Boolean?
        Public CodRegiaoNulo As Boolean?
        Public SemVinculo As Boolean?
    End Class

    Public Class FiltroChecklistPermissaoEquipe
        Public CodChecklistPermissaoEquipe As Integer?
        Public CodChecklistGrupo As Integer?
        Public CodChecklistPermissao As Integer?
        Public CodTipoEquipe As Integer?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistGrupoTipo
        Public CodChecklistGrupoTipo As Integer?
        Public CodChecklistGrupo As Integer?
        Public CodChecklistTipo As Integer?
        Public Ordem As Integer?
        Public OrdemI As Integer?
        Public OrdemF As Integer?
        Public Timestamp As Integer?
    End Class

    ''' <summary>
    ''' Ativo, like every Boolean? field in this file, starts as Nothing rather than False.
    ''' </summary>
    Public Class FiltroChecklistPermissao
        Public Ativo As Boolean?
        Public CodChecklistPermissao As Integer?
        Public Nome As String
        Public TipoPermissao As Integer?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistGrupo
        Public CodChecklistGrupo As Integer?
        Public Nome As String
        Public TipoObjeto As Integer?
        Public AceitaLacre As Boolean?
        Public Ativo As Boolean?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistQuestao
        Public CodChecklistQuestao As Integer?
        Public Nome As String
        Public Ativo As Boolean?
        Public Timestamp As Integer?
        Public CodChecklistGrupo As Integer?
    End Class

    ''' <summary>
    ''' Carries both CodUsuario and CodEquipe, each nullable, alongside the three-field Datahora set
    ''' of DateTime? values.
    ''' </summary>
    Public Class FiltroChecklistCienciaAlerta
        Public CodUsuario As Integer?
        Public CodEquipe As Integer?
        Public CodChecklistCienciaAlerta As Integer?
        Public Datahora As DateTime?
        Public DatahoraI As DateTime?
        Public DatahoraF As DateTime?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistValorIntervalo
        Public CodChecklistValorIntervalo As Integer?
        Public CodChecklistQuestao As Integer?
        Public Conforme As Boolean?
        Public Timestamp As Integer?
    End Class

    ''' <summary>
    ''' Shares CodChecklistQuestao and Conforme with FiltroChecklistValorIntervalo and adds only the
    ''' Valor string.
    ''' </summary>
    Public Class FiltroChecklistValorLista
        Public CodChecklistValorLista As Integer?
        Public CodChecklistQuestao As Integer?
        Public Valor As String
        Public Conforme As Boolean?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistTermoAceito
        Public CodUsuario As Integer?
        Public CodUsuarioI As Integer?
        Public CodUsuarioF As Integer?

        Public CodChecklistTermo As Integer?
        Public CodChecklistTermoI As Integer?
        Public CodChecklistTermoF As Integer?

        Public CodChecklistTermoAceito As Integer?
        Public CodChecklistTermoAceitoI As Integer?
        Public CodChecklistTermoAceitoF As Integer?

        Public Datahora As DateTime?
        Public DatahoraI As DateTime?
        Public DatahoraF As DateTime?

        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistTipo
        Public CodChecklistTipo As Integer?
        Public Nome As String
        Public TipoObjeto As Integer?
        Public Ativo As Boolean?
        Public Timestamp As Integer?
    End Class

    Public Class FiltroChecklistTermo
        Public CodChecklistTermo As Integer?
        Public Nome As String
        Public Fim As DateTime?
        Public FimI As DateTime?
        Public FimF As DateTime?
        ''' <summary>
        ''' FimNull and InicioNull are Boolean? flags kept apart from the Fim and Inicio triples, so
        ''' a flag and a date can be set together.
        ''' </summary>
        Public FimNull As Boolean?
        Public Inicio As DateTime?
        Public InicioI As DateTime?
        Public InicioF As DateTime?
        Public InicioNull As Boolean?
        Public Timestamp As Integer?
    End Class

#End Region

End Namespace
