''' <summary>
''' BOUtil.SendMail delivers through the SMTP stand-in of stubs/Smtp (the host and port that the
''' program sets in BOUtil's mail fields), and BOUtil.EventMsg writes to the event log, Mono's
''' file-backed one (MONO_EVENTLOG_TYPE of stubs/start.sh).
''' </summary>
Public Class EmailTests

    ''' <summary>The message that the SMTP stand-in took with this subject, or Nothing.</summary>
    Private Shared Function Recebida(sAssunto As String) As String
        For Each sArquivo In IO.Directory.GetFiles(Environment.GetEnvironmentVariable("STUB_SMTP_DIR"), "*.eml")
            Dim sTexto = IO.File.ReadAllText(sArquivo)
            If sTexto.Contains(sAssunto) Then Return sTexto
        Next
        Return Nothing
    End Function

    ''' <summary>The texts of the entries that the source EVTADOR wrote with this id.</summary>
    Private Shared Function Eventos(nId As Integer) As List(Of String)
        Using evLog As New EventLog("Application")
            Return evLog.Entries.Cast(Of EventLogEntry).Where(Function(e) e.Source = BOUtil.EventSource AndAlso e.InstanceId = nId).Select(Function(e) e.Message).ToList()
        End Using
    End Function

    Private Shared Sub ComServidor(acao As Action)
        Dim sHost = BOUtil.MailSMTPHost, nPorta = BOUtil.MailSMTPPort, sRodape = BOUtil.MailRodape
        Try
            BOUtil.MailSMTPHost = "127.0.0.1"
            BOUtil.MailSMTPPort = CInt(Environment.GetEnvironmentVariable("STUB_SMTP_PORT"))
            acao()
        Finally
            BOUtil.MailSMTPHost = sHost
            BOUtil.MailSMTPPort = nPorta
            BOUtil.MailRodape = sRodape
        End Try
    End Sub

    <Fact>
    Public Sub SendMailEntregaAoServidorSMTP()
        Banco.Inicializa()
        ComServidor(
            Sub()
                BOUtil.MailRodape = "Rodape Email"
                Dim sAssunto = "Email " & Guid.NewGuid.ToString("N")
                Dim anexo As New BOUtil.ArquivoAnexo With {.Nome = "boletim.txt", .Conteudo = Text.Encoding.ASCII.GetBytes("conteudo")}
                Dim retorno = BOUtil.SendMail("central@saph.example", "medico@saph.example", "a@saph.example;;b@saph.example", "c@saph.example", sAssunto, "Corpo Email", {anexo}, True)
                Assert.True(retorno.Item1, retorno.Item2)

                Dim sTexto = Recebida(sAssunto)
                Assert.NotNull(sTexto)
                ' Every recipient, Bcc included, is on the envelope; ';' separates CC as ',' does.
                For Each sEmail In {"medico", "a", "b", "c"}
                    Assert.Contains(String.Format("X-Envelope-To: {0}@saph.example", sEmail), sTexto)
                Next
                Assert.Contains("X-Envelope-From: central@saph.example", sTexto)
                ' The footer follows the plain-text body after two line breaks; the attachment goes along.
                Assert.Contains("Corpo Email" & vbCrLf & vbCrLf & "Rodape Email", sTexto)
                Assert.Contains("boletim.txt", sTexto)
            End Sub)
    End Sub

    <Fact>
    Public Sub SendMailSemDestinatarioRegistraOErroNoEventLog()
        Banco.Inicializa()
        ComServidor(
            Sub()
                ' The overload with returnMessage gives the failure back.
                Dim retorno = BOUtil.SendMail("central@saph.example", "", "", "", "Email sem destino", "Corpo", Nothing, True)
                Assert.False(retorno.Item1)
                Assert.Contains("O destinatário do e-mail é um campo obrigatório!", retorno.Item2)

                ' The others only log it, under event id 35.
                Dim nAntes = Eventos(35).Count
                BOUtil.SendMail("central@saph.example", Nothing, "", "", "Email sem destino", "Corpo")
                Dim eventos35 = Eventos(35)
                Assert.Equal(nAntes + 1, eventos35.Count)
                Assert.StartsWith("SendMail Erro: O destinatário do e-mail é um campo obrigatório!", eventos35.Last())
            End Sub)
    End Sub

    <Fact>
    Public Sub EventMsgCortaMensagemLonga()
        Banco.Inicializa()
        Dim sMarca = "Email" & Guid.NewGuid.ToString("N")
        BOUtil.EventMsg(sMarca & New String("x"c, 40000), EventLogEntryType.Warning, BOUtil.eEventID.Indefinido)
        BOUtil.EventMsg(sMarca & New String("y"c, 20000), EventLogEntryType.Information, BOUtil.eEventID.Indefinido)
        Dim mensagens = Eventos(BOUtil.eEventID.Indefinido).Where(Function(m) m.Contains(sMarca)).ToList()
        ' Over 32000 characters only the first 5120 stay; up to 32000 the text is written whole.
        Assert.Equal(String.Format("Mensagem truncada em 5 Kb='{0}...'", (sMarca & New String("x"c, 40000)).Substring(0, 5120)), mensagens(0))
        Assert.Equal(sMarca.Length + 20000, mensagens(1).Length)
    End Sub

End Class
