// Part of the SQL Server stand-in: rewrites one T-SQL statement, parsed by ScriptDom, into SQLite's
// dialect by editing its tokens: names get their database ([Base].[TABELA]), TOP becomes LIMIT,
// table hints go, ISNULL becomes IFNULL, CAST/CONVERT and the date parts go through the functions
// of Funcoes.cs, @@IDENTITY and SCOPE_IDENTITY() become the session's value, + between strings
// becomes ||, a date plus or minus a number of days goes through TSQL_SOMADIAS and COL_LENGTH is read
// from the schema. It also works out SQL Server's type of each result column.
using Microsoft.SqlServer.TransactSql.ScriptDom;

public class Reescrita : TSqlFragmentVisitor
{
    readonly Banco banco;
    readonly Sessao sessao;
    readonly IList<TSqlParserToken> tokens;
    readonly Dictionary<string, string> tiposParametros;
    readonly string[] antes, troca, depois;
    readonly Dictionary<string, (string Base, string Tabela)> apelidos = new(StringComparer.OrdinalIgnoreCase);
    readonly HashSet<string> ctes = new(StringComparer.OrdinalIgnoreCase);
    bool coletando;

    /// <summary>The (database, table) of an INSERT, for @@IDENTITY.</summary>
    public (string Base, string Tabela)? AlvoInsert;

    public Reescrita(Banco banco, Sessao sessao, IList<TSqlParserToken> tokens, Dictionary<string, string> tiposParametros)
    {
        this.banco = banco; this.sessao = sessao; this.tokens = tokens; this.tiposParametros = tiposParametros;
        antes = new string[tokens.Count]; troca = new string[tokens.Count]; depois = new string[tokens.Count];
    }

    /// <summary>SQLite text of the fragment.</summary>
    public string Texto(TSqlFragment fragmento)
    {
        coletando = true; fragmento.Accept(this);
        coletando = false; fragmento.Accept(this);
        return Emite(fragmento.FirstTokenIndex, fragmento.LastTokenIndex);
    }

    string Emite(int de, int ate)
    {
        var sb = new System.Text.StringBuilder();
        for (int i = de; i <= ate; i++)
        {
            sb.Append(antes[i]);
            sb.Append(troca[i] ?? TextoToken(i));
            sb.Append(depois[i]);
            // T-SQL reads "1AND" as 1 AND; SQLite needs the space.
            if (tokens[i].TokenType is TSqlTokenType.Integer or TSqlTokenType.Numeric && i < ate && char.IsLetter(tokens[i + 1].Text[0])) sb.Append(' ');
        }
        return sb.ToString();
    }

    string TextoToken(int i)
    {
        var t = tokens[i];
        if (t.TokenType == TSqlTokenType.Variable) return t.Text.ToLowerInvariant();
        if (t.TokenType == TSqlTokenType.UnicodeStringLiteral) return t.Text.Substring(1);
        return t.Text;
    }

    string Original(TSqlFragment f) =>
        string.Concat(Enumerable.Range(f.FirstTokenIndex, f.LastTokenIndex - f.FirstTokenIndex + 1).Select(TextoToken));

    void Substitui(TSqlFragment f, string texto)
    {
        troca[f.FirstTokenIndex] = texto;
        for (int i = f.FirstTokenIndex + 1; i <= f.LastTokenIndex; i++) troca[i] = "";
    }

    void Apaga(int de, int ate) { for (int i = de; i <= ate; i++) troca[i] = ""; }

    // Fragments are visited from the outside in, so what a later visit writes around a token goes inside
    // what an earlier one wrote there: CAST(GETDATE() - 1 AS date), TOP 1 ... WHERE D > GETDATE() - 1.
    void Antes(int i, string texto) => antes[i] += texto;
    void Depois(int i, string texto) => depois[i] = texto + depois[i];

