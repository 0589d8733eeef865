' Runs the aggregate patient-count reports against the data warehouse. ExecutaRelatorio picks one
' Cmd* builder by report kind, and that builder writes a SELECT over patients, calls, decisions
' and locations into the shared SqlCommand. Each builder passes the same StringBuilder and command
' to MontaFiltros, which appends the optional filter predicates and adds their parameters. The
' command is then run and DR2Obj turns each row into a code, name and quantity object. Because the
' filters are joined with AND, a builder must call MontaFiltros after its fixed WHERE and before
' any GROUP BY, and its SELECT must expose COD, NOME and QUANTIDADE.
Imports System.Data.SqlClient
Imports System.Text

Namespace SAPHGestao

    ''' <summary>
    ''' Only shared members; holds no state between calls, as each call builds its own
    ''' StringBuilder, command and result list.
    ''' </summary>
    Public Class DBConsultaRelatorio

        ''' <summary>
        ''' Adds one predicate for each filter property that has a value, in a fixed order, so a
        ''' filter left unset simply adds nothing. bWhere decides the joining word: the first
        ''' predicate gets WHERE and every later one gets AND, and the flag is set to True after the
        ''' first. All callers here pass the literal True because their text already ends in a WHERE
        ''' clause, so every filter is joined with AND. Parameter names differ per filter, so each
        ''' is added to the command at most once per call.
        ''' </summary>
        Protected Shared Sub MontaFiltros(Filtro As FiltroConsultaRelatorio, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
            ' With no filter object the query text and the command's parameters are left exactly
            ' as the caller built them.
            If Filtro Is Nothing Then Exit Sub

            If Filtro.CodCidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Filters by city through the location's neighbourhood, since the location is tied
                ' to a neighbourhood rather than directly to a city.
                sb.Append("	L.COD_BAIRRO IN (SELECT COD_BAIRRO FROM BAIRROS WHERE COD_CIDADE = @CodCidade) ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If

            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A region is matched as the set of neighbourhoods listed for it in
                ' REGIOES_LOCAIS.
                sb.Append("	L.COD_BAIRRO IN (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_REGIAO = @CodRegiao) ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If

            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If

            If Filtro.CodTS.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Matches decisions whose rescue type is a child of the given code via COD_PAI,
                ' the same parent level that CmdMissoesPorTipoSocorro groups by. A decision whose
                ' type is itself the given code but is not a child of it does not match.
                sb.Append("	D.COD_TS IN (SELECT COD_TS FROM TIPOS_SOCORRO WHERE COD_PAI = @CodTS) ")
                oCmd.Parameters.AddWithValue("@CodTS", Filtro.CodTS.Value)
            End If

            If Filtro.EquipeMedicalizada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps decisions whose team has a team type whose MEDICALIZADA column equals the
                ' given value.
                sb.Append("	D.COD_EQUIPE IN (SELECT E1.COD_EQUIPE FROM EQUIPES E1 INNER JOIN TIPOS_EQUIPES TE1 ON E1.COD_TIPO_EQUIPE = TE1.COD_TIPO_EQUIPE WHERE TE1.MEDICALIZADA = @EquipeMedicalizada) ")
                oCmd.Parameters.AddWithValue("@EquipeMedicalizada", Filtro.EquipeMedicalizada.Value)
            End If

            If Filtro.Gravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade.Value)
            End If

            If Filtro.GravidadeNula.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' True keeps only decisions with no severity and False keeps only those with one.
                ' This is independent of the Gravidade filter above, and both predicates are added
                ' when both filters are set.
                If Filtro.GravidadeNula.Value Then
                    sb.Append("	D.GRAVIDADE IS NULL ")
                Else
                    sb.Append("	D.GRAVIDADE IS NOT NULL ")
                End If
            End If

            If Filtro.Mes.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Only the year and month of Mes are used, giving a half-open range from the first
                ' of that month up to the first of the next. For a Mes in December, dIni is
                ' December 1 and dEnd is January 1 of the following year, so the year rolls over
                ' in the upper bound.
                Dim dIni As New DateTime(Filtro.Mes.Value.Year, Filtro.Mes.Value.Month, 1)
                Dim dEnd = dIni.AddMonths(1)

                ' The bounds are written into the text as ISO-style literals rather than
                ' parameters, padded to four-digit years and two-digit months.
                sb.AppendFormat("	C.HORA_INICIO >= '{0:0000}-{1:00}-01T00:00:00' AND C.HORA_INICIO < '{2:0000}-{3:00}-01T00:00:00' ", dIni.Year, dIni.Month, dEnd.Year, dEnd.Month)
            End If

            ' A null array makes the comparison Nothing, which the If treats as False, so both a
            ' null and an empty list add no predicate.
            If Filtro.Motivos?.Length > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Each reason is converted with CStr and joined with commas into a literal IN
                ' list. For example, reasons 3 and 7 give "C.MOTIVO IN (3,7)".
                sb.AppendFormat("	C.MOTIVO IN ({0}) ", String.Join(",", Filtro.Motivos.ToList.Select(Function(x) CStr(x))))
            End If

            If Filtro.SexoFeminino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.SexoFeminino.Value Then
                    sb.Append("	P.SEXO = 'F' ")
                Else
                    ' A patient with no recorded sex counts as not female here, matching the
                    ' ISNULL(P.SEXO,'M') grouping used by CmdMissoesPorSexo.
                    sb.Append("	ISNULL(P.SEXO,'M') <> 'F' ")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns one BOConsultaRelatorio per result row in reader order, which is by descending
        ''' quantity for the grouped reports. Any failure while building, running or reading the
        ''' query is wrapped in an ApplicationException that keeps the original as InnerException.
        ''' In every case the connection is released before the method returns or throws.
        ''' </summary>
        Public Shared Function ExecutaRelatorio(relatorio As BOConsultaRelatorio.eRelatorio, filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()
            Dim oDB As SqlConnection = Nothing
            Dim oEx As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing

            Dim Lista As New List(Of BOConsultaRelatorio)
            Try
                oDB = DBControl.GetDBConnection(eDatabases.DataWarehouse)
                Using cmd As New SqlCommand
                    cmd.Connection = oDB
                    ' A report kind not listed here leaves CommandText unset, so ExecuteReader
                    ' fails and the error is wrapped like any other.
                    Select Case relatorio
                        Case BOConsultaRelatorio.eRelatorio.Total
                            CmdTotalAtendimentos(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.Decisoes
                            CmdDecisoes(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorTipoEquipe
                            CmdMissoesPorTipoEquipe(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorEquipe
                            CmdMissoesPorEquipe(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorMotivo
                            CmdMissoesPorMotivo(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorTipoSocorro
                            CmdMissoesPorTipoSocorro(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorSexo
                            CmdMissoesPorSexo(cmd, filtro)
                        Case BOConsultaRelatorio.eRelatorio.MissoesPorGravidade
                            CmdMissoesPorGravidade(cmd, filtro)
                    End Select

                    ' Timeout in seconds; these aggregations scan the warehouse tables and can run
                    ' long.
                    cmd.CommandTimeout = 300
                    dr = cmd.ExecuteReader
                    Do While dr.Read
                        Lista.Add(DR2Obj(dr))
                    Loop
                    dr.Close()
                    ' Clearing the reference stops the Catch block from closing this reader a
                    ' second time.
                    dr = Nothing
                End Using
            Catch ex As Exception
                ' Closing the reader is attempted inside its own Try so that a failure while
                ' closing cannot replace the original exception.
                Try
                    If Not dr Is Nothing Then
                        dr.Close()
                        dr = Nothing
                    End If
                Catch
                End Try
                oEx = New ApplicationException("Erro durante a carga do relatório.", ex)
            End Try
            ' Runs after the Try on both paths, because the Catch records the error instead of
            ' rethrowing it. The connection is released before the stored exception is thrown.
            DBControl.ReleaseDBConnection(oDB)

            If Not oEx Is Nothing Then
                Throw oEx
            End If

            ' On failure this line is never reached, so a caller never receives a partial list.
            Return Lista.ToArray()
        End Function

#Region " Comandos SQL "
        ''' <summary>
        ''' Produces a single row named 'Total' with a NULL code: the number of distinct patients
        ''' with any decision of type 1 whose DECISAO is 1 to 4. Unlike the other builders, it adds
        ''' no latest-decision restriction, so a patient is counted once however many qualifying
        ''' decisions they have.
        ''' </summary>
        Friend Shared Sub CmdTotalAtendimentos(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            ' The NULL is cast to INT so that COD has the same type as in the other reports;
            ' DR2Obj then leaves Cod unset for this row.
            sb.AppendLine("SELECT	CAST(NULL AS INT) AS COD, 'Total' AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND		D.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            MontaFiltros(filtro, sb, cmd, True)

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Counts patients by the decision value of their most recent qualifying decision, where
        ''' qualifying means type 1 with DECISAO 1 to 4. The inner query reduces each patient to one
        ''' row and the outer query groups those rows by decision.
        ''' </summary>
        Friend Shared Sub CmdDecisoes(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	DECISAO AS COD, '' AS NOME, COUNT(*) AS QUANTIDADE ")
            sb.AppendLine("FROM ( ")
            ' MIN breaks ties when a patient has several qualifying decisions at the same latest
            ' DATAHORA. For example, values 2 and 4 at the same time count the patient under 2.
            sb.AppendLine("SELECT P.COD_PACIENTE, MIN(D.DECISAO) DECISAO ")

            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND		D.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            ' The filters go here, inside the inner query, so they restrict the decision rows
            ' before each patient is reduced to one row.
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("		WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            ' Correlated on the outer patient so that the maximum is taken over that patient's own
            ' qualifying decisions. The filters do not apply inside it, so the latest decision is
            ' chosen from all of the patient's qualifying decisions, not only the filtered ones.
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")
            sb.AppendLine("	GROUP	BY P.COD_PACIENTE ")
            sb.AppendLine(") X ")

            sb.AppendLine(" GROUP BY DECISAO ")
            ' Orders by the third column, QUANTIDADE, with the largest group first.
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Counts distinct patients by whether their team type is medicalised. A patient is
        ''' included only if a DECISAO 1 row sits at the latest DATAHORA among their decisions with
        ''' DECISAO 1 to 4. For example, a patient with DECISAO 1 at 10:00 and DECISAO 3 at 11:00 is
        ''' left out, because no DECISAO 1 row exists at 11:00.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorTipoEquipe(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            ' COD carries the flag as an integer and NOME carries its label, so each group is
            ' keyed both ways.
            sb.AppendLine("SELECT	CAST(TE.MEDICALIZADA AS INT) AS COD, CASE TE.MEDICALIZADA WHEN 1 THEN 'MEDICALIZADA' ELSE 'NÃO MEDICALIZADA' END AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            ' The inner joins to teams and team types drop decisions that have no team or whose
            ' team has no type row.
            sb.AppendLine(" INNER JOIN EQUIPES E	ON D.COD_EQUIPE = E.COD_EQUIPE ")
            sb.AppendLine(" INNER JOIN TIPOS_EQUIPES TE ON E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("	WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            sb.AppendLine(" GROUP BY TE.MEDICALIZADA ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Uses the same latest-decision rule as CmdMissoesPorTipoEquipe, but groups by team. A
        ''' team with no qualifying patients produces no row.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorEquipe(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	E.COD_EQUIPE AS COD, E.NOME AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine(" INNER JOIN EQUIPES E	ON D.COD_EQUIPE = E.COD_EQUIPE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("	WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            ' The name is grouped as well because SQL Server requires every non-aggregated
            ' selected column in the GROUP BY.
            sb.AppendLine(" GROUP BY E.COD_EQUIPE, E.NOME ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Groups the patients under the latest-decision rule by the call's reason. The reason is
        ''' returned as COD only, so callers must supply its label.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorMotivo(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	C.MOTIVO AS COD, '' AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("		WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            sb.AppendLine(" GROUP BY C.MOTIVO ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Groups the patients by the parent of the decision's rescue type. A decision whose type
        ''' has no parent row is dropped by the second inner join.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorTipoSocorro(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	TSP.COD_TS AS COD, TSP.DESCRICAO AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine(" INNER JOIN TIPOS_SOCORRO TS ON D.COD_TS = TS.COD_TS ")
            sb.AppendLine("	INNER JOIN TIPOS_SOCORRO TSP ON TS.COD_PAI = TSP.COD_TS ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("	WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            sb.AppendLine(" GROUP BY TSP.COD_TS, TSP.DESCRICAO ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Splits the patients into female (COD 1, NOME 'F') and everyone else (COD 0, NOME 'M'),
        ''' so a missing sex is counted under 'M'.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorSexo(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	CASE ISNULL(P.SEXO,'M') WHEN 'F' THEN 1 ELSE 0 END AS COD, CASE ISNULL(P.SEXO,'M') WHEN 'F' THEN 'F' ELSE 'M' END AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("		WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            ' The CASE expressions are repeated because a SELECT alias cannot be referenced in
            ' GROUP BY. They must stay identical to the SELECT list or the query fails.
            sb.AppendLine(" GROUP BY CASE ISNULL(P.SEXO,'M') WHEN 'F' THEN 1 ELSE 0 END, CASE ISNULL(P.SEXO,'M') WHEN 'F' THEN 'F' ELSE 'M' END ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

        ''' <summary>
        ''' Groups the patients by the decision's severity. Decisions with no severity form their
        ''' own group, whose NULL COD leaves Cod unset in DR2Obj.
        ''' </summary>
        Friend Shared Sub CmdMissoesPorGravidade(cmd As SqlCommand, filtro As FiltroConsultaRelatorio)
            Dim sb As New StringBuilder()

            sb.AppendLine("SELECT	D.GRAVIDADE AS COD, '' AS NOME, COUNT(DISTINCT P.COD_PACIENTE) AS QUANTIDADE ")
            sb.AppendLine("FROM	PACIENTES P ")
            sb.AppendLine("	INNER JOIN CHAMADOS C	ON P.COD_CHAMADO = C.COD_CHAMADO ")
            sb.AppendLine("	INNER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE ")
            sb.AppendLine("	INNER JOIN LOCAIS L		ON C.COD_ORIGEM = L.COD_LOCAL ")
            sb.AppendFormat("WHERE	D.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("AND	D.DECISAO = {0} ", 1)
            MontaFiltros(filtro, sb, cmd, True)

            sb.AppendLine("	AND		D.DATAHORA = (")
            sb.AppendLine("		SELECT	MAX(DATAHORA)")
            sb.AppendLine("		FROM	DECISOES D2")
            sb.AppendFormat("		WHERE	D2.TIPO_DECISAO = {0} ", 1)
            sb.AppendFormat("   AND		D2.DECISAO IN ({0},{1},{2},{3}) ", 1, 2, 3, 4)
            sb.AppendLine("		AND		D2.COD_PACIENTE = P.COD_PACIENTE)")

            sb.AppendLine(" GROUP BY D.GRAVIDADE ")
            sb.AppendLine(" ORDER BY 3 DESC ")

            cmd.CommandText = sb.ToString()
        End Sub

#End Region

#Region " Datareader to Object "
        ''' <summary>
        ''' Reads the three columns by alias, so every builder must return COD, NOME and QUANTIDADE.
        ''' A DBNull value leaves that property at its default instead of failing the conversion.
        ''' </summary>
        Private Shared Function DR2Obj(dr As SqlDataReader) As BOConsultaRelatorio
            Dim o As New BOConsultaRelatorio
            If dr("COD") IsNot DBNull.Value Then o.Cod = CInt(dr("COD"))
            If dr("NOME") IsNot DBNull.Value Then o.Nome = CStr(dr("NOME"))
            If dr("QUANTIDADE") IsNot DBNull.Value Then o.Quantidade = CInt(dr("QUANTIDADE"))

            Return o
        End Function
#End Region

    End Class

End Namespace
