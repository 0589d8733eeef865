''' <summary>
''' Search filter. Every field is Integer? except ComDescanso, a Boolean?, so each defaults to
''' Nothing. DiaSemana is a plain Integer?, and nothing here limits its range.
''' </summary>
Public Class FiltroTurnoPreferenciaProfissional
  Public CodPessoa As Integer?
  Public CodPessoaI As Integer?
  Public CodPessoaF As Integer?
  Public CodTpp As Integer?
  Public CodTppI As Integer?
  Public CodTppF As Integer?
  Public CodTurno As Integer?
  Public CodTurnoI As Integer?
  Public CodTurnoF As Integer?
  Public ComDescanso As Boolean?
  Public DiaSemana As Integer?
  Public DiaSemanaI As Integer?
  Public DiaSemanaF As Integer?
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
  Public LotacaoCodTurnosHorarios As Integer?
  Public LotacaoCodTurnosHorariosI As Integer?
  Public LotacaoCodTurnosHorariosF As Integer?
  Public Peso As Integer?
  Public PesoI As Integer?
  Public PesoF As Integer?
  Public TipoLotacao As Integer?
  Public TipoLotacaoI As Integer?
  Public TipoLotacaoF As Integer?

End Class
