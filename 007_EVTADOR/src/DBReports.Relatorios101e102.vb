' Builds and runs SQL Server report queries over calls, patients, decisions, teams and events, and
' returns the results as DataTables. ClausulaSelectRawData and ClausulaFrom each produce one half
' of a raw-data query, and both halves share the same table aliases. CarregaDTReport101 and
' CarregaDTReport102 follow one pattern. Each obtains a connection from DBControl, builds a query
' over LIGACOES whose shape depends on whether aggregated data or detail rows are requested, and
' hands the same builder and command to MontaFiltrosSAPHReports. It then fills a DataTable,
' releases the connection, and rethrows any load failure wrapped in an ApplicationException.
Imports System.Text
Imports System.Drawing
Imports TeldeRex
Partial Public Class DBReports

    ''' <summary>
    ''' Replaces the serialized INFO_GPS column with two text columns. The table must already
    ''' contain INFO_GPS, and the two new column names must not exist yet, or Columns.Add raises
    ''' DuplicateNameException. Values are written through the literal names "Latitude" and
    ''' "Longitude". A row whose INFO_GPS is DBNull or empty keeps both new cells empty.
    ''' </summary>
    Private Shared Sub ConverteColunaInfoGPSParaLatLong(ByVal oDT As DataTable, ByVal sColLat As String, ByVal sColLong As String)
        oDT.Columns.Add(sColLat)
        oDT.Columns.Add(sColLong)

        For Each oDR As DataRow In oDT.Rows
            If Not oDR("INFO_GPS") Is DBNull.Value Then
                Dim sInfoGPS As String = oDR("INFO_GPS").ToString
                If Not String.IsNullOrEmpty(sInfoGPS) Then
                    Dim oInfoGPS As BOInfoGPS = BOInfoGPS.Deserialize(sInfoGPS)
                    oDR("Latitude") = oInfoGPS.Marcador.GpsLat
                    oDR("Longitude") = oInfoGPS.Marcador.GpsLong
                End If
            End If
        Next
        ' The source column is removed only after the loop has read every row. Because of this, a
        ' second call on the same table fails when it reads INFO_GPS.
        oDT.Columns.Remove("INFO_GPS")
    End Sub


    ''' <summary>
    ''' Returns only the SELECT list of the raw-data query, with no FROM. It relies on the aliases
    ''' that ClausulaFrom defines: P, CH, D1, D2, TS or CID10, E, TE, IL, EV1, EV2 and EV3. Build
    ''' both clauses from the same oParametro so that the TipoSocorro branch here matches the join
    ''' chosen there.
    ''' </summary>
    Private Shared Function ClausulaSelectRawData(ByVal oParametro As ParametrosRelatorio) As String
        Dim Str As New System.Text.StringBuilder()

        ' TOP caps the result at one million rows.
        Str.Append(" SELECT  TOP 1000000 ")
        ' PreparaFaixasTempos writes into the same builder, between TOP and the Data column, so
        ' its text comes first in the column list. It is skipped when ListaFaixasTempos is
        ' Nothing.
        If oParametro.ListaFaixasTempos IsNot Nothing Then PreparaFaixasTempos(oParametro.ListaFaixasTempos, oParametro.RelatorioSelecionado, Str, oParametro.Filtro.TipoDadosConsulta)
        ' Style 103 renders the date as dd/mm/yyyy.
        Str.Append("   CONVERT(VARCHAR,ch.HORA_INICIO,103) AS 'Data' ")
        ' DATEPART(DW) depends on the session's DATEFIRST setting. The mapping 1 = Domingo holds
        ' for the default DATEFIRST of 7.
        Str.Append("   ,CASE DATEPART(DW,ch.HORA_INICIO) WHEN 2 THEN 'Segunda' WHEN 3 THEN 'Terça' WHEN 4 THEN 'Quarta' WHEN 5 THEN 'Quinta' WHEN 6 THEN 'Sexta' WHEN 7 THEN 'Sábado' WHEN 1 THEN 'Domingo' ELSE 'Não Registrado' END AS 'Dia' ")
        ' Style 14 gives hh:mi:ss:mmm, and VARCHAR(5) truncates it to hh:mi. For example,
        ' 14:37:05:120 becomes 14:37. The next column keeps only two characters, giving 14.
        Str.Append("   ,CONVERT(VARCHAR(5),ch.HORA_INICIO,14) AS 'Horário' ")
        Str.Append("   ,convert(varchar(2),ch.HORA_INICIO,14) as 'Hora' ")

        Str.Append("   ,CH.COD_CHAMADO AS 'Chamado' ")
        Str.Append("   ,CASE CH.MOTIVO WHEN 0 THEN 'SOCORRO' WHEN 1 THEN 'MULTIPLAS_VITIMAS' WHEN 2 THEN 'REG. SECUNDARIA' WHEN 3 THEN 'EVENTO' ELSE 'Não Registrado' END AS 'Motivo' ")
        ' Removes line feed, carriage return and hyphen characters from the patient name. A NULL
        ' name becomes an empty string.
        Str.Append("   ,ISNULL(REPLACE(REPLACE(REPLACE(P.NOME, CHAR(10), ''), CHAR(13), ''), CHAR(45), ''), '') AS 'Paciente' ")

        If oParametro.RelatorioSelecionado.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
            ' TS Presumido is the description of the parent type (COD_PAI). Afecção Presumida is
            ' the type itself, with its line breaks removed. Each falls back to 'Não Registrado'
            ' when no row is found.
            Str.Append("   ,ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS 'TS Presumido' ")
            Str.Append("   ,ISNULL((SELECT REPLACE(REPLACE(TS1.DESCRICAO, CHAR(10), ''), CHAR(13), '') FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS 'Afecção Presumida' ")
        Else
            Str.Append(" , ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D1.COD_CID10), 'Não Registrado') AS ""CID 10"" ")
        End If

        Str.Append("   ,CASE D1.GRAVIDADE WHEN 1 THEN 'ILESO' WHEN 2 THEN 'PEQUENA' WHEN 3 THEN 'MEDIA' WHEN 4 THEN 'SEVERA' WHEN 5 THEN 'INDETERMINADA' WHEN 6 THEN 'MORTE' ELSE 'Não Registrado' END AS 'Gravidade Presumida' ")
        Str.Append("   ,TE.NOME AS 'Tipo Equipe' ")
        Str.Append("   ,E.NOME AS 'Equipe' ")

        ' Each of these time columns is read per patient from a decision with TIPO_DECISAO 1 and
        ' DECISAO 1, rounded to a whole number. It becomes 0 when no such decision exists. The
        ' inner P1 and D1 aliases shadow the outer ones only inside the subquery.
        Str.Append("   ,ISNULL((SELECT  top 1 CAST(ROUND(D1.TEMPO_ACIONAMENTO , 0) AS INT)  ")
        Str.Append("            FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                 INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("            WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("          ), 0) AS 'Tempo de Acionamento' ")

        Str.Append("   ,ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_PARTIDA , 0) AS INT) ")
        Str.Append("            FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                 INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("            WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("          ), 0) AS 'Tempo de Partida' ")

        Str.Append("   ,ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_DESLOCAMENTO, 0) AS INT) ")
        Str.Append("            FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                 INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("            WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("         ), 0) AS 'Tempo de Deslocamento Local' ")

        ' This column uses the stored TEMPO_ATENDIMENTO_LOCAL of the patient's highest-coded
        ' decision with DECISAO 6 and TIPO_DECISAO 2. If there is none, it falls back to the
        ' seconds from EV3 (event 4) to EV2 (event 7). For example, EV3 at 10:00:00 and EV2 at
        ' 10:25:30 gives 1530. It becomes 0 when either event is missing.
        Str.Append("   ,ISNULL((SELECT top 1  CAST(ROUND(D2.TEMPO_ATENDIMENTO_LOCAL , 0) AS INT) ")
        Str.Append("            FROM PACIENTES P2  WITH (NOLOCK) ")
        Str.Append("                 INNER JOIN DECISOES D2 WITH (NOLOCK) ON D2.COD_PACIENTE = P2.COD_PACIENTE AND (D2.DECISAO = 6 AND D2.TIPO_DECISAO = 2) ")
        Str.Append("                       AND D2.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WHERE COD_PACIENTE = D2.COD_PACIENTE AND (DECISAO = 6 AND TIPO_DECISAO = 2)) ")
        Str.Append("            WHERE P2.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("         ), ")
        Str.Append("         ISNULL(DATEDIFF(S, EV3.DATAHORA, EV2.DATAHORA), '0') ")
        Str.Append("         ) AS 'Tempo de Atendimento Local' ")
        Str.Append("   ,ISNULL(IL.NOME, '') AS 'Incidente Local' ")

        ' The label comes from D2, the patient's latest type-2 decision. Code 6 shows an empty
        ' string. A patient with no D2 row gets 'Decisão Não Definida'.
        Str.Append("   ,CASE D2.DECISAO WHEN 1  THEN 'Intervenção Necessária e Possível' WHEN 2  THEN 'Intervenção Necessária e Sem Meios' WHEN 3  THEN 'Intervenção Não Pertinente' ")
        Str.Append("                    WHEN 4  THEN 'Sem Dados Para Decidir'            WHEN 5  THEN 'Não Atribuída'                      WHEN 6  THEN '' ")
        Str.Append("                    WHEN 7  THEN 'Remoção Não Necessária'            WHEN 8  THEN 'APH Não Realizado'                  WHEN 9  THEN 'Cancelado' ")
        Str.Append("                    WHEN 10 THEN 'Mantido em Regulação'              WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
        Str.Append("    ELSE 'Decisão Não Definida' END AS 'Decisão Destino' ")

        ' This uses the same DECISAO 6 / TIPO_DECISAO 2 latest-decision lookup as the local
        ' service time, but reads TEMPO_DESLOCAMENTO instead. It defaults to 0.
        Str.Append("   ,ISNULL((SELECT top 1 CAST(ROUND(D2.TEMPO_DESLOCAMENTO, 0) AS INT) ")
        Str.Append("            FROM PACIENTES P2  WITH (NOLOCK) ")
        Str.Append("                 INNER JOIN DECISOES D2 WITH (NOLOCK) ON D2.COD_PACIENTE = P2.COD_PACIENTE AND (D2.DECISAO = 6 AND D2.TIPO_DECISAO = 2) ")
        Str.Append("                       AND D2.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WHERE COD_PACIENTE = D2.COD_PACIENTE AND (DECISAO = 6 AND TIPO_DECISAO = 2)) ")
        Str.Append("            WHERE P2.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("         ), 0) AS 'Tempo de Deslocamento Destino' ")

        ' Seconds from EV1 (event 6) to EV2 (event 7). It is 0 when either event is absent.
        Str.Append("   ,ISNULL(DATEDIFF(S, EV1.DATAHORA, EV2.DATAHORA), '0') AS 'Tempo No Destino' ")

        ' The total repeats, term by term, the expressions of the six columns above and adds them
        ' up. For example, 60 + 120 + 600 + 1530 + 900 + 300 = 3510. Any change to one of those
        ' columns must be copied here as well, or the sum stops matching them.
        Str.Append("   ,CAST( ROUND(ISNULL(( ")
        Str.Append("   + ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_ACIONAMENTO, 0) AS INT) ")
        Str.Append("             FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                  INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("             WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("   ), 0) ")
        Str.Append("   + ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_PARTIDA, 0) AS INT) ")
        Str.Append("             FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                  INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("             WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("   ), 0) ")
        Str.Append("   + ISNULL((SELECT top 1 CAST(ROUND(D1.TEMPO_DESLOCAMENTO, 0) AS INT) ")
        Str.Append("             FROM PACIENTES P1  WITH (NOLOCK) ")
        Str.Append("                  INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P1.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1 ")
        Str.Append("             WHERE P1.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("   ), 0) ")
        Str.Append("   + ISNULL((SELECT top 1 CAST(ROUND(D2.TEMPO_ATENDIMENTO_LOCAL, 0) AS INT) ")
        Str.Append("             FROM PACIENTES P2  WITH (NOLOCK) ")
        Str.Append("                  INNER JOIN DECISOES D2 WITH (NOLOCK) ON D2.COD_PACIENTE = P2.COD_PACIENTE AND (D2.DECISAO = 6 AND D2.TIPO_DECISAO = 2) ")
        Str.Append("                         AND D2.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WHERE COD_PACIENTE = D2.COD_PACIENTE AND (DECISAO = 6 AND TIPO_DECISAO = 2)) ")
        Str.Append("             WHERE P2.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("   ), ")
        Str.Append("   ISNULL(DATEDIFF(S, EV3.DATAHORA, EV2.DATAHORA), '0') ")
        Str.Append("   ) ")
        Str.Append("   + ISNULL((SELECT top 1 CAST(ROUND(D2.TEMPO_DESLOCAMENTO, 0) AS INT) ")
        Str.Append("             FROM PACIENTES P2  WITH (NOLOCK) ")
        Str.Append("                  INNER JOIN DECISOES D2 WITH (NOLOCK) ON D2.COD_PACIENTE = P2.COD_PACIENTE AND (D2.DECISAO = 6 AND D2.TIPO_DECISAO = 2) ")
        Str.Append("                         AND D2.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WHERE COD_PACIENTE = D2.COD_PACIENTE AND (DECISAO = 6 AND TIPO_DECISAO = 2)) ")
        Str.Append("             WHERE P2.COD_PACIENTE = P.COD_PACIENTE ")
        Str.Append("   ), 0) ")
        Str.Append("   + ISNULL(DATEDIFF(S, EV1.DATAHORA, EV2.DATAHORA), '0') ")
        Str.Append("   ), 0), 0) AS INT) AS 'Tempo Total Soma Parciais' ")

        ' Measures the elapsed seconds from the D1 decision's DATAHORA to EV2. The result is 0
        ' when EV2 is missing.
        Str.Append("   ,ISNULL(DATEDIFF(S, D1.DATAHORA, EV2.DATAHORA), '0') AS 'Tempo Total Calculado' ")

        Return Str.ToString
    End Function


    ''' <summary>
    ''' The inner join on D1 keeps only patients with a DECISAO = 1 decision. A patient with several
    ''' such decisions produces one row per decision. The inner joins to E and TE also drop
    ''' decisions without a matching team or team type.
    ''' </summary>
    Private Shared Function ClausulaFrom(ByVal oParametro As ParametrosRelatorio) As String
        Dim sqlFrom As New System.Text.StringBuilder

        sqlFrom.Append(" FROM PACIENTES P WITH (NOLOCK) ")
        sqlFrom.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
        sqlFrom.Append(" INNER JOIN DECISOES D1 WITH (NOLOCK) ON D1.COD_PACIENTE = P.COD_PACIENTE AND D1.DECISAO = 1 ")
        If oParametro.RelatorioSelecionado.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
            sqlFrom.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D1.COD_TS ")
        Else
            sqlFrom.Append(" LEFT OUTER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D1.COD_CID10 ")
        End If
        sqlFrom.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D1.COD_EQUIPE ")
        sqlFrom.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")
        ' D2 is the patient's highest-coded decision with TIPO_DECISAO 2. The left join keeps
        ' patients that have none, leaving the D2 and IL columns NULL.
        sqlFrom.Append(" LEFT OUTER JOIN DECISOES D2 ON D2.COD_PACIENTE = P.COD_PACIENTE AND D2.COD_DECISAO IN ")
        sqlFrom.Append("                 (SELECT MAX(D3.COD_DECISAO)  FROM DECISOES D3 WHERE D3.COD_PACIENTE = P.COD_PACIENTE AND D3.TIPO_DECISAO = 2 ) ")

        sqlFrom.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D2.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")

        ' EV1 is the lowest-coded event 6 recorded by the same team for any patient of the same
        ' call. Inside the subquery, P is re-aliased, while CH and E still refer to the outer row.
        ' EV2 and EV3 below use the same rule for events 7 and 4.
        sqlFrom.Append(" LEFT OUTER JOIN EVENTOS EV1 ON EV1.COD_EVENTO = (SELECT MIN(COD_EVENTO) FROM EVENTOS EV11 ")
        sqlFrom.Append("									                INNER JOIN DECISOES D ON D.COD_DECISAO = EV11.COD_DECISAO ")
        sqlFrom.Append("									                INNER JOIN PACIENTES P ON P.COD_PACIENTE = D.COD_PACIENTE ")
        sqlFrom.Append("									                WHERE EV11.COD_EQUIPE = E.COD_EQUIPE AND  EV11.EVENTO = 6 ")
        sqlFrom.Append("									                AND CH.COD_CHAMADO = P.COD_CHAMADO) ")

        sqlFrom.Append(" LEFT OUTER JOIN EVENTOS EV2 ON EV2.COD_EVENTO = (SELECT MIN(COD_EVENTO) FROM EVENTOS EV22 ")
        sqlFrom.Append("												INNER JOIN DECISOES D ON D.COD_DECISAO = EV22.COD_DECISAO ")
        sqlFrom.Append("												INNER JOIN PACIENTES P ON P.COD_PACIENTE = D.COD_PACIENTE ")
        sqlFrom.Append("                                                 WHERE EV22.COD_EQUIPE = e.COD_EQUIPE And EV22.EVENTO = 7 ")
        sqlFrom.Append("												AND CH.COD_CHAMADO = P.COD_CHAMADO) ")

        sqlFrom.Append(" LEFT OUTER JOIN EVENTOS EV3 ON EV3.COD_EVENTO = (SELECT MIN(COD_EVENTO) FROM EVENTOS EV33 ")
        sqlFrom.Append("												    INNER JOIN DECISOES D ON D.COD_DECISAO = EV33.COD_DECISAO ")
        sqlFrom.Append("												    INNER JOIN PACIENTES P ON P.COD_PACIENTE = D.COD_PACIENTE ")
        sqlFrom.Append("												    WHERE EV33.COD_EQUIPE = E.COD_EQUIPE AND  EV33.EVENTO = 4 ")
        sqlFrom.Append("												    AND CH.COD_CHAMADO = P.COD_CHAMADO) ")

        Return sqlFrom.ToString
    End Function


#Region " RELATÓRIOS SAPHRADIO "

    ''' <summary>
    ''' Loads incoming calls (SENTIDO = 1) restricted to a fixed set of classifications. In Dados
    ''' mode it returns counts per classification, in descending order. Otherwise it returns one row
    ''' per call, ordered by start time.
    ''' </summary>
    Public Shared Function CarregaDTReport101(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim SQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bJaTemInnerClassif As Boolean = False

        Dim oDTRet As New DataTable
        Try
            ' A connection failure is rethrown at once. No connection exists yet, so there is
            ' nothing to release.
            oCon = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        Try
            oCmd = New SqlClient.SqlCommand
            Try
                SQL = New StringBuilder

                ' The command timeout reuses the connection's timeout value, in seconds.
                oCmd.CommandTimeout = oCon.ConnectionTimeout

                ' In Dados mode the outer list is Código, Classificação and Valor, so the later
                ' ORDER BY 3 sorts by the count. Detail mode adds the call, date, hour and phone
                ' columns before Classificação.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    SQL.Append(" SELECT CODIGO as ""Código"", ")
                Else
                    SQL.Append(" SELECT TOP 1000000 ")
                    SQL.Append(" COD_CHAMADO ")
                    SQL.Append(" , convert(varchar, HORA_INICIO,103) as ""Data Início"" ")
                    SQL.Append(" , convert(varchar(5), HORA_INICIO,14) as ""Hora Início"", ")
                    SQL.Append(" Telefone, ")
                End If
                ' Translates the classification code taken from derived table X into a label.
                ' Codes outside 1 to 23 become 'não registrada'.
                SQL.Append(" CASE CODIGO   ")
                SQL.Append("     WHEN 1 THEN 'Chamando'   ")
                SQL.Append("     WHEN 2 THEN 'Atendida'   ")
                SQL.Append("     WHEN 3 THEN 'Transferida'   ")
                SQL.Append("     WHEN 4 THEN 'Informações'   ")
                SQL.Append("     WHEN 5 THEN 'Engano'   ")
                SQL.Append("     WHEN 6 THEN 'Trote'   ")
                SQL.Append("     WHEN 7 THEN 'Repetida'   ")
                SQL.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                SQL.Append("     WHEN 9 THEN 'Regulação'   ")
                SQL.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                SQL.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                SQL.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                SQL.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                SQL.Append("     WHEN 14 THEN 'Não Classificada'   ")
                SQL.Append("     WHEN 15 THEN 'Interrompida'   ")
                SQL.Append("     WHEN 16 THEN 'Decisão'   ")
                SQL.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                SQL.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                SQL.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                SQL.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                SQL.Append("     WHEN 21 THEN 'Atrelada'   ")
                SQL.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                SQL.Append("     WHEN 23 THEN 'Abandonada'   ")
                SQL.Append("     ELSE 'não registrada'    ")
                SQL.Append(" END AS ""Classificação"", ")
                SQL.Append(" Valor ")
                SQL.Append(" FROM ( ")

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Dados mode groups inside X and counts calls per classification. Detail mode
                    ' gives each call a constant Valor of 1.
                    SQL.Append("         SELECT LI.CLASSIFICACAO AS CODIGO,  ")
                    SQL.Append("         COUNT(*) AS VALOR	")
                Else
                    SQL.Append(" SELECT LI.COD_LIGACAO AS COD_LIGACAO, LI.COD_CHAMADO AS COD_CHAMADO, LI.CLASSIFICACAO AS CODIGO, LI.HORA_INICIO AS HORA_INICIO, LI.SENTIDO AS SENTIDO, LI.TELEFONE AS TELEFONE, 1 AS VALOR ")
                End If
                SQL.Append("         FROM LIGACOES LI  WITH (NOLOCK) 	")
                SQL.Append("         WHERE  LI.SENTIDO = 1 ")
                bJaTemInnerClassif = True
                ' Only classifications 1, 2, 4 to 9 and 15 are kept, even though the CASE above
                ' also has labels for the others.
                SQL.Append("         AND (LI.CLASSIFICACAO = 1 OR  LI.CLASSIFICACAO = 2 OR ")
                SQL.Append("              LI.CLASSIFICACAO = 4 OR  LI.CLASSIFICACAO = 5 OR LI.CLASSIFICACAO = 6  OR ")
                SQL.Append("              LI.CLASSIFICACAO = 7 OR LI.CLASSIFICACAO = 8 OR LI.CLASSIFICACAO = 9 OR LI.CLASSIFICACAO = 15) ")

                ' MontaFiltrosSAPHReports appends to the same SQL text and receives oCmd along
                ' with the flag. Its output therefore lands inside X's WHERE clause. It must run
                ' before the closing parenthesis is appended and before CommandText is assigned.
                Call MontaFiltrosSAPHReports(Filtro, oRelatorio, SQL, oCmd, bJaTemInnerClassif)
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Closes derived table X. In Dados mode the grouping happens inside X, and the
                    ' outer query only labels and sorts the results.
                    SQL.Append("         GROUP BY LI.CLASSIFICACAO ) AS X	")
                    SQL.Append(" ORDER BY 3 DESC	")
                Else
                    SQL.Append(" ) AS X 	")
                    SQL.Append(" ORDER BY HORA_INICIO ")
                End If

                ' CommandText is assigned only after every fragment, including the filters, has
                ' been appended.
                oCmd.CommandText = SQL.ToString
                oCmd.Connection = oCon
                oDTRet = New DataTable()

                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill opens the connection if it is closed and returns it to its previous state
                ' afterwards.
                oDA.Fill(oDTRet)
                oDA.Dispose()
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' A build or load error is stored instead of thrown. This lets ReleaseDBConnection run
            ' first, and the stored exception is thrown just after.
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oCon)

        If Not oExc Is Nothing Then
            Throw oExc
        End If

        Return oDTRet
    End Function
    ''' <summary>
    ''' Loads incoming calls by hour and extension. In Dados mode it returns the average number of
    ''' calls per day for each hour and RAMAL pair. Otherwise it returns detail rows with the user's
    ''' login and function.
    ''' </summary>
    Public Shared Function CarregaDTReport102(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim SQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bJaTemInnerClassif As Boolean = False

        Dim oDTRet As New DataTable
        Try
            oCon = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        Try
            oCmd = New SqlClient.SqlCommand
            Try
                SQL = New StringBuilder

                oCmd.CommandTimeout = oCon.ConnectionTimeout
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    SQL.Append(" SELECT HORA AS ""Código"",  RAMAL AS ""Descrição"",  ")
                    ' The count is divided by NumeroDias written as a decimal literal, so the
                    ' division is not integer division. For example, 45 calls over 30 days gives
                    ' ROUND(1.5, 1) = 1.5. A NumeroDias of 0 makes SQL Server raise a
                    ' divide-by-zero error, which reaches the caller wrapped in the
                    ' ApplicationException.
                    SQL.AppendFormat(" round(COUNT(*) / {0}.0,1) AS Valor   ", Filtro.NumeroDias)
                Else
                    SQL.Append(" SELECT TOP 1000000  ")
                    SQL.Append(" LI.COD_CHAMADO  ")
                    SQL.Append(" , convert(varchar, LI.HORA_INICIO,103) as ""Data Início"" ")
                    SQL.Append(" , convert(varchar(5), LI.HORA_INICIO,14) as ""Hora Início"", ")
                    SQL.Append(" CASE LI.CLASSIFICACAO   ")
                    SQL.Append("     WHEN 1 THEN 'Chamando'   ")
                    SQL.Append("     WHEN 2 THEN 'Atendida'   ")
                    SQL.Append("     WHEN 3 THEN 'Transferida'   ")
                    SQL.Append("     WHEN 4 THEN 'Informações'   ")
                    SQL.Append("     WHEN 5 THEN 'Engano'   ")
                    SQL.Append("     WHEN 6 THEN 'Trote'   ")
                    SQL.Append("     WHEN 7 THEN 'Repetida'   ")
                    SQL.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    SQL.Append("     WHEN 9 THEN 'Regulação'   ")
                    SQL.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    SQL.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    SQL.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    SQL.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    SQL.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    SQL.Append("     WHEN 15 THEN 'Interrompida'   ")
                    SQL.Append("     WHEN 16 THEN 'Decisão'   ")
                    SQL.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    SQL.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    SQL.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    SQL.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    SQL.Append("     WHEN 21 THEN 'Atrelada'   ")
                    SQL.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    SQL.Append("     WHEN 23 THEN 'Abandonada'   ")
                    SQL.Append("     ELSE 'não registrada'    ")
                    SQL.Append(" END AS ""Classificação"", ")
                    SQL.Append(" U.LOGIN as ""Login"", ")
                    SQL.Append(" FP.NOME_CURTO AS ""Função"",")
                    SQL.Append(" LI.RAMAL AS ""Ramal"", ")
                    SQL.Append(" LI.TELEFONE AS Telefone ")
                End If

                ' In Dados mode the FROM, joins and WHERE that follow become the body of derived
                ' table X, which projects only RAMAL and HORA. In detail mode the same text is the
                ' outer query's own FROM.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    SQL.Append(" FROM ( ")
                    SQL.Append("     SELECT  LI.RAMAL AS RAMAL,  ")
                    ' Style 108 gives hh:mi:ss, and VARCHAR(2) keeps only the hour. For example,
                    ' 14:37:05 becomes 14, and the SUBSTRING leaves it unchanged.
                    SQL.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA	")
                End If
                SQL.Append("         FROM LIGACOES LI  WITH (NOLOCK) 	")
                ' The left joins keep calls that have no user, person or professional function.
                ' For those calls, Login and Função come back NULL.
                SQL.Append("         LEFT OUTER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                SQL.Append("         LEFT OUTER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA  	")
                SQL.Append("         LEFT OUTER JOIN FUNCOES_PROFISSIONAIS FP WITH (NOLOCK) ON FP.COD_FP = P.COD_FP  	")
                SQL.Append("         WHERE  LI.SENTIDO = 1 ")
                ' Unlike report 101, no classification restriction is appended here. The flag is
                ' still set before the filter builder is called.
                bJaTemInnerClassif = True

                Call MontaFiltrosSAPHReports(Filtro, oRelatorio, SQL, oCmd, bJaTemInnerClassif)
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Closes X and groups by hour and extension. ORDER BY 1, 2 sorts by Código
                    ' (hour) and then Descrição (extension).
                    SQL.Append(" ) AS X GROUP BY HORA, RAMAL")
                    SQL.Append(" ORDER BY 1, 2")
                Else
                    SQL.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                oCmd.CommandText = SQL.ToString
                oCmd.Connection = oCon
                oDTRet = New DataTable()
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(oDTRet)
                oDA.Dispose()
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' Same deferral as report 101. The error is kept until after the connection is
            ' released, then thrown.
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try
        DBControl.ReleaseDBConnection(oCon)
        If Not oExc Is Nothing Then
            Throw oExc
        End If
        Return oDTRet
    End Function
#End Region

End Class
