// Part of the SQL Server stand-in: the databases. One SQLite connection holds one in-memory database
// per schema file (007_EVTADOR/db/<Base>.sql, attached under that name), so a statement reaches
// any of them (Base.dbo.TABELA) and sessions never wait on each other's locks. Every request runs
// under Trava, one at a time. A session's transaction is a savepoint on that connection.
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

public class ErroSql : Exception
{
    public readonly int Numero;
    public ErroSql(int numero, string mensagem) : base(mensagem) { Numero = numero; }
}

/// <summary>What one statement gives back: rows (Colunas set) or a row count, or an error.</summary>
public class Resultado
{
    public List<(string Nome, string Tipo)> Colunas;
    public List<object[]> Linhas = new();
    public long? Contagem;
    public ushort Comando;
    public ErroSql Erro;
}

public class Banco
{
    public readonly object Trava = new();
    readonly SqliteConnection conexao = new("Data Source=:memory:");
    readonly Dictionary<string, string> bases = new(StringComparer.OrdinalIgnoreCase);
    // base.tabela -> coluna -> T-SQL type, as the CREATE TABLE wrote it
    readonly Dictionary<string, Dictionary<string, string>> colunas = new(StringComparer.OrdinalIgnoreCase);
    readonly HashSet<string> comIdentidade = new(StringComparer.OrdinalIgnoreCase);
    readonly List<(Sessao Sessao, string Ponto)> transacoes = new();
    long tstamp, pontos;

    public IEnumerable<string> Nomes => bases.Values;

