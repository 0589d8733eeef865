' Builds and runs two SQL Server reports over each patient's latest type-2 decision, returning
' each as a DataTable. Both functions build the query in a StringBuilder in a fixed order: select
' list, joins, base WHERE, extra conditions from MontaFiltrosSAPHReports, then grouping and
' ordering. The filter's TipoDadosConsulta chooses between an aggregate count (Dados) and a
' row-per-patient listing with call, decision, team and location columns. The report's
' TipoSocorroCID chooses grouping by tipo de socorro or by CID10, and TipoSocorroFilho chooses
' child or parent level. CarregaDTReport216 splits counts by patient sex and CarregaDTReport217 by
' age band; both release the connection before rethrowing any query failure.
Imports System.Collections.Generic
Imports System.LINQ
Imports System.Text
Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex

Partial Public Class DBReports

    ''' <summary>
    ''' Returns either counts per sex and tipo de socorro or CID group (Dados), or one row per
    ''' patient with call, decision and location details. Only patients whose latest TIPO_DECISAO =
    ''' 2 decision has a matching type or CID row appear, because every join used for grouping here
    ''' is an INNER JOIN.
    ''' </summary>
    Public Shared Function CarregaDTReport216(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim SqlBuilder As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim blnFilterWhereApplied As Boolean = False
        Dim B3D As Boolean = False
        Dim oDT As New DataTable
        Dim RecordsListSort As String = String.Empty

        Try
            ' A connection failure is wrapped and thrown at once. No connection exists yet, so
            ' there is nothing to release.
            oDBConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch objException As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), objException)
        End Try

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                SqlBuilder = New StringBuilder
                ' This value is only provisional. The command timeout is set again to ten times
                ' this value just before the query runs.
                oCmd.CommandTimeout = oDBConn.ConnectionTimeout


                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    SqlBuilder.Append(" SELECT   ")
                Else
                    ' In the detail listing the result is capped at one million rows.
                    SqlBuilder.Append(" SELECT  TOP 1000000 ")
                    ' Style 103 gives dd/mm/yyyy. Style 14 gives hh:mi:ss:mmm, so varchar(5) keeps
                    ' only hh:mi (14:05:33:120 becomes "14:05").
                    SqlBuilder.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    SqlBuilder.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    SqlBuilder.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    SqlBuilder.Append(" , P.NOME AS ""Paciente"",   ")
                    ' A NULL sex gives an empty string and 'M' gives MASCULINO. Any other non-null
                    ' value, not only 'F', is shown as FEMININO.
                    SqlBuilder.Append("  CASE   ")
                    SqlBuilder.Append("       WHEN P.SEXO IS NOT NULL THEN  ")
                    SqlBuilder.Append("           CASE   ")
                    SqlBuilder.Append("               WHEN P.SEXO = 'M' THEN 'MASCULINO'  ")
                    SqlBuilder.Append("               ELSE 'FEMININO'  ")
                    SqlBuilder.Append("           END    ")
                    SqlBuilder.Append("       ELSE '' ")
                    SqlBuilder.Append("   END AS Sexo,  ")
                End If

                ' The grouping columns come from TIPOS_SOCORRO (alias TS) or from CID10 (alias
                ' CID), matching the join chosen further down. The Código column is emitted only
                ' in Dados mode.
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                    ' TipoSocorroFilho is nullable. Comparing Nothing with True yields Nothing,
                    ' which If treats as False, so an unset value takes the parent-level branch.
                    If Filtro.TipoSocorroFilho = True Then
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            SqlBuilder.Append(" TS.COD_TS AS ""Código"",  ")
                        End If

                        ' The description is prefixed with the raw sex code and " - ", so each row
                        ' label already carries the sex that GROUP BY also splits on. A type with
                        ' no description reads 'Não Registrado'.
                        SqlBuilder.Append("  P.SEXO + ' - ' + ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS ""Descrição"", ")
                    Else
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            ' At parent level the code is the type's COD_PAI, and 0 when the type
                            ' has no parent. The description is looked up by that parent code, so
                            ' a parentless type falls to 'Não Registrado'.
                            SqlBuilder.Append(" ISNULL(TS.COD_PAI, 0) AS ""Código"", ")
                        End If

                        SqlBuilder.Append("  P.SEXO + ' - ' + ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS ""Descrição"", ")
                    End If
                Else
                    If Filtro.TipoSocorroFilho = True Then
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            SqlBuilder.Append(" CID.COD_CID10 AS ""Código"", ")
                        End If

                        SqlBuilder.Append("  P.SEXO + ' - ' + CID.DESCRICAO AS ""Descrição"", ")
                    Else
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            ' CID.COD exists only in the derived CID table built below, which maps
                            ' every code to its root code. It is used only in Dados mode without
                            ' child level.
                            SqlBuilder.Append(" CID.COD AS ""Código"", ")
                        End If

                        SqlBuilder.Append("  P.SEXO + ' - ' + CID.DESCRICAO AS ""Descrição"", ")
                    End If
                End If

                If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                    ' Valor counts the patients in each group, and the ORDER BY refers to it by
                    ' this alias.
                    SqlBuilder.Append(" COUNT(*) AS ""Valor""	")
                Else
                    ' Decision codes are turned into readable labels. Any code not listed here
                    ' shows 'Decisão Não Definida'.
                    SqlBuilder.Append("  CASE D.DECISAO   ")
                    SqlBuilder.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    SqlBuilder.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    SqlBuilder.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    SqlBuilder.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    SqlBuilder.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    SqlBuilder.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    SqlBuilder.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    SqlBuilder.Append(" , E.NOME AS ""Equipe""  ")
                    SqlBuilder.Append(" , ISNULL(IL.NOME, '') AS ""Descrição Incidente"" ")
                    ' TOP 1 keeps the subquery scalar when a bairro belongs to several regions
                    ' through REGIOES_LOCAIS. A bairro with no region gives an empty string.
                    SqlBuilder.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    SqlBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    SqlBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    SqlBuilder.Append("   ISNULL((SELECT  B.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    SqlBuilder.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    SqlBuilder.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If

                SqlBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Only the decision with the highest COD_DECISAO among the patient's TIPO_DECISAO
                ' = 2 decisions is kept. Patients without such a decision drop out.
                SqlBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                SqlBuilder.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")
                SqlBuilder.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    SqlBuilder.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else

                    ' For CID counts at parent level, this derived table maps each CID10 code to
                    ' its top-level ancestor, up to two levels deep. Example: a grandchild X under
                    ' parent Y under root Z gives the row (X, Z, description of Z), so X is
                    ' counted under Z. Codes nested deeper get no row and are excluded by the
                    ' INNER JOIN.
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados And Not (Filtro.TipoSocorroFilho.HasValue AndAlso Filtro.TipoSocorroFilho.Value) Then
                        SqlBuilder.AppendLine("	INNER JOIN (")
                        SqlBuilder.AppendLine("		SELECT COD_CID10, COD_CID10 AS COD, DESCRICAO FROM CID10 WITH (NOLOCK)")
                        SqlBuilder.AppendLine("		WHERE COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		UNION")
                        SqlBuilder.AppendLine("		SELECT FILHO.COD_CID10, PAI.COD_CID10 AS COD, PAI.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        SqlBuilder.AppendLine("		WHERE PAI.COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		UNION")
                        SqlBuilder.AppendLine("		SELECT FILHO.COD_CID10, AVO.COD_CID10 AS COD, AVO.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS AVO WITH (NOLOCK) ON PAI.COD_PAI = AVO.COD_CID10")
                        SqlBuilder.AppendLine("		WHERE AVO.COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		) AS CID ON CID.COD_CID10 = D.COD_CID10 ")
                    Else
                        ' At child level, and in the detail listing, each decision joins its own
                        ' CID10 row directly.
                        SqlBuilder.Append(" INNER JOIN CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ")
                    End If
                End If

                SqlBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' This is a LEFT join, so decisions without an incident record are kept. Their IL
                ' columns are NULL, which the base WHERE allows.
                SqlBuilder.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                SqlBuilder.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem	")
                ' Only calls with MOTIVO 0 or 1 are reported. Rows whose incident has TIPO_CONDUTA
                ' 1 are excluded, while rows with no incident at all stay.
                SqlBuilder.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                SqlBuilder.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                ' The WHERE clause is already open at this point. Whatever MontaFiltrosSAPHReports
                ' appends to the same builder and command ends up between these base conditions
                ' and the GROUP BY or ORDER BY below.
                blnFilterWhereApplied = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, SqlBuilder, oCmd, blnFilterWhereApplied)

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                    If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                        ' As above, an unset nullable TipoSocorroFilho counts as False here and
                        ' groups by parent code.
                        If Filtro.TipoSocorroFilho Then
                            SqlBuilder.Append(" GROUP BY TS.COD_TS, TS.DESCRICAO, P.SEXO	")
                        Else
                            SqlBuilder.Append(" GROUP BY TS.COD_PAI, P.SEXO	")
                        End If

                        ' Groups are listed by sex, then by count with the largest first.
                        SqlBuilder.Append(" ORDER BY P.SEXO, VALOR DESC	")
                    Else
                        ' The detail listing is chronological by call start.
                        SqlBuilder.Append(" ORDER BY CH.HORA_INICIO	")
                    End If
                Else

                    If Filtro.TipoSocorroFilho Then
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            ' The GROUP BY must list every non-aggregated column of the select
                            ' list for its branch. Changing a Código or Descrição expression above
                            ' needs a matching change here.
                            SqlBuilder.Append(" GROUP BY CID.COD_CID10, CID.DESCRICAO, P.SEXO ")
                            SqlBuilder.Append(" ORDER BY P.SEXO, VALOR DESC ")
                        Else
                            SqlBuilder.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    Else
                        If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                            SqlBuilder.Append(" GROUP BY CID.COD, CID.DESCRICAO, P.SEXO ")
                            SqlBuilder.Append(" ORDER BY P.SEXO, VALOR DESC ")
                        Else
                            SqlBuilder.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    End If
                End If

                oCmd.CommandText = SqlBuilder.ToString
                ' Example: a 15 s connection timeout gives a 150 s command timeout.
                oCmd.CommandTimeout = oDBConn.ConnectionTimeout * 10
                oCmd.Connection = oDBConn


                oDT = New DataTable
                Dim oDa As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill runs the query and loads all result rows into oDT.
                oDa.Fill(oDT)
                oDa.Dispose()

                ' Only the DadosOrigem listing selects L.INFO_GPS. Other modes never call the
                ' conversion.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(oDT, "Latitude", "Longitude")
                End If

            Finally
                ' Disposal runs whether or not the query succeeded.
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch objException As Exception
            ' Query failures are held rather than thrown, so the connection release below still
            ' runs.
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), objException)
        End Try

        DBControl.ReleaseDBConnection(oDBConn)

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return oDT
    End Function

    ''' <summary>
    ''' Same structure as CarregaDTReport216, but counts are split by age band instead of sex. The
    ''' TS and CID joins are LEFT OUTER, so decisions without a match are kept and counted under
    ''' code 0 and 'Não Registrado'.
    ''' </summary>
    Public Shared Function CarregaDTReport217(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim SqlBuilder As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim blnFilterWhereApplied As Boolean = False
        Dim B3D As Boolean = False
        Dim oDT As New DataTable
        Dim RecordsListSort As String = String.Empty

        ' A missing or empty band list is replaced by a default set. The default is written into
        ' the caller's Filtro object, so the caller sees it after the call.
        If Filtro.FaixaEtariaList Is Nothing OrElse Filtro.FaixaEtariaList IsNot Nothing AndAlso Filtro.FaixaEtariaList.Count = 0 Then
            Filtro.FaixaEtariaList = New List(Of String)
            Filtro.FaixaEtariaList.Add("0-0")
            Filtro.FaixaEtariaList.Add("1-6")
            Filtro.FaixaEtariaList.Add("7-14")
            Filtro.FaixaEtariaList.Add("15-20")
            Filtro.FaixaEtariaList.Add("21-40")
            Filtro.FaixaEtariaList.Add("41-60")
            Filtro.FaixaEtariaList.Add("61-79")
            Filtro.FaixaEtariaList.Add("80-80")
        End If

        Try
            oDBConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch objException As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), objException)
        End Try

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                SqlBuilder = New StringBuilder
                ' Here the ten-fold timeout is set up front, and nothing overrides it later.
                oCmd.CommandTimeout = oDBConn.ConnectionTimeout * 10


                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' In Dados mode the per-patient query becomes the derived table X, which this
                    ' outer SELECT groups and counts. The description joins TS and FX_ETARIA with
                    ' a space.
                    SqlBuilder.Append(" SELECT  CODIGO as ""Código"", FX_ETARIA as ""Faixa Etária"", TS + ' ' + FX_ETARIA AS ""Descrição"", COUNT(*) AS ""Valor"" FROM ( SELECT ")
                Else
                    SqlBuilder.Append(" SELECT  TOP 1000000 ")
                    SqlBuilder.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    SqlBuilder.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    SqlBuilder.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    SqlBuilder.Append(" , P.NOME AS ""Paciente""   ")
                    ' The trailing comma leaves room for the age-band expression that
                    ' PreparaFaixasEtarias appends next.
                    SqlBuilder.Append(" , P.IDADE AS ""Idade"",   ")
                End If

                'monta dinamicamente
                ' In count mode the band is named FX_ETARIA, the name the outer query selects and
                ' groups by.
                PreparaFaixasEtarias(Filtro.FaixaEtariaList, SqlBuilder, oCmd, If(Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados, eTipoDadosConsultaSaphReports.SubTabBaseLogsDistinct, Filtro.TipoDadosConsulta), eComando.cmdSelect)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        If Filtro.TipoSocorroFilho Then
                            ' The inner query exposes unquoted aliases CODIGO and TS because the
                            ' outer SELECT and GROUP BY refer to them by those names.
                            SqlBuilder.Append(" TS.COD_TS AS CODIGO,  ")
                            SqlBuilder.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS TS ")
                        Else
                            ' At parent level both columns come from correlated subqueries on
                            ' D.COD_TS. The code is the type's COD_PAI (0 if absent), and the
                            ' description is the parent's description (otherwise 'Não
                            ' Registrado').
                            SqlBuilder.Append(" ISNULL((SELECT TS1.COD_PAI FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 0) AS CODIGO, ")
                            SqlBuilder.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS TS ")
                        End If
                    Else
                        If Filtro.TipoSocorroFilho Then
                            If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                                ' With the LEFT join, a decision without a CID match gets code 0
                                ' and 'Não Registrado' instead of being dropped.
                                SqlBuilder.Append(" ISNULL(CID.COD_CID10,0) AS CODIGO, ")
                            End If
                            SqlBuilder.Append(" ISNULL(CID.DESCRICAO, 'Não Registrado') AS TS ")
                        Else
                            If (Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados) Then
                                SqlBuilder.Append(" ISNULL(CID.COD,0) AS CODIGO, ")
                            End If

                            SqlBuilder.Append("  ISNULL(CID.DESCRICAO, 'Não Registrado') AS TS ")
                        End If
                    End If

                End If


                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        ' In the listing, the first column gives the parent type's description.
                        ' Atendimento gives the decision's own type description.
                        SqlBuilder.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Descrição Tipo Socorro"", ")
                        SqlBuilder.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Atendimento"", ")
                    Else
                        SqlBuilder.Append(" ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição CID"", ")
                    End If
                    SqlBuilder.Append("  CASE D.DECISAO   ")
                    SqlBuilder.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    SqlBuilder.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    SqlBuilder.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    SqlBuilder.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    SqlBuilder.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    SqlBuilder.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    SqlBuilder.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    SqlBuilder.Append(" , E.NOME AS ""Equipe""  ")
                    SqlBuilder.Append(" , ISNULL(IL.NOME, '') AS ""Descrição Incidente"" ")
                    SqlBuilder.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    SqlBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    SqlBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    SqlBuilder.Append("   ISNULL((SELECT  B.NOME ")
                    SqlBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SqlBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    SqlBuilder.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    SqlBuilder.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If

                SqlBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Unlike report 216, the latest-decision restriction is applied in the base WHERE
                ' further down, not in this join.
                SqlBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
                SqlBuilder.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    ' This is a LEFT join, so decisions whose COD_TS has no TIPOS_SOCORRO row
                    ' still reach the counts.
                    SqlBuilder.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    ' This uses the same root-code mapping as in report 216. Here it is
                    ' LEFT-joined, so codes nested deeper than grandchild stay in the result with
                    ' NULL CID columns.
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados And Not (Filtro.TipoSocorroFilho.HasValue AndAlso Filtro.TipoSocorroFilho.Value) Then
                        SqlBuilder.AppendLine("	LEFT OUTER JOIN (")
                        SqlBuilder.AppendLine("		SELECT COD_CID10, COD_CID10 AS COD, DESCRICAO FROM CID10 WITH (NOLOCK)")
                        SqlBuilder.AppendLine("		WHERE COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		UNION")
                        SqlBuilder.AppendLine("		SELECT FILHO.COD_CID10, PAI.COD_CID10 AS COD, PAI.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        SqlBuilder.AppendLine("		WHERE PAI.COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		UNION")
                        SqlBuilder.AppendLine("		SELECT FILHO.COD_CID10, AVO.COD_CID10 AS COD, AVO.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        SqlBuilder.AppendLine("			INNER JOIN CID10  AS AVO WITH (NOLOCK) ON PAI.COD_PAI = AVO.COD_CID10")
                        SqlBuilder.AppendLine("		WHERE AVO.COD_PAI IS NULL")
                        SqlBuilder.AppendLine("		) AS CID ON CID.COD_CID10 = D.COD_CID10 ")
                    Else
                        SqlBuilder.Append(" LEFT OUTER JOIN CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ")
                    End If
                End If

                SqlBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                SqlBuilder.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                SqlBuilder.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")
                SqlBuilder.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                SqlBuilder.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                ' Uses = with a scalar MAX subquery, so each patient contributes at most one
                ' decision. Patients without a TIPO_DECISAO = 2 decision are excluded.
                SqlBuilder.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")
                blnFilterWhereApplied = True

                ' Conditions appended here still fall inside derived table X in Dados mode,
                ' because X is closed only afterwards.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, SqlBuilder, oCmd, blnFilterWhereApplied)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    SqlBuilder.Append(" ) AS X	")
                    ' The optional sub-filter keeps a single age band and is passed as a
                    ' parameter, not concatenated. Its text must match a band name produced for
                    ' FX_ETARIA.
                    If Not String.IsNullOrWhiteSpace(Filtro.SubFiltroFaixaEtaria) Then
                        SqlBuilder.Append(" WHERE X.FX_ETARIA = CAST(@SubFiltroFaixaEtaria AS VARCHAR(50)) ")
                        oCmd.Parameters.AddWithValue("@SubFiltroFaixaEtaria", Filtro.SubFiltroFaixaEtaria)
                    End If
                    SqlBuilder.Append(" GROUP BY CODIGO, TS, FX_ETARIA	")
                    ' Column 4 is Valor, so groups are listed with the largest count first.
                    SqlBuilder.Append(" ORDER BY 4 DESC	")
                Else
                    SqlBuilder.Append("  ORDER BY CH.HORA_INICIO ")
                End If

                ' Parameters added by PreparaFaixasEtarias, MontaFiltrosSAPHReports and the
                ' sub-filter are already on oCmd at this point.
                oCmd.CommandText = SqlBuilder.ToString
                oCmd.Connection = oDBConn


                oDT = New DataTable
                Dim oDa As New SqlClient.SqlDataAdapter(oCmd)
                oDa.Fill(oDT)
                oDa.Dispose()

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(oDT, "Latitude", "Longitude")
                End If

            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch objException As Exception
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), objException)
        End Try

        ' This runs on success and after any query failure, before the held exception is rethrown.
        DBControl.ReleaseDBConnection(oDBConn)

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return oDT
    End Function

End Class
