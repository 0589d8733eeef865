// Stand-in for the SMTP server that 007's BOUtil.SendMail delivers through (BOUtil.MailSMTPHost/MailSMTPPort):
// a small SMTP listener on 127.0.0.1 that takes every message (any sender, any recipient, no authentication,
// no TLS) and keeps it as a file in a folder, where a test reads it: the envelope (X-Envelope-From and one
// X-Envelope-To a recipient, Bcc included) and then the message as it was sent.
// Usage: dotnet SmtpStandIn.dll [port] [folder]
using System.Net;
using System.Net.Sockets;
using System.Text;

int porta = args.Length > 0 ? int.Parse(args[0]) : 2525;
string pasta = Path.GetFullPath(args.Length > 1 ? args[1] : "mensagens");
Directory.CreateDirectory(pasta);
var ouvinte = new TcpListener(IPAddress.Loopback, porta);
ouvinte.Start();
Console.WriteLine($"SMTP stand-in on 127.0.0.1:{porta}, messages in {pasta}");
int numero = 0;
while (true)
{
    var cliente = await ouvinte.AcceptTcpClientAsync();
    _ = Task.Run(() => Atende(cliente));
}

async Task Atende(TcpClient cliente)
{
    using var _ = cliente;
    using var fluxo = cliente.GetStream();
    using var leitor = new StreamReader(fluxo, Encoding.Latin1);
    using var escritor = new StreamWriter(fluxo, Encoding.Latin1) { NewLine = "\r\n", AutoFlush = true };
    string de = null;
    var para = new List<string>();
    await escritor.WriteLineAsync("220 localhost SMTP stand-in");
    string linha;
    while ((linha = await leitor.ReadLineAsync()) != null)
    {
        string comando = linha.Split(' ')[0].ToUpperInvariant();
        switch (comando)
        {
            case "EHLO":
                await escritor.WriteLineAsync("250-localhost");
                // Only 8BITMIME is advertised, with no AUTH, STARTTLS or SIZE, and those commands
                // fall to the 502 reply below.
                await escritor.WriteLineAsync("250 8BITMIME");
                break;
            case "HELO": case "NOOP":
                await escritor.WriteLineAsync("250 OK");
                break;
            case "RSET":
                de = null; para.Clear();
                await escritor.WriteLineAsync("250 OK");
                break;
            case "MAIL":
                de = Endereco(linha); para.Clear();
                await escritor.WriteLineAsync("250 OK");
                break;
            case "RCPT":
                if (de == null) { await escritor.WriteLineAsync("503 MAIL first"); break; }
                para.Add(Endereco(linha));
                await escritor.WriteLineAsync("250 OK");
                break;
            case "DATA":
                if (para.Count == 0) { await escritor.WriteLineAsync("503 RCPT first"); break; }
                await escritor.WriteLineAsync("354 End data with <CR><LF>.<CR><LF>");
                var texto = new StringBuilder($"X-Envelope-From: {de}\r\n");
                foreach (var p in para) texto.Append($"X-Envelope-To: {p}\r\n");
                // The data ends at a line holding only "." and one leading dot is dropped from the
                // others, as SMTP transparency requires. No message size limit is checked.
                while ((linha = await leitor.ReadLineAsync()) != null && linha != ".")
                    texto.Append(linha.StartsWith('.') ? linha.Substring(1) : linha).Append("\r\n");
                string nome = Path.Combine(pasta, $"{DateTime.Now:yyyyMMddHHmmssfff}-{Interlocked.Increment(ref numero)}.eml");
                File.WriteAllText(nome + ".tmp", texto.ToString(), Encoding.Latin1);
                File.Move(nome + ".tmp", nome);
                de = null; para.Clear();
                await escritor.WriteLineAsync("250 OK queued");
                break;
            case "QUIT":
                await escritor.WriteLineAsync("221 Bye");
                return;
            default:
                await escritor.WriteLineAsync("502 Command not implemented");
                break;
        }
    }
}

static string Endereco(string linha) => linha.Substring(linha.IndexOf(':') + 1).Trim().Split(' ')[0].Trim('<', '>');
