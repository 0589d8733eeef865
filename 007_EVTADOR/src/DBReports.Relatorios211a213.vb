' Three report loaders build and run SQL Server queries over patients, their decisions, calls
' (CHAMADOS) and teams, each returning the result as a DataTable. Every loader runs in one of two
' modes chosen by Filtro.TipoDadosConsulta. The Dados mode returns grouped counts in columns
' Código, Descrição and Valor; the other mode returns one detail row per decision. Each follows
' the same sequence: open a connection through DBControl, build the fixed SELECT/FROM/JOIN text,
' let MontaFiltrosSAPHReports append the user's filters to the same builder and command, then add
' GROUP BY/ORDER BY and fill the table. A query failure is held until the connection has been
' released, and only then rethrown.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Partial Public Class DBReports

#Region "Relatórios"


    ''' <summary>
    ''' Counts or lists decisions linked to an incident whose TIPO_CONDUTA is 1. In Dados mode it
    ''' groups by incident (COD_INCIDENTE_LOCAL, NOME).
    ''' </summary>
    Public Shared Function CarregaDTReport211(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
        Dim con As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim FoundErr As ApplicationException = Nothing
        Dim bHouveFiltro As Boolean = False

        Dim dt As New DataTable

        Dim sFiltroFinalidade As String = String.Empty

        ''Abre a Conexao
        Try
            ' A connection failure is wrapped and thrown at once. Nothing has been opened yet, so
            ' there is nothing to release.
            con = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using oDBCommand As New SqlCommand()

                sbSQL = New StringBuilder

                ' The command timeout reuses the connection's timeout value, so a long report gets
                ' the same limit as the connection attempt.
                oDBCommand.CommandTimeout = con.ConnectionTimeout

                ' Dados mode selects only the grouping key, its name and COUNT(*). The GROUP BY
                ' appended after the filters must list exactly these non-aggregated columns.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    sbSQL.Append(" SELECT IL.COD_INCIDENTE_LOCAL AS ""Código"", IL.NOME AS 'Descrição', ")
                    sbSQL.Append(" COUNT(*) AS Valor ")
                Else
                    ' The detail mode caps output at one million rows.
                    sbSQL.Append(" SELECT  TOP 1000000  ")
                    ' Style 103 renders the date as dd/mm/yyyy. Style 14 gives hh:mi:ss:mmm, and
                    ' varchar(5) truncates it to hh:mi, so 14:05:33.120 becomes "14:05".
                    sbSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    sbSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    sbSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    sbSQL.Append(" , P.NOME AS ""Paciente"" ")
                    ' Turns the numeric decision code into a readable label. Any code not listed
                    ' falls to 'Decisão Não Definida'.
                    sbSQL.Append("  , CASE D.DECISAO   ")
                    sbSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    sbSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'" & vbTab & vbTab & vbTab & "   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    sbSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    sbSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    sbSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    sbSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    sbSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    ' TOP 1 keeps the scalar subquery to a single value when the origin's bairro
                    ' is linked to several regions. ISNULL yields '' when the call's origin has no
                    ' region.
                    sbSQL.Append(" ISNULL((SELECT TOP 1 R.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) " & vbTab)
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO" & vbTab)
                    sbSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
                    ' Returns the city of the call's origin (CH.COD_ORIGEM), or '' when none is
                    ' found.
                    sbSQL.Append(" ISNULL((SELECT  C.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Cidade"", ")
                    sbSQL.Append("  E.NOME AS ""Equipe"", ISNULL(IL.NOME, '') AS ""Descrição do incidente"" ")

                End If

                sbSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                sbSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN  ")
                ' The IN subquery keeps, per patient, only the decision row whose COD_DECISAO is
                ' the highest among that patient's decisions with TIPO_DECISAO = 2.
                sbSQL.Append("         (SELECT max(COD_DECISAO) FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 AND D.COD_INCIDENTE_LOCAL IS NOT NULL) ")

                sbSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")

                sbSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")

                ' Although this is an outer join, the WHERE clause below tests IL.TIPO_CONDUTA. A
                ' decision with no matching incident has NULL there, so it is dropped from the
                ' result.
                sbSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")

                sbSQL.Append(" WHERE (CH.MOTIVO = 0 Or CH.MOTIVO = 1) ")
                sbSQL.Append(" AND IL.TIPO_CONDUTA = 1 ")

                ' Set to True because the query already contains a WHERE clause, which tells the
                ' filter helper that the base query already has one.
                bHouveFiltro = True
                ' The helper receives both the SQL builder and the command, so filter text and
                ' anything bound to the command stay together. It must run after the WHERE and
                ' before GROUP BY/ORDER BY, or the statement would be malformed.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sbSQL, oDBCommand, bHouveFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    sbSQL.Append(" GROUP BY IL.COD_INCIDENTE_LOCAL, IL.NOME ")
                    ' Ordinal 3 is the COUNT column (Valor). Groups come out largest first:
                    ' incidents counted 40, 12 and 3 are returned in that order.
                    sbSQL.Append("  ORDER BY 3 DESC" & vbTab)
                Else
                    sbSQL.Append("  ORDER BY CH.HORA_INICIO ")
                End If


                oDBCommand.CommandText = sbSQL.ToString()
                oDBCommand.Connection = con
                dt = New DataTable()
                ' Fill opens and closes the connection itself if it is closed, and leaves it as it
                ' found it otherwise.
                Dim oDBAdapter As New SqlDataAdapter(oDBCommand)
                oDBAdapter.Fill(dt)
                oDBAdapter.Dispose()

            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown so the code below can release the connection
            ' first.
            FoundErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Always reached after the query attempt, whether it succeeded or failed, so the
        ' connection goes back before any rethrow.
        DBControl.ReleaseDBConnection(con)
        If Not FoundErr Is Nothing Then
            Throw FoundErr
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Counts or lists decisions with DECISAO = 1 on calls with MOTIVO 0 or 1. In Dados mode the
    ''' grouping is by team type or by team, depending on oRelatorio.ConsultaPorFiltroTipoEquipe.
    ''' </summary>
    Public Shared Function CarregaDTReport212(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
        Dim con As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim FoundErr As ApplicationException = Nothing
        Dim bHouveFiltro As Boolean = False

        Dim dt As New DataTable

        ''Abre a Conexao
        Try
            con = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using oDBCommand As New SqlCommand()

                sbSQL = New StringBuilder

                oDBCommand.CommandTimeout = con.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' The grouping key selected here must match the GROUP BY chosen by the same
                    ' flag after the filters.
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        sbSQL.Append(" SELECT TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")

                    Else
                        sbSQL.Append(" SELECT E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                    End If
                    sbSQL.Append(" COUNT(*) AS ""Valor"" ")
                Else
                    sbSQL.Append(" SELECT  TOP 1000000  ")
                    sbSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    sbSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    sbSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    sbSQL.Append(" , P.NOME AS ""Paciente"" ")
                    sbSQL.Append("  , CASE D.DECISAO   ")
                    sbSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    sbSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'" & vbTab & vbTab & vbTab & "   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    sbSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    sbSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    sbSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    sbSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    sbSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    ' The detail columns depend on the report's classification. TipoSocorro adds
                    ' "Tipo Socorro" and "Afecção"; any other value adds a single "CID 10" column.
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        ' Looks up the parent (COD_PAI) of the decision's TIPOS_SOCORRO row and
                        ' returns that parent's description, or 'Não Registrado' when there is no
                        ' parent.
                        sbSQL.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Tipo Socorro"", ")
                        ' Returns the description of the decision's own TIPOS_SOCORRO row, or 'Não
                        ' Registrado' when COD_TS matches nothing.
                        sbSQL.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Afecção"", ")
                    Else
                        sbSQL.Append(" ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""CID 10"", ")
                    End If

                    sbSQL.Append(" ISNULL((SELECT TOP 1 R.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) " & vbTab)
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO" & vbTab)
                    sbSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
                    sbSQL.Append(" ISNULL((SELECT  C.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Cidade"", ")

                    ' Returns the bairro of the call's origin, with '' as the fallback just like
                    ' the region and city columns.
                    sbSQL.Append(" ISNULL((SELECT  B.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Bairro"", ")

                    sbSQL.Append(" TE.NOME AS ""Tipo Equipe"", ")
                    sbSQL.Append(" E.NOME AS ""Equipe""  ")

                End If

                sbSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' The decision and call conditions sit in the ON clauses, so the base query ends
                ' without any WHERE.
                sbSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE  AND  (D.DECISAO = 1)     ")
                sbSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  AND (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                sbSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                sbSQL.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")

                ' bHouveFiltro stays False here because no WHERE clause was written, unlike the
                ' other two loaders.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sbSQL, oDBCommand, bHouveFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        ' ORDER BY 3 DESC again sorts by the count column, highest first.
                        sbSQL.Append(" GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME   " & vbTab)
                        sbSQL.Append("  ORDER BY 3 DESC" & vbTab)
                    Else
                        sbSQL.Append(" GROUP BY E.COD_EQUIPE, E.NOME   " & vbTab)
                        sbSQL.Append("  ORDER BY 3 DESC" & vbTab)
                    End If

                Else
                    ' Detail rows are listed in order of the call's start time.
                    sbSQL.Append("  ORDER BY ch.HORA_INICIO ")
                End If

                oDBCommand.CommandText = sbSQL.ToString()
                oDBCommand.Connection = con
                dt = New DataTable()
                Dim oDBAdapter As New SqlDataAdapter(oDBCommand)
                oDBAdapter.Fill(dt)
                oDBAdapter.Dispose()

            End Using

        Catch ex As Exception
            FoundErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(con)
        If Not FoundErr Is Nothing Then
            Throw FoundErr
        End If

        Return dt

    End Function


    ''' <summary>
    ''' Counts or lists decisions with DECISAO = 10 whose incident has TIPO_CONDUTA = 2. The
    ''' grouping and the classification columns are chosen by the same two flags as the previous
    ''' loader.
    ''' </summary>
    Public Shared Function CarregaDTReport213(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
        Dim con As SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim FoundErr As ApplicationException = Nothing
        Dim bHouveFiltro As Boolean = False

        Dim dt As New DataTable

        Dim sFiltroFinalidade As String = String.Empty

        ''Abre a Conexao
        Try
            con = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using oDBCommand As New SqlCommand()

                sbSQL = New StringBuilder

                oDBCommand.CommandTimeout = con.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        sbSQL.Append(" SELECT TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")

                    Else
                        sbSQL.Append(" SELECT E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                    End If
                    sbSQL.Append(" COUNT(*) AS ""Valor"" ")
                Else
                    sbSQL.Append(" SELECT  TOP 1000000  ")
                    sbSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    sbSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    sbSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    sbSQL.Append(" , P.NOME AS ""Paciente"" ")

                    ' These columns begin with a comma because the preceding Paciente column has
                    ' no trailing comma.
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        sbSQL.Append(" , ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Tipo Socorro""  ")
                        sbSQL.Append(" , ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Afecção""  ")
                    Else
                        sbSQL.Append(" , ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""CID 10"" ")
                    End If


                    ' The leading comma here closes the classification column, which, unlike the
                    ' previous loader's, does not end in a comma.
                    sbSQL.Append(", ISNULL((SELECT TOP 1 R.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) " & vbTab)
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO" & vbTab)
                    sbSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
                    sbSQL.Append(" ISNULL((SELECT  C.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Cidade"", ")

                    sbSQL.Append(" ISNULL((SELECT  B.NOME ")
                    sbSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                    sbSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    sbSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Bairro"", ")

                    sbSQL.Append(" TE.NOME AS ""Tipo Equipe"", ")
                    sbSQL.Append(" E.NOME AS ""Equipe""  ")

                End If

                sbSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                sbSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE  AND  (D.DECISAO = 10)     ")


                ' In TipoSocorro mode the inner join drops decisions whose COD_TS matches no
                ' TIPOS_SOCORRO row. The CID10 outer join keeps decisions even without a CID code.
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    sbSQL.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    sbSQL.Append(" LEFT OUTER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D.COD_CID10 ")
                End If

                sbSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  AND (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                sbSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                sbSQL.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")

                sbSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON IL.COD_INCIDENTE_LOCAL = D.COD_INCIDENTE_LOCAL  ")
                ' Because this tests a column of the outer-joined IL, decisions without a matching
                ' incident are excluded.
                sbSQL.Append(" WHERE IL.TIPO_CONDUTA = 2 ")

                ' A WHERE clause now exists, so the flag tells the filter helper to continue it.
                bHouveFiltro = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sbSQL, oDBCommand, bHouveFiltro)

                ' Column 3 in the ORDER BY is the Valor count, so teams or team types appear from
                ' most to fewest decisions.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        sbSQL.Append(" GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME ")
                        sbSQL.Append(" ORDER BY 3 DESC ")
                    Else
                        sbSQL.Append(" GROUP BY E.COD_EQUIPE, E.NOME ")
                        sbSQL.Append(" ORDER BY 3 DESC ")
                    End If

                Else
                    sbSQL.Append("  ORDER BY ch.HORA_INICIO ")
                End If

                oDBCommand.CommandText = sbSQL.ToString()
                oDBCommand.Connection = con
                dt = New DataTable()
                Dim oDBAdapter As New SqlDataAdapter(oDBCommand)
                oDBAdapter.Fill(dt)
                oDBAdapter.Dispose()

            End Using

        Catch ex As Exception
            FoundErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' The connection is released before any held error is rethrown, keeping this loader
        ' consistent with the other two.
        DBControl.ReleaseDBConnection(con)
        If Not FoundErr Is Nothing Then
            Throw FoundErr
        End If

        Return dt

    End Function


#End Region

End Class
