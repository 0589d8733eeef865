/*
 * Tests for ML: one loads a main and an extra language file and expects entries from the extra
 * file to replace matching main entries, with unknown tokens returned in brackets; the other saves
 * a table and reloads it for both an xml and a resources file name.
 */
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using TeldeRex;
using Xunit;

public class MLTests
{
    [Fact]
    public void Inicializa_ArquivoExtraSobrepoeOriginal_TokenAusenteVemEntreColchetes()
    {
        string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        string principal = Path.Combine(dir, "language.xml");
        string extra = Path.Combine(dir, "extra.xml");
        // Both files define "Salvar" with different values, so the first assertion shows which
        // file wins.
        File.WriteAllText(principal, "<language><item token=\"Salvar\" valor=\"Salvar\"/><item token=\"Sair\" valor=\"Sair\"/></language>");
        File.WriteAllText(extra, "<language><item token=\"Salvar\" valor=\"Gravar\"/></language>");

        ML.Inicializa(principal, extra);

        Assert.Equal("Gravar", ML.Valor("Salvar"));
        Assert.Equal("Sair", ML.Valor("Sair"));
        Assert.Equal("[X]", ML.Valor("X"));
    }

    [Theory]
    [InlineData("pt.xml")]
    [InlineData("pt.resources")]
    public void SalvaArquivo_CarregaArquivo_DevolveAMesmaTabela(string nome)
    {
        string arquivo = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + nome);
        // The second value holds angle brackets, an ampersand and quotes, so it only matches after
        // reloading if saving and loading keep these characters intact.
        var tabela = new StringDictionary { { "Salvar", "Salvar" }, { "WAjuda", "Ajuda <F1> & \"dicas\"" } };

        ML.SalvaArquivo(arquivo, tabela);
        var lida = ML.CarregaArquivo(arquivo);

        // Sorting the key=value pairs makes the comparison independent of enumeration order.
        Assert.Equal(tabela.Keys.Cast<string>().OrderBy(k => k).Select(k => k + "=" + tabela[k]),
                     lida.Keys.Cast<string>().OrderBy(k => k).Select(k => k + "=" + lida[k]));
    }
}
