// Stand-in for the outside HTTP hosts that the parts call (identity server and the APIs): a small HTTP
// server on 127.0.0.1 that does the real work on its own data (dados/*.json) and on what is posted to it.
// Each host is a static class with `public static void Registra(Servidor servidor)`, found by reflection,
// under its own path prefix (/ids, /correios, /gtloc, ...); an API's routes that need a token of the identity server
// are added with Identidade.Rota. Usage: dotnet HttpStandIn.dll [port]
using System.Globalization;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Text.Json.Nodes;

public class Pedido
{
    public string Metodo;
    public string Caminho;
    public System.Collections.Specialized.NameValueCollection Query;
    public string Corpo;
    public Match Rota;
    public HttpListenerRequest Bruto;

    public string Cabecalho(string nome) => Bruto.Headers[nome];

    /// <summary>The token of an "Authorization: Bearer ..." header, or null.</summary>
    public string Bearer => Cabecalho("Authorization") is string c && c.StartsWith("Bearer ") ? c.Substring(7) : null;
}

public class Resposta
{
    public int Status = 200;
    public string Corpo = "";
    public string Tipo = "application/json; charset=utf-8";

    public static Resposta Json(object valor, int status = 200) =>
        new Resposta { Status = status, Corpo = valor is string s ? s : System.Text.Json.JsonSerializer.Serialize(valor) };

    public static Resposta Texto(string texto, int status = 200) =>
        new Resposta { Status = status, Corpo = texto, Tipo = "text/plain; charset=utf-8" };

    public static Resposta NaoEncontrado(string corpo = "") => Texto(corpo, 404);
}

public class Servidor
{
    private readonly List<(string Metodo, Regex Caminho, Func<Pedido, Resposta> Tratador)> rotas = new();
    public readonly string PastaDados;

    public Servidor(string pastaDados) { PastaDados = pastaDados; }

    /// <summary>Adds a route; the pattern is matched against the whole path, case-insensitively.</summary>
    public void Rota(string metodo, string padrao, Func<Pedido, Resposta> tratador) =>
        rotas.Add((metodo, new Regex("^" + padrao + "$", RegexOptions.IgnoreCase), tratador));

    /// <summary>Reads a data file of dados/ as a JSON node.</summary>
    public JsonNode Dados(string arquivo) => JsonNode.Parse(File.ReadAllText(Path.Combine(PastaDados, arquivo)));

    /// <summary>The text in lower case without accents, for searches by name ("São" finds "sao"); null gives "".</summary>
    public static string SemAcentos(string texto) => new string((texto ?? "").Normalize(NormalizationForm.FormD)
        .Where(c => CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark).ToArray()).ToLowerInvariant();

    public Resposta Atende(Pedido pedido)
    {
        bool caminhoConhecido = false;
        foreach (var (metodo, caminho, tratador) in rotas)
        {
            var m = caminho.Match(pedido.Caminho);
            if (!m.Success) continue;
            caminhoConhecido = true;
            if (!string.Equals(metodo, pedido.Metodo, StringComparison.OrdinalIgnoreCase)) continue;
            pedido.Rota = m;
            return tratador(pedido);
        }
        return caminhoConhecido ? Resposta.Texto("Method Not Allowed", 405) : Resposta.NaoEncontrado("Not Found");
    }

    public static void Main(string[] args)
    {
        int porta = args.Length > 0 ? int.Parse(args[0]) : 5080;
        var servidor = new Servidor(Path.Combine(AppContext.BaseDirectory, "dados"));
        foreach (var tipo in typeof(Servidor).Assembly.GetTypes())
            tipo.GetMethod("Registra", BindingFlags.Public | BindingFlags.Static, new[] { typeof(Servidor) })
                ?.Invoke(null, new object[] { servidor });

        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{porta}/");
        listener.Start();
        Console.WriteLine($"HttpStandIn listening on http://127.0.0.1:{porta}/");
        while (true)
        {
            var contexto = listener.GetContext();
            Task.Run(() => Trata(servidor, contexto));
        }
    }

    private static void Trata(Servidor servidor, HttpListenerContext contexto)
    {
        Resposta resposta;
        try
        {
            string corpo;
            using (var leitor = new StreamReader(contexto.Request.InputStream, Encoding.UTF8))
                corpo = leitor.ReadToEnd();
            var pedido = new Pedido
            {
                Metodo = contexto.Request.HttpMethod,
                Caminho = contexto.Request.Url.AbsolutePath.Replace("//", "/"),
                Query = contexto.Request.QueryString,
                Corpo = corpo,
                Bruto = contexto.Request,
            };
            lock (servidor) resposta = servidor.Atende(pedido);
        }
        catch (Exception e)
        {
            resposta = Resposta.Texto(e.ToString(), 500);
        }
        var bytes = Encoding.UTF8.GetBytes(resposta.Corpo ?? "");
        contexto.Response.StatusCode = resposta.Status;
        contexto.Response.ContentType = resposta.Tipo;
        contexto.Response.ContentLength64 = bytes.Length;
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length);
        contexto.Response.Close();
    }
}
