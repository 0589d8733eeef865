/*
 * Defines two records tied to a health establishment: equipment and entry points, each with an
 * identifier, a Cnes value and an xmin counter. Callers set the properties, may overwrite them
 * from another instance with CopiaPropriedades, and then call Valida with a StringProvider, which
 * builds a Validador and runs required-field and length checks in a fixed order. Equipment also
 * trims its manufacturing date to midnight and requires at least one of serial number or asset
 * number.
 */
using System;
using RedeAssistencial.Utils;
using static RedeAssistencial.Utils.PropertyHelper;
using RedeAssistencial.Excecoes;

namespace RedeAssistencial.Modelo.EstabelecimentoSaude.V1 {
  public class ESEquipamento {
    /// <summary>
    /// Backing field for DataFabricacao; it holds either null or a date whose time part is zero.
    /// </summary>
    private DateTime? _DataFabricacao;

    public Guid? Id { get; set; }
    public String Cnes { get; set; }
    public String Nome { get; set; }
    public String Descricao { get; set; }
    public String Fabricante { get; set; }
    public String Modelo { get; set; }
    public String NumeroSerie { get; set; }
    public String Patrimonio { get; set; }
    public DateTime? DataFabricacao {
      get {
        return _DataFabricacao;
      }
      // DateTime.Date drops the time of day and keeps the Kind, so a value at 14:30 is stored as
      // midnight of the same day; null clears the field.
      set {
        if (value.HasValue)
          _DataFabricacao = value.Value.Date;
        else
          _DataFabricacao = null;
      }
    }
    public Char CodTPEquip { get; set; }
    public String DescricaoTipo { get; set; }
    public uint xmin { get; set; }

    /// <summary>
    /// Overwrites every property with the value from origem, Id and xmin included. DataFabricacao
    /// goes through the setter again, which leaves a value that is already date-only unchanged.
    /// </summary>
    public void CopiaPropriedades(ESEquipamento origem) {
      Id = origem.Id;
      Cnes = origem.Cnes;
      Nome = origem.Nome;
      Descricao = origem.Descricao;
      Fabricante = origem.Fabricante;
      Modelo = origem.Modelo;
      NumeroSerie = origem.NumeroSerie;
      Patrimonio = origem.Patrimonio;
      DataFabricacao = origem.DataFabricacao;
      CodTPEquip = origem.CodTPEquip;
      DescricaoTipo = origem.DescricaoTipo;
      xmin = origem.xmin;
    }

    public void Valida(StringProvider stringLocalizer) {
      var v = new Validador(stringLocalizer);
      v.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      v.Obrigatorio(Cnes, ClassAndPropertyName(() => Cnes));
      v.Obrigatorio(Nome, ClassAndPropertyName(() => Nome));
      v.Obrigatorio(Descricao, ClassAndPropertyName(() => Descricao));
      v.Obrigatorio(Fabricante, ClassAndPropertyName(() => Fabricante));
      v.Obrigatorio(CodTPEquip, ClassAndPropertyName(() => CodTPEquip));
      v.Obrigatorio(DescricaoTipo, ClassAndPropertyName(() => DescricaoTipo));
      // Serial number and asset number may each be missing, but not both. When both are blank or
      // whitespace-only, ValidacaoException is thrown directly, with the localized names of both
      // properties followed by the localized message text.
      if (String.IsNullOrWhiteSpace(NumeroSerie) && String.IsNullOrWhiteSpace(Patrimonio) )
        throw new ValidacaoException($"'{stringLocalizer[ClassAndPropertyName(() => NumeroSerie)]}' '{stringLocalizer[ClassAndPropertyName(() => Patrimonio)]}' {stringLocalizer["PropriedadeAoMenosUmaDeveSerInformada"]}");
      // These run after the required checks above; Modelo, NumeroSerie and Patrimonio get length
      // checks here without being required.
      v.Tamanho(Cnes, ClassAndPropertyName(() => Cnes), 1, 7);
      v.Tamanho(Nome, ClassAndPropertyName(() => Nome), 1, 100);
      v.Tamanho(Descricao, ClassAndPropertyName(() => Descricao), 1, 200);
      v.Tamanho(Fabricante, ClassAndPropertyName(() => Fabricante), 1, 100);
      v.Tamanho(Modelo, ClassAndPropertyName(() => Modelo), 1, 50);
      v.Tamanho(NumeroSerie, ClassAndPropertyName(() => NumeroSerie), 1, 100);
      v.Tamanho(Patrimonio, ClassAndPropertyName(() => Patrimonio), 1, 100);
      v.Tamanho(DescricaoTipo, ClassAndPropertyName(() => DescricaoTipo), 1, 60);
    }
  }

  public class ESPortaEntrada {
    public Guid? Id { get;  set; }
    public String Cnes { get;  set; }
    public String Nome { get;  set; }
    public Boolean? Ativo { get; set; }
    public uint xmin { get; set; }

    /// <summary>
    /// Copies all five properties from origem, Id and xmin included.
    /// </summary>
    public void CopiaPropriedades(ESPortaEntrada origem) {
      Id = origem.Id;
      Cnes = origem.Cnes;
      Nome = origem.Nome;
      Ativo = origem.Ativo;
      xmin = origem.xmin;
    }

    /// <summary>
    /// Unlike equipment, an entry point requires Ativo to be set and allows Nome up to 200
    /// characters rather than 100.
    /// </summary>
    public void Valida(StringProvider stringLocalizer) {
      var v = new Validador(stringLocalizer);
      v.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      v.Obrigatorio(Cnes, ClassAndPropertyName(() => Cnes));
      v.Obrigatorio(Nome, ClassAndPropertyName(() => Nome));
      v.Obrigatorio(Ativo, ClassAndPropertyName(() => Ativo));
      v.Tamanho(Cnes, ClassAndPropertyName(() => Cnes), 1, 7);
      v.Tamanho(Nome, ClassAndPropertyName(() => Nome), 1, 200);
    }
  }
}
