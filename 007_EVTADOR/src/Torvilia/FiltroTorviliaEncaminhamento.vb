Namespace Torvilia
''' <summary>
''' Search filter for referrals. Each criterion is nullable so it can be left unset; the I/F
''' suffixes mark paired range bounds.
''' </summary>
Public Class FiltroTorviliaEncaminhamento
    Public Acao As Integer?
    Public CodTorviliaEncaminhamento As Integer?
    Public CodDecisao As Integer?
    Public CodPaciente As Integer?
    Public ErrosI As Boolean?
    Public ErrosF As Boolean?
    Public HorarioRegistroI As DateTime?
    Public HorarioRegistroF As DateTime?
    Public HorarioSincronismoI As DateTime?
    Public HorarioSincronismoF As DateTime?
    Public IdEspecialidade As Guid?
    Public IdHabilitacao As Guid?
    Public IdHabilitacaoGrupo As Guid?
    Public IdEncaminhamento As Guid?
    Public PodeArquivar As Boolean?
    Public Sincronizar As DateTime?
End Class
End Namespace
