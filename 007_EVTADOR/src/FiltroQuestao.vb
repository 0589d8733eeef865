''' <summary>
''' Search filter for BOQuestao.CarregaArray; the I/F fields are inclusive ranges.
''' </summary>
Public Class FiltroQuestao
    ''' <summary>
    ''' Boolean? fields have three states: True, False and Nothing. Only Nothing is the unset one,
    ''' so False is a real value to filter by.
    ''' </summary>
    Public Ativo As Boolean?
    Public CodQuestao As Integer?
    Public CodQuestaoI As Integer?
    Public CodQuestaoF As Integer?
    Public CodQuestaoGrupo As Integer?
    Public CodQuestaoGrupoI As Integer?
    Public CodQuestaoGrupoF As Integer?
    Public ExibirLabel As Boolean?
    Public ImprimeBoletim As Boolean?
    Public MaiorValor As Decimal?
    Public MaiorValorI As Decimal?
    Public MaiorValorF As Decimal?
    Public MenorValor As Decimal?
    Public MenorValorI As Decimal?
    Public MenorValorF As Decimal?
    ''' <summary>
    ''' Nome and ValoresAceitos are plain strings, so their unset value is Nothing rather than an
    ''' empty string, unlike the Nullable fields around them.
    ''' </summary>
    Public Nome As String
    Public Obrigatorio As Boolean?
    Public Ordem As Integer?
    Public OrdemI As Integer?
    Public OrdemF As Integer?
    Public Tipo As Integer?
    Public TipoI As Integer?
    Public TipoF As Integer?
    Public ValoresAceitos As String
End Class
