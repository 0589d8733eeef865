Imports System.Net.Http
Imports System.Threading
Imports FirebaseAdmin
Imports SAPHPBO.Enumeradores

''' <summary>
''' An event pushed to the crew's phone through the FCM part of the HTTP stand-in, and the FCM credentials of
''' the apps; the cache of calls with open outsourced alerts, refreshed by its WinForms timer.
''' </summary>
Public Class AvisosTests

    Private Const SenhaFcm As String = "<FCM_CRYPTO_PASSWORD>"

    <Fact>
    Public Sub EventoEnviadoAoCelularDaEquipe()
        Banco.Inicializa()
        Dim desfaz = DefineParametro(eParametros.SAPHMovelFCMCredencial, eTiposValorParametro.TextoLongo, Cifra(SenhaFcm, CenarioOperacao.ContaServicoFcm()))
        Try
            Dim token = Guid.NewGuid().ToString("N")
            Dim equipe = NovaEquipe(token)
            Dim evento = NovoEvento(equipe, 2)
            Dim erros As New List(Of String)
            Dim notifier As New Notifier With {.CodEvento = evento.CodEvento.Value, .Equipe = equipe}
            AddHandler notifier.ErroEnvio, Sub(texto) erros.Add(texto)

            PreparaApp()
            notifier.Run_TRUE()

            ' A data message to the team's device, high priority for event 2, with nothing to confirm.
            Dim m = Espera(Function() CenarioOperacao.MensagensRecebidas(token).FirstOrDefault())
            Assert.Equal("", CStr(m("data")("msg")))
            Assert.Equal("high", CStr(m("android")("priority")))
            Assert.Empty(erros)

            ' A device that FCM no longer knows: the send fails and the event records the failure.
            Dim perdido = Guid.NewGuid().ToString("N")
            Using http As New HttpClient
                http.PostAsync(BaseHttp & "/fcm/_desregistra/" & perdido, New StringContent("")).Result.EnsureSuccessStatusCode()
            End Using
            Dim outro = NovoEvento(NovaEquipe(perdido), 5)
            PreparaApp()
            Dim notifier2 = New Notifier With {.CodEvento = outro.CodEvento.Value, .Equipe = outro.Equipe}
            notifier2.Run_TRUE()
            Dim falhou = Espera(Function()
                                    Dim e As New BOEvento
                                    e.Carrega(outro.CodEvento.Value)
                                    Return If(e.ErroRecebido = Integer.MaxValue, e, Nothing)
                                End Function)
            Assert.Equal(CInt(eMetodoEnvioSmartphone.Viva_Voz), falhou.MetodoEnvioSmartphone)
            Assert.NotNull(falhou.Confirmado)
            Assert.Empty(CenarioOperacao.MensagensRecebidas(perdido))
        Finally
            desfaz()
        End Try
    End Sub

    <Fact>
    Public Sub ConfirmacaoSoParaDespachoRedirecionamentoEstabelecimentoEAutorizacoesDeMissao()
        Assert.True(Notifier.NecessitaConfirmacao(eEventos.DecisaoCentral, eDecisoes.DespachoUsuario, Nothing))
        Assert.True(Notifier.NecessitaConfirmacao(eEventos.DecisaoCentral, eDecisoes.RedirecionaEquipe, Nothing))
        Assert.True(Notifier.NecessitaConfirmacao(eEventos.DirecionaAoEstabelecimento, eDecisoes.AutorizacaoEvento, Nothing))
        Assert.True(Notifier.NecessitaConfirmacao(eEventos.DecisaoCentral, eDecisoes.AutorizacaoEvento, eIncidenteLocais.CancelaMissao))
        Assert.False(Notifier.NecessitaConfirmacao(eEventos.DecisaoCentral, eDecisoes.AutorizacaoEvento, Nothing))
        Assert.False(Notifier.NecessitaConfirmacao(eEventos.NoLocal, eDecisoes.DespachoUsuario, Nothing))
    End Sub

    <Fact>
    Public Sub CredenciaisFcmDosAplicativos()
        Banco.Inicializa()
        Dim conta = CenarioOperacao.ContaServicoFcm()
        For Each caso In {(eParametros.APP192FCMCredencial, CType(New FCMHelperApp192("PC1"), FcmV1.IFcmHelper), "App192"),
                          (eParametros.PCRFCMCredencial, New FcmHelperPCR("PC1"), "PCR"),
                          (eParametros.SOSUnimedFCMCredencial, New FcmHelperSOSDaldaren("PC1"), "SOSDaldaren")}
            Dim helper = caso.Item2
            ' Not configured: its own message, not the decryption's.
            Assert.Equal("Credencial do FCM não configurada!", Assert.Throws(Of ApplicationException)(Function() helper.Credential).Message)
            Dim desfaz = DefineParametro(caso.Item1, eTiposValorParametro.TextoLongo, Cifra(SenhaFcm, conta))
            Try
                Assert.Equal(caso.Item3, helper.InstanceName)
                Assert.Equal(conta, helper.Credential)
                Assert.False(helper.IsProxyConfigured)
            Finally
                desfaz()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub CacheDeChamadosComAlertasAtivos()
        Banco.Inicializa()
        Dim chamado As Integer = New Random().Next(100000000, 999999999)
        Dim atualizacoes As Integer = 0
        Dim contaAtualizacoes As New AlertasAtivos.AlertasAtualizadosEventHandler(Sub(s, e) atualizacoes += 1)
        Dim alerta As New BOAlertaTerceirizada With {.CodChamado = chamado, .Datahora = Date.Now, .NaoPerturbar = False, .Status = eStatusAlertaTerceirizada.Aberto, .TipoAlerta = eTipoAlertaTerceirizada.TempoDeslocar}
        Dim silencioso As New BOAlertaTerceirizada With {.CodChamado = chamado + 1, .Datahora = Date.Now, .NaoPerturbar = True, .Status = eStatusAlertaTerceirizada.Aberto, .TipoAlerta = eTipoAlertaTerceirizada.TempoDeslocar}
        alerta.Salva()
        silencioso.Salva()
        Using tela As New Form
            AddHandler AlertasAtivos.AlertasAtualizados, contaAtualizacoes
            ' The requester's window, as a shown form has it (xunit may run this on any thread): Mono starts a WinForms
            ' timer only on a thread with a message queue, which its first window handle gives it, and the posts go to it.
            Dim janela = tela.Handle
            Dim contexto = SynchronizationContext.Current
            SynchronizationContext.SetSynchronizationContext(New ContextoDaJanela(tela))
            AlertasAtivos.AtivarCache(tela)
            Try
                ' The timer reloads the open alerts every 5 seconds, on the requester's thread.
                Assert.True(Aguarda(Function() AlertasAtivos.ChamadoPossuiAlertas(chamado)))
                Assert.False(AlertasAtivos.ChamadoPossuiAlertas(chamado + 1))
                Dim antes = atualizacoes
                Assert.True(antes > 0)

                alerta.Status = eStatusAlertaTerceirizada.Fechado
                alerta.Salva()
                Assert.True(Aguarda(Function() Not AlertasAtivos.ChamadoPossuiAlertas(chamado)))
                Assert.True(atualizacoes > antes)
            Finally
                AlertasAtivos.DesativarCache(tela)
                SynchronizationContext.SetSynchronizationContext(contexto)
                RemoveHandler AlertasAtivos.AlertasAtualizados, contaAtualizacoes
                alerta.Remove()
                silencioso.Remove()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' What .NET's WindowsFormsSynchronizationContext is for the requester's thread: a post (the timer's reload
    ''' finishing) runs on the window's thread. Mono's posts to the thread that used WinForms first.
    ''' </summary>
    Private Class ContextoDaJanela
        Inherits SynchronizationContext
        Private ReadOnly _janela As Control
        Public Sub New(janela As Control)
            _janela = janela
        End Sub
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            _janela.BeginInvoke(d, New Object() {state})
        End Sub
    End Class

    ''' <summary>Runs the thread's message loop until the condition holds, for at most 20 seconds.</summary>
    Private Shared Function Aguarda(condicao As Func(Of Boolean)) As Boolean
        Dim limite = Date.Now.AddSeconds(20)
        While Date.Now < limite
            Application.DoEvents()
            If condicao() Then Return True
            Thread.Sleep(50)
        End While
        Return False
    End Function

    Private Shared Function Espera(Of T As Class)(busca As Func(Of T)) As T
        Dim limite = Date.Now.AddSeconds(20)
        Dim achado As T = busca()
        While achado Is Nothing AndAlso Date.Now < limite
            Thread.Sleep(100)
            achado = busca()
        End While
        Assert.NotNull(achado)
        Return achado
    End Function

    Private Shared Function NovaEquipe(token As String) As BOEquipe
        ' The team's last answered event is another one, so confirming this event leaves the team as it is.
        Using conexao = DBControl.GetDBConnection(eDatabases.Producao),
              cmd As New SqlCommand("INSERT INTO EQUIPES (NOME, COD_TIPO_EQUIPE, COD_CENTRAL, COD_BASE, SITUACAO, MISSION_ID, COD_EVENTO, FCM_REGISTRATION_ID) VALUES (@NOME, 1, 1, 1, 3, 0, 0, @TOKEN) SELECT @@IDENTITY", conexao)
            cmd.Parameters.AddWithValue("@NOME", "Avisos " & token.Substring(0, 8))
            cmd.Parameters.AddWithValue("@TOKEN", token)
            Dim equipe As New BOEquipe
            Assert.True(equipe.Carrega(CInt(cmd.ExecuteScalar())))
            Return equipe
        End Using
    End Function

    Private Shared Function NovoEvento(equipe As BOEquipe, tipo As Integer) As BOEvento
        Dim evento As New BOEvento With {.CodEquipe = equipe.CodEquipe, .CodUsuario = 1, .Datahora = Date.Now, .Evento = tipo}
        evento.Salva()
        Return evento
    End Function

    ''' <summary>
    ''' FCM's host is fixed inside FirebaseAdmin: the app that Sender finds under the helper's name sends it to the
    ''' stand-in's /fcm (Sender deletes the app after each send).
    ''' </summary>
    Private Shared Sub PreparaApp()
        Dim helper As New FcmHelperSAPHMovel(My.Computer.Name)
        FirebaseApp.GetInstance(helper.InstanceName)?.Delete()
        CenarioOperacao.AppFcmNoStandIn(helper.InstanceName, helper.Credential)
    End Sub

End Class
