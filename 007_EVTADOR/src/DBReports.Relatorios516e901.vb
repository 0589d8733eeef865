' Builds and runs SQL Server report queries over calls, patients, decisions and teams, and returns
' each result as a DataTable. Each function gets a connection from DBControl, except that
' CarregaDTReport901 reuses the connection of a transaction the caller passes in. It builds the
' query text in a StringBuilder and lets MontaFiltrosSAPHReports append the caller's filters after
' the fixed WHERE conditions and before any grouping. A SqlDataAdapter then fills the table. Query
' errors are held until the connection is released and then rethrown as an ApplicationException
' with a localized message, while connection errors are thrown at once.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Partial Public Class DBReports

    ''' <summary>
    ''' Returns either one aggregated row per team type or per team (when TipoDadosConsulta is
    ''' Dados) or one detail row per matching decision, with a response time built from seven
    ''' components taken from two calls and the decision.
    ''' </summary>
    Public Shared Function CarregaDTReport516(ByVal Filtro As EVTADOR.FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim conn As System.Data.SqlClient.SqlConnection = Nothing
        Dim texto As StringBuilder
        Dim exceptToThrow As System.ApplicationException = Nothing
        Dim joinWithHistorico As Boolean = False
        Dim dt As New DataTable
        Dim TextoHistorico As String = String.Empty

        Try
            ' A failure here is thrown at once, since no connection exists yet that would need
            ' releasing.
            conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using cmd As New System.Data.SqlClient.SqlCommand

                texto = New StringBuilder
                ' The command gets the connection's timeout in seconds, so a slow report fails as
                ' soon as connecting would.
                cmd.CommandTimeout = conn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        texto.Append(" SELECT  TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")
                        texto.Append("  CAST( ROUND(   ")
                        ' Each component goes through ISNULL, ROUND and a BIGINT cast before the
                        ' sum, so a missing call or an empty time adds 0 instead of making the
                        ' whole sum NULL.
                        texto.Append(" SUM( CAST(ROUND(ISNULL((LT.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((DATEDIFF(S, LT.HORA_INICIO,LT.HORA_FIM) ), 0), 0) AS BIGINT)  +  ")
                        texto.Append("  CAST(ROUND(ISNULL((LMR.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DECISAO ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS BIGINT) + ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS BIGINT) + ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS BIGINT) ) ")
                        ' COUNT(*) counts joined rows and is never zero inside a group. The BIGINT
                        ' sum is made decimal before dividing, so ROUND rounds the average, e.g. a
                        ' sum of 2000 over 3 rows gives 667.
                        texto.Append("    * 1.0 / COUNT(*) ")
                        texto.Append("  , 0) AS BIGINT) AS ""Valor"" ")
                        ' COUNT of a column counts only the rows where it is not null, so this is
                        ' the number of joined decision rows in the group.
                        texto.Append("  , COUNT(TE.COD_TIPO_EQUIPE) AS ""Missões"" ")
                    Else
                        ' The same average as the team-type branch, grouped by each team instead.
                        ' Here the code column is aliased CODIGO.
                        texto.Append(" SELECT  E.COD_EQUIPE AS CODIGO, E.NOME AS ""Descrição"",  ")
                        texto.Append("  CAST( ROUND(   ")
                        texto.Append(" SUM( CAST(ROUND(ISNULL((LT.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((DATEDIFF(S, LT.HORA_INICIO,LT.HORA_FIM) ), 0), 0) AS BIGINT)  +  ")
                        texto.Append("  CAST(ROUND(ISNULL((LMR.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DECISAO ), 0), 0) AS BIGINT) +  ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS BIGINT) + ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS BIGINT) + ")
                        texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS BIGINT) ) ")
                        texto.Append("    * 1.0 / COUNT(*) ")
                        texto.Append("  , 0) AS BIGINT) AS ""Valor"" ")
                        texto.Append("  , COUNT(E.COD_EQUIPE) AS ""Missões"" ")
                    End If

                Else
                    ' TOP caps the detail listing at one million rows.
                    texto.Append(" SELECT  TOP 1000000 ")

                    ' Style 103 formats the date as dd/mm/yyyy. Style 14 is cut to 5 characters by
                    ' varchar(5), which leaves hh:mi.
                    texto.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    texto.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    texto.Append(" , CH.COD_CHAMADO AS ""Chamado""  ")
                    texto.Append(" ,P.NOME AS ""Paciente""  ")
                    texto.Append("  ,TE.NOME AS ""Tipo Equipe"" ")
                    texto.Append("  ,E.NOME AS ""Equipe""  ")
                    ' Per-row total with the same null handling as the averages. For example,
                    ' LT.TEMPO_ESPERA 30 plus a call from 10:00:00 to 10:02:00 (120 seconds by
                    ' DATEDIFF) with the other five components null gives 150.
                    texto.Append("  ,CAST( ROUND(   ")
                    texto.Append("  CAST(ROUND(ISNULL((LT.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                    texto.Append("  CAST(ROUND(ISNULL((DATEDIFF(S, LT.HORA_INICIO,LT.HORA_FIM) ), 0), 0) AS BIGINT)  +  ")
                    texto.Append("  CAST(ROUND(ISNULL((LMR.TEMPO_ESPERA ), 0), 0) AS BIGINT) +  ")
                    texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DECISAO ), 0), 0) AS BIGINT) +  ")
                    texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS BIGINT) + ")
                    texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS BIGINT) + ")
                    texto.Append("  CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS BIGINT) ")
                    texto.Append("   , 0) AS BIGINT) AS ""Tempo Resposta"" ")
                    ' The call-duration columns have no ISNULL, so they are NULL when no such call
                    ' joined, even though the total counts that duration as 0.
                    texto.Append(" ,CAST(ROUND(ISNULL((LT.TEMPO_ESPERA ), 0), 0) AS BIGINT) AS 'TARM Tempo Espera', DATEDIFF(S, LT.HORA_INICIO,LT.HORA_FIM) AS 'TARM Tempo Ligação' ")
                    texto.Append(" ,CAST(ROUND(ISNULL((LMR.TEMPO_ESPERA ), 0), 0) AS BIGINT) AS 'MR Tempo Espera', DATEDIFF(S, LMR.HORA_INICIO,LMR.HORA_FIM) AS 'MR Tempo Ligação', CAST(ROUND(ISNULL((D.TEMPO_DECISAO ), 0), 0) AS BIGINT) AS 'MR Tempo Decisão' ")
                    texto.Append("  ,CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS BIGINT) AS ""Tempo Acionamento"" ")
                    texto.Append("  ,CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS BIGINT) AS ""Tempo Partida"" ")
                    texto.Append("  ,CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS BIGINT) AS ""Tempo Deslocamento"" ")

                    ' A neighbourhood may map to several regions, and TOP 1 keeps just one. ISNULL
                    ' turns "no region" into an empty string.
                    texto.Append("  ,ISNULL((SELECT TOP 1 R.NOME ")
                    texto.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    texto.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    texto.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    texto.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    texto.Append("  ISNULL((SELECT  C.NOME ")
                    texto.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    texto.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    texto.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    texto.Append("  ISNULL((SELECT  B.NOME ")
                    texto.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    texto.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"" ")
                End If

                ' The inner joins drop any decision that has no matching patient call, team or
                ' team type.
                texto.Append(" FROM PACIENTES P  WITH (NOLOCK)	")
                texto.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
                texto.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")


                texto.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                texto.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")

                ' This is a LEFT join so decisions without an incident location survive here. The
                ' condition at the end of the WHERE decides whether they stay.
                texto.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")

                ' TOP 1 keeps at most one such call per case, so this join never multiplies the
                ' rows that feed SUM and COUNT.
                texto.Append(" LEFT OUTER JOIN LIGACOES LT WITH (NOLOCK) ON LT.COD_LIGACAO = (SELECT TOP 1 COD_LIGACAO FROM LIGACOES L2 WITH (NOLOCK) WHERE L2.COD_CHAMADO = CH.COD_CHAMADO AND L2.CLASSIFICACAO = 9 AND L2.SENTIDO = 1) ")
                ' Same single-row pick as LT, for classification 16, and it feeds the MR columns.
                texto.Append(" LEFT OUTER JOIN LIGACOES LMR WITH (NOLOCK) ON LMR.COD_LIGACAO = (SELECT TOP 1 COD_LIGACAO FROM LIGACOES L1 WITH (NOLOCK) WHERE L1.COD_CHAMADO = CH.COD_CHAMADO AND L1.CLASSIFICACAO = 16 AND L1.SENTIDO = 1) ")


                ' The location is taken from the call's origin, and calls without a matching
                ' origin are dropped. L.COD_BAIRRO drives the region, city and neighbourhood
                ' subqueries.
                texto.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")

                'filtros fixos
                texto.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' When IL did not join, IL.TIPO_CONDUTA = 2 is not true, so such rows pass only
                ' with D.DECISAO = 1.
                texto.Append("   AND ( (IL.TIPO_CONDUTA = 2 AND D.DECISAO = 10) OR  (D.DECISAO = 1)  ) ")

                joinWithHistorico = True
                ' The method receives both the text and the command. Whatever it appends lands
                ' inside the WHERE part, because the grouping and ordering are appended only after
                ' it returns.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, texto, cmd, joinWithHistorico)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        texto.Append("GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME	")
                        texto.Append(" ORDER BY 2 DESC	")
                    Else
                        texto.Append(" GROUP BY E.COD_EQUIPE, E.NOME   	")
                        ' Ordinal 3 is the "Valor" column, so the teams with the highest average
                        ' come first.
                        texto.Append("  ORDER BY 3 DESC	")
                    End If
                Else
                    ' Detail rows are listed in call start order.
                    texto.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = texto.ToString
                cmd.Connection = conn
                dt = New DataTable

                Dim da As New SqlDataAdapter(cmd)
                ' Fill runs the query and loads every returned row. The column names come from the
                ' aliases in the SELECT.
                da.Fill(dt)
                da.Dispose()

            End Using
        Catch ex As Exception
            ' The exception is kept rather than thrown, so that the release below still runs.
            exceptToThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Reached on both success and failure, so the connection is released before any error
        ' leaves the method.
        DBControl.ReleaseDBConnection(conn)

        If Not exceptToThrow Is Nothing Then
            Throw exceptToThrow
        End If

        Return dt

    End Function


    ''' <summary>
    ''' Counts decisions grouped by location rounded to four decimals and by the parent
    ''' TIPOS_SOCORRO description, with the largest counts first.
    ''' </summary>
    Public Shared Function CarregaDTReport901(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim conn As System.Data.SqlClient.SqlConnection = Nothing
        Dim texto As StringBuilder
        Dim exceptToThrow As System.ApplicationException = Nothing
        Dim joinWithHistorico As Boolean = False
        Dim dt As New DataTable
        Dim TextoHistorico As String = String.Empty

        ' With a caller's transaction, its connection is reused instead of opening a new one. That
        ' connection stays owned by the caller.
        If Filtro.Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(Filtro.UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            conn = Filtro.Trans.Connection
        End If

        Try

            Using cmd As New System.Data.SqlClient.SqlCommand

                texto = New StringBuilder
                cmd.CommandTimeout = conn.ConnectionTimeout

                texto.Append(" SELECT  TOP 1000000 ")
                ' The number of decisions falling on the same rounded point and parent
                ' description.
                texto.Append(" count(*) total  ")
                texto.Append(" , tsp.DESCRICAO ")
                ' Rounding to 4 decimals merges nearby points. For example, -23.55052 and
                ' -23.55048 both become -23.5505 and are counted together.
                texto.Append("  ,round(l.gps_lat,4) gps_lat, round(l.gps_long,4) gps_long  ")

                texto.Append(" FROM PACIENTES P  WITH (NOLOCK) ")
                ' Only the highest COD_DECISAO with TIPO_DECISAO 2 is kept per patient, so each
                ' patient counts once. Patients with no such decision drop out.
                texto.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                texto.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")

                texto.Append(" INNER JOIN EQUIPES EQ WITH (NOLOCK) ON EQ.COD_EQUIPE = D.COD_EQUIPE ")
                texto.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                ' A second join to TIPOS_SOCORRO reaches the parent type. Decisions whose type has
                ' no matching parent are excluded.
                texto.Append(" INNER JOIN TIPOS_SOCORRO TSp WITH (NOLOCK) ON TSp.COD_TS = ts.cod_pai ")

                texto.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")

                texto.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")

                ' Here the location comes from the decision itself, not from the call's origin as
                ' in CarregaDTReport516.
                texto.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = D.COD_LOCAL   ")

                'filtros fixos
                texto.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' The IS NULL branch keeps decisions that have no incident location, which the <>
                ' test alone would drop.
                texto.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")

                joinWithHistorico = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, texto, cmd, joinWithHistorico)

                ' This continues the WHERE condition after the added filters. Rows with no
                ' latitude are left out before grouping.
                texto.Append(" and gps_lat is not null group by round(l.gps_lat,4), round(l.gps_long,4) ")
                texto.Append(" , tsp.DESCRICAO ")
                ' Ordinal 1 is the count column.
                texto.Append(" order by 1 desc ")


                cmd.CommandText = texto.ToString
                cmd.Connection = conn
                If Filtro.Trans IsNot Nothing Then
                    ' A command on a connection with an open local transaction must be enlisted in
                    ' it, or SqlClient refuses to run it.
                    cmd.Transaction = CType(Filtro.Trans, SqlTransaction)
                End If
                dt = New DataTable

                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()

            End Using
        Catch ex As Exception
            exceptToThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' The connection is released only when this method obtained it. A transaction's connection
        ' is left open for its owner.
        If Filtro.Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not exceptToThrow Is Nothing Then
            Throw exceptToThrow
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Reads the CNES column from at most one row of CENTRAIS. The table is empty if CENTRAIS has
    ''' no rows.
    ''' </summary>
    Public Shared Function CarregaBuscaCNES(ByVal Filtro As EVTADOR.FiltroReports) As DataTable
        Dim conn As System.Data.SqlClient.SqlConnection = Nothing
        Dim texto As StringBuilder
        Dim exceptToThrow As System.ApplicationException = Nothing
        Dim dt As New DataTable
        Dim TextoHistorico As String = String.Empty

        Try
            conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using cmd As New System.Data.SqlClient.SqlCommand

                texto = New StringBuilder
                cmd.CommandTimeout = conn.ConnectionTimeout

                texto.AppendFormat(" select TOP 1 CNES from CENTRAIS {0}", Environment.NewLine)

                cmd.CommandText = texto.ToString
                ' The timeout is ten times the connection's, for example 15 seconds becomes 150.
                cmd.CommandTimeout = 10 * cmd.CommandTimeout
                cmd.Connection = conn

                dt = New DataTable

                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()

            End Using
        Catch ex As Exception
            exceptToThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Released whether or not the query failed, before the held exception is rethrown.
        DBControl.ReleaseDBConnection(conn)

        If Not exceptToThrow Is Nothing Then
            Throw exceptToThrow
        End If

        Return dt

    End Function

End Class
