Imports SAPHPBO.Enumeradores

''' <summary>
''' E24: the referral of a regulated patient to a hospital, as the hospital sees it, and "vaga zero".
''' </summary>
Public Class EncaminhamentosTests

    Friend Shared Function NovoHospital(Nome As String) As Integer
        DBControl.ExecuteSQL($"INSERT INTO HOSPITAIS (NOME, TIPO_HOSPITAL, ATIVO) VALUES ('{Nome}', 1, 1)")
        Return CInt(DBControl.CarregaDT($"SELECT COD_HOSPITAL FROM HOSPITAIS WHERE NOME = '{Nome}'", Nothing).Rows(0)(0))
    End Function

    <Fact>
    Public Sub EncaminhamentoFicaVisivelParaOHospitalDeDestino()
        Banco.Inicializa()
        Dim CodHospital = NovoHospital("E24 Hospital")
        DBControl.ExecuteSQL("INSERT INTO SERVICOS_APOIO (NOME) VALUES ('E24 Regulação')")
        Dim CodServico = CInt(DBControl.CarregaDT("SELECT COD_SERVICO FROM SERVICOS_APOIO WHERE NOME = 'E24 Regulação'", Nothing).Rows(0)(0))
        DBControl.ExecuteSQL("INSERT INTO CENTRAIS (NOME, ATIVO) VALUES ('E24 Central', 1)")
        Dim CodCentral = CInt(DBControl.CarregaDT("SELECT COD_CENTRAL FROM CENTRAIS WHERE NOME = 'E24 Central'", Nothing).Rows(0)(0))
        Dim oTipo As New BOTipoEquipe With {.Nome = "E24 USA", .Ativo = True}
        oTipo.Salva()
        Dim oEquipe As New BOEquipe With {.Nome = "E24 Equipe", .CodTipoEquipe = oTipo.CodTipoEquipe, .CodCentral = CodCentral, .CodBase = 1, .Situacao = eSituacaoEquipe.Inativa}
        oEquipe.Salva()
        Dim oEvento As New BOEvento With {.CodEquipe = oEquipe.CodEquipe, .CodUsuario = 2401, .Datahora = Now, .Evento = eEventos.Removendo, .Descricao = "E24 removendo"}
        oEvento.Salva()
        oEquipe.Carrega(oEquipe.CodEquipe.Value)
        oEquipe.CodEvento = oEvento.CodEvento
        oEquipe.Salva()

        ' The regulator sends the team's patient to the hospital with no bed ("vaga zero").
        Dim oChamado As New BOChamado With {.CodChamado = 24001, .CodServico = CodServico}
        Dim oPaciente As New BOPaciente With {.CodChamado = 24001, .CodPaciente = 24001, .Nome = "E24 Paciente", .Idade = 40, .Sexo = "F"}
        Dim oDecisao As New BODecisao With {.CodEquipe = oEquipe.CodEquipe, .CodHospitalDestino = CodHospital, .Gravidade = eGravidades.Media, .EmVagaZero = True}
        Dim Trans As Object = DBControl.CriaTransacao(eDatabases.Producao)
        BOEncaminhamento.GeraESalvaEncaminhamento(oChamado, oPaciente, oDecisao, Trans)
        DBControl.FinalizaTransacao(Trans, True)

        Dim oTotal = BOEncaminhamento.CarregaDTTotalHospital(Nothing, Nothing, Nothing).Select($"COD_HOSPITAL = {CodHospital}").Single
        Assert.Equal("E24 Hospital", oTotal("HOSPITAL"))
        Assert.Equal(1, oTotal("QTDE"))
        Dim oEncaminhamento As New BOEncaminhamento
        Assert.True(oEncaminhamento.CarregaAK1(24001, 24001))
        Assert.Equal("E24 Equipe", oEncaminhamento.Equipe)
        Assert.Equal("E24 USA", oEncaminhamento.TipoEquipe)
        Assert.Equal("E24 removendo", oEncaminhamento.Descricao)
        Assert.Equal(BOGravidades.Valor2Texto(eGravidades.Media), oEncaminhamento.Gravidade)
        Assert.Equal("E24 Central", oEncaminhamento.NomeCentral)
        Assert.Equal("0", oEncaminhamento.Removido)

        Assert.True(BOEncaminhamento.VerificaExistenciaAtributoEmVagaZero())
        Dim oVagaZero = BOEncaminhamento.CarregaDTVagaZero().Select("CHAMADO = '24001'").Single
        Assert.Equal("E24 Paciente", oVagaZero("PACIENTE"))
        Assert.Equal("E24 Regulação", oVagaZero("SERVICOAPOIO"))
    End Sub

End Class