    /// <summary>SQL Server's type name of a T-SQL type as written ("varchar(100)", "int").</summary>
    public static string NomeTipo(DataTypeReference tipo, IList<TSqlParserToken> tokens) =>
        string.Concat(Enumerable.Range(tipo.FirstTokenIndex, tipo.LastTokenIndex - tipo.FirstTokenIndex + 1)
            .Select(i => tokens[i].Text)).Replace(" ", "").Replace("[", "").Replace("]", "").ToLowerInvariant();

    (string Base, string Tabela) Resolve(SchemaObjectName nome)
    {
        string tabela = nome.BaseIdentifier.Value;
        if (nome.DatabaseIdentifier == null) return (sessao.Base, tabela);
        // A linked server (SAPH_Historico.DB.dbo.T) is this same server: only the database counts.
        return (banco.NomeDaBase(nome.DatabaseIdentifier.Value)
            ?? throw new ErroSql(208, $"Invalid object name '{Original(nome)}'."), tabela);
    }

    // ---- names ----

    public override void Visit(CommonTableExpression node) { if (coletando) ctes.Add(node.ExpressionName.Value); }

    public override void Visit(NamedTableReference node)
    {
        if (node == alvoDelete) return;
        var nome = node.SchemaObject;
        if (ctes.Contains(nome.BaseIdentifier.Value) && nome.SchemaIdentifier == null) return;
        if (string.Equals(nome.SchemaIdentifier?.Value, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase))
        {
            if (!coletando)
                Substitui(nome, $"(SELECT name COLLATE CI_AS AS TABLE_NAME, 'dbo' AS TABLE_SCHEMA, 'BASE TABLE' AS TABLE_TYPE " +
                    $"FROM [{Resolve(nome).Base}].sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')");
            return;
        }
        var (baseDados, tabela) = Resolve(nome);
        if (coletando)
        {
            apelidos.TryAdd(node.Alias?.Value ?? tabela, (baseDados, tabela));
            return;
        }
        Substitui(nome, $"[{baseDados}].[{tabela}]");
        // Table hints (WITH (NOLOCK), READPAST...) mean nothing here: one connection runs everything.
        if (node.TableHints.Count > 0)
            Apaga((node.Alias ?? (TSqlFragment)nome).LastTokenIndex + 1, node.LastTokenIndex);
    }

    // DELETE FROM T FROM T P WHERE ... and DELETE P FROM T P WHERE ...: the second FROM names the rows
    // that T-SQL deletes; SQLite deletes them by rowid.
    NamedTableReference alvoDelete;

    public override void Visit(DeleteSpecification node)
    {
        if (node.FromClause == null || node.Target is not NamedTableReference alvo) return;
        alvoDelete = alvo;
        if (coletando) return;
        string nome = alvo.SchemaObject.BaseIdentifier.Value;
        var origens = new List<NamedTableReference>();
        node.FromClause.Accept(new Coletor(origens));
        var origem = origens.FirstOrDefault(t => string.Equals(t.Alias?.Value, nome, StringComparison.OrdinalIgnoreCase))
            ?? origens.First(t => string.Equals(t.SchemaObject.BaseIdentifier.Value, nome, StringComparison.OrdinalIgnoreCase));
        var (baseDados, tabela) = Resolve(origem.SchemaObject);
        Apaga(node.FirstTokenIndex + 1, alvo.LastTokenIndex);
        troca[alvo.LastTokenIndex] = $" FROM [{baseDados}].[{tabela}] WHERE rowid IN (SELECT [{origem.Alias?.Value ?? tabela}].rowid";
        Depois(node.LastTokenIndex, ")");
    }

    class Coletor : TSqlFragmentVisitor
    {
        readonly List<NamedTableReference> lista;
        public Coletor(List<NamedTableReference> lista) { this.lista = lista; }
        public override void Visit(NamedTableReference node) => lista.Add(node);
    }

