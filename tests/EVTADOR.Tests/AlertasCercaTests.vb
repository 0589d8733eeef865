''' <summary>
''' Geofence alerts of a team, seen, acknowledged and closed with a comment.
''' </summary>
Public Class AlertasCercaTests

    <Fact>
    Public Sub AlertaAbertoEEncerradoComComentario()
        ' The team is created fresh under the name "Cerca Equipe", the same text the consultation
        ' query below is given.
        Banco.Inicializa()
        Dim oEquipe = EquipesTests.NovaEquipe("Cerca Equipe")
        ' A team stopped for no reason: the alert keeps its team and drops the base and place codes.
        Dim oAlerta As New BOAlertaCerca With {.CodEquipe = oEquipe.CodEquipe, .CodBase = 1, .CodLocal = 5, .TipoAlerta = eAlertasCerca.EquipeParadaSemMotivo,
                                               .Status = eAlertaCercaStatus.Aberto, .Datahora = Now, .Descricao = "Cerca parada fora da base"}
        ' The asserts on the reloaded alert expect CodBase and CodLocal to be Nothing after this
        ' call and Salva have run, in that order.
        oAlerta.AjustaChaves()
        oAlerta.Salva()
        ' Single fails unless the query returns exactly one row. That row's COD_AC must be the key
        ' that Salva gave the alert.
        Dim oConsulta = BOAlertaCerca.CarregaDTConsulta(New FiltroAlertaCerca, "Cerca Equipe").Rows.Cast(Of DataRow).Single
        Assert.Equal(oAlerta.CodAc, oConsulta("COD_AC"))
        Assert.Equal(eAlertaCercaStatus.Aberto, CType(oConsulta("STATUS"), eAlertaCercaStatus))

        Dim oAberto As New BOAlertaCerca
        ' A new object reads the stored row. Carrega returns True when the key exists, and an open
        ' alert reads as Ativo.
        Assert.True(oAberto.Carrega(oAlerta.CodAc.Value))
        Assert.True(oAberto.Ativo)
        Assert.Null(oAberto.CodBase)
        Assert.Null(oAberto.CodLocal)
        ' User 2301 first records acknowledgement and then closes the alert with a comment. Both
        ' are checked on the reloaded copy below.
        BOAlertaCercaUsuario.RegistraCiencia(oAberto.CodAc.Value, 2301)
        oAberto.Encerra("Cerca equipe abastecendo", 2301)

        Dim oEncerrado As New BOAlertaCerca
        Assert.True(oEncerrado.Carrega(oAlerta.CodAc.Value))
        Assert.Equal(eAlertaCercaStatus.Encerrado, CType(oEncerrado.Status, eAlertaCercaStatus))
        ' Closing turns Ativo False and the status to Encerrado. It stores one comment with its
        ' user, and the acknowledgement row keeps a DatahoraCiencia.
        Assert.False(oEncerrado.Ativo)
        Dim oComentario = BOAlertaCercaComentario.CarregaArray(New List(Of Integer) From {oAlerta.CodAc.Value}).Single
        Assert.Equal("Cerca equipe abastecendo", oComentario.Comentario)
        Assert.Equal(2301, oComentario.CodUsuario)
        Assert.NotNull(BOAlertaCercaUsuario.CarregaArray(New List(Of Integer) From {oAlerta.CodAc.Value}).Single.DatahoraCiencia)
    End Sub

End Class
