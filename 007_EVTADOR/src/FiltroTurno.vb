Public Class FiltroTurno
  Public Ativo As Boolean?
  Public CodCentral As Integer?
  Public CodCentralI As Integer?
  Public CodCentralF As Integer?
  Public CodFp As Integer?
  Public CodFpI As Integer?
  Public CodFpF As Integer?
  Public CodTurno As Integer?
  Public CodTurnoI As Integer?
  Public CodTurnoF As Integer?
  ''' <summary>
  ''' The seven weekday flags are independent Boolean? fields, and each can be True, False or
  ''' Nothing, so an unset day is a different state from one set to False.
  ''' </summary>
  Public Domingo As Boolean?
  Public Duracao As Integer?
  Public DuracaoI As Integer?
  Public DuracaoF As Integer?
  ''' <summary>
  ''' HoraInicio is a plain TimeSpan, not a nullable one, so it starts at TimeSpan.Zero (00:00:00)
  ''' and cannot be told apart from an explicit midnight.
  ''' </summary>
  Public HoraInicio As TimeSpan
  Public LotacaoCodBase As Integer?
  Public LotacaoCodBaseI As Integer?
  Public LotacaoCodBaseF As Integer?
  Public LotacaoCodCentral As Integer?
  Public LotacaoCodCentralI As Integer?
  Public LotacaoCodCentralF As Integer?
  Public LotacaoCodEquipe As Integer?
  Public LotacaoCodEquipeI As Integer?
  Public LotacaoCodEquipeF As Integer?
  Public LotacaoCodHosp As Integer?
  Public LotacaoCodHospI As Integer?
  Public LotacaoCodHospF As Integer?
  Public Observacoes As String
  Public QtdProf As Integer?
  Public QtdProfI As Integer?
  Public QtdProfF As Integer?
  Public Quarta As Boolean?
  Public Quinta As Boolean?
  Public Sabado As Boolean?
  Public Segunda As Boolean?
  Public Sexta As Boolean?
  Public TempoDescanso As Integer?
  Public TempoDescansoI As Integer?
  Public TempoDescansoF As Integer?
  Public Terca As Boolean?
  Public Funcao As Integer?
  Public NomePessoa As String
  Public Mes As Integer?
  Public Ano As Integer?
  Public LotacaoNomeCentral As String
  Public LotacaoNomeBase As String
  Public LotacaoNomeEquipe As String
  Public NomeEstabelecimento As String
  Public CodTurnosHorarios As Integer?
  Public CodEscalaAbreviatura As Integer?

End Class
