' Builds and runs the SQL for reports 108 and 210 as shared functions of the partial DBReports
' class, and each returns a DataTable filled by a SqlDataAdapter. Both take the same path: get a
' connection from DBControl using Filtro.UseDB, build the SQL text in a StringBuilder whose
' columns depend on Filtro.TipoDadosConsulta, add fixed conditions, let MontaFiltrosSAPHReports
' add the report filters to the same builder and command, then add the grouping or ordering. Query
' errors are held in a local exception so the connection is released before the error is rethrown.
' Report 210 runs two queries one after the other and fills both into the same table.
Imports EVTADOR.SAPHControle.Base
Imports SAPHPBO.SAPHObj
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO

Partial Public Class DBReports


    ''' <summary>
    ''' Returns either an hourly summary of LIGACOES rows (Dados mode) or one detail row per call
    ''' (any other mode), both limited by the same joins and WHERE conditions.
    ''' </summary>
    Public Shared Function CarregaDTReport108(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim cnPrincipal As SqlConnection = Nothing
        Dim strComando As StringBuilder
        ' Holds a query failure until the connection has been released at the end of the method.
        Dim objException As ApplicationException = Nothing
        Dim bolExisteCondicao As Boolean = False
        Dim dtAux As DataTable = New DataTable()

        ' A connection failure is wrapped with a localized message and thrown at once, so the
        ' query block below only runs with a connection in hand.
        Try
            cnPrincipal = DBControl.GetDBConnection(Filtro.UseDB)
        Catch objE As Exception
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), objE)
        End Try

        Try
            Using cmTotalRegistros As New SqlClient.SqlCommand
                strComando = New StringBuilder
                ' The command timeout is taken from the connection's timeout, not left at the
                ' command default.
                cmTotalRegistros.CommandTimeout = cnPrincipal.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    ' The outer query averages the wait per hour: for waits of 10 and 15 in one
                    ' hour, SUM is 25 and COUNT(*) is 2, so 12.5 rounds to 13. The cast to DECIMAL
                    ' before dividing keeps the fraction that integer division would lose.
                    strComando.Append(" SELECT HORA AS ""Código"", " &
                                      " HORA AS ""Descrição"", " &
                                      " CAST( " &
                                            "  ROUND(CAST(SUM(TEMPO_ESPERA) AS DECIMAL) / CAST( COUNT(*) AS DECIMAL), 0) AS DECIMAL(5,0)) AS Valor ")

                    ' Opens a derived table that is closed as X near the end, so the shared FROM,
                    ' WHERE and filter text below lands inside this subquery in Dados mode.
                    strComando.Append(" FROM ( ")

                    strComando.Append("     SELECT P.COD_FP AS FUNCAO,  ")
                    ' Style 108 gives hh:mi:ss, and VARCHAR(2) keeps only the first two
                    ' characters, so 14:35:10 becomes "14". SUBSTRING from 1 for 5 then returns
                    ' those same two characters, and the outer query groups on them.
                    strComando.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA,  ")
                    strComando.Append("     LI.TEMPO_ESPERA  AS TEMPO_ESPERA  ")
                Else

                    ' TOP caps the detail listing at one million rows.
                    strComando.Append(" SELECT TOP 1000000  ")
                    strComando.Append(" LI.COD_CHAMADO as Chamado, ")
                    ' Style 103 formats the start as dd/mm/yyyy.
                    strComando.Append(" CONVERT(VARCHAR, LI.HORA_INICIO,103) as ""Data"", ")
                    ' Style 14 gives hh:mi:ss:mmm, and VARCHAR(5) keeps hh:mi, so 09:07:33:120
                    ' becomes "09:07".
                    strComando.Append(" CONVERT(VARCHAR(5), LI.HORA_INICIO,14) as ""Hora Inicio"", ")
                    strComando.Append(" CONVERT(VARCHAR(5), LI.HORA_FIM,14) as ""Hora Fim"", ")
                    ' The cast to INT drops any fractional part of the stored wait.
                    strComando.Append(" CAST(LI.TEMPO_ESPERA AS INT) AS ""Tempo Reação"", ")
                    ' Call length in seconds minus the wait: a call from 10:00:00 to 10:03:00 with
                    ' a wait of 20 gives 180 - 20 = 160.
                    strComando.Append(" cast(DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM)-LI.TEMPO_ESPERA as integer) AS ""Tempo Atendimento TARM"", ")
                    strComando.Append(" LI.SENTIDO AS Sentido,  ")
                    strComando.Append(" LI.CLASSIFICACAO as ""Classificação"",  ")
                    ' Turns the numeric classification into a label, and any code outside 1 to 23
                    ' becomes 'não registrada'. Only the codes kept by the IN list further down
                    ' can reach this CASE.
                    strComando.Append(" CASE LI.CLASSIFICACAO   ")
                    strComando.Append("     WHEN 1 THEN 'Chamando'   ")
                    strComando.Append("     WHEN 2 THEN 'Atendida'   ")
                    strComando.Append("     WHEN 3 THEN 'Transferida'   ")
                    strComando.Append("     WHEN 4 THEN 'Informações'   ")
                    strComando.Append("     WHEN 5 THEN 'Engano'   ")
                    strComando.Append("     WHEN 6 THEN 'Trote'   ")
                    strComando.Append("     WHEN 7 THEN 'Repetida'   ")
                    strComando.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    strComando.Append("     WHEN 9 THEN 'Regulação'   ")
                    strComando.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    strComando.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    strComando.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    strComando.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    strComando.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    strComando.Append("     WHEN 15 THEN 'Interrompida'   ")
                    strComando.Append("     WHEN 16 THEN 'Decisão'   ")
                    strComando.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    strComando.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    strComando.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    strComando.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    strComando.Append("     WHEN 21 THEN 'Atrelada'   ")
                    strComando.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    strComando.Append("     WHEN 23 THEN 'Abandonada'   ")
                    strComando.Append("     ELSE 'não registrada'    ")
                    strComando.Append(" END AS ""Descrição"", ")

                    strComando.Append(" U.LOGIN as ""Login"", ")
                    strComando.Append(" LI.RAMAL AS Ramal, ")
                    strComando.Append(" LI.TELEFONE AS Telefone ")
                End If

                ' This FROM is shared by both modes: after the inner SELECT in Dados mode, and
                ' after the detail columns otherwise. The INNER JOINs drop calls with no matching
                ' user or person.
                strComando.Append("        FROM LIGACOES LI  WITH (NOLOCK) 	")
                strComando.Append("        INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                strComando.Append("        INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA  	")

                strComando.Append("        WHERE  LI.SENTIDO = 1 ")
                strComando.Append("        AND    P.COD_FP = 2 ")

                ' Only these classification codes are counted. Codes such as 3 (Transferida) and
                ' 23 (Abandonada) are excluded from both modes.
                strComando.Append("        AND    LI.CLASSIFICACAO in (1,2,4,5,6,7,8,9,15) ")
                ' Calls with no end time or no wait are dropped, so the DATEDIFF in the detail
                ' column and the SUM in the average never see a NULL here.
                strComando.Append("        AND    LI.HORA_FIM IS NOT NULL ")
                strComando.Append("        AND    LI.TEMPO_ESPERA IS NOT NULL ")
                ' Waits of 300 or more are excluded from both the average and the listing.
                strComando.Append("        AND    LI.TEMPO_ESPERA < 300 ")

                ' The WHERE clause already has conditions, so the flag is set before the builder,
                ' the command and the flag go to MontaFiltrosSAPHReports. Its text must be added
                ' before the closing parenthesis and ORDER BY below, or it would fall outside the
                ' subquery.
                bolExisteCondicao = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, strComando, cmTotalRegistros, bolExisteCondicao)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Closes the derived table. FUNCAO is always 2 because of the WHERE clause, so
                    ' grouping by it still gives one row per hour. ORDER BY 1, 2 sorts on the hour
                    ' text in Código and Descrição.
                    strComando.Append(" ) AS X GROUP BY HORA, FUNCAO")
                    strComando.Append(" ORDER BY 1, 2")
                Else
                    ' Detail rows come out in order of call start.
                    strComando.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                cmTotalRegistros.CommandText = strComando.ToString()
                cmTotalRegistros.Connection = cnPrincipal

                ' A fresh table receives the rows, so a failed Fill leaves the returned table
                ' empty.
                dtAux = New DataTable()
                Dim oAdapter = New SqlDataAdapter(cmTotalRegistros)
                oAdapter.Fill(dtAux)
                oAdapter.Dispose()
            End Using
        Catch objE As Exception
            ' The failure is stored, not thrown, so the connection release below still runs.
            objException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabLIGACOESSingular")), objE)
        End Try

        ' Runs whether or not the query failed, and only after the query block has finished with
        ' the connection.
        DBControl.ReleaseDBConnection(cnPrincipal)

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return dtAux

    End Function


    ''' <summary>
    ''' Counts or lists decisions of types 1 to 4 in two passes: first each patient's earliest
    ''' decision with TIPO_DECISAO = 1, then that patient's later decisions of the same type. Both
    ''' result sets go into the same table.
    ''' </summary>
    Public Shared Function CarregaDTReport210(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim cnPrincipal As SqlConnection = Nothing
        Dim strComando As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bolExisteCondicao As Boolean = False
        ' This one table receives both queries' rows. The second Fill adds to it and does not
        ' replace it.
        Dim dtAux As DataTable = New DataTable()
        Dim cmLigacoesString As String = String.Empty

        Try
            cnPrincipal = DBControl.GetDBConnection(Filtro.UseDB)
        Catch objE As Exception
            ' A connection failure is thrown at once, so neither query runs without a connection.
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), objE)
        End Try


        Try
            Using cmTotalRegistros As New SqlClient.SqlCommand
                cmTotalRegistros.CommandTimeout = cnPrincipal.ConnectionTimeout
                strComando = New StringBuilder

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' In Dados mode the select list starts with the code only. The CASE added next
                    ' begins with a comma, so it continues either branch's list.
                    strComando.Append(" SELECT D.DECISAO AS ""Código"" ")
                Else

                    strComando.Append(" SELECT  TOP 1000000  ")
                    strComando.Append(" CH.COD_CHAMADO AS ""Chamado"" ")
                    strComando.Append(" , convert(varchar,ch.HORA_INICIO,103) as ""Data"" ")
                    strComando.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora"" ")
                    strComando.Append(" , P.NOME AS ""Nome paciente"" ")
                    ' ISNULL turns a missing incident (from the LEFT JOIN) into an empty string.
                    strComando.Append(" , ISNULL(IC.NOME, '') as ""Incidente""  ")
                    ' LR comes from a LEFT JOIN, so a decision with no call gets NULL here and
                    ' falls to the ELSE blank.
                    strComando.Append(" , Case LR.CLASSIFICACAO  ")
                    strComando.Append(" WHEN 1  THEN 'Chamando' ")
                    strComando.Append(" WHEN 2  THEN 'Atendida' ")
                    strComando.Append(" WHEN 3  THEN 'Transferida' ")
                    strComando.Append(" WHEN 4  THEN 'Informações' ")
                    strComando.Append(" WHEN 5  THEN 'Engano' ")
                    strComando.Append(" WHEN 6  THEN 'Trote' ")
                    strComando.Append(" WHEN 7  THEN 'Repetida' ")
                    strComando.Append(" WHEN 8  THEN 'Fora de Abrangencia' ")
                    strComando.Append(" WHEN 9  THEN 'Regulação' ")
                    strComando.Append(" WHEN 10 THEN 'Confirmação de Endereço' ")
                    strComando.Append(" WHEN 11 THEN 'Confirmação de Paciente' ")
                    strComando.Append(" WHEN 12 THEN 'Confirmação de Leito' ")
                    strComando.Append(" WHEN 13 THEN 'Comunicação de Equipe' ")
                    strComando.Append(" WHEN 14 THEN 'Não Classificada' ")
                    strComando.Append(" WHEN 15 THEN 'Interrompida' ")
                    strComando.Append(" WHEN 16 THEN 'Decisão' ")
                    strComando.Append(" WHEN 17 THEN 'Confirmação de Medico' ")
                    strComando.Append(" WHEN 18 THEN 'Confirmação de Transp' ")
                    strComando.Append(" WHEN 19 THEN 'Confirmação de Responsavel' ")
                    strComando.Append(" WHEN 20 THEN 'Comunicação do Hospital' ")
                    strComando.Append(" WHEN 21 THEN 'Atrelada' ")
                    strComando.Append(" WHEN 22 THEN 'Serviço de Apoio' ")
                    strComando.Append(" WHEN 23 THEN 'Abandonada' ")
                    strComando.Append(" ELSE ' ' ")
                    strComando.Append(" END AS ""Ligação"" ")

                End If


                ' Labels the decision code. Only codes 1 to 4 pass the WHERE clause, so rows from
                ' this first query show the plain labels for those four codes.
                strComando.Append(" , Case D.DECISAO ")
                strComando.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
                strComando.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
                strComando.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
                strComando.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
                strComando.Append(" WHEN 5  THEN 'Não Atribuída' ")
                strComando.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                strComando.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
                strComando.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                strComando.Append(" WHEN 9  THEN 'Cancelado' ")
                strComando.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                strComando.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                strComando.Append(" ELSE 'Decisão Não Definida' ")
                ' The trailing comma expects the next column: COUNT(*) in Dados mode, the
                ' regulator's name otherwise.
                strComando.Append(" END AS ""Descrição"", ")

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' In Dados mode each row is a decision code with its label and the number of
                    ' patients whose first decision had that code.
                    strComando.Append(" COUNT(*) AS ""Valor"" ")
                Else
                    strComando.Append(" PE.NOME AS Regulador, ")
                    ' Region of the call's origin, found through its neighbourhood. TOP 1 keeps
                    ' one name when the neighbourhood maps to several regions, and ISNULL gives an
                    ' empty string when there is none.
                    strComando.Append(" ISNULL((SELECT TOP 1 R.NOME ")
                    strComando.Append("         FROM LOCAIS L WITH (NOLOCK) 	")
                    strComando.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    strComando.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    strComando.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    strComando.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
                    ' City of the origin neighbourhood. It is empty when the origin place or its
                    ' neighbourhood is missing, because BO comes from LEFT JOINs.
                    strComando.Append(" ISNULL((SELECT  C.NOME ")
                    strComando.Append("         FROM CIDADES C WITH (NOLOCK) ")
                    strComando.Append("         WHERE C.COD_CIDADE = BO.COD_CIDADE) , '') AS ""Cidade"", ")
                    strComando.Append("  E.NOME AS ""Nome Equipe"" ")
                End If

                ' DadosOrigem also goes through the non-Dados branch above, so the address and
                ' neighbourhood columns come after "Nome Equipe". Missing address parts turn into
                ' empty strings before they are joined with a space.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    strComando.Append(" , ISNULL(LO.ENDERECO, '') + ' ' + ISNULL(LO.NUMERAL, '') as ""Endereço""   ")
                    strComando.Append(" , BO.NOME AS ""Bairro""   ")
                End If

                strComando.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Joining on the lowest COD_DECISAO with TIPO_DECISAO = 1 gives each patient at
                ' most one decision row here. A patient with no such decision gets no row, because
                ' this is an INNER JOIN.
                strComando.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) ")
                strComando.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' Team, origin, neighbourhood, incident and call are optional (LEFT JOINs), while
                ' the deciding user and their person record are required (INNER JOINs).
                strComando.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                strComando.Append(" LEFT OUTER JOIN LOCAIS LO WITH (NOLOCK) ON LO.COD_LOCAL = CH.COD_ORIGEM ")
                strComando.Append(" LEFT OUTER JOIN BAIRROS BO WITH (NOLOCK) ON BO.COD_BAIRRO = LO.COD_BAIRRO ")
                strComando.Append(" LEFT OUTER JOIN INCIDENTES IC WITH (NOLOCK) ON IC.COD_INCIDENTE = D.COD_INCIDENTE ")
                strComando.Append(" LEFT OUTER JOIN LIGACOES LR WITH (NOLOCK) ON LR.COD_LIGACAO = D.COD_LIGACAO ")
                strComando.Append(" INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = D.COD_USUARIO ")
                strComando.Append(" INNER JOIN PESSOAS PE WITH (NOLOCK) ON PE.COD_PESSOA = U.COD_PESSOA ")

                ' Only calls with MOTIVO 0 or 1 count, and only decisions coded 1 to 4.
                strComando.Append(" WHERE (CH.MOTIVO = 0 Or CH.MOTIVO = 1) ")
                strComando.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")

                ' The WHERE clause is already open, so the flag is set before the report filters
                ' are added. The GROUP BY or ORDER BY must follow them.
                bolExisteCondicao = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, strComando, cmTotalRegistros, bolExisteCondicao)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' The grouping leaves this first set with no explicit order. The CASE on
                    ' D.DECISAO is allowed because it uses only the grouped column.
                    strComando.Append(" GROUP BY D.DECISAO ")
                Else
                    strComando.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                ' The command is bound to the shared connection, which stays open for the second
                ' query.
                cmTotalRegistros.CommandText = strComando.ToString()
                cmTotalRegistros.Connection = cnPrincipal

                dtAux = New DataTable()
                Dim oAdapter = New SqlDataAdapter(cmTotalRegistros)
                oAdapter.Fill(dtAux)
                oAdapter.Dispose()
            End Using
        Catch objE As Exception
            ' The failure is stored and the second query still runs. If that one also fails, its
            ' exception replaces this one, and only the last failure is thrown.
            objException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), objE)
        End Try

        Try
            ' A new command and builder are used for the second pass. Its select list has the same
            ' shape and column names, so its rows line up with the first pass's columns in dtAux.
            Using cmTotalRegistros As New SqlClient.SqlCommand
                cmTotalRegistros.CommandTimeout = cnPrincipal.ConnectionTimeout
                strComando = New StringBuilder

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    strComando.Append(" SELECT D.DECISAO AS ""Código"" ")
                Else

                    strComando.Append(" SELECT  TOP 1000000  ")
                    strComando.Append(" CH.COD_CHAMADO AS ""Chamado"" ")
                    strComando.Append(" , convert(varchar,ch.HORA_INICIO,103) as ""Data"" ")
                    strComando.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora"" ")
                    strComando.Append(" , P.NOME AS ""Nome paciente"" ")
                    strComando.Append(" , ISNULL(IC.NOME, '') as ""Incidente""  ")
                    strComando.Append(" , Case LR.CLASSIFICACAO  ")
                    strComando.Append(" WHEN 1  THEN 'Chamando' ")
                    strComando.Append(" WHEN 2  THEN 'Atendida' ")
                    strComando.Append(" WHEN 3  THEN 'Transferida' ")
                    strComando.Append(" WHEN 4  THEN 'Informações' ")
                    strComando.Append(" WHEN 5  THEN 'Engano' ")
                    strComando.Append(" WHEN 6  THEN 'Trote' ")
                    strComando.Append(" WHEN 7  THEN 'Repetida' ")
                    strComando.Append(" WHEN 8  THEN 'Fora de Abrangencia' ")
                    strComando.Append(" WHEN 9  THEN 'Regulação' ")
                    strComando.Append(" WHEN 10 THEN 'Confirmação de Endereço' ")
                    strComando.Append(" WHEN 11 THEN 'Confirmação de Paciente' ")
                    strComando.Append(" WHEN 12 THEN 'Confirmação de Leito' ")
                    strComando.Append(" WHEN 13 THEN 'Comunicação de Equipe' ")
                    strComando.Append(" WHEN 14 THEN 'Não Classificada' ")
                    strComando.Append(" WHEN 15 THEN 'Interrompida' ")
                    strComando.Append(" WHEN 16 THEN 'Decisão' ")
                    strComando.Append(" WHEN 17 THEN 'Confirmação de Medico' ")
                    strComando.Append(" WHEN 18 THEN 'Confirmação de Transp' ")
                    strComando.Append(" WHEN 19 THEN 'Confirmação de Responsavel' ")
                    strComando.Append(" WHEN 20 THEN 'Comunicação do Hospital' ")
                    strComando.Append(" WHEN 21 THEN 'Atrelada' ")
                    strComando.Append(" WHEN 22 THEN 'Serviço de Apoio' ")
                    strComando.Append(" WHEN 23 THEN 'Abandonada' ")
                    strComando.Append(" ELSE ' ' ")
                    strComando.Append(" END AS ""Ligação"" ")
                End If


                ' Same decision codes but different labels: 1 to 4 get the 'SEG DEC:' prefix.
                ' Since the WHERE clause keeps only 1 to 4, each row from this pass can be told
                ' apart from first-pass rows by its Descrição.
                strComando.Append(" , Case D.DECISAO ")
                strComando.Append(" WHEN 5  THEN 'Não Atribuída'  ")
                strComando.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                strComando.Append(" WHEN 7  THEN 'Remoção Não Necessária'   ")
                strComando.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                strComando.Append(" WHEN 9  THEN 'Cancelado' ")
                strComando.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                strComando.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                strComando.Append(" WHEN 1  THEN 'SEG DEC: Intervenção Necessária e Possível'  ")
                strComando.Append(" WHEN 2  THEN 'SEG DEC: Intervenção Necessária e Sem Meios' ")
                strComando.Append(" WHEN 3  THEN 'SEG DEC: Intervenção Não Pertinente'  ")
                strComando.Append(" WHEN 4  THEN 'SEG DEC: Sem Dados Para Decidir'  ")
                strComando.Append(" ELSE 'Decisão Não Definida'  ")
                strComando.Append(" END AS ""Descrição"", ")

                ' In Dados mode this counts later decisions per code, so one code can appear twice
                ' in the combined table. For example, first-pass codes 1 and 2 plus second-pass
                ' codes 1 and 3 give four rows, two with Código 1 but different labels.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    strComando.Append(" COUNT(*) AS ""Valor"" ")
                Else
                    strComando.Append(" PE.NOME AS Regulador, ")
                    strComando.Append(" ISNULL((SELECT TOP 1 R.NOME ")
                    strComando.Append("         FROM LOCAIS L WITH (NOLOCK) 	")
                    strComando.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                    strComando.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    strComando.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    strComando.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
                    strComando.Append(" ISNULL((SELECT  C.NOME ")
                    strComando.Append("         FROM CIDADES C WITH (NOLOCK) ")
                    strComando.Append("         WHERE C.COD_CIDADE = BO.COD_CIDADE) , '') AS ""Cidade"", ")
                    strComando.Append(" E.NOME AS ""Nome Equipe"" ")
                End If

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    strComando.Append(" , ISNULL(LO.ENDERECO, '') + ' ' + ISNULL(LO.NUMERAL, '') as ""Endereço""   ")
                    strComando.Append(" , BO.NOME AS ""Bairro""   ")
                End If

                strComando.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Picks every TIPO_DECISAO = 1 decision of the patient except the earliest one. A
                ' patient with a single such decision adds no rows here, and one with three adds
                ' two.
                strComando.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.TIPO_DECISAO = 1 ")
                strComando.Append("                       AND D.COD_DECISAO <> (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) ")

                strComando.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  ")
                strComando.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                strComando.Append(" LEFT OUTER JOIN LOCAIS LO WITH (NOLOCK) ON LO.COD_LOCAL = CH.COD_ORIGEM ")
                strComando.Append(" LEFT OUTER JOIN BAIRROS BO WITH (NOLOCK) ON BO.COD_BAIRRO = LO.COD_BAIRRO  	")
                strComando.Append(" LEFT OUTER JOIN INCIDENTES IC WITH (NOLOCK) ON IC.COD_INCIDENTE = D.COD_INCIDENTE ")
                strComando.Append(" LEFT OUTER JOIN LIGACOES LR WITH (NOLOCK) ON LR.COD_LIGACAO = D.COD_LIGACAO ")
                strComando.Append(" INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = D.COD_USUARIO ")
                strComando.Append(" INNER JOIN PESSOAS PE WITH (NOLOCK) ON PE.COD_PESSOA = U.COD_PESSOA ")

                ' The same call and decision limits as the first pass, so the two sets differ only
                ' in which decision of each patient they use.
                strComando.Append(" WHERE (CH.MOTIVO = 0 Or CH.MOTIVO = 1) ")
                strComando.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")

                bolExisteCondicao = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, strComando, cmTotalRegistros, bolExisteCondicao)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    strComando.Append(" GROUP BY D.DECISAO  ")
                    ' ORDER BY 3 sorts on the third column, Valor, so in Dados mode the second
                    ' pass's rows are added with the largest counts first.
                    strComando.Append("  ORDER BY 3 DESC    ")
                Else
                    ' Detail rows of this pass are ordered by call start, but they still come
                    ' after all rows of the first pass in the table.
                    strComando.Append(" ORDER BY CH.HORA_INICIO ")

                End If

                cmTotalRegistros.CommandText = strComando.ToString()
                cmTotalRegistros.Connection = cnPrincipal

                ' dtAux is not recreated here, so Fill adds these rows after the first pass's
                ' rows. If the first pass failed, the table holds only this pass's rows.
                Dim oAdapter = New SqlDataAdapter(cmTotalRegistros)
                oAdapter.Fill(dtAux)
                oAdapter.Dispose()
            End Using
        Catch objE As Exception
            objException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), objE)
        End Try


        ' Released after both passes, so a failure in either one still reaches this line before it
        ' is rethrown.
        DBControl.ReleaseDBConnection(cnPrincipal)

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return dtAux

    End Function

End Class
