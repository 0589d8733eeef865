Namespace Torvilia
''' <summary>
''' Search filter for restrictions. Each criterion is nullable so it can be left unset; the I/F
''' suffixes mark paired range bounds.
''' </summary>
Public Class FiltroTorviliaRestricao
    Public Acao As Integer?
    Public CodTorviliaRestricao As Integer?
    Public CodEquipe As Integer?
    Public CodEvento As Integer?
    Public CodEventoRemocao As Integer?
    Public CodEventoRemocaoNull As Boolean?
    Public ErrosI As Boolean?
    Public ErrosF As Boolean?
    Public HorarioRegistroI As DateTime?
    Public HorarioRegistroF As DateTime?
    Public HorarioSincronismoI As DateTime?
    Public HorarioSincronismoF As DateTime?
    Public IdRestricao As Guid?
    Public PodeArquivar As Boolean?
    Public Sincronizar As DateTime?
End Class
End Namespace