    public Banco(string pastaEsquema)
    {
        conexao.Open();
        Funcoes.Registra(conexao);
        conexao.CreateFunction("TSTAMP_NOVO", () => ++tstamp);
        Roda("PRAGMA foreign_keys = ON");
        foreach (var arquivo in Directory.GetFiles(pastaEsquema, "*.sql").OrderBy(x => x))
        {
            string nome = Path.GetFileNameWithoutExtension(arquivo);
            bases[nome] = nome;
            Roda($"ATTACH DATABASE ':memory:' AS [{nome}]");
            var sessao = new Sessao(nome);
            // $(NAME) is a sqlcmd scripting variable: the environment's value, as sqlcmd gives it.
            string texto = System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(arquivo), @"\$\((\w+)\)", m => Environment.GetEnvironmentVariable(m.Groups[1].Value) ?? m.Value);
            var erro = Executa(sessao, texto, new()).Select(r => r.Erro).FirstOrDefault(e => e != null);
            if (erro != null) throw new Exception($"{arquivo}: {erro.Message}");
        }
    }

    public string NomeDaBase(string nome) => bases.GetValueOrDefault(nome);

    public string TipoColuna(string baseDados, string tabela, string coluna) =>
        colunas.TryGetValue(baseDados + "." + tabela, out var t) ? t.GetValueOrDefault(coluna) : null;

    object Roda(string sql)
    {
        using var cmd = conexao.CreateCommand();
        cmd.CommandText = sql;
        return cmd.ExecuteScalar();
    }

    // ---- transactions ----

    public void Inicia(Sessao s)
    {
        // SQL Server nests BEGIN TRAN, and an inner COMMIT only lowers @@TRANCOUNT. Here a second
        // Inicia for the same session adds a second savepoint, and the first Finaliza ends both.
        string ponto = $"t{++pontos}";
        Roda("SAVEPOINT " + ponto);
        transacoes.Add((s, ponto));
        s.EmTransacao = true;
    }

    /// <summary>Commits or rolls back the session's transaction. One begun after it, by another
    /// session, ends with it: that is where one connection shows.</summary>
    public void Finaliza(Sessao s, bool confirma)
    {
        int i = transacoes.FindIndex(t => t.Sessao == s);
        if (i < 0) return;
        string ponto = transacoes[i].Ponto;
        if (!confirma) Roda("ROLLBACK TO " + ponto);
        Roda("RELEASE " + ponto);
        foreach (var t in transacoes.Skip(i)) t.Sessao.EmTransacao = false;
        transacoes.RemoveRange(i, transacoes.Count - i);
    }

    // ---- statements ----

    static readonly TSql160Parser parser = new(true);

    /// <summary>Runs a batch; it stops at the first error, which is the last result.</summary>
    public List<Resultado> Executa(Sessao s, string sql, Dictionary<string, Parametro> parametros)
    {
        var resultados = new List<Resultado>();
        var script = (TSqlScript)parser.Parse(new StringReader(sql), out var erros);
        if (erros.Count > 0)
        {
            // Only the first parse error is kept, always as number 102. A syntax error in any
            // batch of the text stops every batch before any statement runs.
            resultados.Add(new Resultado { Erro = new ErroSql(102, $"Incorrect syntax near line {erros[0].Line}: {erros[0].Message}") });
            return resultados;
        }
        foreach (var comando in script.Batches.SelectMany(b => b.Statements))
            if (!Executa(s, comando, script.ScriptTokenStream, parametros, resultados)) break;
        return resultados;
    }

    bool Executa(Sessao s, TSqlStatement comando, IList<TSqlParserToken> tokens, Dictionary<string, Parametro> parametros, List<Resultado> resultados)
    {
        try
        {
            switch (comando)
            {
                // These statements are accepted and have no effect. SQL Server refuses an explicit
                // IDENTITY value unless IDENTITY_INSERT is ON. SQLite takes one for an INTEGER
                // PRIMARY KEY column at any time.
                case PredicateSetStatement or SetTransactionIsolationLevelStatement or SetIdentityInsertStatement:
                    resultados.Add(new Resultado());
                    return true;
                case BeginEndBlockStatement bloco:
                    return bloco.StatementList.Statements.All(c => Executa(s, c, tokens, parametros, resultados));
                case IfStatement se:
                    var condicao = new Reescrita(this, s, tokens, Tipos(parametros)).Texto(se.Predicate);
                    var rCondicao = Consulta($"SELECT CASE WHEN {condicao} THEN 1 ELSE 0 END", parametros, null, _ => "int");
                    var ramo = Convert.ToInt64(rCondicao.Linhas[0][0]) == 1 ? se.ThenStatement : se.ElseStatement;
                    return ramo == null || Executa(s, ramo, tokens, parametros, resultados);
                case CreateTableStatement criacao:
                    CriaTabela(s.Base, criacao, tokens);
                    resultados.Add(new Resultado());
                    return true;
                case CreateFunctionStatement funcao:
                    CriaFuncao(s, funcao, tokens);
                    resultados.Add(new Resultado());
                    return true;
                case CreateViewStatement vista:
                    var rVista = new Reescrita(this, s, tokens, new());
                    string vistaNome = vista.SchemaObjectName.BaseIdentifier.Value;
                    Roda($"CREATE VIEW [{s.Base}].[{vistaNome}] AS {rVista.Texto(vista.SelectStatement)}");
                    colunas[s.Base + "." + vistaNome] = rVista.Colunas(vista.SelectStatement).ToDictionary(c => c.Nome, c => c.Tipo, StringComparer.OrdinalIgnoreCase);
                    resultados.Add(new Resultado());
                    return true;
                case CreateIndexStatement indice:
                    string baseIndice = indice.OnName.DatabaseIdentifier == null ? s.Base : NomeDaBase(indice.OnName.DatabaseIdentifier.Value) ?? s.Base;
                    Roda($"CREATE {(indice.Unique ? "UNIQUE " : "")}INDEX [{baseIndice}].[{indice.Name.Value}] ON [{indice.OnName.BaseIdentifier.Value}] (" +
                         string.Join(", ", indice.Columns.Select(c => $"[{c.Column.MultiPartIdentifier.Identifiers.Last().Value}]")) + ")");
                    resultados.Add(new Resultado());
                    return true;
                case SelectStatement or InsertStatement or UpdateStatement or DeleteStatement or TruncateTableStatement:
                    var reescrita = new Reescrita(this, s, tokens, Tipos(parametros));
                    string texto = reescrita.Texto(comando);
                    var r = Consulta(texto, parametros, reescrita.Colunas(comando), reescrita.TipoPorNome);
                    r.Comando = comando switch { InsertStatement => (ushort)0xC3, DeleteStatement or TruncateTableStatement => 0xC4, UpdateStatement => 0xC5, _ => 0xC1 };
                    if (r.Comando == 0xC3 && reescrita.AlvoInsert is { } alvo && comIdentidade.Contains(alvo.Base + "." + alvo.Tabela) && r.Contagem > 0)
                        s.Identidade = (long)Roda("SELECT last_insert_rowid()");
                    s.Contagem = r.Contagem ?? 0;
                    resultados.Add(r);
                    return true;
                default:
                    throw new ErroSql(40000, $"The SQL Server stand-in does not run {comando.GetType().Name}.");
            }
        }
        catch (ErroSql e) { resultados.Add(new Resultado { Erro = e }); }
        catch (SqliteException e) { resultados.Add(new Resultado { Erro = Traduz(e) }); }
        // "Must add values for the following parameters": a parameter the statement names and the call did not send.
        catch (InvalidOperationException e) { resultados.Add(new Resultado { Erro = new ErroSql(137, e.Message) }); }
        return false;
    }

    static Dictionary<string, string> Tipos(Dictionary<string, Parametro> parametros) =>
        parametros.ToDictionary(p => p.Key, p => p.Value.Tipo);

    Resultado Consulta(string texto, Dictionary<string, Parametro> parametros, List<(string Nome, string Tipo)> previstas, Func<string, string> tipoPorNome)
    {
        using var cmd = conexao.CreateCommand();
        cmd.CommandText = texto;
        foreach (var (nome, p) in parametros)
            if (texto.Contains(nome, StringComparison.OrdinalIgnoreCase))
                cmd.Parameters.AddWithValue(nome, p.Valor switch { null => DBNull.Value, DateTime d => Funcoes.TextoData(d), var v => v });
        using var leitor = cmd.ExecuteReader();
        var r = new Resultado();
        if (leitor.FieldCount == 0)
        {
            r.Contagem = leitor.RecordsAffected;
            return r;
        }
        bool usaPrevistas = previstas != null && previstas.Count == leitor.FieldCount;
        var tipos = new string[leitor.FieldCount];
        r.Colunas = Enumerable.Range(0, leitor.FieldCount).Select(i => (usaPrevistas ? previstas[i].Nome : leitor.GetName(i), (string)null)).ToList();
        // The type the statement gives the column, else the declared type of the table column it reads,
        // else the kind of the first value stored in it.
        for (int i = 0; i < tipos.Length; i++) tipos[i] = usaPrevistas ? previstas[i].Tipo : null;
        var armazenados = new string[leitor.FieldCount];
        while (leitor.Read())
        {
            var linha = new object[leitor.FieldCount];
            for (int i = 0; i < linha.Length; i++)
            {
                linha[i] = leitor.IsDBNull(i) ? null : leitor.GetValue(i);
                if (tipos[i] != null || armazenados[i] != null) continue;
                string tipo = leitor.GetDataTypeName(i);
                if (tipo is not ("INTEGER" or "REAL" or "TEXT" or "BLOB")) tipos[i] = TipoDeclarado(tipo);
                else if (linha[i] != null) armazenados[i] = TipoDeclarado(tipo);
            }
            r.Linhas.Add(linha);
        }
        for (int i = 0; i < tipos.Length; i++)
            r.Colunas[i] = (r.Colunas[i].Nome, tipos[i] ?? tipoPorNome(leitor.GetName(i)) ?? armazenados[i] ?? "nvarchar");
        r.Contagem = r.Linhas.Count;
        return r;
    }

    // Schema types reach SQLite as "decimal_10_2" (see CriaTabela), so the declared type comes back whole.
    static string TipoDeclarado(string nome) => nome switch
    {
        "INTEGER" => "int", "REAL" => "float", "TEXT" => "nvarchar", "BLOB" => "varbinary",
        _ => nome.Contains('_') ? nome.Substring(0, nome.IndexOf('_')) + "(" + nome.Substring(nome.IndexOf('_') + 1).Replace('_', ',') + ")" : nome
    };

    /// <summary>
    /// SQL Server's messages for these numbers also name the constraint, table or column. Here the
    /// 547 message names none, and any other SQLite error becomes 50000 with SQLite's own text.
    /// </summary>
    static ErroSql Traduz(SqliteException e)
    {
        // "SQLite Error 19: 'UNIQUE constraint failed: PAISES.NOME'."
        string m = e.Message.IndexOf('\'') is var i && i >= 0 && e.Message.LastIndexOf('\'') > i ? e.Message[(i + 1)..e.Message.LastIndexOf('\'')] : e.Message;
        string depois(string marca) => m.Contains(marca) ? m.Substring(m.IndexOf(marca) + marca.Length).Trim() : "";
        if (m.Contains("UNIQUE constraint failed"))
            return new ErroSql(2627, $"Violation of UNIQUE KEY constraint. Cannot insert duplicate key ({depois("failed:")}).");
        if (m.Contains("FOREIGN KEY constraint failed"))
            return new ErroSql(547, "The statement conflicted with a FOREIGN KEY constraint.");
        if (m.Contains("NOT NULL constraint failed"))
            return new ErroSql(515, $"Cannot insert the value NULL into column '{depois("failed:")}'; column does not allow nulls.");
        if (m.Contains("no such table"))
            return new ErroSql(208, $"Invalid object name '{depois("no such table:")}'.");
        if (m.Contains("no such column"))
            return new ErroSql(207, $"Invalid column name '{depois("no such column:")}'.");
        return new ErroSql(50000, m);
    }

    // ---- CREATE TABLE ----

    /// <summary>Creates a table from its T-SQL definition. Types keep their T-SQL names (with _ for the
    /// parentheses, which SQLite would cut), text compares as CI_AS does, IDENTITY becomes
    /// AUTOINCREMENT and a timestamp column takes a new value on every insert and update.</summary>
    void CriaTabela(string baseDados, CreateTableStatement criacao, IList<TSqlParserToken> tokens)
    {
        var nome = criacao.SchemaObjectName;
        if (nome.DatabaseIdentifier != null) baseDados = NomeDaBase(nome.DatabaseIdentifier.Value) ?? throw new ErroSql(911, $"Database '{nome.DatabaseIdentifier.Value}' does not exist.");
        string tabela = nome.BaseIdentifier.Value;
        var tipos = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var partes = new List<string>();
        var unicas = new List<(string Nome, List<string> Colunas)>();
        string tstampColuna = null;
        foreach (var coluna in criacao.Definition.ColumnDefinitions)
        {
            string nomeColuna = coluna.ColumnIdentifier.Value;
            string tipo = Reescrita.NomeTipo(coluna.DataType, tokens);
            tipos[nomeColuna] = tipo;
            var sb = new System.Text.StringBuilder($"[{nomeColuna}] ");
            if (coluna.IdentityOptions != null)
            {
                // The IDENTITY seed and increment are not used. The column is SQLite's INTEGER
                // AUTOINCREMENT, which numbers 1, 2, 3 and so on whatever IDENTITY(100,10) asked
                // for.
                sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT");
                comIdentidade.Add(baseDados + "." + tabela);
            }
            else sb.Append(tipo.Replace("(", "_").Replace(",", "_").Replace(")", ""));
            if (Reescrita.EhTexto(tipo)) sb.Append(" COLLATE CI_AS");
            // SQL Server gives a timestamp/rowversion column an 8-byte binary value. Here the
            // trigger built below writes an integer from TSTAMP_NOVO, a counter shared by every
            // table on this connection.
            if (tipo is "timestamp" or "rowversion") tstampColuna = nomeColuna;
            foreach (var restricao in coluna.Constraints)
                switch (restricao)
                {
                    case NullableConstraintDefinition n when !n.Nullable && tstampColuna != nomeColuna: sb.Append(" NOT NULL"); break;
                    // CHECK constraints match no case here or in the table constraints below, so
                    // they are not created. ON DELETE and ON UPDATE actions of a foreign key are
                    // also dropped.
                    case UniqueConstraintDefinition u when u.IsPrimaryKey && coluna.IdentityOptions == null: sb.Append(" PRIMARY KEY"); break;
                    case UniqueConstraintDefinition u when !u.IsPrimaryKey: unicas.Add((u.ConstraintIdentifier?.Value, new List<string> { nomeColuna })); break;
                    case ForeignKeyConstraintDefinition f: sb.Append($" REFERENCES [{f.ReferenceTableName.BaseIdentifier.Value}] ({Lista(f.ReferencedTableColumns)})"); break;
                }
            if (coluna.DefaultConstraint != null)
                sb.Append($" DEFAULT ({new Reescrita(this, new Sessao(baseDados), tokens, new()).Texto(coluna.DefaultConstraint.Expression)})");
            partes.Add(sb.ToString());
        }
        foreach (var restricao in criacao.Definition.TableConstraints)
            switch (restricao)
            {
                case UniqueConstraintDefinition u:
                    var nomes = u.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList();
                    if (u.IsPrimaryKey) partes.Add($"PRIMARY KEY ({string.Join(", ", nomes.Select(n => $"[{n}]"))})");
                    else unicas.Add((u.ConstraintIdentifier?.Value, nomes));
                    break;
                case ForeignKeyConstraintDefinition f:
                    partes.Add($"FOREIGN KEY ({Lista(f.Columns)}) REFERENCES [{f.ReferenceTableName.BaseIdentifier.Value}] ({Lista(f.ReferencedTableColumns)})");
                    break;
            }
        Roda($"CREATE TABLE [{baseDados}].[{tabela}] ({string.Join(", ", partes)})");
        colunas[baseDados + "." + tabela] = tipos;
        // SQL Server's UNIQUE takes NULL as one value (a second NULL is a duplicate); SQLite's does not.
        for (int i = 0; i < unicas.Count; i++)
            Roda($"CREATE UNIQUE INDEX [{baseDados}].[{unicas[i].Nome ?? tabela + "_UNICA" + i}] ON [{tabela}] (" +
                 string.Join(", ", unicas[i].Colunas.Select(c => $"IFNULL([{c}], x'00')" + (Reescrita.EhTexto(tipos[c]) ? " COLLATE CI_AS" : ""))) + ")");
        if (tstampColuna != null)
            foreach (var evento in new[] { "INSERT", "UPDATE" })
                Roda($"CREATE TRIGGER [{baseDados}].[{tabela}_{evento}_{tstampColuna}] AFTER {evento} ON [{tabela}] " +
                     (evento == "UPDATE" ? $"WHEN NEW.[{tstampColuna}] IS OLD.[{tstampColuna}] " : "") +
                     $"BEGIN UPDATE [{tabela}] SET [{tstampColuna}] = TSTAMP_NOVO() WHERE rowid = NEW.rowid; END");
    }

    /// <summary>A scalar function of the schema whose body is one RETURN expression: a SQLite function of that
    /// name (called without its schema, see Reescrita) that evaluates the expression on this connection.</summary>
    void CriaFuncao(Sessao s, CreateFunctionStatement funcao, IList<TSqlParserToken> tokens)
    {
        var corpo = funcao.StatementList.Statements;
        if (corpo.Count == 1 && corpo[0] is BeginEndBlockStatement bloco) corpo = bloco.StatementList.Statements;
        var retorno = corpo.OfType<ReturnStatement>().Single();
        string texto = new Reescrita(this, s, tokens, new()).Texto(retorno.Expression);
        // The function is registered with no arguments. SQLite then refuses any call that passes
        // arguments, and statements in the body other than the RETURN are not run.
        conexao.CreateFunction(funcao.Name.BaseIdentifier.Value, () => Roda("SELECT " + texto));
    }

    static string Lista(IList<Identifier> nomes) => string.Join(", ", nomes.Select(n => $"[{n.Value}]"));
}
