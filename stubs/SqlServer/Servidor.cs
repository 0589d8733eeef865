// Stand-in for SQL Server: a small TDS (Tabular Data Stream) listener on 127.0.0.1 for the code's
// System.Data.SqlClient. It runs each statement on SQLite after a T-SQL rewrite (Banco.cs,
// Reescrita.cs, Funcoes.cs), with one in-memory database per schema file of 007_EVTADOR/db/; what is
// inserted is what is read, until the process ends. Logins: any user and password. The session's
// database is the connection string's Initial Catalog, else the database named like the user, else
// Producao. No encryption (Encrypt=False), no MARS.
// Usage: dotnet SqlServerStandIn.dll [port (default $STUB_SQL_PORT or 1433)] [schema folder]
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

public static class Programa
{
    public static void Main(string[] args)
    {
        int porta = int.Parse(args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("STUB_SQL_PORT") ?? "1433");
        Environment.SetEnvironmentVariable("STUB_SQL_PORT", porta.ToString()); // for the schema's $(STUB_SQL_PORT)
        var banco = new Banco(args.Length > 1 ? args[1] : Path.Combine(AppContext.BaseDirectory, "db"));
        var ouvinte = new TcpListener(IPAddress.Loopback, porta);
        ouvinte.Start();
        Console.WriteLine($"SqlServerStandIn listening on 127.0.0.1:{porta}; databases {string.Join(", ", banco.Nomes)}");
        while (true)
        {
            var sessao = new Sessao(ouvinte.AcceptTcpClient(), banco);
            new Thread(sessao.Atende) { IsBackground = true }.Start();
        }
    }
}

public class Parametro
{
    public object Valor;
    public string Tipo;
}

