Imports System.IO

''' <summary>
''' Custom SQL queries (BOConsulta with its fragments and parameters) and the SQL template
''' assembler (SqlBuilder over QUERY and SLOTS).
''' </summary>
Public Class ConsultasTests

    Private Shared Function Trecho(nCod As Integer, sSql As String) As BOConsultaTrecho_ConsultaCustomizada
        Return New BOConsultaTrecho_ConsultaCustomizada With {.CodTrecho = nCod, .TrechoSQL = sSql}
    End Function

    Private Shared Function Parametro(sNome As String) As BOParametro_ConsultaCustomizada
        Return New BOParametro_ConsultaCustomizada With {.NomeParametro = sNome, .RotuloParametro = sNome,
            .CodTipoParametro = BOParametro_ConsultaCustomizada.eTipoParametro.Texto,
            .CodFormaParametro = BOParametro_ConsultaCustomizada.eFormaParametro.TextBox, .Obrigatorio = True}
    End Function

    <Fact>
    Public Sub ConsultaSalvaComTrechosEParametrosEExportada()
        Banco.Inicializa()
        Dim oConsulta As New BOConsulta With {.Nome = "Consultas Países", .Banco = eDatabases.Producao, .Ativo = True,
            .CodDireito = eDireitos.ConsultaChamadosViaWebService,
            .SQLBase = "SELECT NOME FROM PAISES WHERE 1 = 1 @1"}
        ' Saves the query with its fragments and parameters in one call. The first argument is
        ' Nothing in every call of this file.
        oConsulta.Salva(Nothing, New List(Of BOConsultaTrecho_ConsultaCustomizada) From {Trecho(1, "AND NOME LIKE @Nome")},
                        New List(Of BOParametro_ConsultaCustomizada) From {Parametro("Nome")})

        Dim oLida As New BOConsulta
        Assert.True(oLida.CarregaAK1("Consultas Países"))
        Assert.Equal("AND NOME LIKE @Nome", oLida.lstTrechos.Single().TrechoSQL)
        Assert.Equal("Nome", oLida.lstParametros.Single().NomeParametro)
        ' The parameter was built with no CodConsulta. This equality shows that Salva gives the
        ' children the code of the newly inserted query.
        Assert.Equal(oLida.CodConsulta, oLida.lstParametros.Single().CodConsulta)

        ' A query tied to a right is listed only for a user who holds it.
        Dim oFiltro As New FiltroConsulta With {.Nome = "Consultas Países"}
        ' Because CodDireito is set, an empty set of rights hides the query. A set holding that
        ' right returns exactly one match.
        Assert.Empty(oLida.CarregaArrayFiltrandoPorDireitos(New HashSet(Of Integer), oFiltro))
        Assert.Single(oLida.CarregaArrayFiltrandoPorDireitos(New HashSet(Of Integer) From {eDireitos.ConsultaChamadosViaWebService}, oFiltro))

        ' ExportaConsulta writes XML that DataSet.ReadXml splits into tables Consulta, Trechos and
        ' Parametros. Their columns carry the database column names read below.
        Dim sArquivo As String = Path.Combine(Path.GetTempPath(), "Consultas-consulta.xml")
        oLida.ExportaConsulta(sArquivo)
        Dim ds As New DataSet
        ds.ReadXml(sArquivo)
        Assert.Equal("SELECT NOME FROM PAISES WHERE 1 = 1 @1", ds.Tables("Consulta").Rows(0)("SQL_BASE"))
        Assert.Equal("AND NOME LIKE @Nome", ds.Tables("Trechos").Rows(0)("TRECHO_SQL"))
        Assert.Equal("Nome", ds.Tables("Parametros").Rows(0)("NOME_PARAMETRO"))
        File.Delete(sArquivo)

        ' Saved again with no fragments nor parameters, the query loses the ones it had.
        oLida.SQLBase = "SELECT NOME FROM PAISES"
        ' Passing empty lists, not Nothing, makes the second save replace the children. So both
        ' lists come back empty after reloading.
        oLida.Salva(Nothing, New List(Of BOConsultaTrecho_ConsultaCustomizada), New List(Of BOParametro_ConsultaCustomizada))
        Dim oRelida As New BOConsulta
        ' Reloads by code rather than by name, so both loaders are exercised on the same row.
        Assert.True(oRelida.Carrega(oLida.CodConsulta.Value))
        Assert.Equal("SELECT NOME FROM PAISES", oRelida.SQLBase)
        Assert.Empty(oRelida.lstTrechos)
        Assert.Empty(oRelida.lstParametros)
    End Sub

    <Fact>
    Public Sub ConsultaNovaSalvaSemListasEDepoisSoComTrechos()
        Banco.Inicializa()
        ' A new query saved as it is, with neither fragments nor parameters.
        Dim oConsulta As New BOConsulta With {.Nome = "Consultas Simples", .Banco = eDatabases.Producao, .Ativo = True,
            .SQLBase = "SELECT NOME FROM PAISES"}
        ' Salva with no arguments is accepted for a new query, and the row can be found by name
        ' afterwards.
        oConsulta.Salva()
        Dim oLida As New BOConsulta
        Assert.True(oLida.CarregaAK1("Consultas Simples"))

        ' Saved again with a fragment and no parameter list.
        oLida.SQLBase = "SELECT NOME FROM PAISES WHERE 1 = 1 @1"
        ' Only the fragment list is passed; the parameter list is left out. The fragment is still
        ' stored and read back.
        oLida.Salva(Nothing, New List(Of BOConsultaTrecho_ConsultaCustomizada) From {Trecho(1, "AND NOME <> ''")})
        Dim oRelida As New BOConsulta
        Assert.True(oRelida.CarregaAK1("Consultas Simples"))
        Assert.Equal("AND NOME <> ''", oRelida.lstTrechos.Single().TrechoSQL)
    End Sub

    <Fact>
    Public Sub ConsultaComPalavraProibidaOuReferenciaSemCadastroERecusada()
        Banco.Inicializa()
        Dim oConsulta As New BOConsulta With {.Nome = "Consultas Recusada", .Banco = eDatabases.Producao, .Ativo = True,
            .SQLBase = "SELECT NOME FROM PAISES; DELETE FROM PAISES @1 @2 @Codigo"}
        ' The SQL base holds DELETE, an "@2" with no fragment and an "@Codigo" with no parameter,
        ' and the fragment holds a lowercase update. All four problems are expected in a single
        ' exception's message, so checking goes on past the first failure.
        Dim ex = Assert.Throws(Of ApplicationException)(
            Sub() oConsulta.Salva(Nothing, New List(Of BOConsultaTrecho_ConsultaCustomizada) From {Trecho(1, "AND 1 = 1; update PAISES SET NOME = ''")},
                                  New List(Of BOParametro_ConsultaCustomizada)))
        Assert.Contains("A palavra reservada DELETE foi encontrada no SQL Base", ex.Message)
        ' The fragment wrote "update" in lowercase but the message names UPDATE. The keyword is
        ' matched regardless of case.
        Assert.Contains("A palavra reservada UPDATE foi encontrada no Trecho 1", ex.Message)
        Assert.Contains("Trecho @2 não encontrado", ex.Message)
        Assert.Contains("Parâmetro @Codigo não encontrado", ex.Message)
        ' The refused query must not have been written at all.
        Assert.False(New BOConsulta().CarregaAK1("Consultas Recusada"))
    End Sub

    <Fact>
    Public Sub SqlBuilderMontaASqlDaQueryComOsSlotsCujosParametrosTemValor()
        Banco.Inicializa()
        ' Query number 1 of query set 35; "S1" and "S2" in its SQL are the places where slots 1
        ' and 2 go.
        Dim oQuery As New BOQuery With {.Cod_Consulta_Customizada_BD = 35, .numero = 1, .sql = "SELECT * FROM X WHERE 1=1 S1 S2"}
        oQuery.Salva()
        ' Slot 1 depends on parameter 1 and slot 2 on parameter 2. The 'P1' in sqlpart is replaced
        ' by parameter 1's value.
        Call New BOSlot With {.codquery = oQuery.CodQuery, .numero = 1, .depends = "TP1", .sqlpart = "AND A='P1'"}.Salva()
        Call New BOSlot With {.codquery = oQuery.CodQuery, .numero = 2, .depends = "QP2", .sqlpart = "AND B='P2'"}.Salva()
        ' SelectMax gives the highest query number stored under 35, here the single query numbered
        ' 1.
        Assert.Equal(1, BOQuery.SelectMax(35))
        Assert.Equal(oQuery.sql, oQuery.CarregaDS(oQuery.CodQuery.Value).Tables(0).Rows(0)("SQL"))

        Dim ds As New DataSet
        ' GetSql reads tables by the names QUERY, SLOTS and PARAM, so each loaded table is renamed
        ' before being added.
        Dim dtQuery = BOQuery.CarregaDT(35)
        dtQuery.TableName = "QUERY"
        Dim dtSlots = BOSlot.CarregaDT(oQuery.CodQuery.Value)
        dtSlots.TableName = "SLOTS"
        Dim dtParam As New DataTable("PARAM")
        dtParam.Columns.Add("NUMERO", GetType(Integer))
        dtParam.Columns.Add("TIPO", GetType(Integer))
        dtParam.Columns.Add("VALOR", GetType(String))
        ' Parameter 1 holds a quote to check escaping. Parameter 2 is a single space, which counts
        ' as blank.
        dtParam.Rows.Add(1, eParamType.TypeString, "O'7")
        dtParam.Rows.Add(2, eParamType.TypeString, " ")
        ds.Tables.AddRange({dtQuery, dtSlots, dtParam})

        ' P2 is blank, so S2 drops out; the quote of P1 is doubled.
        Dim sSql As String = Nothing
        ' GetSql takes the query number and the DataSet, returns True on success and hands the SQL
        ' back through sSql.
        Assert.True(SqlBuilder.GetSql(1, ds, sSql))
        ' Trace: S1 becomes "AND A='O''7'" and S2 becomes nothing, leaving a trailing space.
        ' Whitespace is collapsed because the spacing left by the removed slot is not normalised.
        Assert.Equal("SELECT * FROM X WHERE 1=1 AND A='O''7' ", Text.RegularExpressions.Regex.Replace(sSql, "\s+", " "))
    End Sub

    <Fact>
    Public Sub QueryCarregadaPelaConsultaENumeroVemPreenchida()
        Banco.Inicializa()
        Dim oQuery As New BOQuery With {.Cod_Consulta_Customizada_BD = 36, .numero = 2, .sql = "SELECT 1"}
        oQuery.Salva()
        Dim oLida As New BOQuery
        ' CarregaAK1 finds a query by its query-set code plus its number, here 36 and 2.
        Assert.True(oLida.CarregaAK1(36, 2))
        Assert.Equal(oQuery.CodQuery, oLida.CodQuery)
        Assert.Equal("SELECT 1", oLida.sql)
        ' A slot is loaded the same way, by its query and number.
        Call New BOSlot With {.codquery = oQuery.CodQuery, .numero = 1, .depends = "TP1", .sqlpart = "AND A=1"}.Salva()
        Dim oSlot As New BOSlot
        ' A slot's alternate key is its query code plus its slot number.
        Assert.True(oSlot.CarregaAK1(oQuery.CodQuery.Value, 1))
        Assert.Equal("AND A=1", oSlot.sqlpart)
    End Sub

    <Fact>
    Public Sub QueriesDaConsultaEntramNaListaPeloNumero()
        Banco.Inicializa()
        Dim oQuery As New BOQuery With {.Cod_Consulta_Customizada_BD = 37, .numero = 3, .sql = "SELECT 1"}
        oQuery.Salva()
        Dim oLista As New ListBox
        ' CarregaLista fills the ListBox with SyleNia.ListItem items. Text is the query number and
        ' Value is CodQuery as text; Single assumes 37 has only this query.
        BOQuery.CarregaLista(oLista, 37)
        Assert.Equal("3", CType(oLista.Items.Cast(Of Object).Single(), SyleNia.ListItem).Text)
        Assert.Equal(oQuery.CodQuery.ToString, CType(oLista.Items(0), SyleNia.ListItem).Value)
    End Sub

    <Fact>
    Public Sub TodasAsQueriesEntramNaListaPeloNumero()
        Banco.Inicializa()
        Dim oQuery As New BOQuery With {.Cod_Consulta_Customizada_BD = 38, .numero = 4, .sql = "SELECT 1"}
        oQuery.Salva()
        Dim oLista As New ListBox
        ' CarregaListaAK1 lists the queries of every query set, so the item is found by its
        ' CodQuery instead of taken as the only one.
        BOQuery.CarregaListaAK1(oLista)
        Dim oItem = oLista.Items.Cast(Of SyleNia.ListItem).Single(Function(i) i.Value.ToString = oQuery.CodQuery.ToString)
        Assert.Equal("4", oItem.Text)
    End Sub

    <Fact>
    Public Sub GradeDaConsultaTrazAQuerySemNumeroNemTexto()
        Banco.Inicializa()
        ' DBQuery.Salva stores a missing number and text as NULL.
        DBQuery.Salva(New BOQuery With {.Cod_Consulta_Customizada_BD = 39})
        ' CarregaGrid returns its rows untyped; they are cast to List(Of BOQuery).
        Dim oLida = CType(New BOQuery().CarregaGrid(39), List(Of BOQuery)).Single()
        Assert.Null(oLida.numero)
        Assert.Null(oLida.sql)
        ' The lists of queries show it with no number.
        Dim oLista As New ListBox
        BOQuery.CarregaLista(oLista, 39)
        ' A NULL number is shown as empty text.
        Assert.Equal("", CType(oLista.Items.Cast(Of Object).Single(), SyleNia.ListItem).Text)
        ' The same ListBox is filled again without clearing, so Contains is used instead of
        ' Single.
        BOQuery.CarregaListaAK1(oLista)
        Assert.Contains(oLista.Items.Cast(Of SyleNia.ListItem), Function(i) i.Text = "")
    End Sub

End Class
