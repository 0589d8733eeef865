Imports System.IO

''' <summary>
''' Patient accounts of an appropriation batch and the batch's TISS XML file.
''' </summary>
Public Class ContasTests

    <Fact>
    Public Sub LoteApropriadoGeraArquivoTISSComSeuHash()
        Banco.Inicializa()
        ' A call already moved to the history database, with its patient, and the central that bills it.
        DBControl.ExecuteSQL("INSERT INTO CENTRAIS (COD_CENTRAL, NOME, CNPJ) SELECT 3801, 'Contas Central', '11222333000144' WHERE NOT EXISTS (SELECT 1 FROM CENTRAIS WHERE COD_CENTRAL = 3801)", eDatabases.DataWarehouse)
        DBControl.ExecuteSQL("INSERT INTO CHAMADOS (COD_CHAMADO, HORA_INICIO, SITUACAO) VALUES (380001, '2031-03-05 14:07', 5)", eDatabases.DataWarehouse)
        DBControl.ExecuteSQL("INSERT INTO PACIENTES (COD_PACIENTE, COD_CHAMADO, NOME, COD_CLIENTE, TIPO_CLIENTE) VALUES (380001, 380001, 'Contas Paciente', '0123456789', 1)", eDatabases.DataWarehouse)

        Dim oLog As New BOLogInfo(38, eOperacoes.ApropriacaoInserir)
        Dim oLote As New BOContaApropriacao With {.Data = #3/31/2031#, .Situacao = 1}
        oLote.Salva(oLog)
        Dim oValor As New BOContaValor With {.CodCentral = 3801, .CodTipoCl = 1, .TipoInsumo = 1, .CodTipoEquipe = 1, .CodUsuario = 38,
            .Descricao = "Contas Remoção USA", .Valor = 250.75D, .CodInsumo = "60000775"}
        oValor.Salva()
        Dim oConta As New BOConta With {.CodApropriacao = oLote.CodApropriacao, .CodPaciente = 380001, .CodCliente = "0123456789", .CodTipoCl = 1, .Nome = "Contas Paciente"}
        oConta.Salva(oLog)
        Call New BOContaItem With {.CodConta = oConta.CodConta, .CodValor = oValor.CodValor, .Valor = 250.75D, .ValorOriginal = 250.75D,
            .Apropriado = True, .Cnes = "1234567"}.Salva(oLog)
        Assert.Equal(250.75D, BOContaApropriacao.CalculaTotal(New FiltroContaApropriacao With {.CodApropriacao = oLote.CodApropriacao}))

        ' A folder of this run's own: the file name holds only the batch code and the time, and the code starts again with every stand-in.
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "Contas-TISS-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sPasta)
        Dim sXml As String = Nothing
        Assert.True(BOContaApropriacao.GeraAquivoTISS(sPasta, oLote.CodApropriacao.Value, sXml))

        ' The file is named by the batch code and holds the text handed back.
        Dim sArquivo As String = Directory.GetFiles(sPasta, "C6941923*" & oLote.CodApropriacao.Value.ToString("00000") & ".xml").Single()
        Assert.Equal(sXml, File.ReadAllText(sArquivo))
        Directory.Delete(sPasta, True)

        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml(sXml)
        Dim oNs As New Xml.XmlNamespaceManager(oDoc.NameTable)
        oNs.AddNamespace("ans", "http://www.ans.gov.br/padroes/tiss/schemas")
        Assert.Equal("mensagemTISS", oDoc.DocumentElement.LocalName)
        Assert.Equal("Contas Paciente", oDoc.SelectSingleNode("//ans:nomeBeneficiario", oNs).InnerText)
        Assert.Equal("380001", oDoc.SelectSingleNode("//ans:numeroGuiaPrestador", oNs).InnerText)
        Assert.Equal("60000775", oDoc.SelectSingleNode("//ans:identificadorDespesa/ans:codigo", oNs).InnerText)

        ' The epilogue's hash is the MD5, in ISO-8859-1, of the text from the header through the message body.
        Dim nInicio As Integer = sXml.IndexOf("<ansTISS:cabecalho>")
        Dim sFim As String = "</ansTISS:prestadorParaOperadora>"
        Dim sTrecho As String = sXml.Substring(nInicio, sXml.LastIndexOf(sFim) + sFim.Length - nInicio)
        Dim bHash = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(sTrecho))
        Assert.Equal(String.Concat(bHash.Select(Function(b) b.ToString("X2"))), oDoc.SelectSingleNode("//ans:epilogo/ans:hash", oNs).InnerText)
    End Sub

    <Fact>
    Public Sub LotesListadosPeloFiltro()
        Banco.Inicializa()
        Dim oLote As New BOContaApropriacao With {.Data = #4/30/2031#, .Situacao = 1}
        oLote.Salva(New BOLogInfo(38, eOperacoes.ApropriacaoInserir))
        Dim aLotes = BOContaApropriacao.CarregaArray(New FiltroContaApropriacao With {.CodApropriacao = oLote.CodApropriacao})
        Assert.Equal(#4/30/2031#, aLotes.Single().Data.Value)
    End Sub

End Class
