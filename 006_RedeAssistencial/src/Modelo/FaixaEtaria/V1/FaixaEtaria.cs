/*
 * Models an age range whose start and end each pair a number with a unit of days, months or years.
 * The nested TipoIdade helper converts between those units using fixed 30-day months, 365-day
 * years and integer division. Valida checks the required fields and unit codes, caps each bound at
 * 120 years in its own unit, and requires the end to exceed the start after converting the end
 * into the start's unit. Pertence tests an age given in years and months against the range, and
 * ToString renders both bounds with TipoIdade.Texto.
 */
using System;
using RedeAssistencial.Utils;
using static RedeAssistencial.Utils.PropertyHelper;
using RedeAssistencial.Excecoes;

namespace RedeAssistencial.Modelo.FaixaEtaria.V1 {
  public class FaixaEtaria {
    #region TiposIdades
    public static class TipoIdade {
      public const int DIAS = 1;
      public const int MESES = 2;
      public const int ANOS = 3;

      /// <summary>
      /// The three unit codes accepted by the Dominio checks in Valida; ValoresConhecidos hands out
      /// this same array instance.
      /// </summary>
      private static readonly int[] valoresProtegidos = new[] { DIAS, MESES, ANOS };
      public static int[] ValoresConhecidos {
        get { return valoresProtegidos; }
      }

      /// <summary>
      /// Returns the number of days per unit: 1 for days, 30 for months, 365 for years, and 1 for
      /// any unknown code.
      /// </summary>
      public static int Taxa(int tipo) {
        switch (tipo) {
          case DIAS:
            return 1;
          case MESES:
            return 30;
          case ANOS:
            return 365;
        }
        return 1;
      }

      /// <summary>
      /// Converts valor from unit tipo to TipoRetorno. Integer division truncates when going to a
      /// larger unit, so 45 days gives 1 month and 400 days gives 1 year, while 2 years gives 730
      /// days. An unknown code in either argument falls through to -1.
      /// </summary>
      public static int Converte(int valor, int tipo, int TipoRetorno) {
        switch (tipo) {
          case DIAS:
            switch (TipoRetorno) {
              case DIAS: return valor;
              case MESES: return valor / 30;
              case ANOS: return valor / 365;
            }
            break;
          case MESES:
            switch (TipoRetorno) {
              case DIAS: return valor * 30;
              case MESES: return valor;
              case ANOS: return valor / 12;
            }
            break;
          case ANOS:
            switch (TipoRetorno) {
              case DIAS: return valor * 365;
              case MESES: return valor * 12;
              case ANOS: return valor;
            }
            break;
        }
        return -1;
      }

      /// <summary>
      /// Portuguese unit label used by ToString; an unknown code yields an empty string.
      /// </summary>
      public static String Texto(int tipo) {
        switch (tipo) {
          case DIAS: return "dias";
          case MESES: return "meses";
          case ANOS: return "anos";
        }
        return String.Empty;
      }
    }
    #endregion TiposIdades

    public Boolean Ativo { get; set; }
    public Guid? Id { get; set; }
    public String Nome { get; set; }
    public int? IdadeInicial { get; set; }
    public int? IdadeFinal { get; set; }
    public int? TipoInicial { get; set; }
    public int? TipoFinal { get; set; }
    public uint xmin { get; set; }

