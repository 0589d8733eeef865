/*
 * Defines habilitation groups, habilitations and specialties, which all follow the same
 * copy-then-validate pattern. CopiaPropriedades overwrites an instance from another one, and
 * Valida runs required-field and length checks through a Validador built from the given
 * StringProvider. Habilitacao and its search options store Competencia as a month by moving any
 * date to day 1 of its month. The three OpcoesPesquisa subclasses only add filter properties to
 * the shared base search options, and ToString gives a short display text.
 */
using System;
using RedeAssistencial.Utils;
using static RedeAssistencial.Utils.PropertyHelper;
using RedeAssistencial.Excecoes;

namespace RedeAssistencial.Modelo.Habilitacao.V1 {
  public class HabilitacaoGrupo {
    private DateTime? _competencia;

    public Guid? Id { get; set; }
    public String Apelido { get; set; }
    public Boolean? Ativo { get; set; }
    public String Codigo { get; set; }
    public String Descricao { get; set; }
    public Guid? IdComplexidade { get; set; }
    public uint xmin { get; set; }

    /// <summary>
    /// Copies six properties plus xmin from origem; the group carries no Competencia.
    /// </summary>
    public void CopiaPropriedades(HabilitacaoGrupo origem) {
      Id = origem.Id;
      Apelido = origem.Apelido;
      Ativo = origem.Ativo;
      Codigo = origem.Codigo;
      Descricao = origem.Descricao;
      IdComplexidade = origem.IdComplexidade;
      xmin = origem.xmin;
    }

    /// <summary>
    /// Apelido is length-checked but not required. Codigo must be exactly 4 characters, and
    /// Descricao may run to 250 characters, more than the 150 allowed for Habilitacao.
    /// </summary>
    public void Valida(StringProvider stringLocalizer) {
      var v = new Validador(stringLocalizer);
      v.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      v.Obrigatorio(Codigo, ClassAndPropertyName(() => Codigo));
      v.Obrigatorio(Descricao, ClassAndPropertyName(() => Descricao));
      v.Obrigatorio(Ativo, ClassAndPropertyName(() => Ativo));
      v.Tamanho(Apelido, ClassAndPropertyName(() => Apelido), 1, 100);
      v.TamanhoExato(Codigo, ClassAndPropertyName(() => Codigo), 4);
      v.Tamanho(Descricao, ClassAndPropertyName(() => Descricao), 1, 250);
    }

    /// <summary>
    /// Joins code and description with one space, so a null Descricao leaves a trailing space after
    /// the code.
    /// </summary>
    public override string ToString() {
      return $"{Codigo} {Descricao}";
    }
  }

  public class Habilitacao {
    private DateTime? _competencia;

    public Guid? Id { get; set; }
    public String Apelido { get; set; }
    public Boolean? Ativo { get; set; }
    public String Codigo { get; set; }
    /// <summary>
    /// The setter keeps only year and month: the day and time of day become day 1 at midnight, and
    /// the result has DateTimeKind.Unspecified whatever the input's Kind. Null clears the value.
    /// </summary>
    public DateTime? Competencia {
      get {
        return _competencia;
      }
      set {
        if (value.HasValue)
          _competencia = new DateTime(value.Value.Year, value.Value.Month, 1);
        else
          _competencia = null;
      }
    }
    public String Descricao { get; set; }
    public Guid? IdComplexidade { get; set; }
    public uint xmin { get; set; }

    /// <summary>
    /// Competencia is copied through its setter, so it stays on the first day of its month.
    /// </summary>
    public void CopiaPropriedades(Habilitacao origem) {
      Id = origem.Id;
      Apelido = origem.Apelido;
      Ativo = origem.Ativo;
      Codigo = origem.Codigo;
      Competencia = origem.Competencia;
      Descricao = origem.Descricao;
      IdComplexidade = origem.IdComplexidade;
      xmin = origem.xmin;
    }

