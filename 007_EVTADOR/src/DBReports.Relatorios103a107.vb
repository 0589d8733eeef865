' Builds and runs five SQL Server reports over the LIGACOES table joined to USUARIOS and PESSOAS,
' each returning a DataTable. Every method follows the same path. It opens a connection for
' Filtro.UseDB and assembles one SQL string in a StringBuilder, with a SELECT chosen by
' Filtro.TipoDadosConsulta. MontaFiltrosSAPHReports then appends the shared filters to the same
' builder and command, and a SqlDataAdapter fills the table. In Dados mode a subquery feeds one
' row per two-digit start hour, holding either a per-day count or a rounded average in seconds.
' Otherwise up to 1000000 individual calls are listed in start-time order.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports SAPHPBO
Imports TeldeRex
Partial Public Class DBReports

    ''' <summary>
    ''' Returns hourly calls per day, or the matching call list, for rows whose user's person has
    ''' COD_FP = 2. It differs from CarregaDTReport107 only in that value and in the names and order
    ''' of the detail columns.
    ''' </summary>
    Public Shared Function CarregaDTReport103(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim str As StringBuilder, oErr As ApplicationException = Nothing, AddAND As Boolean = False
        Dim DataTable As DataTable = New DataTable
        Try
            oConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch exConn As Exception
            ' A connection failure is wrapped and thrown at once. Nothing has been obtained yet,
            ' so this path does not call ReleaseDBConnection.
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exConn)
        End Try

        Try
            Using Cmd As SqlCommand = New SqlCommand
                str = New StringBuilder
                ' The connection's timeout in seconds is reused as the command timeout; a value of
                ' 0 makes ADO.NET wait without limit.
                Cmd.CommandTimeout = oConn.ConnectionTimeout

                ' In Dados mode only the outer SELECT is written here. Its FROM is the subquery
                ' opened below, and that subquery's FROM is the shared LIGACOES join, so one copy
                ' of the join and WHERE text serves both modes.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" SELECT HORA AS ""Código"",  ")
                    str.Append(" HORA AS ""Descrição"",  ")
                    ' Divides each hour's call count by the day count. If NumeroDias arrives as an
                    ' integer, SQL Server truncates: 45 calls at hour 14 over 10 days gives 4. A
                    ' zero day count raises a divide-by-zero error, which surfaces as the wrapped
                    ' load exception below.
                    str.Append(" COUNT(*) / @NumeroDias AS Valor   ")

                    ' The parameter is added only in this branch because only the aggregate SQL
                    ' references @NumeroDias.
                    Cmd.Parameters.AddWithValue("@NumeroDias", Filtro.NumeroDias)
                Else
                    ' Detail mode caps the list at 1000000 rows. Style 103 renders the start date
                    ' as dd/mm/yyyy. Style 14 cut to five characters gives hh:mi, e.g. 14:37.
                    str.Append(" SELECT TOP 1000000  ")
                    str.Append(" LI.COD_CHAMADO ")
                    str.Append(" , convert(varchar, LI.HORA_INICIO,103) as ""Data Início"" ")
                    str.Append(" , convert(varchar(5), LI.HORA_INICIO,14) as ""Hora Início"", ")

                    ' Maps CLASSIFICACAO codes 1 to 23 to labels; any other value, NULL included,
                    ' falls to 'não registrada'. The same mapping is repeated in reports 105, 106
                    ' and 107, so a new code must be added to each copy.
                    str.Append(" CASE LI.CLASSIFICACAO   ")
                    str.Append("     WHEN 1 THEN 'Chamando'   ")
                    str.Append("     WHEN 2 THEN 'Atendida'   ")
                    str.Append("     WHEN 3 THEN 'Transferida'   ")
                    str.Append("     WHEN 4 THEN 'Informações'   ")
                    str.Append("     WHEN 5 THEN 'Engano'   ")
                    str.Append("     WHEN 6 THEN 'Trote'   ")
                    str.Append("     WHEN 7 THEN 'Repetida'   ")
                    str.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    str.Append("     WHEN 9 THEN 'Regulação'   ")
                    str.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    str.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    str.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    str.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    str.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    str.Append("     WHEN 15 THEN 'Interrompida'   ")
                    str.Append("     WHEN 16 THEN 'Decisão'   ")
                    str.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    str.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    str.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    str.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    str.Append("     WHEN 21 THEN 'Atrelada'   ")
                    str.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    str.Append("     WHEN 23 THEN 'Abandonada'   ")
                    str.Append("     ELSE 'não registrada'    ")
                    str.Append(" END AS ""Classificação"", ")
                    str.Append(" U.LOGIN as ""Login"", ")
                    str.Append(" LI.RAMAL AS Ramal, ")
                    str.Append(" LI.TELEFONE AS Telefone ")
                End If
                ' The second Dados test opens the subquery, so the shared FROM that follows
                ' belongs to the subquery in this mode and to the outer query in detail mode.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" FROM ( ")
                    str.Append("     SELECT  P.COD_FP AS FUNCAO,  ")
                    ' Style 108 gives hh:mi:ss and VARCHAR(2) keeps only the hour, so 14:37:05
                    ' becomes '14'; the five-character SUBSTRING returns the same two characters.
                    ' Zero-padded hours sort correctly as text, from '00' to '23'.
                    str.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA	")
                End If
                str.Append("         FROM LIGACOES LI WITH (NOLOCK)  	")
                str.Append("         INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                str.Append("         INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA  	")
                ' Only rows with SENTIDO = 1 whose user's person has COD_FP = 2 count. The inner
                ' joins also drop calls with no matching user or person.
                str.Append("         WHERE  LI.SENTIDO = 1 ")
                str.Append("         AND P.COD_FP = 2 ")

                AddAND = True
                ' The shared filters go into the same builder and command after these fixed
                ' conditions. AddAND is set True because the WHERE clause already holds
                ' conditions. The call must stay before the subquery is closed below, so in Dados
                ' mode the filters apply before grouping.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, str, Cmd, AddAND)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' COD_FP is fixed by the WHERE, so grouping by FUNCAO adds no split and yields
                    ' one row per hour. Hours without calls produce no row. ORDER BY 1, 2 sorts by
                    ' the two HORA copies, that is, by hour.
                    str.Append(" ) AS X GROUP BY HORA, FUNCAO")
                    str.Append(" ORDER BY 1, 2")
                Else
                    ' TOP is applied after this ordering, so when more than 1000000 calls match,
                    ' the earliest ones are kept.
                    str.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                Cmd.CommandText = str.ToString
                Cmd.Connection = oConn

                DataTable = New DataTable

                ' Fill runs the command and loads the result. The adapter is disposed inside this
                ' With block, and the command is disposed by the enclosing Using.
                With New SqlDataAdapter(Cmd)
                    .Fill(DataTable)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown so that the connection is released below on
            ' both the success and the failure path.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oConn)
        ' A failed query never returns a partial table. The caller gets the wrapped exception,
        ' whose inner exception carries the original SQL error.
        If oErr IsNot Nothing Then Throw oErr

        Return DataTable
    End Function

    ''' <summary>
    ''' Returns the average handling time per hour in seconds, or the matching call list, for COD_FP
    ''' = 2 users and only calls with CLASSIFICACAO = 9, the code labelled 'Regulação' in the other
    ''' reports. Handling time is the call's span minus its TEMPO_ESPERA.
    ''' </summary>
    Public Shared Function CarregaDTReport104(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim str As StringBuilder, oErr As ApplicationException = Nothing, AddAND As Boolean = False
        Dim DataTable As DataTable = New DataTable
        Try
            oConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch exConn As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exConn)
        End Try

        Try
            Using Cmd As SqlCommand = New SqlCommand
                str = New StringBuilder
                Cmd.CommandTimeout = oConn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    str.Append(" SELECT HORA AS ""Código"",  HORA AS ""Descrição"", ")
                    ' Both the sum and the count are cast to DECIMAL so the division keeps its
                    ' fraction until ROUND. Calls of 120, 90 and 100 seconds give 310 / 3 =
                    ' 103.33, returned as 103.
                    str.Append(" CAST(   ROUND(CAST(SUM(TEMPO_LIGACAO) AS DECIMAL) / CAST( COUNT(*) AS DECIMAL), 0)    AS DECIMAL(10,0)) AS Valor ")

                Else
                    str.Append(" SELECT TOP 1000000  ")
                    str.Append(" LI.COD_CHAMADO,  ")
                    str.Append(" convert(varchar, LI.HORA_INICIO,103) as ""Data"", ")
                    str.Append(" convert(varchar(5), LI.HORA_INICIO,14) as ""Hora"", ")
                    ' Uses the same measure the aggregate averages: whole seconds from start to
                    ' end minus the wait. A 180-second span with a 30-second wait gives 150.
                    str.Append(" CAST(DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM)-li.tempo_espera as integer) AS ""Tempo atendimento TARM"" ")
                    str.Append(" , U.LOGIN as ""Login"" ")
                    str.Append(" , LI.RAMAL AS Ramal ")
                    str.Append(" , LI.TELEFONE AS Telefone  ")
                    ' The wait that is subtracted above is also listed on its own, cast to int.
                    str.Append(" , cast(LI.TEMPO_ESPERA as int) as ""Tempo Reação""  ")
                End If
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" FROM ( ")
                    str.Append("     SELECT  P.COD_FP AS FUNCAO, ")
                    ' Uses the same hour key as report 103, so a 14:37 start falls under '14'.
                    str.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA,	")
                    str.Append("     DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM)-li.tempo_espera AS TEMPO_LIGACAO	")
                End If

                str.Append("         FROM LIGACOES LI WITH (NOLOCK)  	")
                str.Append("         INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                str.Append("         INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA 	")
                str.Append("         WHERE  LI.SENTIDO = 1 ")
                ' The CLASSIFICACAO filter applies in both modes, which is why the detail list
                ' carries no classification column here.
                str.Append("         AND P.COD_FP = 2 AND LI.CLASSIFICACAO = 9 ")
                ' A NULL HORA_FIM or TEMPO_ESPERA makes the handling time NULL. SUM skips it
                ' while COUNT(*) still counts the row, so these conditions keep both over the
                ' same rows.
                str.Append("         AND LI.HORA_FIM IS NOT NULL ")
                str.Append("         AND LI.TEMPO_ESPERA IS NOT NULL ")

                AddAND = True
                ' The shared filters land after the NULL checks and before the subquery is closed,
                ' as in report 103.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, str, Cmd, AddAND)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' With COD_FP fixed to 2 this still gives one averaged row per hour.
                    str.Append(" ) AS X GROUP BY HORA, FUNCAO")
                    str.Append(" ORDER BY 1, 2")
                Else
                    str.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                Cmd.CommandText = str.ToString

                Cmd.Connection = oConn

                DataTable = New DataTable

                With New SqlDataAdapter(Cmd)
                    .Fill(DataTable)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            ' The error is held until the connection is released, as in report 103.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oConn)
        If oErr IsNot Nothing Then Throw oErr

        Return DataTable
    End Function

    ''' <summary>
    ''' Returns the average total call duration per hour, or a call list with start, end, duration
    ''' and wait, for COD_FP = 1 users. Unlike report 104, the wait is not subtracted and no
    ''' classification filter applies.
    ''' </summary>
    Public Shared Function CarregaDTReport105(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim str As StringBuilder, oErr As ApplicationException = Nothing, AddAND As Boolean = False
        Dim DataTable As DataTable = New DataTable
        Try
            oConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch exConn As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exConn)
        End Try

        Try
            Using Cmd As SqlCommand = New SqlCommand
                str = New StringBuilder
                ' This report gets ten times the connection timeout, so 15 seconds becomes 150
                ' seconds; 0 still means no limit.
                Cmd.CommandTimeout = oConn.ConnectionTimeout * 10

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" SELECT HORA AS ""Código"", HORA AS ""Descrição"", ")
                    ' DECIMAL(5,0) holds values up to 99999. An hourly average beyond that raises
                    ' an arithmetic overflow, which fails the whole report, whereas reports 104
                    ' and 106 use DECIMAL(10,0).
                    str.Append(" CAST(   ROUND(CAST(SUM(TEMPO_LIGACAO) AS DECIMAL) / CAST( COUNT(*) AS DECIMAL), 0)    AS DECIMAL(5,0)) AS Valor    ")
                Else
                    str.Append(" SELECT TOP 1000000  ")
                    str.Append(" LI.COD_CHAMADO,  ")
                    str.Append(" convert(varchar, LI.HORA_INICIO,103) as ""Data"", ")
                    str.Append(" convert(varchar(5), LI.HORA_INICIO,14) as ""Hora Início"", ")
                    str.Append(" convert(varchar(5), LI.HORA_FIM,14) as ""Hora Fim"", ")
                    ' Counts whole seconds from start to end without removing the wait, the same
                    ' value the aggregate averages.
                    str.Append(" DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM) AS ""Tempo Ligação (Segundos)"", ")

                    str.Append(" CASE LI.CLASSIFICACAO   ")
                    str.Append("     WHEN 1 THEN 'Chamando'   ")
                    str.Append("     WHEN 2 THEN 'Atendida'   ")
                    str.Append("     WHEN 3 THEN 'Transferida'   ")
                    str.Append("     WHEN 4 THEN 'Informações'   ")
                    str.Append("     WHEN 5 THEN 'Engano'   ")
                    str.Append("     WHEN 6 THEN 'Trote'   ")
                    str.Append("     WHEN 7 THEN 'Repetida'   ")
                    str.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    str.Append("     WHEN 9 THEN 'Regulação'   ")
                    str.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    str.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    str.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    str.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    str.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    str.Append("     WHEN 15 THEN 'Interrompida'   ")
                    str.Append("     WHEN 16 THEN 'Decisão'   ")
                    str.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    str.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    str.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    str.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    str.Append("     WHEN 21 THEN 'Atrelada'   ")
                    str.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    str.Append("     WHEN 23 THEN 'Abandonada'   ")
                    str.Append("     ELSE 'não registrada'    ")
                    str.Append(" END AS ""Classificação"", ")

                    str.Append(" U.LOGIN as ""Login"", ")
                    str.Append(" LI.RAMAL AS Ramal, ")
                    str.Append(" LI.TELEFONE AS Telefone,  ")
                    ' The wait is listed separately, cast to bigint.
                    str.Append(" cast(LI.TEMPO_ESPERA as bigint) as ""Tempo Espera (Segundos)""  ")
                End If
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" FROM ( ")
                    str.Append("     SELECT  P.COD_FP AS FUNCAO, ")
                    str.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA,	")
                    ' The HORA_FIM IS NOT NULL condition below keeps this value non-NULL, so SUM
                    ' and COUNT(*) cover the same rows.
                    str.Append("     DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM) AS TEMPO_LIGACAO	")
                End If

                str.Append("         FROM LIGACOES LI  WITH (NOLOCK) 	")
                str.Append("         INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                str.Append("         INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA 	")
                str.Append("         WHERE  LI.SENTIDO = 1 ")
                ' COD_FP is 1 here, while reports 103 and 104 use 2.
                str.Append("         AND P.COD_FP = 1 ")
                str.Append("         AND LI.HORA_FIM IS NOT NULL ")

                AddAND = True
                ' As in the other reports, the shared filters are appended inside the subquery in
                ' Dados mode.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, str, Cmd, AddAND)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' FUNCAO is constant under the WHERE, so this still yields one row per hour,
                    ' in hour order.
                    str.Append(" ) AS X GROUP BY HORA, FUNCAO ")
                    str.Append(" order by 1,2 ")
                Else
                    str.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                Cmd.CommandText = str.ToString

                Cmd.Connection = oConn

                DataTable = New DataTable

                With New SqlDataAdapter(Cmd)
                    .Fill(DataTable)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            ' The error is stored so that ReleaseDBConnection runs before it is rethrown.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oConn)
        If oErr IsNot Nothing Then Throw oErr

        Return DataTable
    End Function


    ''' <summary>
    ''' Returns the average TEMPO_ESPERA per hour, or a call list with each wait, for COD_FP = 1
    ''' users. Only calls whose wait is recorded are counted.
    ''' </summary>
    Public Shared Function CarregaDTReport106(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim str As StringBuilder, oErr As ApplicationException = Nothing, AddAND As Boolean = False
        Dim DataTable As DataTable = New DataTable
        Try
            oConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch exConn As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exConn)
        End Try

        Try
            Using Cmd As SqlCommand = New SqlCommand
                str = New StringBuilder
                Cmd.CommandTimeout = oConn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    str.Append(" SELECT HORA AS ""Código"", HORA AS ""Descrição"", ")
                    ' Waits of 10, 20 and 25 give 55 / 3 = 18.33, returned as 18. The decimal
                    ' casts keep the fraction until ROUND.
                    str.Append(" CAST(   ROUND(CAST(SUM(TEMPO_ESPERA) AS DECIMAL) / CAST( COUNT(*) AS DECIMAL), 0)    AS DECIMAL(10,0)) AS Valor    ")

                Else

                    str.Append(" SELECT TOP 1000000  ")
                    str.Append(" convert(varchar, LI.HORA_INICIO,103) as ""Data"" ")
                    str.Append(" , convert(varchar(5), LI.HORA_INICIO,14) as ""Hora"", ")
                    str.Append(" LI.COD_CHAMADO as ""Chamado"",  ")

                    str.Append(" CASE LI.CLASSIFICACAO   ")
                    str.Append("     WHEN 1 THEN 'Chamando'   ")
                    str.Append("     WHEN 2 THEN 'Atendida'   ")
                    str.Append("     WHEN 3 THEN 'Transferida'   ")
                    str.Append("     WHEN 4 THEN 'Informações'   ")
                    str.Append("     WHEN 5 THEN 'Engano'   ")
                    str.Append("     WHEN 6 THEN 'Trote'   ")
                    str.Append("     WHEN 7 THEN 'Repetida'   ")
                    str.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    str.Append("     WHEN 9 THEN 'Regulação'   ")
                    str.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    str.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    str.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    str.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    str.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    str.Append("     WHEN 15 THEN 'Interrompida'   ")
                    str.Append("     WHEN 16 THEN 'Decisão'   ")
                    str.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    str.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    str.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    str.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    str.Append("     WHEN 21 THEN 'Atrelada'   ")
                    str.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    str.Append("     WHEN 23 THEN 'Abandonada'   ")
                    str.Append("     ELSE 'não registrada'    ")
                    str.Append(" END AS ""Classificação"", ")

                    str.Append(" U.LOGIN as ""Login"", ")
                    str.Append(" LI.RAMAL AS Ramal, ")
                    str.Append(" LI.TELEFONE AS Telefone,  ")
                    str.Append(" cast(LI.TEMPO_ESPERA as int) AS ""Tempo Espera"" ")
                End If
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" FROM ( ")
                    ' The subquery carries TEMPO_ESPERA out alongside the hour key so the outer
                    ' query can average it.
                    str.Append("     SELECT  LI.TEMPO_ESPERA AS TEMPO_ESPERA, P.COD_FP AS FUNCAO, ")
                    str.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA	")
                End If

                str.Append("         FROM LIGACOES LI WITH (NOLOCK) 	")
                str.Append("         INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                str.Append("         INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA 	")
                str.Append("         WHERE  LI.SENTIDO = 1 ")
                str.Append("         AND (P.COD_FP = 1) ")
                ' Without this condition, SUM would skip NULL waits while COUNT(*) still counted
                ' those rows, lowering the average.
                str.Append("         AND LI.TEMPO_ESPERA IS NOT NULL ")

                AddAND = True
                ' The shared filters are placed before the subquery is closed, so they apply to
                ' the rows being averaged.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, str, Cmd, AddAND)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Groups by HORA alone. With COD_FP fixed to 1, this gives the same one row
                    ' per hour as the other reports' grouping by FUNCAO as well.
                    str.Append(" ) AS X GROUP BY HORA")
                    str.Append(" ORDER BY 1, 2")
                Else
                    str.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                Cmd.CommandText = str.ToString

                Cmd.Connection = oConn

                DataTable = New DataTable

                With New SqlDataAdapter(Cmd)
                    .Fill(DataTable)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            ' The error is held until the connection is released, then rethrown.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oConn)
        If oErr IsNot Nothing Then Throw oErr

        Return DataTable
    End Function

    ''' <summary>
    ''' Returns hourly calls per day, or the matching call list, for COD_FP = 1 users. This is the
    ''' same calculation as report 103, applied to the other COD_FP value.
    ''' </summary>
    Public Shared Function CarregaDTReport107(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim str As StringBuilder, oErr As ApplicationException = Nothing, AddAND As Boolean = False
        Dim DataTable As DataTable = New DataTable
        Try
            oConn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch exConn As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exConn)
        End Try

        Try
            Using Cmd As SqlCommand = New SqlCommand
                str = New StringBuilder
                Cmd.CommandTimeout = oConn.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" SELECT HORA AS ""Código"",  HORA AS ""Descrição"",  ")
                    ' Uses the same per-day division as report 103. With integer inputs, 45 calls
                    ' over 10 days gives 4, and 0 days makes the query fail.
                    str.Append(" COUNT(*) / @NumeroDias AS Valor   ")

                    Cmd.Parameters.AddWithValue("@NumeroDias", Filtro.NumeroDias)
                Else
                    str.Append(" SELECT TOP 1000000  ")
                    str.Append(" convert(varchar, LI.HORA_INICIO,103) as ""Data"" ")
                    str.Append(" , convert(varchar(5), LI.HORA_INICIO,14) as ""Hora"", ")
                    str.Append(" LI.COD_CHAMADO as ""Chamado"",  ")

                    str.Append(" CASE LI.CLASSIFICACAO   ")
                    str.Append("     WHEN 1 THEN 'Chamando'   ")
                    str.Append("     WHEN 2 THEN 'Atendida'   ")
                    str.Append("     WHEN 3 THEN 'Transferida'   ")
                    str.Append("     WHEN 4 THEN 'Informações'   ")
                    str.Append("     WHEN 5 THEN 'Engano'   ")
                    str.Append("     WHEN 6 THEN 'Trote'   ")
                    str.Append("     WHEN 7 THEN 'Repetida'   ")
                    str.Append("     WHEN 8 THEN 'Fora de Abrangencia'   ")
                    str.Append("     WHEN 9 THEN 'Regulação'   ")
                    str.Append("     WHEN 10 THEN 'Confirmação de Endereco'   ")
                    str.Append("     WHEN 11 THEN 'Confirmação de Paciente'   ")
                    str.Append("     WHEN 12 THEN 'Confirmação de Leito'   ")
                    str.Append("     WHEN 13 THEN 'Comunicação de Equipe'   ")
                    str.Append("     WHEN 14 THEN 'Não Classificada'   ")
                    str.Append("     WHEN 15 THEN 'Interrompida'   ")
                    str.Append("     WHEN 16 THEN 'Decisão'   ")
                    str.Append("     WHEN 17 THEN 'Confirmação de Medico'   ")
                    str.Append("     WHEN 18 THEN 'Confirmação de Transp'   ")
                    str.Append("     WHEN 19 THEN 'Confirmação de Responsavel'   ")
                    str.Append("     WHEN 20 THEN 'Comunicação do Hospital'   ")
                    str.Append("     WHEN 21 THEN 'Atrelada'   ")
                    str.Append("     WHEN 22 THEN 'Servico de Apoio'   ")
                    str.Append("     WHEN 23 THEN 'Abandonada'   ")
                    str.Append("     ELSE 'não registrada'    ")
                    str.Append(" END AS ""Classificação"", ")

                    str.Append(" U.LOGIN as ""Login"", ")
                    str.Append(" LI.RAMAL AS Ramal, ")
                    str.Append(" LI.TELEFONE AS Telefone  ")
                End If
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    str.Append(" FROM ( ")
                    str.Append("     SELECT  P.COD_FP AS FUNCAO,  ")
                    ' Same two-digit hour key as the other reports: a 09:05 start becomes '09'.
                    str.Append("     SUBSTRING (CONVERT (VARCHAR (2), LI.HORA_INICIO, 108), 1, 5) AS HORA	")
                End If

                str.Append("         FROM LIGACOES LI WITH (NOLOCK)  	")
                str.Append("         INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = LI.COD_USUARIO  	")
                str.Append("         INNER JOIN PESSOAS P WITH (NOLOCK) ON P.COD_PESSOA = U.COD_PESSOA  	")
                str.Append("         WHERE  LI.SENTIDO = 1 ")
                ' This WHERE has no NULL checks because COUNT(*) uses no nullable column.
                str.Append("         AND    P.COD_FP = 1 ")

                AddAND = True
                ' The shared filters go between the fixed WHERE conditions and the closing of the
                ' subquery, so they apply before the per-hour count.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, str, Cmd, AddAND)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' One row per hour with at least one call, sorted from '00' to '23'.
                    str.Append(" ) AS X GROUP BY HORA, FUNCAO")
                    str.Append(" ORDER BY 1, 2")
                Else
                    str.Append(" ORDER BY LI.HORA_INICIO ")
                End If

                Cmd.CommandText = str.ToString

                Cmd.Connection = oConn

                DataTable = New DataTable

                With New SqlDataAdapter(Cmd)
                    .Fill(DataTable)
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            ' The stored error keeps the query failure until the connection has been released.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLIGACOESSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(oConn)
        If oErr IsNot Nothing Then Throw oErr

        ' Returns the filled table. On failure this line is never reached, because the exception
        ' is rethrown above.
        Return DataTable
    End Function

End Class
