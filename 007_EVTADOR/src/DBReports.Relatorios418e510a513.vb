' Builds and runs SQL Server queries for five reports: decision counts (418) and response-time
' averages (510 to 513), each returning a DataTable. Each method follows the same path. It gets a
' connection from DBControl and assembles SQL text in a StringBuilder in a fixed order: SELECT,
' FROM and joins, base WHERE, the conditions that MontaFiltrosSAPHReports adds to the same builder
' and SqlCommand, then GROUP BY and ORDER BY. It then fills the table with a SqlDataAdapter and
' releases the connection before returning or rethrowing. Filtro.TipoDadosConsulta picks a grouped
' summary (Código, Descrição, Valor, plus Missões for the time reports) or a row-per-record
' listing ordered by call start time. The time reports share ClausulaFrom and
' ClausulaSelectRawData for their FROM and raw columns.
Imports System.Data.SqlClient
Imports TeldeRex
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class DBReports

#Region "DECISÕES"

    ''' <summary>
    ''' Relatório número 418
    ''' </summary>
    ''' <param name="Filtro">Filtro com atributos para consulta</param>
    ''' <param name="oRelatorio">Relatório cadastrado no sistema</param>
    ''' <returns></returns>
    Public Shared Function CarregaDTReport418(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        ' oCn stays Nothing if GetDBConnection throws, and the method then exits at once, so
        ' ReleaseDBConnection below only ever receives a connection that was actually returned.
        Dim oCn As SqlConnection = Nothing
        Dim Sql As StringBuilder
        ' Holds a failure from building or running the query so the connection can be released
        ' before it is rethrown; it stays Nothing on success.
        Dim ExcErro As ApplicationException = Nothing
        Dim possuiClientePrivado As Boolean = False
        Dim dt As New DataTable

        Try
            ' A connection failure is wrapped in a localized ApplicationException with the
            ' original as inner exception and thrown immediately, before any SQL is built.
            oCn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand
                Sql = New StringBuilder

                ' The command's time limit is taken from the connection's ConnectionTimeout, in
                ' seconds, so both waits have the same length.
                cmd.CommandTimeout = oCn.ConnectionTimeout

                ' Dados builds a grouped summary wrapped in derived table X; any other value
                ' builds the detailed listing. Both share the FROM and WHERE text appended after
                ' this If.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    'Montagem da Query para o Report
                    Sql.Append(" SELECT  CODIGO as ""Código"", ")

                    ' No client-type code (Nothing, zero or negative) groups by client type, a
                    ' positive code groups by client; OrElse keeps the comparison from running on
                    ' Nothing. The same test is repeated at the inner SELECT and at GROUP BY, and
                    ' all three must stay in step or the outer columns won't match the inner ones.
                    If Filtro.TipoClienteCod Is Nothing OrElse Filtro.TipoClienteCod <= 0 Then
                        ' Patients with no client type reach this level with CODIGO 0 from the
                        ' ISNULL in the inner SELECT, so they fall to ELSE and read 'sem
                        ' registro'.
                        Sql.Append(" CASE WHEN CODIGO is not null and CODIGO > 0 THEN (select Nome from TIPOS_CLIENTES WITH (NOLOCK) where COD_TIPO_CL = CODIGO)  ")
                        Sql.Append(" ELSE 'sem registro' END AS ""Descrição"", ")
                    Else
                        Sql.Append(" NOME_CLIENTE AS ""Descrição"", ")
                    End If

                    ' Opens derived table X, closed by ") AS X" in the GROUP BY branch at the end,
                    ' so all FROM, WHERE and filter text appended in between lies inside it.
                    Sql.Append(" ""Valor"" FROM (")

                    If Filtro.TipoClienteCod Is Nothing OrElse Filtro.TipoClienteCod <= 0 Then
                        Sql.Append(" SELECT  ISNULL(TC.COD_TIPO_CL, 0) as CODIGO, ")
                    Else
                        ' The client name is taken with TOP 1 from any PACIENTES row for the same
                        ' client, so the subquery depends only on the grouped P.COD_CLIENTE.
                        Sql.Append(" SELECT  ISNULL(P.COD_CLIENTE, 0) as CODIGO,  (SELECT TOP 1 P2.NOME_CLIENTE FROM PACIENTES P2 WHERE P2.COD_CLIENTE = P.COD_CLIENTE) AS NOME_CLIENTE,  ")
                    End If

                    ' Each counted row is a patient–decision pair passing the joins and filters,
                    ' so a patient with two qualifying decisions adds 2 to its group.
                    Sql.Append(" COUNT(*) AS Valor	")

                Else
                    ' TOP 1000000 caps the number of rows the listing can return.
                    Sql.Append(" SELECT TOP 1000000  ")
                    ' Style 103 renders the date as dd/mm/yyyy; style 14 on the next line renders
                    ' hh:mi:ss:mmm and varchar(5) keeps only hh:mi, e.g. 14:07.
                    Sql.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    Sql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    Sql.Append(" , CH.COD_CHAMADO AS ""Chamado""  ")
                    Sql.Append(" , P.COD_CLIENTE as ""Cod Operadora"" ")
                    Sql.Append(" , TC.NOME AS ""Tipo Cliente"" ")
                    Sql.Append(" , case ")
                    ' The client name is shown only for client types flagged PJ = 1; other types,
                    ' and patients with no client type (TC is a LEFT JOIN, so PJ is NULL), get an
                    ' empty string.
                    Sql.Append("   when TC.PJ = 1 then P.NOME_CLIENTE ")
                    Sql.Append("   else '' end as Cliente ")
                    Sql.Append(" , P.NOME AS ""Paciente"" ")
                    Sql.Append(" , P.IDADE as ""Idade"" ")
                    Sql.Append(" , P.MESES as ""Meses"" ")
                    ' GRAVIDADE and DECISAO codes become fixed labels here; any code not listed
                    ' falls to the ELSE label, so a new code needs its own WHEN.
                    Sql.Append(" , CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
                    Sql.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS ""Gravidade""  ")
                    Sql.Append(" , CASE D.DECISAO   ")
                    Sql.Append("   WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    Sql.Append("   WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    Sql.Append("   WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    Sql.Append("   WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    Sql.Append("   WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    Sql.Append("   WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    Sql.Append("   ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"" ")

                    ' A neighbourhood can join to several regions, and TOP 1 keeps one of them;
                    ' ISNULL turns a missing region into an empty string.
                    Sql.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    Sql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    Sql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    Sql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    Sql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"" ")

                    ' The city and neighbourhood lookups both key on L.COD_BAIRRO from the LOCAIS
                    ' join below, and ISNULL gives an empty string when nothing matches.
                    Sql.Append(" , ISNULL((SELECT  C.NOME ")
                    Sql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    Sql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    Sql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"" ")
                    Sql.Append(" , ISNULL((SELECT  B.NOME ")
                    Sql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    Sql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"" ")

                    ' Origin and destination hospitals come from the call's COD_ORIGEM and
                    ' COD_DESTINO locations. A location with no hospital reads 'Não registrado',
                    ' while a code with no LOCAIS row leaves the column NULL.
                    Sql.Append(" , (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"" ")

                    Sql.Append(" , (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"" ")
                    Sql.Append(" , (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"" ")
                    ' MT comes from a LEFT JOIN, so decisions without a transport reason still
                    ' appear, labelled 'Não Registrado'.
                    Sql.Append(" , ISNULL(MT.NOME, 'Não Registrado') AS ""Motivo"" ")
                End If

                ' From here the FROM and WHERE text serves both modes; in Dados mode it sits
                ' inside derived table X.
                Sql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' The NOT IN drops every decision of a patient who has any decision with
                ' TIPO_DECISAO 2 and DECISAO 9, not only that one decision row.
                Sql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT IN  ")
                Sql.Append("         (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")
                ' Inner joins drop patients without a decision or a call; the three LEFT JOINs
                ' below keep rows whose transport type, transport reason or client type is
                ' missing.
                Sql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                Sql.Append(" LEFT OUTER JOIN TIPOS_TRANSPORTE TT WITH (NOLOCK) ON TT.COD_TPTRAN = D.COD_TPTRAN  ")
                Sql.Append(" LEFT OUTER JOIN MOTIVOS_TRANSPORTE MT WITH (NOLOCK) ON MT.COD_MOTRAN  = D.COD_MOTIVO_TRANSPORTE  ")
                Sql.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC WITH (NOLOCK) ON TC.COD_TIPO_CL = P.TIPO_CLIENTE ")

                ' This inner join drops calls whose COD_ORIGEM has no LOCAIS row; L feeds the
                ' region, city and neighbourhood subqueries of the listing.
                Sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem  	")

                ' Only calls with MOTIVO 2 enter report 418; the time reports below take MOTIVO 0
                ' or 1 instead.
                Sql.Append(" WHERE (CH.MOTIVO = 2) ")

                'Se a regulação mandou um paciente para o APH, tem que aparecer no relatório
                Sql.Append(" AND D.DECISAO = 1 ")

                ' Set just before the call, so MontaFiltrosSAPHReports always receives True from
                ' this report.
                possuiClientePrivado = True

                ' Receives both the builder and the command, so the conditions it appends land
                ' after the base WHERE and before GROUP BY or ORDER BY; it must run after the
                ' WHERE is opened and before grouping text is added.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, Sql, cmd, possuiClientePrivado)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If Filtro.TipoClienteCod Is Nothing OrElse Filtro.TipoClienteCod <= 0 Then
                        ' Must match the CODIGO expression chosen in the inner SELECT. Grouping by
                        ' TC.COD_TIPO_CL puts all patients without a client type into one group,
                        ' which ISNULL then shows as 0.
                        Sql.Append(" GROUP BY TC.COD_TIPO_CL) AS X ")
                    Else
                        Sql.Append(" GROUP BY P.COD_CLIENTE) AS X ")
                    End If

                    ' Column 3 is "Valor", so the group with the largest count comes first.
                    Sql.Append(" ORDER BY 3 DESC ")
                Else
                    Sql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                ' The text is assigned only once it is complete, after filters and ordering have
                ' been appended.
                cmd.CommandText = Sql.ToString
                cmd.Connection = oCn
                dt = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                ' Fill runs the command and loads the result set into dt; a query matching nothing
                ' returns an empty table, not Nothing.
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ' Any failure while building or running the query is stored rather than thrown, so the
            ' release below still runs; the localized message wraps the original exception.
            ExcErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Reached on both success and query failure, since the Catch above does not leave the
        ' method.
        DBControl.ReleaseDBConnection(oCn)

        ' Either the stored exception is rethrown after the release or the filled table is
        ' returned.
        If Not ExcErro Is Nothing Then
            Throw ExcErro
        Else
            Return dt
        End If
    End Function

#End Region

#Region "TEMPOS"

    ''' <summary>
    ''' Relatório 510 - TEMPOS ACIONAMENTO
    ''' </summary>
    ''' <param name="Filtro">Filtro informado na tela de relatórios</param>
    ''' <param name="oRelatorio">Tipo de rerlatório selecionado</param>
    ''' <returns></returns>
    Public Shared Function CarregaDTReport510(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCn As SqlConnection = Nothing
        Dim Sql As StringBuilder
        Dim ExcErro As ApplicationException = Nothing
        Dim possuiClientePrivado As Boolean = False
        Dim dt As New DataTable
        Dim whereEquipe As String = String.Empty

        ' Same connection, error capture and release flow as report 418.
        Try
            oCn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand
                Sql = New StringBuilder
                'se for tabela, agrupa por cod_equipe e nome
                'se for decisão, nao agrupa
                cmd.CommandTimeout = oCn.ConnectionTimeout

                ' Summary mode groups by team type when the report has ConsultaPorFiltroTipoEquipe
                ' set, otherwise by team; the D1, E and TE aliases used here are expected from the
                ' FROM text that ClausulaFrom appends below.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        Sql.Append(" SELECT  TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")
                        ' SUM and COUNT both skip NULL times, so a NULL is left out of the average:
                        ' 60, 120 and NULL give 180 / 2 = 90, and a group of NULL times only gives
                        ' NULL. If the column is an
                        ' integer type, the division also truncates before ROUND, e.g. 7 / 2 = 3.
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_ACIONAMENTO) / NULLIF(COUNT(D1.TEMPO_ACIONAMENTO), 0)), 0) AS INT) AS ""Valor"" ")
                        ' Counts the group's rows with a non-null code, including rows whose time
                        ' is NULL, so it can exceed the number of times averaged: with times 60,
                        ' 120 and NULL, Missões is 3 while Valor is 90.
                        Sql.Append("  , COUNT(TE.COD_TIPO_EQUIPE) AS ""Missões"" ")
                    Else
                        Sql.Append(" SELECT  E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_ACIONAMENTO) / NULLIF(COUNT(D1.TEMPO_ACIONAMENTO), 0)), 0) AS INT) AS ""Valor"" ")
                        Sql.Append("  , COUNT(E.COD_EQUIPE) AS ""Missões"" ")
                    End If

                Else
                    'metodo utilizado para obtenção das informações de tempo
                    Dim Parametros As New DBReports.ParametrosRelatorio With {
                        .RelatorioSelecionado = oRelatorio,
                        .Filtro = Filtro
                    }
                    ' ClausulaSelectRawData receives both the report and the filter, so the raw
                    ' columns may depend on either.
                    Sql.Append(DBReports.ClausulaSelectRawData(Parametros))
                End If

                'clausula FROM do relatorio
                Dim ParametrosFrom As New DBReports.ParametrosRelatorio With {
                    .RelatorioSelecionado = oRelatorio
                }

                ' Only the report is passed here, so the joins depend on oRelatorio and not on
                ' Filtro; both modes use this same FROM text.
                Sql.Append(DBReports.ClausulaFrom(ParametrosFrom))

                ' Calls whose COD_ORIGEM has no LOCAIS row are dropped by this inner join.
                Sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")

                ' Time reports take calls with MOTIVO 0 or 1, unlike report 418's MOTIVO 2.
                Sql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                possuiClientePrivado = True

                ' Its conditions go after the base WHERE and before the GROUP BY below.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, Sql, cmd, possuiClientePrivado)

                'se for tabela, agrupa por cod_equipe e nome

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        ' Must match the SELECT branch above, so changing one
                        ' ConsultaPorFiltroTipoEquipe branch needs the other. ORDER BY 2 sorts
                        ' team types by Descrição, while the team branch's ORDER BY 3 sorts by the
                        ' average.
                        Sql.Append("GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME	")
                        Sql.Append(" ORDER BY 2 DESC	")
                    Else
                        Sql.Append(" GROUP BY E.COD_EQUIPE, E.NOME ")
                        Sql.Append("  ORDER BY 3 DESC	")
                    End If
                Else
                    ' Raw rows are listed in call start order.
                    Sql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = Sql.ToString
                cmd.Connection = oCn
                dt = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ' Stored so the connection is released before the error reaches the caller.
            ExcErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oCn)

        If Not ExcErro Is Nothing Then
            Throw ExcErro
        Else
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Relatório 511 - TEMPOS PARTIDA
    ''' </summary>
    ''' <param name="Filtro">Filtro informado na tela de relatórios</param>
    ''' <param name="oRelatorio">Tipo de rerlatório selecionado</param>
    ''' <returns></returns>
    Public Shared Function CarregaDTReport511(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCn As SqlConnection = Nothing
        Dim Sql As StringBuilder
        Dim ExcErro As ApplicationException = Nothing
        Dim possuiClientePrivado As Boolean = False
        Dim dt As New DataTable
        Dim whereEquipe As String = String.Empty

        Try
            oCn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand
                Sql = New StringBuilder
                'se for tabela, agrupa por cod_equipe e nome
                'se for decisão, nao agrupa
                cmd.CommandTimeout = oCn.ConnectionTimeout

                ' Follows report 510 step for step, with TEMPO_PARTIDA as the averaged column.
                ' Each method holds its own copy of the SQL text, so a change to the shared join,
                ' filter or ordering text in one of 510, 511 and 512 is not picked up by the
                ' others.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        Sql.Append(" SELECT  TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")
                        ' Same shape as report 510; only the averaged column differs, and the same
                        ' NULL and truncation rules apply.
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_PARTIDA) / NULLIF(COUNT(D1.TEMPO_PARTIDA), 0)), 0) AS INT) AS ""Valor"" ")
                        Sql.Append("  , COUNT(TE.COD_TIPO_EQUIPE) AS ""Missões"" ")
                    Else
                        Sql.Append(" SELECT  E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_PARTIDA) / NULLIF(COUNT(D1.TEMPO_PARTIDA), 0)), 0) AS INT) AS ""Valor"" ")
                        ' Counts rows with a non-null team code, so rows with a NULL TEMPO_PARTIDA
                        ' still add to Missões while being left out of Valor.
                        Sql.Append("  , COUNT(E.COD_EQUIPE) AS ""Missões"" ")
                    End If

                Else
                    'metodo utilizado para obtenção das informações de tempo
                    Dim Parametros As New DBReports.ParametrosRelatorio With {
                        .RelatorioSelecionado = oRelatorio,
                        .Filtro = Filtro
                    }
                    Sql.Append(DBReports.ClausulaSelectRawData(Parametros))
                End If

                'clausula FROM do relatorio
                Dim ParametrosFrom As New DBReports.ParametrosRelatorio With {
                    .RelatorioSelecionado = oRelatorio
                }

                ' Same FROM text as reports 510 and 512, chosen from oRelatorio alone.
                Sql.Append(DBReports.ClausulaFrom(ParametrosFrom))

                Sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")

                Sql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                possuiClientePrivado = True

                ' Filters are appended after the MOTIVO condition and before grouping.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, Sql, cmd, possuiClientePrivado)

                'se for tabela, agrupa por cod_equipe e nome

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        Sql.Append("GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME ")
                        Sql.Append(" ORDER BY 2 DESC	")
                    Else
                        Sql.Append(" GROUP BY E.COD_EQUIPE, E.NOME ")
                        ' Column 3 is the average, so the team with the highest mean time comes
                        ' first.
                        Sql.Append("  ORDER BY 3 DESC	")
                    End If
                Else
                    Sql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = Sql.ToString
                cmd.Connection = oCn
                dt = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ExcErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Released whether or not the query failed.
        DBControl.ReleaseDBConnection(oCn)

        If Not ExcErro Is Nothing Then
            Throw ExcErro
        Else
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Relatório 512 - TEMPO RESPOSTA
    ''' </summary>
    ''' <param name="Filtro">Filtro informado na tela de relatórios</param>
    ''' <param name="oRelatorio">Tipo de rerlatório selecionado</param>
    ''' <returns></returns>
    Public Shared Function CarregaDTReport512(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCn As SqlConnection = Nothing
        Dim Sql As StringBuilder
        Dim ExcErro As ApplicationException = Nothing
        Dim possuiClientePrivado As Boolean = False
        Dim dt As New DataTable
        Dim whereEquipe As String = String.Empty

        Try
            oCn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand
                Sql = New StringBuilder
                'se for tabela, agrupa por cod_equipe e nome
                'se for decisão, nao agrupa
                cmd.CommandTimeout = oCn.ConnectionTimeout

                ' Same structure as 510 and 511, averaging TEMPO_RESPOSTA per team or team type.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        Sql.Append(" SELECT  TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")
                        ' Same shape as report 510; only the averaged column differs, and the same
                        ' NULL and truncation rules apply.
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_RESPOSTA) / NULLIF(COUNT(D1.TEMPO_RESPOSTA), 0)), 0) AS INT) AS ""Valor"" ")
                        Sql.Append("  , COUNT(TE.COD_TIPO_EQUIPE) AS ""Missões"" ")
                    Else
                        Sql.Append(" SELECT  E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                        Sql.Append("  CAST( ROUND(  (SUM(D1.TEMPO_RESPOSTA) / NULLIF(COUNT(D1.TEMPO_RESPOSTA), 0)), 0) AS INT) AS ""Valor"" ")
                        ' With times 30, 50 and NULL, Missões is 3 and Valor is 40.
                        Sql.Append("  , COUNT(E.COD_EQUIPE) AS ""Missões"" ")
                    End If

                Else
                    'metodo utilizado para obtenção das informações de tempo
                    Dim Parametros As New DBReports.ParametrosRelatorio With {
                        .RelatorioSelecionado = oRelatorio,
                        .Filtro = Filtro
                    }
                    Sql.Append(DBReports.ClausulaSelectRawData(Parametros))
                End If

                'clausula FROM do relatorio
                Dim ParametrosFrom As New DBReports.ParametrosRelatorio With {
                    .RelatorioSelecionado = oRelatorio
                }

                ' FROM text is shared with the other time reports, chosen from oRelatorio alone.
                Sql.Append(DBReports.ClausulaFrom(ParametrosFrom))

                Sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")

                Sql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                possuiClientePrivado = True

                ' Filter conditions land before the GROUP BY and ORDER BY below.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, Sql, cmd, possuiClientePrivado)

                'se for tabela, agrupa por cod_equipe e nome

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        Sql.Append(" GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME ")
                        Sql.Append(" ORDER BY 2 DESC	")
                    Else
                        Sql.Append(" GROUP BY E.COD_EQUIPE, E.NOME ")
                        Sql.Append("  ORDER BY 3 DESC	")
                    End If
                Else
                    ' Raw rows follow call start time.
                    Sql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = Sql.ToString
                cmd.Connection = oCn
                dt = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ExcErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Runs before any stored error is rethrown.
        DBControl.ReleaseDBConnection(oCn)

        If Not ExcErro Is Nothing Then
            Throw ExcErro
        Else
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Relatório 513 - FX DE TEMPO - TEMPOS ACIONAMENTO
    ''' </summary>
    ''' <param name="Filtro">Filtro informado na tela de relatórios</param>
    ''' <param name="oRelatorio">Tipo de rerlatório selecionado</param>
    ''' <returns></returns>
    Public Shared Function CarregaDTReport513(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCn As SqlConnection = Nothing
        Dim Sql As StringBuilder
        Dim ExcErro As ApplicationException = Nothing
        Dim possuiClientePrivado As Boolean = False
        Dim dt As New DataTable
        Dim whereEquipe As String = String.Empty

        ' A missing or empty band list is replaced with six default bands. The new list is
        ' assigned to Filtro itself, so the caller's filter object keeps these defaults after the
        ' call.
        If Filtro.FaixaDeTempo Is Nothing OrElse (Not Filtro.FaixaDeTempo Is Nothing AndAlso Filtro.FaixaDeTempo.Count = 0) Then
            Filtro.FaixaDeTempo = New List(Of String)
            Filtro.FaixaDeTempo.Add("120-120")
            Filtro.FaixaDeTempo.Add("120-540")
            Filtro.FaixaDeTempo.Add("540-900")
            Filtro.FaixaDeTempo.Add("900-1200")
            Filtro.FaixaDeTempo.Add("1200-1800")
            Filtro.FaixaDeTempo.Add("1800-1800")
        End If

        Try
            ' Connection handling matches the other reports; the default bands are set even if
            ' this call then fails.
            oCn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand
                Sql = New StringBuilder
                'se for tabela, agrupa por cod_equipe e nome
                'se for decisão, nao agrupa
                cmd.CommandTimeout = oCn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Each summary row is one team or team type within one time band, with the
                    ' band text from FX_TEMPO appended to the name in the description.
                    Sql.Append(" SELECT  CODIGO AS ""Código"", NOME + ' ( ' + FX_TEMPO + ' ) ' AS ""Descrição"",   ")
                    ' Averages TOTAL from the inner query rather than a stored time column; rows
                    ' with TOTAL 0 count in both SUM and COUNT. TOTAL is INT, so the sum is made
                    ' decimal before dividing and ROUND rounds the average.
                    Sql.Append("  CAST( ROUND(  (SUM(TOTAL) * 1.0 / COUNT(*)), 0) AS INT) AS ""Valor"" ")
                    ' Counts the rows in the group with a non-null CODIGO.
                    Sql.Append("  , COUNT(CODIGO) AS ""Missões"" ")
                    ' Opens derived table X, closed at the end. DATEDIFF(S, …) gives whole seconds
                    ' from D1.DATAHORA to EV2.DATAHORA, and when either is NULL, ISNULL makes
                    ' TOTAL 0, so those rows lower the average: 300, 600 and a missing time give
                    ' 900 * 1.0 / 3 = 300.
                    Sql.Append("  FROM ( SELECT ISNULL(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA), '0') AS TOTAL, ")

                    ' Appends the band text between TOTAL and the code and name columns; it must
                    ' supply the FX_TEMPO column that the outer SELECT and GROUP BY read, and it
                    ' receives the bands chosen above.
                    PreparaFaixasTempos(Filtro.FaixaDeTempo, oRelatorio, Sql, eTipoDadosConsultaSaphReports.SubTabBaseLogsDistinct)

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        ' CODIGO and NOME are the column names the outer query reads, so both
                        ' branches must keep these aliases.
                        Sql.Append(" TE.COD_TIPO_EQUIPE AS CODIGO, TE.NOME AS NOME, D1.TEMPO_RESPOSTA AS TEMPO_RESPOSTA  ")
                    Else
                        Sql.Append(" E.COD_EQUIPE AS CODIGO, E.NOME, D1.TEMPO_RESPOSTA AS TEMPO_RESPOSTA  ")
                    End If
                Else
                    'metodo utilizado para obtenção das informações de tempo
                    Dim Parametros As New DBReports.ParametrosRelatorio With {
                        .RelatorioSelecionado = oRelatorio,
                        .Filtro = Filtro
                    }
                    ' Raw mode uses the shared raw-column text and has no derived table, so the
                    ' closing ") AS X" is added only in Dados mode.
                    Sql.Append(DBReports.ClausulaSelectRawData(Parametros))
                End If

                'clausula FROM do relatorio
                Dim ParametrosFrom As New DBReports.ParametrosRelatorio With {
                    .RelatorioSelecionado = oRelatorio
                }

                ' The FROM text, like the WHERE after it, sits inside X in Dados mode.
                Sql.Append(DBReports.ClausulaFrom(ParametrosFrom))

                Sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")

                ' In Dados mode this WHERE and the appended filters run inside X, so rows are
                ' filtered before being banded and averaged.
                Sql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                possuiClientePrivado = True

                ' Its conditions are appended before X is closed.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, Sql, cmd, possuiClientePrivado)

                'se for tabela, agrupa por cod_equipe e nome

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Closes X. Grouping by CODIGO, NOME and FX_TEMPO gives one row per team or
                    ' team type per band.
                    Sql.Append(" ) AS X	")
                    Sql.Append(" GROUP BY CODIGO, NOME, FX_TEMPO	")
                    ' Sorted by code, then by highest average first among rows with the same code.
                    Sql.Append(" ORDER BY 1, 3 DESC	")
                Else
                    Sql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = Sql.ToString
                cmd.Connection = oCn
                dt = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ' Stored so the connection is released before the error is rethrown.
            ExcErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Runs on both success and failure of the query.
        DBControl.ReleaseDBConnection(oCn)

        If Not ExcErro Is Nothing Then
            Throw ExcErro
        Else
            Return dt
        End If
    End Function

#End Region


End Class
