' Loads the rows for two reports from SQL Server: one for calls with MOTIVO 0 or 1 and one for
' transport calls (MOTIVO 2). Each report returns either per-team averages or raw rows. Each
' function gets a connection from DBControl, builds one SQL string in a StringBuilder, and passes
' that builder and the command to MontaFiltrosSAPHReports. It makes that call after the fixed
' WHERE is written and before any GROUP BY or ORDER BY, because the filters land in the middle of
' the statement. The text is then finished, and a SqlDataAdapter fills a new DataTable from it.
' Load errors are held until the connection is released, then rethrown as an ApplicationException
' with a localized message.
Imports EVTADOR.Chamado
Imports EVTADOR.Paciente
Imports EVTADOR.Rel_ChamadosVsPerguntasFrequentes
Imports EVTADOR.Relatorio
Imports TeldeRex

Partial Public Class DBReports

    ''' <summary>
    ''' Returns one row per team or team type with its average seconds from D1.DATAHORA to
    ''' EV2.DATAHORA, or raw rows when the filter asks for them.
    ''' </summary>
    Public Shared Function CarregaDTReport514(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim SQL As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim PrimeiroFiltro As Boolean = False
        Dim oDT As New DataTable
        Dim dadoScalar As String = String.Empty

        Try
            ' A failure here rethrows at once, outside the Try that ends in ReleaseDBConnection.
            Conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using cmd As New SqlClient.SqlCommand

                SQL = New Text.StringBuilder
                ' The command takes the connection's timeout value as its own, so the query may
                ' run that many seconds before it is cancelled.
                cmd.CommandTimeout = Conn.ConnectionTimeout

                ' In Dados mode an outer aggregate reads a derived table X. The inner SELECT
                ' started here is completed by the FROM, joins, filters and inner GROUP BY
                ' appended below, and closed by ') AS X'.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    SQL.Append(" SELECT CODIGO as ""Código"", TIPO_EQUIPE AS ""Descrição"",  ")
                    ' DATEDIFF yields INT, so the sum is made decimal before dividing and ROUND
                    ' rounds the average: totals of 100 and 51 seconds over 2 missions give 76.
                    ' SUM and COUNT(TOTAL) skip a NULL total, so a mission without times is left
                    ' out of the average, and a group of such missions only gives NULL.
                    SQL.Append("  CAST(  ROUND(   (SUM(TOTAL) * 1.0 / NULLIF(COUNT(TOTAL), 0))  , 0) AS INT) AS Valor ")
                    ' COUNT(CODIGO) counts every row of X, including rows whose TOTAL is NULL. So
                    ' Missões can exceed the number of values averaged: totals 600 and NULL give
                    ' Valor 600 and Missões 2.
                    SQL.Append("  , COUNT(CODIGO) AS ""Missões"" ")
                    SQL.Append(" FROM ( ")

                    ' The team-type branch sums the differences per call. The team branch takes
                    ' the bare difference, which is valid only because both times are listed in
                    ' the inner GROUP BY below.
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        SQL.Append("         SELECT TE.COD_TIPO_EQUIPE AS CODIGO, TE.NOME AS TIPO_EQUIPE, CH.COD_CHAMADO AS CHAMADO ")
                        ' A missing start or arrival time gives a NULL total, which the average
                        ' leaves out: 600 and a missing time give 600.
                        SQL.Append("         ,SUM(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA)) AS TOTAL ")
                    Else
                        SQL.Append("         SELECT E.COD_EQUIPE AS CODIGO, E.NOME AS TIPO_EQUIPE, CH.COD_CHAMADO AS CHAMADO ")
                        SQL.Append("         ,DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA) AS TOTAL ")
                    End If

                Else
                    ' Raw mode takes its column list from ClausulaSelectRawData, which receives
                    ' the filter as well as the report.
                    SQL.Append(ClausulaSelectRawData(New ParametrosRelatorio With {.RelatorioSelecionado = oRelatorio, .Filtro = Filtro}))
                End If

                ' ClausulaFrom receives only the report. The CH, D1, EV2, E and TE aliases used
                ' above must come from the joins it writes.
                SQL.Append(ClausulaFrom(New ParametrosRelatorio With {.RelatorioSelecionado = oRelatorio}))

                ' This join is INNER, so calls whose origin has no LOCAIS row drop out in both
                ' modes.
                SQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")
                SQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' The WHERE now exists when MontaFiltrosSAPHReports receives this flag, so the
                ' filters it writes follow that clause.
                PrimeiroFiltro = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, SQL, cmd, PrimeiroFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        ' Each inner group is one call per team type (or team) and per distinct
                        ' pair of start and EV2 times. Each such group becomes one row of X and is
                        ' counted as one mission.
                        SQL.Append("         GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME, CH.COD_CHAMADO, D1.DATAHORA, EV2.DATAHORA ")
                    Else
                        SQL.Append("         GROUP BY E.COD_EQUIPE, E.NOME, CH.COD_CHAMADO, D1.DATAHORA, EV2.DATAHORA ")
                    End If

                    SQL.Append(" ) AS X	")
                    SQL.Append(" GROUP BY CODIGO, TIPO_EQUIPE	")
                    ' Column 3 is Valor, so the longest average comes first.
                    SQL.Append(" ORDER BY 3 DESC	")

                Else
                    ' Raw rows come out in call start order.
                    SQL.Append(" ORDER BY CH.HORA_INICIO ")
                End If


                cmd.CommandText = SQL.ToString
                cmd.Connection = Conn

                ' Fill runs the command and loads every returned column into a fresh table. The
                ' adapter is disposed here, and the command at the end of the Using block.
                oDT = New DataTable
                Dim oDA As New SqlClient.SqlDataAdapter(cmd)
                oDA.Fill(oDT)
                oDA.Dispose()

            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown, so ReleaseDBConnection below still runs. The
            ' original exception is kept as the inner exception.
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' This runs after both success and load failure; only a failed GetDBConnection skips it.
        DBControl.ReleaseDBConnection(Conn)
        If oEx IsNot Nothing Then Throw oEx

        Return oDT

    End Function

    ' Relatórios - Duração da Missão Transporte
    Public Shared Function CarregaDTReport515(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim SQL As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim PrimeiroFiltro As Boolean = False
        Dim oDT As New DataTable
        Dim dadoScalar As String = String.Empty

        Try
            Conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using cmd As New SqlClient.SqlCommand

                SQL = New Text.StringBuilder
                cmd.CommandTimeout = Conn.ConnectionTimeout

                ' Both Dados branches sum the inner differences. Rows of one call that share the
                ' grouping key, decision time and EV2 time therefore add up: two such rows of 300
                ' s each give a TOTAL of 600.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    SQL.Append(" SELECT CODIGO as ""Código"", TIPO_EQUIPE AS ""Descrição"",  ")
                    SQL.Append("  CAST(  ROUND(   (SUM(TOTAL) * 1.0 / NULLIF(COUNT(TOTAL), 0))  , 0) AS INT) AS Valor ")
                    SQL.Append("  , COUNT(CODIGO) AS ""Missões"" ")
                    SQL.Append(" FROM ( ")

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        SQL.Append("         SELECT TE.COD_TIPO_EQUIPE AS CODIGO, TE.NOME AS TIPO_EQUIPE, CH.COD_CHAMADO AS CHAMADO ")
                        SQL.Append("         ,SUM(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA)) AS TOTAL ")
                    Else
                        SQL.Append("         SELECT E.COD_EQUIPE AS CODIGO, E.NOME AS TIPO_EQUIPE, CH.COD_CHAMADO AS CHAMADO ")
                        SQL.Append("         ,SUM(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA)) AS TOTAL ")
                    End If

                Else
                    ' TOP 1000000 caps the raw output at one million rows.
                    SQL.Append(" SELECT  TOP 1000000 ")
                    ' Style 103 writes the date as dd/mm/yyyy.
                    SQL.Append(" CONVERT(VARCHAR,ch.HORA_INICIO,103) as ""Data"" ")
                    ' DATEPART(DW) depends on the session's DATEFIRST setting. These names match
                    ' DATEFIRST 7, where 1 is Sunday.
                    SQL.Append(" , CASE DATEPART(DW,ch.HORA_INICIO) WHEN 2 THEN 'Segunda' WHEN 3 THEN 'Terça' WHEN 4 THEN 'Quarta' WHEN 5 THEN 'Quinta' WHEN 6 THEN 'Sexta' WHEN 7 THEN 'Sábado' WHEN 1 THEN 'Domingo' ELSE 'Não Registrado'  END AS ""Dia"" ")
                    ' Style 14 gives hh:mi:ss:mmm and varchar(5) keeps hh:mi, so 14:07:33:120
                    ' shows as 14:07. Horario and Hora hold the same value.
                    SQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Horario"" ")
                    SQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora"" ")

                    SQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    SQL.Append(" , CASE CH.MOTIVO WHEN 0 THEN 'SOCORRO' WHEN 1 THEN 'MULTIPLAS_VITIMAS' WHEN 2 THEN 'TRANSPORTE' WHEN 3 THEN 'EVENTO' ELSE 'Não Registrado' END AS ""Motivo"" ")
                    SQL.Append(" , MT.NOME AS ""Motivo do Transporte"" ")
                    SQL.Append(" , TT.NOME AS ""Tipo do Transporte"" ")
                    ' A hospital name takes precedence. Otherwise city and neighbourhood are
                    ' joined as city/neighbourhood, which under default NULL concatenation is NULL
                    ' if either part is missing.
                    SQL.Append(" , ISNULL(HO.NOME, CO.NOME+'/'+BO.NOME) AS ""Origem"" ")
                    SQL.Append(" , ISNULL(HD.NOME, CD.NOME+'/'+BD.NOME) AS ""Destino"" ")
                    ' Line feeds, carriage returns and hyphens (CHAR 45) are removed from the
                    ' name, and a NULL name shows as an empty string.
                    SQL.Append(" , ISNULL(REPLACE(REPLACE(REPLACE(P.NOME, CHAR(10), ''), CHAR(13), ''), CHAR(45), ''), '') as ""Paciente"" ")
                    ' TipoSocorro reports show two columns: the parent type and the type itself.
                    ' Other reports show the CID10 description of the decision.
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        ' TS Presumido is the description of the row that the decision's type
                        ' names as COD_PAI.
                        SQL.Append(" , ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS ""TS Presumido"" ")
                        SQL.Append(" , ISNULL((SELECT REPLACE(REPLACE(TS1.DESCRICAO, CHAR(10), ''), CHAR(13), '') FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS ""Afecção Presumida"" ")
                    Else
                        SQL.Append(" , ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D1.COD_CID10), 'Não Registrado') AS ""CID 10"" ")
                    End If
                    SQL.Append(" , CASE D1.GRAVIDADE WHEN 1 THEN 'ILESO' WHEN 2 THEN 'PEQUENA' WHEN 3 THEN 'MEDIA' WHEN 4 THEN 'SEVERA' WHEN 5 THEN 'INDETERMINADA' WHEN 6 THEN 'MORTE' ELSE 'Não Registrado' END AS ""Gravidade Presumida"" ")
                    SQL.Append(" , TE.NOME AS ""Tipo Equipe"" ")
                    SQL.Append(" , E.NOME AS ""Equipe"" ")

                    ' Inside the subquery the alias D1 hides the outer D1. It reads the patient's
                    ' decisions with TIPO_DECISAO 1 and DECISAO 1, TOP 1 takes one of them, and
                    ' none gives 0.
                    SQL.Append(" , ISNULL((SELECT TOP 1 CAST(ROUND(D1.TEMPO_ACIONAMENTO , 0) AS INT) ")
                    SQL.Append("           FROM PACIENTES P1  WITH (NOLOCK) ")
                    SQL.Append("                INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
                    SQL.Append("           WHERE P1.COD_PACIENTE = P.COD_PACIENTE), 0) AS ""Tempo de Acionamento"" ")

                    SQL.Append(" , ISNULL((SELECT TOP 1 CAST(ROUND(D1.TEMPO_PARTIDA , 0) AS INT) ")
                    SQL.Append("           FROM PACIENTES P1  WITH (NOLOCK) ")
                    SQL.Append("                INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
                    SQL.Append("           WHERE P1.COD_PACIENTE = P.COD_PACIENTE), 0) AS ""Tempo de Partida"" ")

                    ' The four phase columns chain events by code: 3 to 4, 4 to 5, 5 to 6 and 6 to
                    ' 7, each in seconds. A missing event makes DATEDIFF NULL, and the string '0'
                    ' converts to integer 0.
                    SQL.Append(" , ISNULL(DATEDIFF(S, EV5.DATAHORA, EV3.DATAHORA), '0') AS ""Tempo Deslocamento Local"" ")
                    SQL.Append(" , ISNULL(DATEDIFF(S, EV3.DATAHORA, EV4.DATAHORA), '0') AS ""Tempo Atendimento Local"" ")
                    SQL.Append(" , ISNULL(DATEDIFF(S, EV4.DATAHORA, EV1.DATAHORA ), '0') AS ""Tempo Deslocamento Destino"" ")
                    SQL.Append(" , ISNULL(DATEDIFF(S, EV1.DATAHORA, EV2.DATAHORA), '0') AS ""Tempo no Destino"" ")

                    ' This adds the two decision times and the four phases, each already defaulted
                    ' to 0: 60 + 120 + 600 + 900 + 1200 + 300 gives 3180.
                    SQL.Append(" , CAST(ROUND(ISNULL((( ")
                    SQL.Append(" + ISNULL((SELECT  top 1 CAST(ROUND(D1.TEMPO_ACIONAMENTO , 0) AS INT) ")
                    SQL.Append("           FROM PACIENTES P1  WITH (NOLOCK) INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
                    SQL.Append("           WHERE P1.COD_PACIENTE = P.COD_PACIENTE ), 0) ")

                    SQL.Append(" + ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_PARTIDA , 0) AS INT) ")
                    SQL.Append("           FROM PACIENTES P1  WITH (NOLOCK) INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
                    SQL.Append("           WHERE P1.COD_PACIENTE = P.COD_PACIENTE ), 0) ")

                    SQL.Append(" + ISNULL(DATEDIFF(S, EV5.DATAHORA, EV3.DATAHORA), '0') ")
                    SQL.Append(" + ISNULL(DATEDIFF(S, EV3.DATAHORA, EV4.DATAHORA), '0') ")
                    SQL.Append(" + ISNULL(DATEDIFF(S, EV4.DATAHORA, EV1.DATAHORA ), '0') ")
                    SQL.Append(" + ISNULL(DATEDIFF(S, EV1.DATAHORA, EV2.DATAHORA), '0') ")
                    SQL.Append(" )), 0), 0) AS INT) AS ""Tempo Total Soma Parciais"" ")

                    ' This is measured straight from the decision time to the code 7 event. It can
                    ' therefore differ from the sum of parts when a phase is missing.
                    SQL.Append(" , ISNULL(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA), '0') AS ""Tempo Total Calculado"" ")
                End If
                ' Both modes use these joins; in Dados mode they form the inner query of X.
                SQL.Append(" FROM PACIENTES P WITH (NOLOCK)	")

                SQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' D1 is an outer join, but the inner joins on its transport reason, transport type
                ' and team below drop any patient without such a decision. A patient with several
                ' DECISAO 1 rows gives one row per decision.
                SQL.Append(" LEFT OUTER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P.COD_PACIENTE AND D1.DECISAO = 1 ")
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    SQL.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D1.COD_TS ")
                Else
                    SQL.Append(" LEFT OUTER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D1.COD_CID10 ")
                End If

                SQL.Append(" INNER JOIN MOTIVOS_TRANSPORTE MT ON MT.COD_MOTRAN = D1.COD_MOTIVO_TRANSPORTE ")
                SQL.Append(" INNER JOIN TIPOS_TRANSPORTE TT ON TT.COD_TPTRAN = D1.COD_TPTRAN ")
                SQL.Append(" LEFT OUTER JOIN LOCAIS LO WITH (NOLOCK) ON LO.COD_LOCAL = CH.COD_ORIGEM ")
                SQL.Append(" LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL ")
                SQL.Append(" LEFT OUTER JOIN BAIRROS BO WITH (NOLOCK) ON BO.COD_BAIRRO = LO.COD_BAIRRO ")
                SQL.Append(" LEFT OUTER JOIN CIDADES CO WITH (NOLOCK) ON CO.COD_CIDADE = BO.COD_CIDADE ")
                SQL.Append(" LEFT OUTER JOIN LOCAIS LD WITH (NOLOCK) ON LD.COD_LOCAL = CH.COD_DESTINO ")
                SQL.Append(" LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL ")
                SQL.Append(" LEFT OUTER JOIN BAIRROS BD WITH (NOLOCK) ON BD.COD_BAIRRO = LD.COD_BAIRRO ")
                SQL.Append(" LEFT OUTER JOIN CIDADES CD WITH (NOLOCK) ON CD.COD_CIDADE = BD.COD_CIDADE ")
                SQL.Append(" INNER JOIN EQUIPES E ON E.COD_EQUIPE = D1.COD_EQUIPE ")
                SQL.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ")

                ' D2 is the patient's TIPO_DECISAO 2 decision with the highest COD_DECISAO, and IL
                ' is joined from it.
                SQL.Append(" LEFT OUTER JOIN DECISOES D2 ON D2.COD_PACIENTE = P.COD_PACIENTE AND D2.COD_DECISAO IN ")
                SQL.Append("                  (SELECT MAX(D3.COD_DECISAO)  FROM DECISOES D3 WHERE D3.COD_PACIENTE = P.COD_PACIENTE AND D3.TIPO_DECISAO = 2 ) ")
                SQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL ON D2.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")

                ' Each EVn is the lowest COD_EVENTO with one event code for this team, taken over
                ' all patients of the same call. Patients of one call therefore share the same
                ' events.
                SQL.Append(" LEFT OUTER JOIN EVENTOS EV1 ON EV1.COD_EVENTO = (SELECT MIN(EV11.COD_EVENTO) FROM EVENTOS EV11 ")
                SQL.Append("									                INNER JOIN DECISOES D ON D.COD_DECISAO = EV11.COD_DECISAO ")
                SQL.Append("									                INNER JOIN PACIENTES P1 ON P1.COD_PACIENTE = D.COD_PACIENTE ")
                SQL.Append("									                WHERE EV11.COD_EQUIPE = E.COD_EQUIPE AND  EV11.EVENTO = 6 ")
                SQL.Append("									                AND CH.COD_CHAMADO = P1.COD_CHAMADO) ")

                SQL.Append(" LEFT OUTER JOIN EVENTOS EV2 ON EV2.COD_EVENTO = (SELECT MIN(EV22.COD_EVENTO) FROM EVENTOS EV22 ")
                SQL.Append("													INNER JOIN DECISOES D ON D.COD_DECISAO = EV22.COD_DECISAO ")
                SQL.Append("													INNER JOIN PACIENTES P1 ON P1.COD_PACIENTE = D.COD_PACIENTE ")
                SQL.Append("                                                 WHERE EV22.COD_EQUIPE = E.COD_EQUIPE AND  EV22.EVENTO = 7 ")
                SQL.Append("													AND CH.COD_CHAMADO = P1.COD_CHAMADO) ")

                SQL.Append(" LEFT OUTER JOIN EVENTOS EV3 ON EV3.COD_EVENTO = (SELECT MIN(EV33.COD_EVENTO) FROM EVENTOS EV33 ")
                SQL.Append("												    INNER JOIN DECISOES D ON D.COD_DECISAO = EV33.COD_DECISAO ")
                SQL.Append("												    INNER JOIN PACIENTES P1 ON P1.COD_PACIENTE = D.COD_PACIENTE ")
                SQL.Append("												    WHERE EV33.COD_EQUIPE = E.COD_EQUIPE AND  EV33.EVENTO = 4 ")
                SQL.Append("												    AND CH.COD_CHAMADO = P1.COD_CHAMADO) ")

                SQL.Append(" LEFT OUTER JOIN EVENTOS EV4 ON EV4.COD_EVENTO = (SELECT MIN(EV44.COD_EVENTO) FROM EVENTOS EV44 ")
                SQL.Append("												    INNER JOIN DECISOES D ON D.COD_DECISAO = EV44.COD_DECISAO ")
                SQL.Append("												    INNER JOIN PACIENTES P1 ON P1.COD_PACIENTE = D.COD_PACIENTE ")
                SQL.Append("												    WHERE EV44.COD_EQUIPE = E.COD_EQUIPE AND  EV44.EVENTO = 5 ")
                SQL.Append("												    AND CH.COD_CHAMADO = P1.COD_CHAMADO) ")

                SQL.Append(" LEFT OUTER JOIN EVENTOS EV5 ON EV5.COD_EVENTO = (SELECT MIN(EV55.COD_EVENTO) FROM EVENTOS EV55 ")
                SQL.Append("												    INNER JOIN DECISOES D ON D.COD_DECISAO = EV55.COD_DECISAO ")
                SQL.Append("												    INNER JOIN PACIENTES P1 ON P1.COD_PACIENTE = D.COD_PACIENTE ")
                SQL.Append("												    WHERE EV55.COD_EQUIPE = E.COD_EQUIPE AND  EV55.EVENTO = 3 ")
                SQL.Append("												    AND CH.COD_CHAMADO = P1.COD_CHAMADO) ")

                ' Only transport calls are kept. The flag is set after this WHERE so the filters
                ' appended next follow it.
                SQL.Append(" WHERE (CH.MOTIVO = 2) ")
                PrimeiroFiltro = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, SQL, cmd, PrimeiroFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        ' This is the same grouping as report 514. With the SUM above, rows of one
                        ' call sharing the key and both times collapse into one TOTAL.
                        SQL.Append("         GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME, CH.COD_CHAMADO, D1.DATAHORA, EV2.DATAHORA ")
                    Else
                        SQL.Append("         GROUP BY E.COD_EQUIPE, E.NOME, CH.COD_CHAMADO, D1.DATAHORA, EV2.DATAHORA ")
                    End If

                    SQL.Append(" ) AS X	")
                    SQL.Append(" GROUP BY CODIGO, TIPO_EQUIPE	")
                    ' Column 3 is Valor, so the longest average comes first.
                    SQL.Append(" ORDER BY 3 DESC	")

                Else
                    ' Raw rows come out in call start order.
                    SQL.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                cmd.CommandText = SQL.ToString
                cmd.Connection = Conn

                oDT = New DataTable
                Dim oDA As New SqlClient.SqlDataAdapter(cmd)
                ' Fill loads the result into the fresh table, and the adapter is disposed right
                ' after.
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using

        Catch ex As Exception
            ' The error is stored, so the connection is released before it is rethrown.
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(Conn)
        ' The connection is released first, then the stored error is rethrown, so a load failure
        ' still releases the connection.
        If oEx IsNot Nothing Then Throw oEx

        Return oDT

    End Function

End Class