    // (VALUES (a, b), (c, d)) AS T(x, y): SQLite names no columns of a derived table, so the rows
    // become SELECT a AS [x], b AS [y] UNION ALL SELECT c, d.
    public override void Visit(InlineDerivedTable node)
    {
        if (coletando) return;
        var linhas = node.RowValues;
        Apaga(node.FirstTokenIndex + 1, linhas[0].FirstTokenIndex - 1);
        for (int i = 0; i < linhas.Count; i++)
        {
            troca[linhas[i].FirstTokenIndex] = i == 0 ? "SELECT " : " UNION ALL SELECT ";
            troca[linhas[i].LastTokenIndex] = "";
            if (i > 0) Apaga(linhas[i - 1].LastTokenIndex + 1, linhas[i].FirstTokenIndex - 1);
        }
        for (int c = 0; c < node.Columns.Count; c++)
            Depois(linhas[0].ColumnValues[c].LastTokenIndex, $" AS [{node.Columns[c].Value}]");
        Apaga(node.Alias.LastTokenIndex + 1, node.LastTokenIndex);
    }

    public override void Visit(InsertSpecification node)
    {
        if (node.Target is NamedTableReference alvo) AlvoInsert = Resolve(alvo.SchemaObject);
        // INSERT ... OUTPUT INSERTED.COL VALUES (...) gives the inserted row back: SQLite's RETURNING.
        if (!coletando && node.OutputClause != null)
        {
            var saida = node.OutputClause.SelectColumns.OfType<SelectScalarExpression>()
                .Select(e => $"[{((ColumnReferenceExpression)e.Expression).MultiPartIdentifier.Identifiers.Last().Value}]");
            Apaga(node.OutputClause.FirstTokenIndex, node.OutputClause.LastTokenIndex);
            Depois(node.LastTokenIndex, " RETURNING " + string.Join(", ", saida));
        }
        if (coletando || node.InsertSource is not ValuesInsertSource valores || AlvoInsert == null) return;
        foreach (var linha in valores.RowValues)
            for (int i = 0; i < linha.ColumnValues.Count && i < node.Columns.Count; i++)
                AjustaValor(linha.ColumnValues[i], Tipo(node.Columns[i]));
    }

    // TRUNCATE TABLE empties the table: SQLite's DELETE without WHERE.
    public override void Visit(TruncateTableStatement node)
    {
        if (!coletando) { var (baseDados, tabela) = Resolve(node.TableName); Substitui(node, $"DELETE FROM [{baseDados}].[{tabela}]"); }
    }

    public override void Visit(AssignmentSetClause node) { if (!coletando && node.Column != null) AjustaValor(node.NewValue, Tipo(node.Column)); }

    /// <summary>A value stored in a decimal column keeps the column's scale, as SQL Server rounds it.</summary>
    void AjustaValor(ScalarExpression valor, string tipo)
    {
        NormalizaData(valor, tipo);
        if (EhDecimal(tipo))
        {
            Antes(valor.FirstTokenIndex, $"CONVERT('{tipo}', ");
            Depois(valor.LastTokenIndex, ", NULL, NULL)");
        }
    }

    // ---- TOP, functions, operators ----

    public override void Visit(QuerySpecification node)
    {
        if (coletando || node.TopRowFilter == null) return;
        Apaga(node.TopRowFilter.FirstTokenIndex, node.TopRowFilter.LastTokenIndex);
        Depois(node.LastTokenIndex, " LIMIT " + Original(node.TopRowFilter.Expression));
    }

