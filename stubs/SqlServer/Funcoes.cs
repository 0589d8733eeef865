// Part of the SQL Server stand-in: the T-SQL functions that SQLite lacks, registered on its
// connection, and the one text form in which dates are stored ("yyyy-MM-dd HH:mm:ss.fff", which
// sorts and compares as dates do).
using System.Globalization;
using Microsoft.Data.Sqlite;

public static class Funcoes
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    /// <summary>
    /// SQL Server's datetime rounds to .000, .003 or .007 seconds, and datetime2 keeps 100 ns.
    /// Every date here is cut to whole milliseconds.
    /// </summary>
    public static string TextoData(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    static readonly string[] formatos = { "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss" };

    public static DateTime? LeData(object v)
    {
        if (v is DateTime d) return d;
        if (v is not string s) return null;
        if (DateTime.TryParseExact(s.Trim(), formatos, Inv, DateTimeStyles.None, out d)) return d;
        return DateTime.TryParse(s, Inv, DateTimeStyles.None, out d) ? d : null;
    }

    static DateTime Data(object v) => LeData(v) ?? throw new SqliteException($"Conversion failed when converting date and/or time from character string '{v}'.", 1);

    // T-SQL's functions give NULL for a NULL argument. SQLite hands a NULL to an object or string parameter as null.
    public static void Registra(SqliteConnection c)
    {
        c.CreateCollation("CI_AS", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), Inv, CompareOptions.IgnoreCase));
        c.CreateFunction("GETDATE", () => TextoData(DateTime.Now));
        c.CreateFunction("GETUTCDATE", () => TextoData(DateTime.UtcNow));
        c.CreateFunction("NEWID", () => Guid.NewGuid().ToString().ToUpperInvariant());
        c.CreateFunction("ISNUMERIC", (object v) => v is long or double || v is string s && double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol, Inv, out _) ? 1L : 0L);
        c.CreateFunction("LEN", (string s) => s == null ? null : (long?)s.TrimEnd(' ').Length);
        c.CreateFunction("CHARINDEX", (object[] a) => a[0] is null || a[1] is null ? null :
            (object)(long)(a[1].ToString().IndexOf(a[0].ToString(), a.Length > 2 ? Math.Max(0, Convert.ToInt32(a[2]) - 1) : 0, StringComparison.OrdinalIgnoreCase) + 1));
        c.CreateFunction("TSQL_LEFT", (string s, long n) => s == null ? null : s.Substring(0, (int)Math.Min(n, s.Length)));
        c.CreateFunction("TSQL_RIGHT", (string s, long n) => s == null ? null : s.Substring(s.Length - (int)Math.Min(n, s.Length)));
        c.CreateFunction("TSQL_SOMADIAS", (object a, object b) => a is null || b is null ? null :
            (object)(LeData(a) is DateTime d ? TextoData(d.AddDays(Convert.ToDouble(b, Inv))) : TextoData(Data(b).AddDays(Convert.ToDouble(a, Inv)))));
        // YEAR(d), MONTH(d) and DAY(d) are DATEPART of that part.
        foreach (var parte in new[] { "YEAR", "MONTH", "DAY" })
            c.CreateFunction(parte, (object d) => d is null ? null : (object)Parte(parte, Data(d)));
        c.CreateFunction("DATEPART", (string parte, object d) => d is null ? null : (object)Parte(parte, Data(d)));
        c.CreateFunction("DATEADD", (string parte, object n, object d) => n is null || d is null ? null : (object)TextoData(Soma(parte, Convert.ToInt64(n), Data(d))));
        c.CreateFunction("DATEDIFF", (string parte, object a, object b) => a is null || b is null ? null : (object)Diferenca(parte, Data(a), Data(b)));
        c.CreateFunction("CONVERT", (string tipo, object v, long? estilo, string origem) => Converte(tipo, v, (int?)estilo, origem));
    }

    static string Parte(string p) => p.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => "year", "month" or "mm" or "m" => "month", "day" or "dd" or "d" or "dayofyear" or "dy" or "y" => "day",
        "week" or "wk" or "ww" => "week", "hour" or "hh" => "hour", "minute" or "mi" or "n" => "minute",
        "second" or "ss" or "s" => "second", "millisecond" or "ms" => "millisecond", "weekday" or "dw" => "weekday", var x => x
    };

    static long Parte(string parte, DateTime d) => Parte(parte) switch
    {
        "year" => d.Year, "month" => d.Month, "day" => d.Day, "hour" => d.Hour, "minute" => d.Minute, "second" => d.Second,
        "millisecond" => d.Millisecond, "weekday" => (int)d.DayOfWeek + 1, "week" => Inv.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        var p => throw new SqliteException($"'{p}' is not a recognized datepart option.", 1)
    };

    static DateTime Soma(string parte, long n, DateTime d) => Parte(parte) switch
    {
        "year" => d.AddYears((int)n), "month" => d.AddMonths((int)n), "day" => d.AddDays(n), "week" => d.AddDays(7 * n),
        "hour" => d.AddHours(n), "minute" => d.AddMinutes(n), "second" => d.AddSeconds(n), "millisecond" => d.AddMilliseconds(n),
        var p => throw new SqliteException($"'{p}' is not a recognized dateadd option.", 1)
    };

    // As SQL Server counts it: the number of boundaries of that part crossed between a and b.
    static long Diferenca(string parte, DateTime a, DateTime b) => Parte(parte) switch
    {
        "year" => b.Year - a.Year,
        "month" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "day" => (long)(b.Date - a.Date).TotalDays,
        "week" => (long)((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
        "hour" => (long)(Corta(b, TimeSpan.TicksPerHour) - Corta(a, TimeSpan.TicksPerHour)).TotalHours,
        "minute" => (long)(Corta(b, TimeSpan.TicksPerMinute) - Corta(a, TimeSpan.TicksPerMinute)).TotalMinutes,
        "second" => (long)(Corta(b, TimeSpan.TicksPerSecond) - Corta(a, TimeSpan.TicksPerSecond)).TotalSeconds,
        "millisecond" => (long)(b - a).TotalMilliseconds,
        var p => throw new SqliteException($"'{p}' is not a recognized datediff option.", 1)
    };

    static DateTime Corta(DateTime d, long ticks) => new(d.Ticks - d.Ticks % ticks);

    /// <summary>CAST and CONVERT: v (whose own T-SQL type is origem, when known) as the T-SQL type tipo.</summary>
    public static object Converte(string tipo, object v, int? estilo, string origem)
    {
        if (v == null) return null;
        string baseTipo = tipo.Split('(')[0];
        switch (baseTipo)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                // There is no range check: CAST(3000000000 AS int), an overflow error in SQL
                // Server, gives 3000000000 here, and tinyint takes negatives.
                return v switch { long l => l, double d => (long)Math.Truncate(d), byte[] b => (long)b.Aggregate(0UL, (x, y) => x << 8 | y),
                    _ => long.TryParse(v.ToString().Trim(), NumberStyles.Integer, Inv, out var n) ? n
                        : throw new SqliteException($"Conversion failed when converting the varchar value '{v}' to data type {baseTipo}.", 1) };
            case "bit":
                // Any text other than "true" or "1" gives 0, where SQL Server raises a conversion
                // error for text such as 'abc'.
                return v is string s1 ? (s1.Equals("true", StringComparison.OrdinalIgnoreCase) || s1.Trim() == "1" ? 1L : 0L) : Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
            case "decimal": case "numeric": case "money": case "smallmoney": case "float": case "real":
                // The value stays a double, not an exact decimal, and no precision overflow is
                // checked. For example, CAST(123456 AS decimal(4,2)) gives 123456 here instead of
                // an error.
                double valor = v is string s2 ? double.Parse(s2.Trim(), NumberStyles.Float, Inv) : Convert.ToDouble(v, Inv);
                var partes = tipo.TrimEnd(')').Split('(', ',');
                int? escala = partes.Length > 2 ? int.Parse(partes[2]) : baseTipo is "decimal" or "numeric" ? 0 : baseTipo.Contains("money") ? 4 : null;
                return escala is int e ? Math.Round(valor, e, MidpointRounding.AwayFromZero) : valor;
            case "datetime": case "smalldatetime": case "datetime2":
                return TextoData(v is string s3 ? LeDataComEstilo(s3, estilo) : Data(v));
            case "date":
                return TextoData((v is string s4 ? LeDataComEstilo(s4, estilo) : Data(v)).Date);
            case "timestamp": case "rowversion": case "binary": case "varbinary":
                return v is string s5 ? System.Text.Encoding.Latin1.GetBytes(s5) : v;
            case "uniqueidentifier":
                return v.ToString().ToUpperInvariant();
        }
        // Character types: dates take the style's form, numbers the invariant one; (n) cuts the text.
        string texto = Reescrita.EhData(origem) && LeData(v) is DateTime data ? FormataData(data, estilo ?? 0)
            : v is double d2 ? d2.ToString(Inv) : v is byte[] b2 ? System.Text.Encoding.Latin1.GetString(b2) : v.ToString();
        var tamanho = tipo.TrimEnd(')').Split('(');
        return tamanho.Length > 1 && int.TryParse(tamanho[1], out int n2) && texto.Length > n2 ? texto.Substring(0, n2)
            : tamanho.Length == 1 && texto.Length > 30 ? texto.Substring(0, 30) : texto;
    }

    static DateTime LeDataComEstilo(string s, int? estilo)
    {
        string formato = estilo switch { 103 => "dd/MM/yyyy", 101 => "MM/dd/yyyy", 104 => "dd.MM.yyyy", 105 => "dd-MM-yyyy", 112 => "yyyyMMdd", _ => null };
        if (formato != null && DateTime.TryParseExact(s.Trim().Split(' ')[0], formato, Inv, DateTimeStyles.None, out var d)) return d;
        return Data(s);
    }

    static string FormataData(DateTime d, int estilo) => estilo switch
    {
        101 => d.ToString("MM/dd/yyyy", Inv), 103 => d.ToString("dd/MM/yyyy", Inv), 104 => d.ToString("dd.MM.yyyy", Inv),
        105 => d.ToString("dd-MM-yyyy", Inv), 108 => d.ToString("HH:mm:ss", Inv), 114 or 14 => d.ToString("HH:mm:ss:fff", Inv), 112 => d.ToString("yyyyMMdd", Inv),
        120 or 20 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv), 121 or 21 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        23 => d.ToString("yyyy-MM-dd", Inv), 126 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
        _ => d.ToString("MMM dd yyyy h:mmtt", Inv)
    };
}