    public void Valida(StringProvider stringLocalizer) {
      var vld = new Validador(stringLocalizer);
      vld.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      vld.Obrigatorio(Nome, ClassAndPropertyName(() => Nome));
      vld.Obrigatorio(IdadeInicial, ClassAndPropertyName(() => IdadeInicial));
      vld.Obrigatorio(IdadeFinal, ClassAndPropertyName(() => IdadeFinal));
      vld.Obrigatorio(TipoInicial, ClassAndPropertyName(() => TipoInicial));
      vld.Obrigatorio(TipoFinal, ClassAndPropertyName(() => TipoFinal));
      vld.Obrigatorio(Nome, ClassAndPropertyName(() => Nome));
      vld.Obrigatorio(Ativo, ClassAndPropertyName(() => Ativo));
      vld.Tamanho(Nome, ClassAndPropertyName(() => Nome), 1, 10);
      vld.Dominio(TipoInicial, ClassAndPropertyName(() => TipoInicial), TipoIdade.ValoresConhecidos);
      vld.Dominio(TipoFinal, ClassAndPropertyName(() => TipoFinal), TipoIdade.ValoresConhecidos);
      // The ceiling is 120 years expressed in each bound's own unit: 120 for years, 1440 for
      // months, 43800 for days.
      vld.Intervalo(IdadeInicial, ClassAndPropertyName(() => IdadeInicial), 0, TipoIdade.Converte(120, TipoIdade.ANOS, TipoInicial.Value));
      vld.Intervalo(IdadeFinal, ClassAndPropertyName(() => IdadeFinal), 0, TipoIdade.Converte(120, TipoIdade.ANOS, TipoFinal.Value));
      // With equal units the two ages compare directly. Otherwise IdadeFinal is first converted
      // into the starting unit: 6 months to 1 year compares 12 against 6, and 400 days to 1 year
      // compares 365 against 400.
      if (TipoInicial.Value == TipoFinal.Value)
        vld.MaiorQuePropriedade(IdadeFinal, ClassAndPropertyName(() => IdadeFinal), IdadeInicial, ClassAndPropertyName(() => IdadeInicial));
      else
        vld.MaiorQuePropriedade(TipoIdade.Converte(IdadeFinal.Value, TipoFinal.Value, TipoInicial.Value), ClassAndPropertyName(() => IdadeFinal), IdadeInicial, ClassAndPropertyName(() => IdadeInicial));
    }

    #region Propriedades
    private string De {
      get {
        if (IdadeInicial.HasValue && TipoInicial.HasValue)
          return String.Format("{0} {1}", IdadeInicial.Value, FaixaEtaria.TipoIdade.Texto(TipoInicial.Value));
        else
          return String.Empty;
      }
    }
    private string Ate {
      get {
        if (IdadeFinal.HasValue && TipoFinal.HasValue)
          return String.Format("{0} {1}", IdadeFinal.Value, FaixaEtaria.TipoIdade.Texto(TipoFinal.Value));
        else
          return String.Empty;
      }
    }
    #endregion Propriedades

    /// <summary>
    /// Reduces the age to total months, converts that into each bound's unit and requires start
    /// &lt;= age &lt; end, so the end is exclusive. For 2 years and 3 months, totalMeses is 27: a
    /// 2-to-5-year range turns that into 2 years and passes. Exactly 5 years gives 60 months, which
    /// is 5 years, and fails the end check. With both arguments null the method returns true.
    /// </summary>
    public Boolean Pertence(int? anos, int? meses) {
      if (anos == null && meses == null)
        return true;
      int totalMeses = (anos ?? 0) * 12 + (meses ?? 0);
      // A bound with no value is treated as open and its check is skipped.
      if (IdadeInicial != null) {
        // Truncation means 35 months counts as 2 years, so a range starting at 3 years admits only
        // 36 months or more.
        if (IdadeInicial.Value > FaixaEtaria.TipoIdade.Converte(totalMeses, FaixaEtaria.TipoIdade.MESES, TipoInicial.Value))
          return false;
      }
      if (IdadeFinal != null) {
        if (IdadeFinal.Value <= FaixaEtaria.TipoIdade.Converte(totalMeses, FaixaEtaria.TipoIdade.MESES, TipoFinal.Value))
          return false;
      }
      return true;
    }

    /// <summary>
    /// With Nome set to Adulto and bounds of 18 and 60 years this gives 'Adulto (18 anos / 60
    /// anos)'. A bound missing its value or unit shows as empty between the separators.
    /// </summary>
    public override string ToString() {
      return $"{Nome} ({De} / {Ate})";
    }
  }

  /// <summary>
  /// Carries optional search criteria only; nothing in this class validates or combines them.
  /// </summary>
  public class OpcoesPesquisaFaixaEtaria {
    public Boolean? Ativo { get; set; }
    public Int32? IdadeInicialI { get; set; }
    public Int32? IdadeInicialF { get; set; }
    public Int32? IdadeFinalI { get; set; }
    public Int32? IdadeFinalF { get; set; }
    public String Nome { get; set; }
    public Int32? TipoInicial { get; set; }
    public Int32? TipoFinal { get; set; }
  }
}