    public override void Visit(FunctionCall node)
    {
        if (coletando) return;
        // dbo.Funcao(): a function of the schema (Banco.CriaFuncao), called by its name alone.
        if (node.CallTarget is MultiPartIdentifierCallTarget alvo) Apaga(alvo.FirstTokenIndex, node.FunctionName.FirstTokenIndex - 1);
        switch (node.FunctionName.Value.ToUpperInvariant())
        {
            case "ISNULL": troca[node.FunctionName.FirstTokenIndex] = "IFNULL"; break;
            case "SCOPE_IDENTITY": Substitui(node, sessao.Identidade?.ToString() ?? "NULL"); break;
            case "COL_LENGTH" when node.Parameters.Count == 2 && node.Parameters.All(x => x is StringLiteral):
                // The column's length in bytes, from the schema; NULL for a table or column that is not there.
                string tipo = banco.TipoColuna(sessao.Base, ((StringLiteral)node.Parameters[0]).Value.Split('.').Last(), ((StringLiteral)node.Parameters[1]).Value);
                Substitui(node, tipo == null ? "NULL" : Bytes(tipo).ToString()); break;
            case "DATEADD": case "DATEDIFF": case "DATEPART": case "DATENAME":
                // The date part is a bare word in T-SQL (day, mm...): it goes as a string.
                Substitui(node.Parameters[0], $"'{Original(node.Parameters[0])}'"); break;
            case "OBJECT_ID" when node.Parameters.Count > 0 && node.Parameters[0] is StringLiteral objeto:
                // OBJECT_ID('[Base.][dbo.]TABELA'): the table's row number in its database's catalogue, else NULL.
                var partes = objeto.Value.Split('.');
                string baseObjeto = partes.Length > 2 ? banco.NomeDaBase(partes[^3].Trim('[', ']')) ?? sessao.Base : sessao.Base;
                Substitui(node, $"(SELECT rowid FROM [{baseObjeto}].sqlite_master WHERE type IN ('table', 'view') AND name = '{partes[^1].Trim('[', ']').Replace("'", "''")}' COLLATE NOCASE)");
                break;
        }
    }

    static int Bytes(string tipo)
    {
        var partes = tipo.TrimEnd(')').Split('(', ',');
        int n = partes.Length > 1 && int.TryParse(partes[1], out int v) ? v : partes.Length > 1 ? -1 : 1;
        return partes[0] switch
        {
            "bit" or "tinyint" => 1, "smallint" => 2, "int" or "real" or "smalldatetime" or "smallmoney" => 4, "date" => 3,
            "bigint" or "float" or "datetime" or "money" or "timestamp" or "rowversion" => 8, "uniqueidentifier" or "text" or "ntext" or "image" => 16,
            "decimal" or "numeric" => n <= 9 ? 5 : n <= 19 ? 9 : n <= 28 ? 13 : 17,
            "nvarchar" or "nchar" => n < 0 ? -1 : 2 * n, _ => n
        };
    }

    public override void Visit(LeftFunctionCall node) { if (!coletando) troca[node.FirstTokenIndex] = "TSQL_LEFT"; }

    public override void Visit(RightFunctionCall node) { if (!coletando) troca[node.FirstTokenIndex] = "TSQL_RIGHT"; }

    public override void Visit(GlobalVariableExpression node)
    {
        if (coletando) return;
        switch (node.Name.ToUpperInvariant())
        {
            case "@@IDENTITY": Substitui(node, sessao.Identidade?.ToString() ?? "NULL"); break;
            case "@@ROWCOUNT": Substitui(node, sessao.Contagem.ToString()); break;
        }
    }

    // CAST(x AS t) and CONVERT(t, x[, estilo]) both become CONVERT('t', x, estilo, 'type of x').
    public override void Visit(CastCall node)
    {
        if (coletando) return;
        troca[node.FirstTokenIndex] = "CONVERT";
        Antes(node.Parameter.FirstTokenIndex, $"'{NomeTipo(node.DataType, tokens)}', ");
        Apaga(node.Parameter.LastTokenIndex + 1, node.DataType.LastTokenIndex);
        Depois(node.Parameter.LastTokenIndex, $", NULL, '{Tipo(node.Parameter)}'");
    }

    public override void Visit(ConvertCall node)
    {
        if (coletando) return;
        Substitui(node.DataType, $"'{NomeTipo(node.DataType, tokens)}'");
        var ultimo = (TSqlFragment)node.Style ?? node.Parameter;
        Depois(ultimo.LastTokenIndex, (node.Style == null ? ", NULL" : "") + $", '{Tipo(node.Parameter)}'");
    }

