using System.IO;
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
        File.WriteAllText(principal, "<language><item token=\"Salvar\" valor=\"Salvar\"/><item token=\"Sair\" valor=\"Sair\"/></language>");
        File.WriteAllText(extra, "<language><item token=\"Salvar\" valor=\"Gravar\"/></language>");

        ML.Inicializa(principal, extra);

        Assert.Equal("Gravar", ML.Valor("Salvar"));
        Assert.Equal("Sair", ML.Valor("Sair"));
        Assert.Equal("[X]", ML.Valor("X"));
    }
}