    /// <summary>
    /// Same rules as HabilitacaoGrupo, except that Competencia is required and Descricao is capped
    /// at 150 characters.
    /// </summary>
    public void Valida(StringProvider stringLocalizer) {
      var v = new Validador(stringLocalizer);
      v.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      v.Obrigatorio(Codigo, ClassAndPropertyName(() => Codigo));
      v.Obrigatorio(Descricao, ClassAndPropertyName(() => Descricao));
      v.Obrigatorio(Competencia, ClassAndPropertyName(() => Competencia));
      v.Obrigatorio(Ativo, ClassAndPropertyName(() => Ativo));
      v.Tamanho(Apelido, ClassAndPropertyName(() => Apelido), 1, 100);
      v.TamanhoExato(Codigo, ClassAndPropertyName(() => Codigo), 4);
      v.Tamanho(Descricao, ClassAndPropertyName(() => Descricao), 1, 150);
    }

    public override string ToString() {
      return $"{Codigo} {Descricao}";
    }
  }

  /// <summary>
  /// Filters for querying groups; besides the group's own fields, it can name a habilitation by Id
  /// or by code.
  /// </summary>
  public class OpcoesPesquisaHabilitacaoGrupo : RedeAssistencial.Modelo.V1.OpcoesPesquisa {
    public Boolean? Ativo { get; set; }
    public String Codigo { get; set; }
    public String Apelido { get; set; }
    public String ApelidoOuDescricao { get; set; }
    public Boolean? ComplexidadeAssociada { get; set; }
    public String Descricao { get; set; }
    public Guid? IdComplexidade { get; set; }
    public Guid? IdFaixaEtaria { get; set; }
    public Guid? IdHabilitacao { get; set; }
    public String CodigoHabilitacao { get; set; }
  }

  public class OpcoesPesquisaHabilitacao : RedeAssistencial.Modelo.V1.OpcoesPesquisa {
    private DateTime? _competencia;

    public Boolean? Ativo { get; set; }
    public String Codigo { get; set; }
    public String Apelido { get; set; }
    public String ApelidoOuDescricao { get; set; }
    /// <summary>
    /// Normalized the same way as Habilitacao.Competencia, so both hold day 1 of a month at
    /// midnight.
    /// </summary>
    public DateTime? Competencia {
      get {
        return _competencia;
      }
      set {
        if (value.HasValue)
          _competencia = new DateTime(value.Value.Year, value.Value.Month, 1);
        else
          _competencia = null;
      }
    }
    public Boolean? ComplexidadeAssociada { get; set; }
    public String Descricao { get; set; }
    public Guid? IdComplexidade { get; set; }
    public Guid? IdFaixaEtaria { get; set; }
  }

  /// <summary>
  /// Specialty filters, which can refer to a habilitation or a group either by Id or by code.
  /// </summary>
  public class OpcoesPesquisaEspecialidade : RedeAssistencial.Modelo.V1.OpcoesPesquisa {
    public Boolean? Ativo { get; set; }
    public Boolean? ComplexidadeAssociada { get; set; }
    public String Nome { get; set; }
    public Guid? IdComplexidade { get; set; }
    public Guid? IdFaixaEtaria { get; set; }
    public Guid? IdHabilitacao { get; set; }
    public Guid? IdHabilitacaoGrupo { get; set; }
    public String CodigoHabilitacao { get; set; }
    public String CodigoHabilitacaoGrupo { get; set; }
  }

  public class Especialidade {
    public Guid? Id { get; set; }
    public Boolean? Ativo { get; set; }
    public String Nome { get; set; }
    public Guid? IdComplexidade { get; set; }
    public uint xmin { get; set; }

    /// <summary>
    /// Copies all five properties from origem, Id and xmin included.
    /// </summary>
    public void CopiaPropriedades(Especialidade origem) {
      Id = origem.Id;
      Ativo = origem.Ativo;
      Nome = origem.Nome;
      IdComplexidade = origem.IdComplexidade;
      xmin = origem.xmin;
    }

    /// <summary>
    /// Only Id, Nome and Ativo are required; IdComplexidade is neither required nor checked.
    /// </summary>
    public void Valida(StringProvider stringLocalizer) {
      var v = new Validador(stringLocalizer);
      v.Obrigatorio(Id, ClassAndPropertyName(() => Id));
      v.Obrigatorio(Nome, ClassAndPropertyName(() => Nome));
      v.Obrigatorio(Ativo, ClassAndPropertyName(() => Ativo));
      v.Tamanho(Nome, ClassAndPropertyName(() => Nome), 1, 200);
    }

    /// <summary>
    /// Returns Nome as it is, so a specialty without a name yields null rather than an empty
    /// string.
    /// </summary>
    public override string ToString() {
      return Nome;
    }
  }
}