    public override void Visit(BinaryExpression node)
    {
        if (coletando) return;
        bool soma = node.BinaryExpressionType == BinaryExpressionType.Add;
        string a = Tipo(node.FirstExpression), b = Tipo(node.SecondExpression);
        // A date plus or minus a number of days (GETDATE()-0.5) goes through TSQL_SOMADIAS(data, dias).
        if ((soma || node.BinaryExpressionType == BinaryExpressionType.Subtract) && (EhData(a) && EhNumero(b) || soma && EhNumero(a) && EhData(b)))
        {
            Antes(node.FirstExpression.FirstTokenIndex, "TSQL_SOMADIAS(");
            for (int i = node.FirstExpression.LastTokenIndex + 1; i < node.SecondExpression.FirstTokenIndex; i++)
                if (tokens[i].TokenType is TSqlTokenType.Plus or TSqlTokenType.Minus) troca[i] = soma ? ", " : ", -(";
            Depois(node.SecondExpression.LastTokenIndex, soma ? ")" : "))");
            return;
        }
        if (!soma || !EhTexto(a) || !EhTexto(b)) return;
        for (int i = node.FirstExpression.LastTokenIndex + 1; i < node.SecondExpression.FirstTokenIndex; i++)
            if (tokens[i].TokenType == TSqlTokenType.Plus) troca[i] = "||";
    }

    public override void Visit(BooleanComparisonExpression node)
    {
        if (coletando) return;
        NormalizaData(node.SecondExpression, Tipo(node.FirstExpression));
        NormalizaData(node.FirstExpression, Tipo(node.SecondExpression));
    }

    public override void Visit(BooleanTernaryExpression node)
    {
        if (coletando) return;
        NormalizaData(node.SecondExpression, Tipo(node.FirstExpression));
        NormalizaData(node.ThirdExpression, Tipo(node.FirstExpression));
    }

    /// <summary>A string literal set against a date column is written in the stored date form.</summary>
    void NormalizaData(ScalarExpression valor, string tipo)
    {
        if (valor is StringLiteral literal && EhData(tipo) && Funcoes.LeData(literal.Value) is DateTime data)
            Substitui(literal, $"'{Funcoes.TextoData(data)}'");
    }

    // ---- types ----

    public static bool EhTexto(string tipo) => tipo != null && (tipo.Contains("char") || tipo.Contains("text") || tipo == "xml");
    static bool EhNumero(string tipo) => tipo != null && !EhTexto(tipo) && !EhData(tipo) && tipo is not ("bit" or "uniqueidentifier" or "timestamp" or "varbinary");
    public static bool EhData(string tipo) => tipo != null && (tipo.StartsWith("date") || tipo.StartsWith("smalldate"));
    static bool EhDecimal(string tipo) => tipo != null && (tipo.StartsWith("decimal") || tipo.StartsWith("numeric") || tipo.Contains("money"));

    /// <summary>Name and type of each column of the statement's result; Nothing where a * hides them.</summary>
    public List<(string Nome, string Tipo)> Colunas(TSqlStatement comando)
    {
        if (comando is not SelectStatement select) return null;
        var consulta = select.QueryExpression;
        while (consulta is not QuerySpecification)
            consulta = consulta is BinaryQueryExpression b ? b.FirstQueryExpression : ((QueryParenthesisExpression)consulta).QueryExpression;
        var lista = new List<(string, string)>();
        foreach (var elemento in ((QuerySpecification)consulta).SelectElements)
        {
            if (elemento is not SelectScalarExpression e) return null;
            string nome = e.ColumnName?.Value ?? (e.Expression is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers.Last().Value : "");
            lista.Add((nome, Tipo(e.Expression)));
        }
        return lista;
    }

    /// <summary>Type of a column of the statement's tables, found by its name alone.</summary>
    public string TipoPorNome(string coluna) => apelidos.Values.Select(a => banco.TipoColuna(a.Base, a.Tabela, coluna)).FirstOrDefault(x => x != null);

