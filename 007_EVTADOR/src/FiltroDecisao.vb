Imports System.Data.SqlClient
Public Class FiltroDecisao
    ''' <summary>
    ''' CienteViewer and its variants are nullable dates rather than flags, so they hold a point in
    ''' time and not a yes/no value.
    ''' </summary>
    Public CienteViewer As Nullable(Of Date)
    Public CienteViewerI As Nullable(Of Date)
    Public CienteViewerF As Nullable(Of Date)
    Public CodCid10 As Nullable(Of Integer)
    Public CodCid10I As Nullable(Of Integer)
    Public CodCid10F As Nullable(Of Integer)
    Public CodConsciencia As Nullable(Of Integer)
    Public CodConscienciaI As Nullable(Of Integer)
    Public CodConscienciaF As Nullable(Of Integer)
    Public CodDecisao As Nullable(Of Integer)
    Public CodDecisaoI As Nullable(Of Integer)
    Public CodDecisaoF As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodEquipeI As Nullable(Of Integer)
    Public CodEquipeF As Nullable(Of Integer)
    Public CodExposicao As Nullable(Of Integer)
    Public CodExposicaoI As Nullable(Of Integer)
    Public CodExposicaoF As Nullable(Of Integer)
    Public CodHospitalDestino As Nullable(Of Integer)
    Public CodHospitalDestinoI As Nullable(Of Integer)
    Public CodHospitalDestinoF As Nullable(Of Integer)
    Public CodIncidente As Nullable(Of Integer)
    Public CodIncidenteI As Nullable(Of Integer)
    Public CodIncidenteF As Nullable(Of Integer)
    Public CodIncidenteLocal As Nullable(Of Integer)
    Public CodIncidenteLocalI As Nullable(Of Integer)
    Public CodIncidenteLocalF As Nullable(Of Integer)
    Public CodLigacao As Nullable(Of Integer)
    Public CodLigacaoI As Nullable(Of Integer)
    Public CodLigacaoF As Nullable(Of Integer)
    Public CodLocal As Nullable(Of Integer)
    Public CodLocalI As Nullable(Of Integer)
    Public CodLocalF As Nullable(Of Integer)
    Public CodMotivoTransporte As Nullable(Of Integer)
    Public CodMotivoTransporteI As Nullable(Of Integer)
    Public CodMotivoTransporteF As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    Public CodPacienteI As Nullable(Of Integer)
    Public CodPacienteF As Nullable(Of Integer)
    Public CodPulso As Nullable(Of Integer)
    Public CodPulsoI As Nullable(Of Integer)
    Public CodPulsoF As Nullable(Of Integer)
    Public CodTptran As Nullable(Of Integer)
    Public CodTptranI As Nullable(Of Integer)
    Public CodTptranF As Nullable(Of Integer)
    Public CodTs As Nullable(Of Integer)
    Public CodTsI As Nullable(Of Integer)
    Public CodTsF As Nullable(Of Integer)
    Public CodUsuario As Nullable(Of Integer)
    Public CodUsuarioI As Nullable(Of Integer)
    Public CodUsuarioF As Nullable(Of Integer)
    Public CodVias As Nullable(Of Integer)
    Public CodViasI As Nullable(Of Integer)
    Public CodViasF As Nullable(Of Integer)
    Public CodigoAcionamento As Nullable(Of Integer)
    Public CodigoAcionamentoI As Nullable(Of Integer)
    Public CodigoAcionamentoF As Nullable(Of Integer)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public DatahoraInicio As Nullable(Of Date)
    Public DatahoraInicioI As Nullable(Of Date)
    Public DatahoraInicioF As Nullable(Of Date)
    Public Decisao As Nullable(Of Integer)
    Public DecisaoI As Nullable(Of Integer)
    Public DecisaoF As Nullable(Of Integer)
    ''' <summary>
    ''' Descricao is a plain String that defaults to Nothing, and an empty string is a distinct, set
    ''' value.
    ''' </summary>
    Public Descricao As String
    Public Gravidade As Nullable(Of Integer)
    Public GravidadeI As Nullable(Of Integer)
    Public GravidadeF As Nullable(Of Integer)
    ''' <summary>
    ''' Medicalizado is a lone nullable Boolean with no I/F variants, giving three states: Nothing,
    ''' True and False.
    ''' </summary>
    Public Medicalizado As Nullable(Of Boolean)
    ''' <summary>
    ''' The Tempo members are Single, so they carry fractional values, and comparisons against them
    ''' are subject to single-precision rounding.
    ''' </summary>
    Public TempoAcionamento As Nullable(Of Single)
    Public TempoAcionamentoI As Nullable(Of Single)
    Public TempoAcionamentoF As Nullable(Of Single)
    Public TempoAtendimentoLocal As Nullable(Of Single)
    Public TempoAtendimentoLocalI As Nullable(Of Single)
    Public TempoAtendimentoLocalF As Nullable(Of Single)
    Public TempoDecisao As Nullable(Of Single)
    Public TempoDecisaoI As Nullable(Of Single)
    Public TempoDecisaoF As Nullable(Of Single)
    Public TempoDeslocamento As Nullable(Of Single)
    Public TempoDeslocamentoI As Nullable(Of Single)
    Public TempoDeslocamentoF As Nullable(Of Single)
    Public TempoPartida As Nullable(Of Single)
    Public TempoPartidaI As Nullable(Of Single)
    Public TempoPartidaF As Nullable(Of Single)
    Public TempoResposta As Nullable(Of Single)
    Public TempoRespostaI As Nullable(Of Single)
    Public TempoRespostaF As Nullable(Of Single)
    Public TextoTsCid10 As String
    Public TipoDecisao As Nullable(Of Integer)
    Public TipoDecisaoI As Nullable(Of Integer)
    Public TipoDecisaoF As Nullable(Of Integer)
    ''' <summary>
    ''' From here the members are mostly standalone: AtivarSaphPcr, Timestamp, CodChamado,
    ''' CodCliente and the Boolean options have no I/F variants, unlike most of the block above.
    ''' </summary>
    Public AtivarSaphPcr As Nullable(Of Boolean)
    Public Timestamp As Nullable(Of Integer)
    Public CodChamado As Nullable(Of Integer)
    ''' <summary>
    ''' CodCliente is a String, while the other Cod members in this class are Nullable(Of Integer),
    ''' so it holds text rather than a number and is unset when Nothing.
    ''' </summary>
    Public CodCliente As String
    Public EquipeNotNull As Nullable(Of Boolean)
    Public UltimaDecisao As Nullable(Of Boolean)
    ''' <summary>
    ''' CodMotivoManterRegulacao is the one triple in this tail section and follows the same
    ''' bare/I/F pattern as the members above.
    ''' </summary>
    Public CodMotivoManterRegulacao As Nullable(Of Integer)
    Public CodMotivoManterRegulacaoI As Nullable(Of Integer)
    Public CodMotivoManterRegulacaoF As Nullable(Of Integer)
    ''' <summary>
    ''' OrderByDesc, PorTipoDecisao and PossuiInfoEquipe are nullable Booleans, so leaving them
    ''' unset is distinct from setting them to False.
    ''' </summary>
    Public OrderByDesc As Nullable(Of Boolean)
    Public PorTipoDecisao As Nullable(Of Boolean)
    Public PossuiInfoEquipe As Nullable(Of Boolean)
End Class
