' Builds and runs two SQL Server report queries over patient decisions, each returning a
' DataTable. Each query either counts decisions per category ("Dados" mode) or lists one detail
' row per decision, up to 1,000,000 rows. The category comes from TIPOS_SOCORRO or CID10, chosen
' by oRelatorio.TipoSocorroCID. Each method gets a connection from DBControl and writes fixed
' SELECT/FROM/WHERE text into a StringBuilder. It then passes the builder and the command to
' MontaFiltrosSAPHReports for extra conditions, and only after that appends GROUP BY/ORDER BY.
' Load errors are held, the connection is released, and then the error is rethrown wrapped with an
' ML.Valor message.
Imports System.Data.SqlClient
Imports TeldeRex

Partial Public Class DBReports

#Region "Relatórios 414"

    ''' <summary>
    ''' Counts or lists decisions with DECISAO = 1 on calls with MOTIVO = 2. The category is the
    ''' parent type of the help type, or the decision's own CID10 code. In Dados mode the columns
    ''' are Código, Descrição, Valor for help types, but only Descrição, Valor for CID10. The
    ''' ordinal ORDER BY clauses below depend on that layout.
    ''' </summary>
    Public Shared Function CarregaDTReport414(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim dbConClassificacao As SqlConnection = Nothing
        Dim xSql As Text.StringBuilder
        Dim atException As ApplicationException = Nothing
        Dim bTemFiltro As Boolean = False
        Dim dtClassificacao As New DataTable
        Dim xWhereTem1 As String = String.Empty

        ' A connection failure is wrapped and thrown at once; no connection exists yet, so there
        ' is nothing to release.
        Try
            dbConClassificacao = DBControl.GetDBConnection(Filtro.UseDB)
        Catch aEx As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), aEx)
        End Try

        Try

            Using sqlCmdClassificacao As New SqlClient.SqlCommand
                xSql = New Text.StringBuilder
                ' The command timeout reuses the connection's timeout value in seconds, unchanged
                ' here; report 415 multiplies it.
                sqlCmdClassificacao.CommandTimeout = dbConClassificacao.ConnectionTimeout

                ' Dados mode aggregates, so it has no row cap; detail mode is capped at 1,000,000
                ' rows.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    xSql.Append(" SELECT   ")
                Else
                    xSql.Append(" SELECT  TOP 1000000 ")
                End If

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    ' Types with no parent get Código 0. The description subquery then compares
                    ' against NULL, finds nothing, and yields 'Não Registrado'.
                    xSql.Append(" ISNULL(TS.COD_PAI, 0) AS ""Código"", ")
                    xSql.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS ""Descrição"",  ")
                Else
                    ' CID10 mode has no Código column, so Descrição is column 1 and Valor is
                    ' column 2 in Dados mode.
                    xSql.Append(" ISNULL((SELECT CODIGO + ' - ' + DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição"", ")
                End If

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    xSql.Append(" COUNT(*) AS ""Valor""	")
                Else
                    ' Style 103 gives dd/mm/yyyy; style 14 gives hh:mi:ss:mmm, which varchar(5)
                    ' cuts to hh:mi.
                    xSql.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    xSql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    xSql.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
                    xSql.Append(" P.NOME AS ""Paciente"",  ")
                    xSql.Append(" P.IDADE as ""Idade"",  ")
                    xSql.Append(" P.MESES as ""Meses"",  ")
                    ' The CASE maps decision codes to labels. Because the WHERE clause keeps only
                    ' D.DECISAO = 1, every row here shows 'Intervenção Necessária e Possível'.
                    xSql.Append("  CASE D.DECISAO   ")
                    xSql.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    xSql.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    xSql.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    xSql.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    xSql.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    xSql.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    xSql.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    ' TOP 1 keeps the subquery scalar when a neighborhood is linked to several
                    ' regions through REGIOES_LOCAIS. Without an ORDER BY, any one of those
                    ' regions may be returned.
                    xSql.Append("  ISNULL((SELECT TOP 1 R.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    xSql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    ' The region, city and neighborhood subqueries all start from L, the call's
                    ' origin place. Each falls back to an empty string when no match exists.
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    xSql.Append("  ISNULL((SELECT  C.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    xSql.Append("  ISNULL((SELECT  B.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    ' 'Não registrado' covers a place with no hospital. If the LOCAIS row itself
                    ' is missing, the subquery yields NULL instead.
                    xSql.Append("  (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
                    xSql.Append("  (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
                    ' Yields NULL when the decision has no matching team. More than one matching
                    ' team row would make SQL Server raise an error.
                    xSql.Append("  (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"" ")
                End If
                xSql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' The correlated NOT IN drops every decision of a patient who has any decision
                ' with TIPO_DECISAO = 2 and DECISAO = 9, the code the CASE labels 'Cancelado'.
                xSql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT IN ")
                xSql.Append("             (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    ' This inner join removes decisions whose help type has no TIPOS_SOCORRO row.
                    xSql.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    xSql.Append(" INNER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D.COD_CID10 ")
                End If
                xSql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' The inner join on the call's origin place drops calls without a matching LOCAIS
                ' row. L feeds the location subqueries above.
                xSql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem  	")
                xSql.Append(" WHERE (CH.MOTIVO = 2) ")
                xSql.Append(" AND D.DECISAO = 1 ")
                ' Marks that the WHERE clause is already open with its fixed conditions before the
                ' filter helper appends to it.
                bTemFiltro = True

                ' The helper also gets the command, so anything it adds to sqlCmdClassificacao
                ' travels with this query. It must run before GROUP BY/ORDER BY are appended.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, xSql, sqlCmdClassificacao, bTemFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        xSql.Append(" GROUP BY TS.COD_PAI	")
                        ' Column 3 is Valor, so the most frequent parent types come first.
                        xSql.Append(" ORDER BY 3 DESC	")
                    Else
                        xSql.Append(" GROUP BY D.COD_CID10	")
                        ' Column 1 is the CID10 Descrição ("code - description"), so rows sort
                        ' alphabetically by code.
                        xSql.Append("  ORDER BY 1 ")
                    End If
                Else
                    ' Detail rows are listed in call start order.
                    xSql.Append(" ORDER BY CH.HORA_INICIO ")
                End If
                sqlCmdClassificacao.CommandText = xSql.ToString
                sqlCmdClassificacao.Connection = dbConClassificacao

                dtClassificacao = New DataTable
                Dim dataAdapt As New SqlClient.SqlDataAdapter(sqlCmdClassificacao)
                dataAdapt.Fill(dtClassificacao)
                dataAdapt.Dispose()

            End Using

        Catch aEx As Exception
            ' The error is stored rather than thrown so that the release below always runs; it is
            ' rethrown afterwards.
            atException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), aEx)
        End Try

        ' Runs after both success and a failed load, returning the connection to DBControl.
        DBControl.ReleaseDBConnection(dbConClassificacao)

        If atException IsNot Nothing Then Throw atException

        Return dtClassificacao

    End Function

    ''' <summary>
    ''' Same base query as report 414, with three differences. Filtro.TipoSocorroFilho chooses
    ''' between each category's own code and its rolled-up parent/root. Detail rows add Gravidade.
    ''' The timeout is ten times longer.
    ''' </summary>
    Public Shared Function CarregaDTReport415(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim dbConClassificacao As SqlConnection = Nothing
        Dim xSql As Text.StringBuilder
        Dim atException As ApplicationException = Nothing
        Dim bTemFiltro As Boolean = False
        Dim dtClassificacao As New DataTable
        Dim xWhereTem1 As String = String.Empty

        Try
            dbConClassificacao = DBControl.GetDBConnection(Filtro.UseDB)
        Catch aEx As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), aEx)
        End Try

        Try

            Using sqlCmdClassificacao As New SqlClient.SqlCommand
                xSql = New Text.StringBuilder
                ' Example: a 15-second connection timeout gives the command 150 seconds.
                sqlCmdClassificacao.CommandTimeout = dbConClassificacao.ConnectionTimeout * 10

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    xSql.Append(" SELECT   ")
                Else
                    xSql.Append(" SELECT  TOP 1000000 ")
                End If

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    ' TipoSocorroFilho is a nullable Boolean; Nothing is treated as False, which
                    ' means group by parent type.
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        xSql.Append(" TS.COD_TS AS ""Código"",  ")
                        xSql.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado')  AS ""Descrição"", ")
                    Else
                        xSql.Append(" ISNULL(TS.COD_PAI, 0) AS ""Código"", ")
                        xSql.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado')  AS ""Descrição"", ")
                    End If
                Else
                    ' For CID10, the Código column appears only in Dados mode, so detail rows
                    ' start at Descrição in both branches.
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        'Se quiser trazer os filtrados
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            xSql.Append(" CID.COD_CID10 AS ""Código"", ")
                        End If
                        xSql.Append(" CID.DESCRICAO AS ""Descrição"", ")
                    Else
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            ' CID.COD exists only in the derived table built below. That table is
                            ' used exactly when Dados mode holds and TipoSocorroFilho is not True,
                            ' which matches this branch.
                            xSql.Append(" CID.COD AS ""Código"", ")
                        End If
                        xSql.Append(" CID.DESCRICAO AS ""Descrição"", ")
                    End If
                End If
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    xSql.Append(" COUNT(*) AS ""Valor""	")
                Else
                    xSql.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    xSql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    xSql.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
                    xSql.Append(" P.NOME AS ""Paciente"",  ")
                    xSql.Append(" P.IDADE as ""Idade"",  ")
                    xSql.Append(" P.MESES as ""Meses"",  ")
                    ' Gravidade appears only in report 415's detail output.
                    xSql.Append(" D.GRAVIDADE as ""Gravidade"",  ")
                    xSql.Append("  CASE D.DECISAO   ")
                    xSql.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    xSql.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    xSql.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    xSql.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    xSql.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    xSql.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    xSql.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    xSql.Append("  ISNULL((SELECT TOP 1 R.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    xSql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    xSql.Append("  ISNULL((SELECT  C.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    xSql.Append("  ISNULL((SELECT  B.NOME ")
                    xSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    xSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    xSql.Append("  (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
                    xSql.Append("  (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
                    xSql.Append("  (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"" ")
                End If
                xSql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                xSql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT  IN ")
                xSql.Append("             (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    xSql.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    ' The Is Nothing check guards .Value. This condition must stay in step with
                    ' the SELECT at 168 and the GROUP BY at 263, which reference CID.COD.
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados _
                        And (Filtro.TipoSocorroFilho Is Nothing OrElse Filtro.TipoSocorroFilho.Value = False) Then

                        ' Maps each CID10 code to its root ancestor, looking at most three levels
                        ' deep. Roots map to themselves, children map to a root parent, and
                        ' grandchildren map to a root grandparent. Example: C under B under root A
                        ' gives the row (C, A, A's description). Codes four or more levels deep
                        ' get no row and drop out of the inner join.
                        xSql.AppendLine("	INNER JOIN (")
                        xSql.AppendLine("		SELECT COD_CID10, COD_CID10 AS COD, DESCRICAO FROM CID10 WITH (NOLOCK)")
                        xSql.AppendLine("		WHERE COD_PAI IS NULL")
                        xSql.AppendLine("		UNION")
                        xSql.AppendLine("		SELECT FILHO.COD_CID10, PAI.COD_CID10 AS COD, PAI.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        xSql.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        xSql.AppendLine("		WHERE PAI.COD_PAI IS NULL")
                        xSql.AppendLine("		UNION")
                        xSql.AppendLine("		SELECT FILHO.COD_CID10, AVO.COD_CID10 AS COD, AVO.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        xSql.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        xSql.AppendLine("			INNER JOIN CID10  AS AVO WITH (NOLOCK) ON PAI.COD_PAI = AVO.COD_CID10")
                        xSql.AppendLine("		WHERE AVO.COD_PAI IS NULL")
                        ' Joining on the decision's own code makes each decision count under its
                        ' root.
                        xSql.AppendLine("		) AS CID ON CID.COD_CID10 = D.COD_CID10 ")
                    Else
                        ' Child mode and every detail query use the decision's own CID10 row,
                        ' aliased CID so later column references keep working.
                        xSql.Append(" INNER JOIN CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ")
                    End If
                End If
                xSql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                xSql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem	")
                xSql.Append(" WHERE (CH.MOTIVO = 2) ")
                xSql.Append(" AND D.DECISAO = 1 ")
                bTemFiltro = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, xSql, sqlCmdClassificacao, bTemFiltro)

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                            ' Child grouping uses TS.COD_TS; Valor is still column 3, so ORDER BY
                            ' 3 DESC puts the largest counts first.
                            xSql.Append(" GROUP BY TS.COD_TS, TS.DESCRICAO	")
                        Else
                            xSql.Append(" GROUP BY TS.COD_PAI	")
                        End If
                        xSql.Append(" ORDER BY 3 DESC	")
                    Else
                        ' In detail mode for help types, column 2 is Descrição, so rows sort by
                        ' description rather than by time.
                        xSql.Append(" ORDER BY 2 ")
                    End If
                Else
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            ' The columns here are Código, Descrição, Valor, so ordinal 3 again
                            ' means the count.
                            xSql.Append(" GROUP BY CID.COD_CID10, CID.DESCRICAO ")
                            xSql.Append(" ORDER BY 3 DESC ")
                        Else
                            xSql.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    Else
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            ' Groups by the root code. Example: one decision coded B and one coded
                            ' C, both under root A, give a single row for A with Valor 2.
                            xSql.Append(" GROUP BY CID.COD, CID.DESCRICAO ")
                            xSql.Append(" ORDER BY 3 DESC ")
                        Else
                            xSql.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    End If
                End If

                sqlCmdClassificacao.CommandText = xSql.ToString
                sqlCmdClassificacao.Connection = dbConClassificacao

                dtClassificacao = New DataTable
                Dim dataAdapt As New SqlClient.SqlDataAdapter(sqlCmdClassificacao)
                dataAdapt.Fill(dtClassificacao)
                dataAdapt.Dispose()

            End Using

        Catch aEx As Exception
            ' Held until the connection is released, as in report 414.
            atException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), aEx)
        End Try

        ' Always reached once a connection was obtained, whether the load succeeded or failed.
        DBControl.ReleaseDBConnection(dbConClassificacao)

        If atException IsNot Nothing Then Throw atException

        Return dtClassificacao

    End Function

#End Region

End Class