    public string Tipo(ScalarExpression e)
    {
        switch (e)
        {
            case ColumnReferenceExpression c when c.MultiPartIdentifier != null:
                var partes = c.MultiPartIdentifier.Identifiers;
                string coluna = partes.Last().Value;
                if (partes.Count > 1)
                    return apelidos.TryGetValue(partes[partes.Count - 2].Value, out var t) ? banco.TipoColuna(t.Base, t.Tabela, coluna) : null;
                return TipoPorNome(coluna);
            case StringLiteral: return "varchar";
            case IntegerLiteral: return "int";
            case NumericLiteral n:
                // SQL Server types 2.0 as numeric(2,1): the precision and scale of its digits.
                var digitos = n.Value.Split('.');
                int escala = digitos.Length > 1 ? digitos[1].Length : 0;
                return $"decimal({Math.Max(1, digitos[0].TrimStart('0').Length + escala)},{escala})";
            case VariableReference v: return tiposParametros.GetValueOrDefault(v.Name.ToLowerInvariant());
            case GlobalVariableExpression g: return g.Name.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) ? "numeric(38,0)" : "int";
            case CastCall cast: return NomeTipo(cast.DataType, tokens);
            case ConvertCall convert: return NomeTipo(convert.DataType, tokens);
            case ParenthesisExpression p: return Tipo(p.Expression);
            case UnaryExpression u: return Tipo(u.Expression);
            case ScalarSubquery s: return Colunas(new SelectStatement { QueryExpression = s.QueryExpression })?.FirstOrDefault().Tipo;
            case SearchedCaseExpression caso: return Tipo(caso.WhenClauses[0].ThenExpression);
            case SimpleCaseExpression caso: return Tipo(caso.WhenClauses[0].ThenExpression);
            case CoalesceExpression co: return co.Expressions.Select(Tipo).FirstOrDefault(x => x != null);
            case NullIfExpression n: return Tipo(n.FirstExpression);
            case IIfCall iif: return Tipo(iif.ThenExpression);
            case LeftFunctionCall or RightFunctionCall: return "varchar";
            case BinaryExpression b:
                string a = Tipo(b.FirstExpression), d = Tipo(b.SecondExpression);
                if (EhTexto(a) && EhTexto(d)) return "varchar";
                return new[] { a, d }.Where(x => x != null && !EhTexto(x)).OrderByDescending(Precedencia).FirstOrDefault();
            case FunctionCall f:
                switch (f.FunctionName.Value.ToUpperInvariant())
                {
                    case "GETDATE": case "GETUTCDATE": case "SYSDATETIME": return "datetime";
                    case "DATEADD": return f.Parameters.Count > 2 ? Tipo(f.Parameters[2]) ?? "datetime" : "datetime";
                    case "COL_LENGTH": return "smallint";
                    case "COUNT": case "LEN": case "CHARINDEX": case "DATEDIFF": case "DATEPART": case "YEAR": case "MONTH": case "DAY": case "OBJECT_ID": return "int";
                    case "COUNT_BIG": case "ROW_NUMBER": return "bigint";
                    case "SCOPE_IDENTITY": return "numeric(38,0)";
                    case "NEWID": return "uniqueidentifier";
                    case "REPLACE": return "varchar";
                    case "ISNULL": case "MAX": case "MIN": case "SUM": case "AVG": case "ABS": case "ROUND": case "UPPER": case "LOWER":
                    case "LTRIM": case "RTRIM": case "SUBSTRING": case "FLOOR": case "CEILING":
                        return f.Parameters.Count > 0 ? Tipo(f.Parameters[0]) : null;
                }
                return null;
        }
        return null;
    }

    static int Precedencia(string tipo) =>
        tipo.StartsWith("date") ? 5 : tipo is "float" or "real" ? 4 : EhDecimal(tipo) ? 3 : tipo == "bigint" ? 2 : 1;
}
