Imports SAPHPBO.Enumeradores

''' <summary>
''' The referral of a regulated patient to a hospital, as the hospital sees it, and "vaga zero".
''' </summary>
Public Class EncaminhamentosTests

    ''' <summary>
    ''' Inserts an active hospital of type 1 and reads its code back by name. The name must be
    ''' unique in HOSPITAIS, since Rows(0) takes the first match.
    ''' </summary>
    Friend Shared Function NovoHospital(Nome As String) As Integer
        DBControl.ExecuteSQL($"INSERT INTO HOSPITAIS (NOME, TIPO_HOSPITAL, ATIVO) VALUES ('{Nome}', 1, 1)")
        Return CInt(DBControl.CarregaDT($"SELECT COD_HOSPITAL FROM HOSPITAIS WHERE NOME = '{Nome}'", Nothing).Rows(0)(0))
    End Function

    <Fact>
    Public Sub EncaminhamentoFicaVisivelParaOHospitalDeDestino()
        Banco.Inicializa()
        Dim CodHospital = NovoHospital("VagaZero Hospital")
        ' The support service and the central are inserted by SQL and read back by name. Their
        ' names come back later in the vaga zero list (SERVICOAPOIO) and in NomeCentral.
        DBControl.ExecuteSQL("INSERT INTO SERVICOS_APOIO (NOME) VALUES ('VagaZero Regulação')")
        Dim CodServico = CInt(DBControl.CarregaDT("SELECT COD_SERVICO FROM SERVICOS_APOIO WHERE NOME = 'VagaZero Regulação'", Nothing).Rows(0)(0))
        DBControl.ExecuteSQL("INSERT INTO CENTRAIS (NOME, ATIVO) VALUES ('VagaZero Central', 1)")
        Dim CodCentral = CInt(DBControl.CarregaDT("SELECT COD_CENTRAL FROM CENTRAIS WHERE NOME = 'VagaZero Central'", Nothing).Rows(0)(0))
        Dim oTipo As New BOTipoEquipe With {.Nome = "VagaZero USA", .Ativo = True}
        oTipo.Salva()
        ' The team is saved before the event because the event needs its CodEquipe. The team is
        ' then saved a second time with CodEvento once the event exists, so each side gets the
        ' other's code.
        Dim oEquipe As New BOEquipe With {.Nome = "VagaZero Equipe", .CodTipoEquipe = oTipo.CodTipoEquipe, .CodCentral = CodCentral, .CodBase = 1, .Situacao = eSituacaoEquipe.Inativa}
        oEquipe.Salva()
        ' This description and the team's names are what the referral reports later as Descricao,
        ' Equipe and TipoEquipe.
        Dim oEvento As New BOEvento With {.CodEquipe = oEquipe.CodEquipe, .CodUsuario = 2401, .Datahora = Now, .Evento = eEventos.Removendo, .Descricao = "VagaZero removendo"}
        oEvento.Salva()
        oEquipe.Carrega(oEquipe.CodEquipe.Value)
        oEquipe.CodEvento = oEvento.CodEvento
        oEquipe.Salva()

        ' The regulator sends the team's patient to the hospital with no bed ("vaga zero").
        Dim oChamado As New BOChamado With {.CodChamado = 24001, .CodServico = CodServico}
        Dim oPaciente As New BOPaciente With {.CodChamado = 24001, .CodPaciente = 24001, .Nome = "VagaZero Paciente", .Idade = 40, .Sexo = "F"}
        Dim oDecisao As New BODecisao With {.CodEquipe = oEquipe.CodEquipe, .CodHospitalDestino = CodHospital, .Gravidade = eGravidades.Media, .EmVagaZero = True}
        Dim Trans As Object = DBControl.CriaTransacao(eDatabases.Producao)
        BOEncaminhamento.GeraESalvaEncaminhamento(oChamado, oPaciente, oDecisao, Trans)
        DBControl.FinalizaTransacao(Trans, True)

        ' With all filters Nothing, CarregaDTTotalHospital gives one row per hospital. Select
        ' narrows it to this test's hospital, whose single referral yields QTDE 1.
        Dim oTotal = BOEncaminhamento.CarregaDTTotalHospital(Nothing, Nothing, Nothing).Select($"COD_HOSPITAL = {CodHospital}").Single
        Assert.Equal("VagaZero Hospital", oTotal("HOSPITAL"))
        Assert.Equal(1, oTotal("QTDE"))
        Dim oEncaminhamento As New BOEncaminhamento
        ' CarregaAK1 finds the referral by call and patient, here both 24001, and fills the joined
        ' names checked below.
        Assert.True(oEncaminhamento.CarregaAK1(24001, 24001))
        Assert.Equal("VagaZero Equipe", oEncaminhamento.Equipe)
        Assert.Equal("VagaZero USA", oEncaminhamento.TipoEquipe)
        Assert.Equal("VagaZero removendo", oEncaminhamento.Descricao)
        Assert.Equal(BOGravidades.Valor2Texto(eGravidades.Media), oEncaminhamento.Gravidade)
        Assert.Equal("VagaZero Central", oEncaminhamento.NomeCentral)
        Assert.Equal("0", oEncaminhamento.Removido)

        ' The vaga zero list is only checked once the EmVagaZero attribute is known to exist. The
        ' row is then picked by its CHAMADO text.
        Assert.True(BOEncaminhamento.VerificaExistenciaAtributoEmVagaZero())
        Dim oVagaZero = BOEncaminhamento.CarregaDTVagaZero().Select("CHAMADO = '24001'").Single
        Assert.Equal("VagaZero Paciente", oVagaZero("PACIENTE"))
        Assert.Equal("VagaZero Regulação", oVagaZero("SERVICOAPOIO"))
    End Sub

    ''' <summary>Inserts a row by SQL into a table (calls, patients, decisions) and gives its new code.</summary>
    Friend Shared Function Insere(Tabela As String, Chave As String, Colunas As String, Valores As String) As Integer
        ' The new code is read as MAX of the key column, so this relies on each insert receiving a
        ' key higher than all earlier ones.
        DBControl.ExecuteSQL($"INSERT INTO {Tabela} ({Colunas}) VALUES ({Valores})")
        Return CInt(DBControl.CarregaDT($"SELECT MAX({Chave}) FROM {Tabela}", Nothing).Rows(0)(0))
    End Function

    <Fact>
    Public Sub AtualizadorGeraOEncaminhamentoDeUmChamadoEmAndamento()
        Banco.Inicializa()
        Dim CodHospital = NovoHospital("Atualizador Hospital")
        Dim oEquipe = EquipesTests.NovaEquipe("Atualizador Equipe")
        Dim CodLocal = Insere("LOCAIS", "COD_LOCAL", "COD_HOSPITAL", "NULL")
        Dim CodChamado = Insere("CHAMADOS", "COD_CHAMADO", "COD_ORIGEM, MOTIVO", $"{CodLocal}, 1")
        Dim CodPaciente = Insere("PACIENTES", "COD_PACIENTE", "COD_CHAMADO, NOME, SEXO, IDADE", $"{CodChamado}, 'Atualizador Paciente', 'M', 30")
        Insere("DECISOES", "COD_DECISAO", "COD_PACIENTE, COD_EQUIPE, COD_HOSPITAL_DESTINO, DATAHORA, GRAVIDADE", $"{CodPaciente}, {oEquipe.CodEquipe}, {CodHospital}, GETDATE(), 4")
        Insere("ANDAMENTOS", "COD_ANDAMENTO", "COD_CHAMADO, SITUACAO, MOTIVO", $"{CodChamado}, 1, 1")

        ' The loop's first pass reads the call board and refreshes the call's referral.
        Dim oAtualizador As New EncaminhamentosAtualizador
        Dim oEncaminhamento As New BOEncaminhamento
        Try
            ' Iniciar runs the loop without blocking. The test polls every 200 ms for up to 20
            ' seconds until CarregaAK1 finds the referral. Parar in the Finally stops the loop
            ' even when the wait times out or an assertion throws.
            oAtualizador.Iniciar()
            Dim Limite = Now.AddSeconds(20)
            While Not oEncaminhamento.CarregaAK1(CodChamado, CodPaciente) AndAlso Now < Limite
                Threading.Thread.Sleep(200)
            End While
        Finally
            oAtualizador.Parar()
        End Try
        ' If the 20 seconds ran out, oEncaminhamento was never loaded and these checks fail.
        Assert.Equal("Atualizador Paciente", oEncaminhamento.NomePaciente)
        Assert.Equal(CodHospital, oEncaminhamento.CodHospitalDestino)
        Assert.Equal("Atualizador Hospital", oEncaminhamento.NomeHospitalDestino)
        Assert.Equal("Atualizador Equipe", oEncaminhamento.Equipe)
        Assert.Equal("SEVERA", oEncaminhamento.Gravidade)
    End Sub

    <Fact>
    Public Sub EncaminhamentoRemovidoSoSaiComALimpezaLigada()
        Banco.Inicializa()
        Dim CodHospital = NovoHospital("Limpeza Hospital")
        Dim oEquipe = EquipesTests.NovaEquipe("Limpeza Equipe")
        Dim CodLocal = Insere("LOCAIS", "COD_LOCAL", "COD_HOSPITAL", "NULL")
        Dim CodChamado = Insere("CHAMADOS", "COD_CHAMADO", "COD_ORIGEM, MOTIVO", $"{CodLocal}, 1")
        Dim CodPaciente = Insere("PACIENTES", "COD_PACIENTE", "COD_CHAMADO, NOME, SEXO, IDADE", $"{CodChamado}, 'Limpeza Paciente', 'F', 50")
        Insere("DECISOES", "COD_DECISAO", "COD_PACIENTE, COD_EQUIPE, COD_HOSPITAL_DESTINO, DATAHORA, GRAVIDADE", $"{CodPaciente}, {oEquipe.CodEquipe}, {CodHospital}, GETDATE(), 4")
        Insere("ANDAMENTOS", "COD_ANDAMENTO", "COD_CHAMADO, SITUACAO, MOTIVO", $"{CodChamado}, 1, 1")
        ' A first pass creates the referral from the inserted rows. The SQL update then marks it
        ' removed with REMOVIDO = '1'.
        BOEncaminhamento.AtualizaEncaminhamentos(New FiltroEncaminhamento With {.CodChamado = CodChamado}, True)
        DBControl.ExecuteSQL($"UPDATE ENCAMINHAMENTOS SET REMOVIDO = '1' WHERE COD_CHAMADO = {CodChamado}")

        ' With the cleanup off the removed referral stays; with it on it is deleted.
        BOEncaminhamento.AtualizaEncaminhamentos(New FiltroEncaminhamento With {.CodChamado = CodChamado}, False)
        Assert.True(New BOEncaminhamento().CarregaAK1(CodChamado, CodPaciente))
        ' Both passes use the same call filter, so only the second argument decides whether the
        ' removed referral is deleted.
        BOEncaminhamento.AtualizaEncaminhamentos(New FiltroEncaminhamento With {.CodChamado = CodChamado}, True)
        Assert.False(New BOEncaminhamento().CarregaAK1(CodChamado, CodPaciente))
    End Sub

End Class
