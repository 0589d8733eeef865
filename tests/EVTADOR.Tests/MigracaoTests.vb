''' <summary>
''' A closed call moves from Producao to the DataWarehouse; side data is archived.
''' </summary>
Public Class MigracaoTests

    ''' <summary>The stop flag that the service loop hands to the migrations and archivings (SOSTests' too); this one never stops.</summary>
    Friend Class Mestre
        Implements IInterromper
        ''' <summary>
        ''' Always False, so a migration or archiving given this flag runs through all its rows.
        ''' </summary>
        Public ReadOnly Property Parar As Boolean Implements IInterromper.Parar
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Saves a call already closed, started two hours ago and ended one hour ago, in the Encerrado
    ''' situation that Executa is asked to migrate.
    ''' </summary>
    Private Shared Function NovoChamado(sDescricao As String) As BOChamado
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = sDescricao, .HoraInicio = Now.AddHours(-2), .HoraFim = Now.AddHours(-1),
            .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Encerrado}
        oChamado.Salva()
        Return oChamado
    End Function

    ''' <summary>
    ''' Counts the rows of one table carrying this call's code in the chosen database; the code is
    ''' an Integer appended to the SQL text.
    ''' </summary>
    Private Shared Function Conta(sTabela As String, nCodChamado As Integer, oBase As eDatabases) As Integer
        Return DBControl.CarregaDT("SELECT COD_CHAMADO FROM " & sTabela & " WHERE COD_CHAMADO = " & nCodChamado, Nothing, oBase).Rows.Count
    End Function

    <Fact>
    Public Sub ExecutaLevaOChamadoEncerradoParaODataWarehouse()
        Banco.Inicializa()
        Dim oChamado As BOChamado = NovoChamado("Chamado Migracao")
        Dim nCod As Integer = oChamado.CodChamado.Value
        Dim oLocal As New BOLocal With {.CodChamado = nCod, .CodBairro = 1, .Endereco = "Rua Migracao", .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False}
        oLocal.Salva()
        ' The call is reloaded before its origin is pointed at the new place, and the warehouse
        ' copy must keep that origin.
        oChamado.Carrega(nCod)
        oChamado.CodOrigem = oLocal.CodLocal
        oChamado.Salva()
        Call New BOLigacao With {.CodChamado = nCod, .Classificacao = 1, .HoraInicio = Now.AddHours(-2), .Ramal = "4901", .Sentido = 1, .Telefone = "8133334949"}.Salva()
        Call New BOPaciente With {.CodChamado = nCod, .Nome = "Paciente Migracao", .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1}.Salva()
        Call New BOObservacao With {.CodChamado = nCod, .CodUsuario = 1, .Datahora = Now, .Obs = "Observação Migracao", .TipoObservacao = 0}.Salva()

        Dim oLogs As New List(Of Tuple(Of String, EventLogEntryType))
        ' Executa writes back through dHora, nQtd and nMax: after one success nQtd is 1, dHora is
        ' the call's start time, and nMax 1 counts down to zero, which is when Executa answers
        ' True.
        Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 1
        Dim bOk As Boolean = ManagerMigracaoChamadosWorker.Executa(nCod, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax)
        ' On failure the collected log messages become the assertion's text.
        Assert.True(bOk, String.Join(vbCrLf, oLogs.Select(Function(l) l.Item1)))
        Assert.Equal(1, nQtd)
        ' The "s" format compares the times to the second.
        Assert.Equal(oChamado.HoraInicio.Value.ToString("s"), dHora.ToString("s"))
        ' Each of the five tables must lose its row in Producao and hold exactly one in the
        ' DataWarehouse.
        For Each sTabela In {"CHAMADOS", "LIGACOES", "PACIENTES", "LOCAIS", "OBSERVACOES"}
            Assert.Equal(0, Conta(sTabela, nCod, eDatabases.Producao))
            Assert.Equal(1, Conta(sTabela, nCod, eDatabases.DataWarehouse))
        Next
        Dim oHistorico As New BOChamado
        ' Carrega is pointed at the DataWarehouse so the migrated call is read from there.
        Assert.True(oHistorico.Carrega(nCod, Nothing, eDatabases.DataWarehouse))
        Assert.Equal("Chamado Migracao", oHistorico.Descricao)
        Assert.Equal(oLocal.CodLocal, oHistorico.CodOrigem)
    End Sub

    <Fact>
    Public Sub EquipeDoLocalVaiParaODataWarehouse()
        Banco.Inicializa()
        Dim nCod As Integer = NovoChamado("Chamado Migracao com equipe").CodChamado.Value
        Dim oLocal As New BOLocal With {.CodChamado = nCod, .CodBairro = 1, .Endereco = "Rua Migracao Equipe", .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False}
        oLocal.Salva()
        ' The team comes from EquipesTests' helper; the place's team row is restricted to it.
        Dim oLocalEquipe As New BOLocalEquipe With {.CodLocal = oLocal.CodLocal, .CodEquipe = EquipesTests.NovaEquipe("Migracao Local").CodEquipe, .EquipeRestrita = True}
        oLocalEquipe.Salva()

        Dim oLogs As New List(Of Tuple(Of String, EventLogEntryType))
        Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 1
        Assert.True(ManagerMigracaoChamadosWorker.Executa(nCod, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax), String.Join(vbCrLf, oLogs.Select(Function(l) l.Item1)))
        ' The place's team row leaves production only with its copy in the warehouse.
        Assert.False(New BOLocalEquipe().Carrega(oLocalEquipe.CodLocalEquipe.Value))
        ' CurrentDB set to the DataWarehouse makes Carrega read the migrated copy.
        Dim oCopia As New BOLocalEquipe With {.CurrentDB = eDatabases.DataWarehouse}
        Assert.True(oCopia.Carrega(oLocalEquipe.CodLocalEquipe.Value))
        Assert.Equal(oLocalEquipe.CodEquipe, oCopia.CodEquipe)
    End Sub

    <Fact>
    Public Sub AlertaDeOutroLocalComONumeroDoEventoFicaNaProducao()
        Banco.Inicializa()
        Dim nCod As Integer = NovoChamado("Chamado Migracao com evento").CodChamado.Value
        Dim oLocal As New BOLocal With {.CodChamado = nCod, .CodBairro = 1, .Endereco = "Rua Migracao Evento", .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False}
        oLocal.Salva()
        ' A decision at this call's place, so the event below belongs to this call through the
        ' decision.
        Dim oDecisao As New BODecisao With {.CodLocal = oLocal.CodLocal, .CodUsuario = 1, .Datahora = Now, .Decisao = SAPHPBO.Enumeradores.eDecisoes.Transportar, .Medicalizado = False}
        oDecisao.Salva()
        Dim nEquipe As Integer? = EquipesTests.NovaEquipe("Migracao Evento").CodEquipe, oEvento As BOEvento
        ' Event codes and place codes are numbered apart and can coincide; a coincidence would
        ' make the alert below point at this call's own place, so events are saved until the codes
        ' differ.
        Do ' until the event's number is not this call's own place number
            oEvento = New BOEvento With {.CodEquipe = nEquipe, .CodDecisao = oDecisao.CodDecisao, .CodUsuario = 1, .Datahora = Now, .Evento = SAPHPBO.Enumeradores.eEventos.NoLocal}
            oEvento.Salva()
        Loop While oEvento.CodEvento = oLocal.CodLocal
        ' An alert of another call's place whose number is the event's number.
        Dim oAlerta As New BOAlertaCerca With {.CodChamado = NovoChamado("Chamado Migracao outro local").CodChamado, .CodLocal = oEvento.CodEvento, .TipoAlerta = eAlertasCerca.EquipeNoLocal,
                                               .Status = eAlertaCercaStatus.Aberto, .Datahora = Now, .Descricao = "Cerca outro local"}
        ' The alert belongs to another call and carries the event's code as its place code.
        oAlerta.Salva()

        Dim oLogs As New List(Of Tuple(Of String, EventLogEntryType))
        Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 1
        Assert.True(ManagerMigracaoChamadosWorker.Executa(nCod, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax), String.Join(vbCrLf, oLogs.Select(Function(l) l.Item1)))
        ' After this call is migrated, the other call's alert is still in Producao.
        Assert.True(New BOAlertaCerca().Carrega(oAlerta.CodAc.Value))
        oAlerta.Remove() ' its place number may be a later test's place
    End Sub

    <Fact>
    Public Sub ChamadoSemPacienteNaoLevaOTermoDoChamadoRecusadoAntes()
        Banco.Inicializa()
        ' A call with a patient's term, refused because its event is still its team's current event.
        Dim nRecusado As Integer = NovoChamado("Chamado Migracao recusado").CodChamado.Value
        Dim oLocal As New BOLocal With {.CodChamado = nRecusado, .CodBairro = 1, .Endereco = "Rua Migracao Recusada", .EquipesReservadas = False, .LeitoConfirmado = False, .Reagendavel = False, .Retornar = False}
        oLocal.Salva()
        Dim oPaciente As New BOPaciente With {.CodChamado = nRecusado, .Nome = "Paciente Migracao recusado", .IdentIgnorada = False, .Ordem = 1, .Sexo = "F", .Situacao = 1, .TipoCliente = 1}
        oPaciente.Salva()
        Dim oTermo As New BOTermoPaciente With {.CodPaciente = oPaciente.CodPaciente, .CodTermoBoletim = 1, .Datahora = Now}
        oTermo.Salva()
        Dim oDecisao As New BODecisao With {.CodLocal = oLocal.CodLocal, .CodPaciente = oPaciente.CodPaciente, .CodUsuario = 1, .Datahora = Now, .Decisao = SAPHPBO.Enumeradores.eDecisoes.Transportar, .Medicalizado = False}
        oDecisao.Salva()
        Dim oEquipe As BOEquipe = EquipesTests.NovaEquipe("Migracao Recusada")
        Dim oEvento As New BOEvento With {.CodEquipe = oEquipe.CodEquipe, .CodDecisao = oDecisao.CodDecisao, .CodUsuario = 1, .Datahora = Now, .Evento = SAPHPBO.Enumeradores.eEventos.NoLocal}
        oEvento.Salva()
        ' Making this event the team's current event is what keeps the call from migrating.
        oEquipe.CodEvento = oEvento.CodEvento
        oEquipe.Salva()

        Dim oLogs As New List(Of Tuple(Of String, EventLogEntryType))
        Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 1
        ' Refusal answers False and leaves exactly one log entry saying the call cannot be
        ' migrated.
        Assert.False(ManagerMigracaoChamadosWorker.Executa(nRecusado, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax))
        Assert.Contains("não pode ser migrado", oLogs.Single().Item1)
        ' The next call, with no patients, moves only its own rows.
        oLogs.Clear()
        ' The next call has no patients; migrating it must leave the refused call's term in
        ' Producao.
        Dim nCod As Integer = NovoChamado("Chamado Migracao sem paciente").CodChamado.Value
        Assert.True(ManagerMigracaoChamadosWorker.Executa(nCod, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax), String.Join(vbCrLf, oLogs.Select(Function(l) l.Item1)))
        Assert.True(New BOTermoPaciente().Carrega(oTermo.CodTermoPaciente.Value))
    End Sub

    <Fact>
    Public Sub ChamadoQueNaoCarregaFicaNoLogEOMaximoContaSoSucessos()
        Banco.Inicializa()
        Dim oLogs As New List(Of Tuple(Of String, EventLogEntryType))
        Dim dHora As DateTime, nQtd As Integer = 0, nMax As Integer = 2
        ' No call has code -49: Executa answers False, logs one Error entry naming the call, and
        ' leaves nMax at 2.
        Assert.False(ManagerMigracaoChamadosWorker.Executa(-49, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax))
        Assert.Equal(EventLogEntryType.Error, oLogs.Single().Item2)
        Assert.Contains("Não foi possível carregar o chamado -49", oLogs.Single().Item1)
        Assert.Equal(2, nMax)
        ' A success that leaves the maximum above zero migrates the call but answers False.
        Dim nCod As Integer = NovoChamado("Chamado Migracao sem filhos").CodChamado.Value
        ' With nMax 2 a success counts it down to 1 and nQtd up to 1, migrates the call, yet
        ' answers False because the maximum is still above zero.
        Assert.False(ManagerMigracaoChamadosWorker.Executa(nCod, False, eSituacaoChamado.Encerrado, oLogs, dHora, nQtd, nMax))
        Assert.Equal(1, nMax)
        Assert.Equal(1, nQtd)
        Assert.Equal(1, Conta("CHAMADOS", nCod, eDatabases.DataWarehouse))
    End Sub

    <Fact>
    Public Sub LigacaoDoAppSemChamadoELogDeGestaoVaoParaODataWarehouse()
        Banco.Inicializa()
        Dim oAntiga As New APP192.BOAPPLigacaoCompletada With {.Nome = "App Migracao antiga", .Telefone1 = "81999994901"}
        oAntiga.Insere()
        Dim oRecente As New APP192.BOAPPLigacaoCompletada With {.Nome = "App Migracao recente", .Telefone1 = "81999994902"}
        oRecente.Insere()
        ' Only app calls inserted more than a day ago are archived.
        DBControl.ExecuteSQL("UPDATE APP_LIGACOES_COMPLETADAS SET DATAHORA_INSERCAO = DATEADD(hour, -25, GETDATE()) WHERE COD_APP_LIGACAO_COMPLETADA = " & oAntiga.CodAPPLigacaoCompletada.Value, eDatabases.Producao)
        ' The log is dated 2023, and that year is passed to Carrega when it is read back from the
        ' DataWarehouse.
        Dim oLog As New SAPHGestao.BOSAPHGestaoLog With {.Login = "gestor.migracao", .Instalacao = "Migracao", .Datahora = New Date(2023, 5, 1, 10, 0, 0), .Operacao = SAPHGestao.eOperacoesGestao.LoginSucesso}
        oLog.Insere()

        ' Both archivings get a Mestre that never asks them to stop.
        APP192.BOAPPLigacaoCompletada.MigraLigacoesCompletadasSemChamado(New Mestre)
        SAPHGestao.BOSAPHGestaoLog.MigraLogs(New Mestre)

        Dim oLida As New APP192.BOAPPLigacaoCompletada With {.CurrentDB = eDatabases.DataWarehouse}
        Assert.True(oLida.Carrega(oAntiga.CodAPPLigacaoCompletada.Value))
        Assert.Equal("App Migracao antiga", oLida.Nome)
        Assert.False(New APP192.BOAPPLigacaoCompletada().Carrega(oAntiga.CodAPPLigacaoCompletada.Value))
        Assert.True(New APP192.BOAPPLigacaoCompletada().Carrega(oRecente.CodAPPLigacaoCompletada.Value))
        Dim oLogLido As New SAPHGestao.BOSAPHGestaoLog With {.CurrentDB = eDatabases.DataWarehouse}
        Assert.True(oLogLido.Carrega(oLog.CodGestaoLog.Value, 2023))
        Assert.Equal("gestor.migracao", oLogLido.Login)
        ' The archived log must also be gone from GESTAO_LOGS in Producao.
        Assert.Equal(0, DBControl.CarregaDT("SELECT COD_GESTAO_LOG FROM GESTAO_LOGS WHERE COD_GESTAO_LOG = " & oLog.CodGestaoLog.Value, Nothing).Rows.Count)
    End Sub

End Class
