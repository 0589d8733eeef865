' Builds the DataTables behind three SQL Server reports on the shared DBReports class. Each loader
' opens a connection, assembles a query in a StringBuilder, lets MontaFiltrosSAPHReports append
' the filter conditions and their parameters, fills a table through SqlDataAdapter, releases the
' connection, and only then rethrows any query failure wrapped in an ApplicationException. Report
' 601 runs one per-person count query against both the data warehouse and production databases and
' merges the results by name. Report 602 counts calls per health unit per month or per day. Report
' 902 lists or counts, by GPS position, the highest-coded type-2 decision of each patient.
Imports System.Text
Imports System.Data.SqlClient
Imports EVTADOR.DBControl
Imports System.Xml.Serialization
Imports TeldeRex
Imports EVTADOR.Relatorio

Partial Public Class DBReports

    ''' <summary>
    ''' Groups a chosen report with its filter and an optional list of time ranges;
    ''' ListaFaixasTempos starts as Nothing, so readers must check it before iterating.
    ''' </summary>
    Public Class ParametrosRelatorio
        Public ListaFaixasTempos As List(Of String) = Nothing
        Public RelatorioSelecionado As Relatorio
        Public Filtro As FiltroReports
    End Class

#Region "Relatorio APH x Traquio"


    ''' <summary>
    ''' Sums decision counts per person across two databases and returns them ordered by their
    ''' combined total. The filter SQL is built once and reused for both queries.
    ''' </summary>
    Public Shared Function CarregaDTReport601(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable
        Dim error1 As ApplicationException = Nothing
        Dim dtRet As DataTable = Nothing
        Dim oSql As New System.Text.StringBuilder()

        Try

            ' This command is never executed; it only collects the filter parameters. Consulta601
            ' clones them, so the same set can be bound to both the warehouse query and the
            ' production query.
            Dim cmFiltros As New SqlCommand()
            MontaFiltrosSAPHReports(Filtro, oRelatorio, oSql, cmFiltros, True)


            dtRet = Consulta601(oSql, cmFiltros.Parameters, eDatabases.DataWarehouse)

            ' Merges production rows into the warehouse table by person name. A matching name adds
            ' its counts to the first matching row; an unmatched name becomes a new row.
            For Each row As DataRow In Consulta601(oSql, cmFiltros.Parameters, eDatabases.Producao).Rows

                Dim linha() As DataRow

                ' Single quotes are doubled for the DataTable.Select expression, so a name
                ' containing an apostrophe still matches rather than breaking the filter string.
                linha = dtRet.Select(String.Format("Nome = '{0}'", CStr(row.Item("nome")).Replace("'", "''")))
                If linha.Count > 0 Then
                    linha(0).Item("APH Primário") += row.Item("APH Primário")
                    linha(0).Item("APH Secundário") += row.Item("APH Secundário")
                Else
                    Dim linhaRelatorio As DataRow

                    linhaRelatorio = dtRet.NewRow()

                    linhaRelatorio.Item("Nome") = row.Item("Nome")
                    linhaRelatorio.Item("APH Primário") = row.Item("APH Primário")
                    linhaRelatorio.Item("APH Secundário") = row.Item("APH Secundário")
                    dtRet.Rows.Add(linhaRelatorio)
                End If

            Next
            ' Total is added after the merge so it covers both sources; for example, 3 primary
            ' plus 2 secondary gives 5.
            dtRet.Columns.Add("Total", GetType(System.Int32))
            For Each row As DataRow In dtRet.Rows
                row.Item("Total") = row.Item("APH Primário") + row.Item("APH Secundário")
            Next
            ' The sort only affects the view. ToTable at the return copies the rows in that order,
            ' so callers receive the rows already sorted.
            dtRet.DefaultView.Sort = "Total desc"


        Catch ex As Exception
            ' Any failure, including a merge error, is wrapped with a localized message and
            ' rethrown below.
            error1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        If Not (error1 Is Nothing) Then
            Throw error1
        End If

        Return dtRet.DefaultView.ToTable()
    End Function

    ''' <summary>
    ''' Overload for a where fragment that uses no parameter placeholders.
    ''' </summary>
    Private Shared Function Consulta601(sbWhere As StringBuilder, database As eDatabases) As DataTable
        Return Consulta601(sbWhere, Nothing, database)
    End Function

    ''' <summary>
    ''' Counts decisions per person name. Call reasons 0 and 1 count as primary and reason 2 as
    ''' secondary; rows with any other reason add 0 to both columns. sbWhere is inserted verbatim
    ''' after the fixed P.COD_FP = 1 condition, so it has to begin with a connector such as AND.
    ''' </summary>
    Private Shared Function Consulta601(sbWhere As StringBuilder, parametros As SqlParameterCollection, database As eDatabases) As DataTable
        Dim cnx As SqlConnection = Nothing
        Dim sql As New StringBuilder()
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable
        Dim error1 As ApplicationException = Nothing

        Try

            ' A connection failure is thrown straight away, because there is nothing to release
            ' yet.
            cnx = GetDBConnection(database)

        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using cm As New SqlCommand()

                sql.AppendFormat(" select p.nome ")
                sql.AppendFormat(" , sum(case when ch.motivo in (0,1) then 1 else 0 end)  as 'APH Primário'  ")
                sql.AppendFormat(" , sum(case when ch.motivo in (2) then 1 else 0 end) as 'APH Secundário'  ")
                sql.AppendFormat(" from DECISOES d with (nolock)")
                sql.AppendFormat(" inner join usuarios u with (nolock) on d.COD_USUARIO = u.cod_usuario  ")
                sql.AppendFormat(" inner join pessoas p with (nolock) on u.COD_PESSOA = p.COD_PESSOA  ")
                sql.AppendFormat(" inner join pacientes pa with (nolock) on pa.COD_PACIENTE = d.COD_PACIENTE  ")
                sql.AppendFormat(" inner join chamados ch with (nolock) on pa.cod_chamado = ch.cod_chamado  ")
                sql.AppendFormat(" where P.COD_FP = 1 ")
                sql.AppendFormat(" {0} ", sbWhere.ToString)
                sql.AppendFormat(" group by p.NOME  ")
                If parametros IsNot Nothing Then
                    For Each p As SqlParameter In parametros
                        ' Each parameter is cloned because a SqlParameter can belong to only one
                        ' collection at a time, and the caller reuses the same set for a second
                        ' database.
                        cm.Parameters.Add(CType(CType(p, ICloneable).Clone(), SqlParameter))
                    Next
                End If
                cm.CommandText = sql.ToString
                ' The command timeout is multiplied by ten; the default of 30 seconds becomes 300
                ' seconds.
                cm.CommandTimeout = 10 * cm.CommandTimeout
                cm.Connection = cnx
                da = New SqlDataAdapter(cm)
                da.Fill(dt)
                da.Dispose()

            End Using
        Catch ex As Exception
            error1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' The connection is released whether or not the query failed, since the error is held in
        ' error1 until after this line.
        DBControl.ReleaseDBConnection(cnx)

        If (error1 IsNot Nothing) Then
            Throw error1
        End If

        Return dt


    End Function

#End Region

    ''' <summary>
    ''' Returns either counts grouped by GPS position and description (Dados mode) or one detail row
    ''' per patient decision. The description comes from the parent help type when the report uses
    ''' help types, and from CID10 otherwise.
    ''' </summary>
    Public Shared Function CarregaDTReport902(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable
        Dim cnn As SqlConnection = Nothing, sql As StringBuilder, error1 As ApplicationException = Nothing, bFlagHaviaFiltros As Boolean = False, dtRet As New DataTable, strStatusDecisoes As String = String.Empty
        Try
            cnn = GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try


            Using cm As New SqlCommand()

                sql = New StringBuilder()
                ' The command timeout is taken from the connection's timeout setting rather than
                ' the command default.
                cm.CommandTimeout = cnn.ConnectionTimeout

                ' TOP caps the result at one million rows in both modes.
                sql.Append(" SELECT  TOP 1000000 ")

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    sql.Append(" count(*) total  ")

                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                        sql.Append(" ,tsp.DESCRICAO  ")

                    Else

                        sql.Append(" ,CID10.DESCRICAO  ")

                    End If

                Else

                    sql.Append(" CH.HORA_INICIO, CH.COD_CHAMADO AS CHAMADO, D.COD_PACIENTE, P.NOME AS PACIENTE   ")
                    sql.Append(" ,D.COD_DECISAO, D.TIPO_DECISAO, D.DECISAO   ")


                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                        sql.Append(" ,tsp.DESCRICAO  ")

                    Else

                        sql.Append(" ,CID10.DESCRICAO  ")

                    End If

                    sql.Append(" ,E.COD_EQUIPE, E.NOME AS EQUIPE ")

                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                        ' The correlated lookups fall back to 'Não Registrado' when a type code
                        ' has no matching row.
                        sql.Append(" ,ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS TIPO_SOCORRO ")
                        sql.Append(" ,ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS SUBTIPO_SOCORRO ")

                    End If

                    sql.Append(" ,P.NOME AS PACIENTE, P.IDADE, P.MESES, D.GRAVIDADE ")
                    sql.Append(" ,CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
                    sql.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS GRAVIDADE_DESC  ")

                End If

                sql.Append("  ,L.INFO_GPS ")
                sql.Append(" FROM PACIENTES P WITH (NOLOCK)  ")
                ' Only the highest COD_DECISAO with TIPO_DECISAO = 2 is joined for each patient,
                ' so patients without such a decision drop out of the report.
                sql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                sql.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")
                sql.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                    ' Both joins are inner joins, so decisions with no help type, or whose type
                    ' has no parent, are excluded.
                    sql.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                    sql.Append(" INNER JOIN TIPOS_SOCORRO TSp WITH (NOLOCK) ON TSp.COD_TS = ts.cod_pai ")
                Else

                    sql.Append(" INNER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D.COD_CID10 ")

                End If

                sql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                sql.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                sql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM   ")
                sql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                ' Set to True because the WHERE clause has already been written above. Report 602
                ' passes False because it has no WHERE clause before the filters.
                bFlagHaviaFiltros = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sql, cm, bFlagHaviaFiltros)

                ' Appended after the filters so it stays inside the WHERE clause, ahead of any
                ' GROUP BY.
                sql.Append(" AND L.INFO_GPS IS NOT NULL ")


                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' The grouped columns must repeat the description column chosen in the select
                    ' list, or SQL Server rejects the query.
                    sql.Append(" GROUP BY L.INFO_GPS ")

                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                        sql.Append(" ,tsp.DESCRICAO  ")

                    Else

                        sql.Append(" ,CID10.DESCRICAO  ")

                    End If
                End If

                ' Column 1 is the count in Dados mode, giving the largest groups first, and the
                ' call start time in detail mode, giving the newest calls first.
                sql.Append(" order by 1 desc ")

                cm.CommandText = sql.ToString
                cm.Connection = cnn

                dtRet = New DataTable
                Dim da = New SqlDataAdapter(cm)
                da.Fill(dtRet)
                da.Dispose()


            End Using

        Catch ex As Exception

            error1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)

        End Try

        DBControl.ReleaseDBConnection(cnn)
        If error1 IsNot Nothing Then Throw error1
        Return dtRet

    End Function

    ''' <summary>
    ''' Counts calls per health unit, grouped by month in Dados mode and by calendar day otherwise.
    ''' In both modes the period column is labelled 'Mês'.
    ''' </summary>
    Public Shared Function CarregaDTReport602(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable
        Dim cnn As SqlConnection = Nothing, sql As StringBuilder, error1 As ApplicationException = Nothing, bFlagHaviaFiltros As Boolean = False, dtRet As New DataTable, strStatusDecisoes As String = String.Empty
        Try
            cnn = GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using cm As New SqlCommand()

                sql = New StringBuilder()

                cm.CommandTimeout = cnn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Style 120 formats a date as yyyy-mm-dd hh:mi:ss, and truncating to
                    ' varchar(7) keeps only yyyy-mm, so all calls in one month share a key.
                    sql.AppendLine("	select convert(varchar(7),ch.HORA_INICIO, 120)  AS 'Mês', h.nome as 'Unidade de saúde',count(*) as 'Quantidade'	")
                Else
                    sql.AppendLine("	select Convert(date,ch.hora_inicio,101) AS 'Mês', h.nome  as 'Unidade de saúde',  count(*) as 'Quantidade' ")
                End If

                sql.AppendLine("	from chamados ch ")
                sql.AppendLine("	inner join usuarios u on u.cod_usuario = ch.COD_USUARIO ")
                sql.AppendLine("	inner join pessoas p on p.cod_PESSOA= u.cod_PESSOA ")
                sql.AppendLine("	inner join hospitais h on h.cod_usuario = u.cod_usuario ")

                ' No WHERE clause exists yet, so the filter builder is told to start one.
                bFlagHaviaFiltros = False
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sql, cm, bFlagHaviaFiltros)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' The GROUP BY expressions repeat the select expressions exactly, as SQL
                    ' Server requires for non-aggregated columns.
                    sql.AppendLine("	group by convert(varchar(7),ch.HORA_INICIO, 120), h.nome ")
                Else
                    sql.AppendLine("	group by Convert(date,ch.hora_inicio,101), h.nome ")
                End If

                ' Rows are ordered by unit name and then by period, newest first, within each
                ' unit.
                sql.AppendLine("	order by 2, 1 desc	")


                cm.CommandText = sql.ToString
                ' The timeout becomes ten times the connection timeout; a 15-second connection
                ' timeout gives 150 seconds.
                cm.CommandTimeout = 10 * cm.CommandTimeout
                cm.Connection = cnn
                dtRet = New DataTable
                Dim da = New SqlDataAdapter(cm)
                da.Fill(dtRet)
                da.Dispose()


            End Using
        Catch ex As Exception

            error1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)

        End Try

        ' The release happens before the stored error is rethrown, so a failed query still returns
        ' its connection.
        DBControl.ReleaseDBConnection(cnn)
        If error1 IsNot Nothing Then Throw error1
        Return dtRet

    End Function

End Class