/// <summary>Writes TDS tokens (little-endian).</summary>
public class Escritor : BinaryWriter
{
    public Escritor() : base(new MemoryStream()) { }
    public byte[] Bytes => ((MemoryStream)BaseStream).ToArray();
    public void BVarchar(string s) { Write((byte)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
    public void UsVarchar(string s) { Write((ushort)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
}

/// <summary>Reads a request's payload.</summary>
public class Leitor
{
    readonly byte[] dados;
    public int Pos;
    public Leitor(byte[] dados, int pos = 0) { this.dados = dados; Pos = pos; }
    public bool Fim => Pos >= dados.Length;
    public byte Byte() => dados[Pos++];
    public byte[] Bytes(int n) { var b = dados[Pos..(Pos + n)]; Pos += n; return b; }
    public ushort UShort() { Pos += 2; return BitConverter.ToUInt16(dados, Pos - 2); }
    public int Int() { Pos += 4; return BitConverter.ToInt32(dados, Pos - 4); }
    public long Long() { Pos += 8; return BitConverter.ToInt64(dados, Pos - 8); }
    public string Texto(int caracteres) => Encoding.Unicode.GetString(Bytes(caracteres * 2));
    public byte[] Resto() => Bytes(dados.Length - Pos);
    public void PulaCabecalhos() => Pos += BitConverter.ToInt32(dados, Pos);   // ALL_HEADERS
}

public class Sessao
{
    static int sessoes;
    readonly int id = Interlocked.Increment(ref sessoes);
    readonly TcpClient cliente;
    readonly NetworkStream rede;
    readonly Banco banco;
    byte numeroPacote;
    string baseLogin;
    public string Base;
    public long? Identidade;
    public long Contagem;
    public bool EmTransacao;

    public Sessao(string baseDados) { Base = baseDados; }

    public Sessao(TcpClient cliente, Banco banco)
    {
        this.cliente = cliente; this.banco = banco; rede = cliente.GetStream();
    }

    public void Atende()
    {
        try
        {
            while (true)
            {
                var (tipo, status, dados) = Recebe();
                byte[] resposta;
                // Every request of every connection runs under this one lock, so statements never
                // run side by side as they can on SQL Server, and a slow statement holds up all
                // other sessions until it ends.
                lock (banco.Trava)
                {
                    // RESETCONNECTION: a pooled connection is handed to a new user.
                    if ((status & 0x08) != 0) { banco.Finaliza(this, false); Base = baseLogin; }
                    resposta = Responde(tipo, new Leitor(dados));
                }
                Envia(resposta);
            }
        }
        catch (Exception e) when (e is IOException or SocketException or EndOfStreamException) { }
        catch (Exception e) { Console.WriteLine($"session {id}: {e}"); }
        finally
        {
            lock (banco.Trava) banco.Finaliza(this, false);
            cliente.Close();
        }
    }

    (byte, byte, byte[]) Recebe()
    {
        var dados = new MemoryStream();
        byte tipo, status, primeiroStatus = 0;
        bool primeiro = true;
        do
        {
            var cabecalho = new byte[8];
            rede.ReadExactly(cabecalho);
            tipo = cabecalho[0]; status = cabecalho[1];
            if (primeiro) { primeiroStatus = status; primeiro = false; }
            var corpo = new byte[(cabecalho[2] << 8 | cabecalho[3]) - 8];
            rede.ReadExactly(corpo);
            dados.Write(corpo);
        } while ((status & 0x01) == 0);
        return (tipo, primeiroStatus, dados.ToArray());
    }

    // Replies go in packets of 4096 bytes, the size every client takes before and after login.
    void Envia(byte[] dados)
    {
        int pos = 0;
        do
        {
            int n = Math.Min(4096 - 8, dados.Length - pos);
            var pacote = new byte[n + 8];
            pacote[0] = 0x04; pacote[1] = (byte)(pos + n == dados.Length ? 0x01 : 0x00);
            pacote[2] = (byte)((n + 8) >> 8); pacote[3] = (byte)(n + 8);
            pacote[5] = (byte)id; pacote[6] = ++numeroPacote;
            Array.Copy(dados, pos, pacote, 8, n);
            rede.Write(pacote);
            pos += n;
        } while (pos < dados.Length);
    }

    byte[] Responde(byte tipo, Leitor l)
    {
        var w = new Escritor();
        switch (tipo)
        {
            case 0x12: PreLogin(w); break;
            case 0x10: Login(w, l); break;
            case 0x01:
                l.PulaCabecalhos();
                EscreveResultados(w, banco.Executa(this, Encoding.Unicode.GetString(l.Resto()), new()), false);
                break;
            case 0x03: Rpc(w, l); break;
            case 0x0E: Transacao(w, l); break;
            case 0x06: Done(w, 0xFD, 0x20, 0, null); break;   // attention: nothing runs in the background
            default: throw new IOException($"TDS packet type {tipo} not handled");
        }
        return w.Bytes;
    }

    // PRELOGIN: version 15.0, encryption not supported, no instance, no MARS.
    static void PreLogin(Escritor w)
    {
        byte[] opcoes = { 0, 6, 1, 1, 2, 1, 4, 1 };
        int deslocamento = opcoes.Length / 2 * 5 + 1;
        for (int i = 0; i < opcoes.Length; i += 2)
        {
            w.Write(opcoes[i]); w.Write((byte)0); w.Write((byte)deslocamento); w.Write((byte)0); w.Write(opcoes[i + 1]);
            deslocamento += opcoes[i + 1];
        }
        w.Write((byte)0xFF);
        w.Write(new byte[] { 15, 0, 0x07, 0xD0, 0, 0, 0x02, 0x00, 0x00 });
    }

    void Login(Escritor w, Leitor l)
    {
        var dados = l.Resto();
        string Le(int pos) => Encoding.Unicode.GetString(dados, BitConverter.ToUInt16(dados, pos), BitConverter.ToUInt16(dados, pos + 2) * 2);
        string usuario = Le(40), catalogo = Le(68);
        int tamanhoPacote = BitConverter.ToInt32(dados, 8);
        baseLogin = catalogo != "" ? banco.NomeDaBase(catalogo) : banco.NomeDaBase(usuario) ?? banco.NomeDaBase("Producao");
        if (baseLogin == null)
        {
            Erro(w, new ErroSql(4060, $"Cannot open database \"{catalogo}\" requested by the login. The login failed."));
            Done(w, 0xFD, 0x02, 0, null);
            return;
        }
        Base = baseLogin;
        EnvChange(w, 1, Texto(Base), Texto("master"));
        EnvChange(w, 7, new byte[] { 5, 0x09, 0x04, 0xD0, 0x00, 0x34 }, new byte[] { 0 });   // SQL_Latin1_General_CP1_CI_AS
        EnvChange(w, 2, Texto("us_english"), Texto(""));
        var ack = new Escritor();
        ack.Write((byte)1); ack.Write(new byte[] { 0x74, 0, 0, 0x04 }); ack.BVarchar("SqlServerStandIn"); ack.Write(new byte[] { 15, 0, 0x07, 0xD0 });
        w.Write((byte)0xAD); w.Write((ushort)ack.Bytes.Length); w.Write(ack.Bytes);
        EnvChange(w, 4, Texto(tamanhoPacote.ToString()), Texto("4096"));
        Done(w, 0xFD, 0, 0, null);
    }

    static byte[] Texto(string s) { var e = new Escritor(); e.BVarchar(s); return e.Bytes; }

    static void EnvChange(Escritor w, byte tipo, byte[] novo, byte[] antigo)
    {
        w.Write((byte)0xE3); w.Write((ushort)(1 + novo.Length + antigo.Length)); w.Write(tipo); w.Write(novo); w.Write(antigo);
    }

    static byte[] Descritor(long valor) { var b = new byte[9]; b[0] = 8; BitConverter.GetBytes(valor).CopyTo(b, 1); return b; }

    // Transaction Manager request: 5 begin, 7 commit, 8 rollback.
    void Transacao(Escritor w, Leitor l)
    {
        l.PulaCabecalhos();
        ushort pedido = l.UShort();
        if (pedido == 5)
        {
            if (!EmTransacao) banco.Inicia(this);
            EnvChange(w, 8, Descritor(id), new byte[] { 0 });
        }
        else if (pedido is 7 or 8)
        {
            banco.Finaliza(this, pedido == 7);
            EnvChange(w, (byte)(pedido == 7 ? 9 : 10), new byte[] { 0 }, Descritor(id));
        }
        Done(w, 0xFD, 0, 0, null);
    }

    // RPC: only sp_executesql (procedure id 10), which is how SqlCommand sends a command with parameters.
    void Rpc(Escritor w, Leitor l)
    {
        l.PulaCabecalhos();
        ushort tamanhoNome = l.UShort();
        string procedimento = tamanhoNome == 0xFFFF ? (l.UShort() == 10 ? "sp_executesql" : "?") : l.Texto(tamanhoNome);
        l.UShort();
        var valores = new List<(string Nome, Parametro P)>();
        while (!l.Fim && l.Byte() is var n && n != 0xFF && n != 0x80)
        {
            // SQL Server matches a name with trailing spaces ("@NOME ") to its declaration.
            string nome = l.Texto(n).TrimEnd();
            l.Byte();
            valores.Add((nome.ToLowerInvariant(), LeParametro(l)));
        }
        List<Resultado> resultados;
        // The second argument of sp_executesql, the text that declares the parameters, is skipped
        // here. Each parameter's type comes from the TDS type of its value instead, whereas SQL
        // Server types the parameters by that declaration.
        if (!procedimento.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || valores.Count == 0)
            resultados = new() { new Resultado { Erro = new ErroSql(2812, $"Could not find stored procedure '{procedimento}'.") } };
        else
            resultados = banco.Executa(this, (string)valores[0].P.Valor,
                valores.Skip(2).ToDictionary(v => v.Nome, v => v.P));
        EscreveResultados(w, resultados, true);
    }

    static Parametro LeParametro(Leitor l)
    {
        byte tipo = l.Byte();
        int n;
        switch (tipo)
        {
            case 0x26:   // INTN
                int tamanho = l.Byte(); n = l.Byte();
                return new Parametro { Tipo = tamanho switch { 8 => "bigint", 2 => "smallint", 1 => "tinyint", _ => "int" },
                    Valor = n switch { 0 => null, 1 => (long)l.Byte(), 2 => (long)(short)l.UShort(), 4 => (long)l.Int(), _ => l.Long() } };
            case 0x68:   // BITN
                l.Byte(); n = l.Byte();
                return new Parametro { Tipo = "bit", Valor = n == 0 ? null : (long)l.Byte() };
            case 0x6D:   // FLTN
                l.Byte(); n = l.Byte();
                return new Parametro { Tipo = "float", Valor = n == 0 ? null : n == 4 ? (double)BitConverter.ToSingle(l.Bytes(4)) : BitConverter.ToDouble(l.Bytes(8)) };
            case 0x6A: case 0x6C:   // DECIMALN, NUMERICN
                l.Byte(); byte precisao = l.Byte(), escala = l.Byte(); n = l.Byte();
                var p = new Parametro { Tipo = $"decimal({precisao},{escala})" };
                if (n > 0)
                {
                    bool positivo = l.Byte() == 1;
                    var magnitude = new BigInteger(l.Bytes(n - 1), isUnsigned: true);
                    p.Valor = (double)magnitude / Math.Pow(10, escala) * (positivo ? 1 : -1);
                }
                return p;
            case 0x6E:   // MONEYN
                l.Byte(); n = l.Byte();
                return new Parametro { Tipo = "money", Valor = n == 0 ? null : n == 4 ? l.Int() / 10000.0 : ((long)l.Int() << 32 | (uint)l.Int()) / 10000.0 };
            case 0x6F:   // DATETIMN
                l.Byte(); n = l.Byte();
                return new Parametro { Tipo = "datetime", Valor = n == 0 ? null : n == 4
                    ? new DateTime(1900, 1, 1).AddDays(l.UShort()).AddMinutes(l.UShort())
                    : new DateTime(1900, 1, 1).AddDays(l.Int()).AddMilliseconds(Math.Round((uint)l.Int() * 10 / 3.0)) };
            case 0x28:   // DATEN
                n = l.Byte();
                return new Parametro { Tipo = "date", Valor = n == 0 ? null : DateTime.MinValue.AddDays(l.Bytes(3).Select((b, i) => b << 8 * i).Sum()) };
            case 0x24:   // GUID
                l.Byte(); n = l.Byte();
                return new Parametro { Tipo = "uniqueidentifier", Valor = n == 0 ? null : new Guid(l.Bytes(16)).ToString().ToUpperInvariant() };
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:   // (N)VARCHAR, (N)CHAR, VARBINARY, BINARY
                bool texto = tipo is not (0xA5 or 0xAD), unicode = tipo is 0xE7 or 0xEF;
                ushort maximo = l.UShort();
                if (texto) l.Bytes(5);
                byte[] bytes;
                if (maximo == 0xFFFF) bytes = LePlp(l);
                else { n = l.UShort(); bytes = n == 0xFFFF ? null : l.Bytes(n); }
                return new Parametro { Tipo = texto ? (unicode ? "nvarchar" : "varchar") : "varbinary",
                    Valor = bytes == null || !texto ? bytes : (unicode ? Encoding.Unicode : Encoding.Latin1).GetString(bytes) };
            case 0x22: case 0x23: case 0x63:   // IMAGE, TEXT, NTEXT
                l.Int();
                if (tipo != 0x22) l.Bytes(5);
                n = l.Int();
                byte[] longo = n == -1 ? null : l.Bytes(n);
                return new Parametro { Tipo = tipo == 0x22 ? "image" : "text",
                    Valor = longo == null || tipo == 0x22 ? longo : (tipo == 0x63 ? Encoding.Unicode : Encoding.Latin1).GetString(longo) };
        }
        // A parameter type not read above, such as time, datetime2 or datetimeoffset, which SQL
        // Server accepts, raises an IOException. Atende catches it without a message, so the
        // connection simply closes with no error sent.
        throw new IOException($"parameter type 0x{tipo:X2} not handled");
    }

    static byte[] LePlp(Leitor l)
    {
        if (l.Long() == -1) return null;
        var m = new MemoryStream();
        for (int n = l.Int(); n != 0; n = l.Int()) m.Write(l.Bytes(n));
        return m.ToArray();
    }

    // ---- replies ----

    static void Erro(Escritor w, ErroSql e)
    {
        var t = new Escritor();
        t.Write(e.Numero); t.Write((byte)1); t.Write((byte)16); t.UsVarchar(e.Message); t.BVarchar("SqlServerStandIn"); t.BVarchar(""); t.Write(1);
        w.Write((byte)0xAA); w.Write((ushort)t.Bytes.Length); w.Write(t.Bytes);
    }

    static void Done(Escritor w, byte token, ushort status, ushort comando, long? contagem)
    {
        w.Write(token); w.Write((ushort)(status | (contagem.HasValue ? 0x10 : 0))); w.Write(comando); w.Write(contagem ?? 0);
    }

    void EscreveResultados(Escritor w, List<Resultado> resultados, bool rpc)
    {
        for (int i = 0; i < resultados.Count; i++)
        {
            var r = resultados[i];
            bool ultimo = i == resultados.Count - 1 && !rpc;
            if (r.Erro != null)
            {
                Erro(w, r.Erro);
                Done(w, rpc ? (byte)0xFF : (byte)0xFD, (ushort)(ultimo ? 0x02 : 0x03), 0, null);
                continue;
            }
            if (r.Colunas != null) EscreveLinhas(w, r);
            Done(w, rpc ? (byte)0xFF : (byte)0xFD, (ushort)(ultimo ? 0 : 1), r.Comando, r.Contagem);
        }
        if (rpc)
        {
            w.Write((byte)0x79); w.Write(0);
            Done(w, 0xFE, (ushort)(resultados.Any(r => r.Erro != null) ? 0x02 : 0), 0xE0, null);
        }
    }

    // Each column goes out as SQL Server would type it: int/bigint/smallint/tinyint, bit, decimal,
    // float/real, datetime, nvarchar (max past 4000 characters), varbinary, timestamp (binary(8)).
    static void EscreveLinhas(Escritor w, Resultado r)
    {
        int colunas = r.Colunas.Count;
        var tipos = r.Colunas.Select(c => c.Tipo.ToLowerInvariant()).ToArray();
        var categorias = tipos.Select(Categoria).ToArray();
        var longos = Enumerable.Range(0, colunas).Select(i => tipos[i].Contains("(max)") || tipos[i] is "text" or "ntext" or "image" or "xml"
            || r.Linhas.Any(l => l[i] is string s && s.Length > 4000 || l[i] is byte[] b && b.Length > 8000)).ToArray();
        w.Write((byte)0x81); w.Write((ushort)colunas);
        for (int i = 0; i < colunas; i++)
        {
            w.Write(0); w.Write((ushort)0x09);
            string t = categorias[i];
            switch (t)
            {
                case "int": case "bigint": case "smallint": case "tinyint": w.Write((byte)0x26); w.Write((byte)Tamanho(t)); break;
                case "bit": w.Write((byte)0x68); w.Write((byte)1); break;
                case "float": case "real": w.Write((byte)0x6D); w.Write((byte)(t == "float" ? 8 : 4)); break;
                // Columns of type date, smalldatetime and datetime2 are all sent as an 8-byte
                // datetime, so a client reads them with datetime's 1/300-second steps. SQL Server
                // instead sends date and datetime2 with their own TDS types.
                case "datetime": w.Write((byte)0x6F); w.Write((byte)8); break;
                case "decimal": var (p, e) = PrecisaoEscala(tipos[i]); w.Write((byte)0x6A); w.Write((byte)17); w.Write(p); w.Write(e); break;
                case "timestamp": w.Write((byte)0xAD); w.Write((ushort)8); break;
                case "binary": w.Write((byte)0xA5); w.Write((ushort)(longos[i] ? 0xFFFF : 8000)); break;
                case "guid": w.Write((byte)0x24); w.Write((byte)16); break;
                // Every type that Categoria leaves as text, varchar and char included, is
                // described as nvarchar of 8000 bytes or max with the CI_AS collation, whatever
                // its declared length. SQL Server sends varchar as varchar and gives each column
                // its own length and collation.
                default: w.Write((byte)0xE7); w.Write((ushort)(longos[i] ? 0xFFFF : 8000)); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
            }
            w.BVarchar(r.Colunas[i].Nome);
        }
        foreach (var linha in r.Linhas)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < colunas; i++) EscreveValor(w, categorias[i], tipos[i], linha[i], longos[i]);
        }
    }

    static string Categoria(string tipo) => tipo.Split('(')[0] switch
    {
        "int" or "bigint" or "smallint" or "tinyint" or "bit" or "float" or "real" or "timestamp" => tipo.Split('(')[0],
        "rowversion" => "timestamp",
        "decimal" or "numeric" or "money" or "smallmoney" => "decimal",
        "datetime" or "smalldatetime" or "date" or "datetime2" => "datetime",
        "binary" or "varbinary" or "image" => "binary",
        "uniqueidentifier" => "guid",
        _ => "text"
    };

    static int Tamanho(string t) => t switch { "bigint" => 8, "smallint" => 2, "tinyint" => 1, _ => 4 };

    static (byte, byte) PrecisaoEscala(string tipo)
    {
        if (tipo.StartsWith("money") || tipo.StartsWith("smallmoney")) return (19, 4);
        var partes = tipo.TrimEnd(')').Split('(', ',');
        return (byte.Parse(partes.Length > 1 ? partes[1] : "18"), byte.Parse(partes.Length > 2 ? partes[2] : "0"));
    }

    static void EscreveValor(Escritor w, string categoria, string tipo, object v, bool longo)
    {
        switch (categoria)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                if (v == null) { w.Write((byte)0); return; }
                long inteiro = v is double d ? (long)Math.Truncate(d) : Convert.ToInt64(v);
                w.Write((byte)Tamanho(categoria));
                if (categoria == "bigint") w.Write(inteiro); else if (categoria == "smallint") w.Write((short)inteiro);
                else if (categoria == "tinyint") w.Write((byte)inteiro); else w.Write((int)inteiro);
                return;
            case "bit":
                if (v == null) { w.Write((byte)0); return; }
                w.Write((byte)1); w.Write((byte)(Convert.ToDouble(v) != 0 ? 1 : 0));
                return;
            case "float": case "real":
                if (v == null) { w.Write((byte)0); return; }
                if (categoria == "float") { w.Write((byte)8); w.Write(Convert.ToDouble(v)); } else { w.Write((byte)4); w.Write(Convert.ToSingle(v)); }
                return;
            case "datetime":
                var data = Funcoes.LeData(v);
                if (data == null) { w.Write((byte)0); return; }
                var inicio = new DateTime(1900, 1, 1);
                w.Write((byte)8); w.Write((int)(data.Value.Date - inicio).TotalDays);
                w.Write((uint)Math.Min(25919999, Math.Round(data.Value.TimeOfDay.TotalMilliseconds * 0.3)));
                return;
            case "decimal":
                if (v == null) { w.Write((byte)0); return; }
                byte escala = PrecisaoEscala(tipo).Item2;
                var valor = new BigInteger(Math.Round(Convert.ToDecimal(v) * (decimal)Math.Pow(10, escala), MidpointRounding.AwayFromZero));
                w.Write((byte)17); w.Write((byte)(valor.Sign < 0 ? 0 : 1));
                var magnitude = BigInteger.Abs(valor).ToByteArray(isUnsigned: true);
                w.Write(magnitude); w.Write(new byte[16 - magnitude.Length]);
                return;
            case "timestamp":
                if (v == null) { w.Write(ushort.MaxValue); return; }
                w.Write((ushort)8); w.Write(v is byte[] b8 ? b8 : BitConverter.GetBytes(Convert.ToInt64(v)).Reverse().ToArray());
                return;
            case "guid":
                if (v == null) { w.Write((byte)0); return; }
                w.Write((byte)16); w.Write(Guid.Parse(v.ToString()).ToByteArray());
                return;
        }
        byte[] bytes = v == null ? null : categoria == "binary" ? (v as byte[] ?? Encoding.Latin1.GetBytes(v.ToString()))
            : Encoding.Unicode.GetBytes(v is double real ? real.ToString(System.Globalization.CultureInfo.InvariantCulture) : v.ToString());
        if (!longo)
        {
            if (bytes == null) w.Write(ushort.MaxValue); else { w.Write((ushort)bytes.Length); w.Write(bytes); }
            return;
        }
        if (bytes == null) { w.Write(-1L); return; }
        w.Write((long)bytes.Length);
        if (bytes.Length > 0) { w.Write(bytes.Length); w.Write(bytes); }
        w.Write(0);
    }
}
