' Builds and runs one large SQL Server batch that returns counts for a fixed list of procedure
' codes as a DataTable. CarregaDTReport600 turns the filter's dates into two T-SQL variables, then
' appends one UNION branch per report line. Each line is either per team, grouped by team name and
' CNES, or a single central row, or a fixed placeholder row. Each branch is tagged with an
' ORDEMRELCNES value that drives the final sort. The connection comes from DBControl and is handed
' back through DBControl.ReleaseDBConnection. A query failure is held until that release has run
' and is then rethrown.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml.Serialization

Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports SAPHPBO.PreAtendimento
Imports EVTADOR.Exportacao.FileGenerator.LayoutCNES
Imports EVTADOR.BaseTypes
Imports TeldeRex
Partial Public Class DBReports

#Region "Relatorios600"


    ''' <summary>
    ''' Returns the filled table with six columns: establishment CNES, procedure code, description,
    ''' Valor as text, Nome and ORDEMRELCNES. Only Filtro.UseDB and Filtro.FiltroDatas are read to
    ''' shape the query. Connection failures surface immediately. Query failures surface only after
    ''' the connection has been released.
    ''' </summary>
    Public Shared Function CarregaDTReport600(Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        ' Stays Nothing until GetDBConnection returns. If that call throws, the method exits at
        ' the rethrow below and never reaches the release call.
        Dim dbConn As SqlConnection = Nothing
        Dim dbCmd As SqlCommand
        Dim StrSql As StringBuilder
        ' Holds a query failure so that ReleaseDBConnection can run before the exception leaves
        ' the method. It stays Nothing on success, and the table is returned in that case.
        Dim vException As ApplicationException = Nothing
        Dim datatable As New DataTable()
        Dim MsgErro As String = String.Empty

        ' Inicia conexão com o banco de dados
        Try
            ' Filtro.UseDB is passed through as is to choose the database. Any exception from here
            ' is wrapped with a message formatted from two ML.Valor lookups, and the original is
            ' kept as InnerException.
            dbConn = DBControl.GetDBConnection(Filtro.UseDB)

        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Realiza pesquisa dos dados
        Try

            ' The Using block disposes the command when the block ends, including when the SQL
            ' execution throws and control jumps to the Catch below.
            dbCmd = New SqlCommand
            Using dbCmd
                Dim datainicio As DateTime
                Dim DataFim As DateTime
                StrSql = New StringBuilder
                dbCmd.CommandTimeout = dbConn.ConnectionTimeout
                ' Fallback bounds, used when the filter has no date entries or its entries leave a
                ' bound empty. Every branch below compares with an exclusive upper bound, so the
                ' window covers whole days from the start up to, but not including, the end day.
                datainicio = New DateTime(2013, 3, 1)
                DataFim = New DateTime(2013, 4, 1)
                If Filtro.FiltroDatas IsNot Nothing Then
                    ' Entries are visited in list order, and a bound is overwritten only when that
                    ' entry has a value, so the last non-null value wins. For example, {start=A,
                    ' end=B} followed by {start=null, end=C} yields start A and end C.
                    Filtro.FiltroDatas.ForEach(Sub(p)
                                                   datainicio = p.DataInicio.GetValueOrDefault(datainicio)
                                                   DataFim = p.DataFim.GetValueOrDefault(DataFim)
                                               End Sub)
                End If
                ' The whole statement sits in a BEGIN...END batch, so the two variables declared
                ' here are in scope for every UNION branch that follows.
                StrSql.AppendFormat("begin{0}", Environment.NewLine)
                StrSql.AppendFormat(" declare @datainicio as datetime{0}", Environment.NewLine)
                StrSql.AppendFormat(" declare @dataFim as datetime{0}", Environment.NewLine)
                ' Only the year, month and day integers are written, without zero padding (month 3
                ' becomes '3'). Any time of day in the filter is dropped, and the window starts at
                ' midnight of the start day.
                StrSql.AppendFormat(" set @datainicio = CONVERT(DATETIME, '{0}-{1}-{2}', 101){3}", datainicio.Year, datainicio.Month, datainicio.Day, Environment.NewLine)
                ' Every branch tests hora_inicio < @dataFim, so calls that start on the end day
                ' itself are excluded. To include a given day, the end bound must be the day after
                ' it.
                StrSql.AppendFormat(" set @dataFim = CONVERT(DATETIME, '{0}-{1}-{2}', 101) {3}", DataFim.Year, DataFim.Month, DataFim.Day, Environment.NewLine)

                StrSql.AppendFormat("{0}", Environment.NewLine)
                ' The first SELECT of a UNION fixes the column names for the whole result, so the
                ' aliases here become the DataTable headers. The doubled quotes in the VB string
                ' produce a double-quoted SQL identifier. Valor is cast to varchar so the
                ' placeholder rows further down can put text in the same column. A detail row gets
                ' order 1.0, and its team total gets 1.1.
                StrSql.AppendFormat(" select isnull(t1.CNES,'') as 'Estabelecimento CNES', '03.01.03.018-9' as 'Procedimento CNES','Transporte inter-hospitalar pela Unidade de suporte Básico de vida Terrestre (USB)' as 'Descrição', cast(sum(t1.valor) as varchar) as Valor, t1.nome as ""Nome"", 1.0 as ORDEMRELCNES from ({0}", Environment.NewLine)

                ' Counts joined decision rows per team, not distinct patients. A patient with two
                ' DECISAO = 1 decisions for the same team adds 2. The outer query then re-sums per
                ' the same name and CNES.
                StrSql.AppendFormat(" SELECT COUNT(* ) AS VALOR, E.NOME, E.CNES{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM PACIENTES P WITH (NOLOCK){0}", Environment.NewLine)
                ' A patient is dropped from this count entirely if any of their decisions, from
                ' any team, has TIPO_DECISAO = 2 and DECISAO = 9.
                StrSql.AppendFormat(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.DECISAO = 1 AND D.COD_PACIENTE NOT IN (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE)", Environment.NewLine)
                StrSql.AppendLine(" INNER JOIN EQUIPES E WITH (NOLOCK) ON D.COD_EQUIPE = E.COD_EQUIPE")
                StrSql.AppendLine(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE")
                StrSql.AppendLine(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS")
                StrSql.AppendLine(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO")
                StrSql.AppendLine(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL")
                ' A decision with no incident-local gets NULL from the left join. The IS NULL
                ' alternative keeps it, because a bare <> test would also drop those rows.
                StrSql.AppendLine(" WHERE (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL)")
                ' CONVERT of a datetime variable keeps its value. The test is a half-open interval
                ' on the call's start time.
                StrSql.AppendLine(" AND ((CH.HORA_INICIO >= CONVERT(DATETIME,@DATAINICIO,101) AND CH.HORA_INICIO < CONVERT(DATETIME,@DATAFIM,101)))")
                ' MOTIVO 2 is matched against the team type's PCNES, and MOTIVO 0 against the
                ' TIPOS_SOCORRO PCNES. The LIKE with % on both sides matches when the code appears
                ' anywhere in PCNES, so one PCNES value can list several codes. Calls with other
                ' MOTIVO values never count in this block.
                StrSql.AppendLine(" AND ((CH.MOTIVO = 2 AND TE.PCNES LIKE '%03.01.03.018-9%') OR (CH.MOTIVO = 0 AND TS.PCNES LIKE '%03.01.03.018-9%'))")
                StrSql.AppendLine(" AND (E.CNES IS NOT NULL) ")
                StrSql.AppendLine(" GROUP BY E.NOME, E.CNES")
                StrSql.AppendLine(" ) T1 ")
                ' The outer GROUP BY emits one detail row per team name and CNES. When nothing
                ' matches, the block contributes no detail rows at all.
                StrSql.AppendLine(" GROUP BY T1.NOME, T1.CNES ")
                StrSql.AppendLine(" UNION ")
                ' The total row is an aggregate without GROUP BY, so it yields exactly one row
                ' even when nothing matches. In that case SUM is NULL and Valor comes out NULL,
                ' not '0'. Its inner query repeats the detail filters, so the total equals the sum
                ' of the 1.0 rows above it.
                StrSql.AppendFormat(" select '' , '03.01.03.018-9' as 'Procedimento CNES','Transporte inter-hospitalar pela Unidade de suporte Básico de vida Terrestre (USB)', cast(sum(t1.valor) as varchar) as Valor, 'Total', 1.1 from ({0}", Environment.NewLine)

                StrSql.AppendFormat(" SELECT Count(*) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" from PACIENTES P with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.DECISAO = 1 AND D.COD_PACIENTE NOT IN (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE)", Environment.NewLine)
                StrSql.AppendLine(" INNER JOIN EQUIPES E WITH (NOLOCK) ON D.COD_EQUIPE = E.COD_EQUIPE")
                StrSql.AppendLine(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE")
                StrSql.AppendLine(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS")
                StrSql.AppendLine(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO")
                StrSql.AppendLine(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL")
                StrSql.AppendLine(" WHERE (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL)")
                StrSql.AppendLine(" AND ((CH.HORA_INICIO >= CONVERT(DATETIME,@DATAINICIO,101) AND CH.HORA_INICIO < CONVERT(DATETIME,@DATAFIM,101)))")
                StrSql.AppendLine(" AND ((CH.MOTIVO = 2 AND TE.PCNES LIKE '%03.01.03.018-9%') OR (CH.MOTIVO = 0 AND TS.PCNES LIKE '%03.01.03.018-9%'))")
                StrSql.AppendLine(" AND (E.CNES IS NOT NULL) ")
                StrSql.AppendLine(" GROUP BY E.NOME, E.CNES")
                StrSql.AppendLine(" ) T1 ")

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                StrSql.AppendFormat(" select isnull(t1.CNES,''), '03.01.03.017-0','Transporte inter-hospitalar pela Unidade de suporte Avançado de vida Terrestre (USA)', cast(sum(t1.valor) as varchar), t1.nome , 2 from ({0}", Environment.NewLine)

                StrSql.AppendFormat(" SELECT   Count(* ) AS valor, e.NOME, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" from PACIENTES P with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER Join decisoes d with (nolock) on d.cod_paciente = p.cod_paciente And d.decisao = 1 And d.cod_paciente Not IN (SELECT cod_paciente FROM decisoes with (NOLOCK) WHERE  tipo_decisao = 2 And decisao = 9 And p.cod_paciente = cod_paciente)" & Environment.NewLine)
                StrSql.AppendFormat(" inner join equipes e On d.COD_EQUIPE = e.COD_EQUIPE{0}", Environment.NewLine)
                StrSql.AppendLine("   inner join TIPOS_EQUIPES te With (nolock) On te.COD_TIPO_EQUIPE = e.COD_TIPO_EQUIPE ")
                StrSql.AppendFormat(" LEFT OUTER JOIN TIPOS_SOCORRO TS With (nolock) On TS.COD_TS = D.COD_TS{0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN CHAMADOS CH With (nolock) On CH.COD_CHAMADO = P.COD_CHAMADO{0}", Environment.NewLine)
                StrSql.AppendFormat(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL With (nolock) On D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE {0}", Environment.NewLine)
                StrSql.AppendFormat(" (IL.TIPO_CONDUTA <> 1 Or IL.TIPO_CONDUTA Is NULL){0}", Environment.NewLine)
                StrSql.AppendFormat(" And ((ch.hora_inicio >= Convert(datetime,@datainicio,101) And ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                ' The TIPOS_SOCORRO alternative here carries no MOTIVO condition. It accepts a
                ' call of any MOTIVO whose rescue type lists the code, while the team-type
                ' alternative still requires MOTIVO 2.
                StrSql.AppendFormat(" And ((ch.motivo = 2 And te.PCNES Like '%03.01.03.017-0%') or ts.PCNES like '%03.01.03.017-0%'){0}", Environment.NewLine)
                StrSql.AppendFormat(" AND  (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" group by e.nome, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)
                StrSql.AppendFormat(" group by t1.NOME, t1.cnes{0}", Environment.NewLine)


                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The total for the 017-0 block repeats the detail filters without grouping, so
                ' one row is always produced, with Valor NULL if nothing matched.
                StrSql.AppendFormat(" select '', '03.01.03.017-0','Transporte inter-hospitalar pela Unidade de suporte Avançado de vida Terrestre (USA)', cast(sum(t1.valor) as varchar), 'Total' , 2.1 from ({0}", Environment.NewLine)

                StrSql.AppendFormat(" SELECT   Count(* ) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" from PACIENTES P with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND d.decisao = 1 AND d.cod_paciente NOT IN (SELECT cod_paciente FROM decisoes with (NOLOCK) WHERE  tipo_decisao = 2 AND decisao = 9 AND p.cod_paciente = cod_paciente)" & Environment.NewLine)
                StrSql.AppendFormat(" inner join equipes e with (nolock) on d.COD_EQUIPE = e.COD_EQUIPE{0}", Environment.NewLine)
                StrSql.AppendLine("   inner join TIPOS_EQUIPES te with (nolock) on te.COD_TIPO_EQUIPE = e.COD_TIPO_EQUIPE ")
                StrSql.AppendFormat(" LEFT OUTER JOIN TIPOS_SOCORRO TS with (nolock) on TS.COD_TS = D.COD_TS{0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN CHAMADOS CH with (nolock) on CH.COD_CHAMADO = P.COD_CHAMADO{0}", Environment.NewLine)
                StrSql.AppendFormat(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL with (nolock) on D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE {0}", Environment.NewLine)
                StrSql.AppendFormat("  (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL){0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL)")
                StrSql.AppendFormat(" AND ((ch.hora_inicio >= Convert(datetime,@datainicio,101)    AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                StrSql.AppendFormat(" and ((ch.motivo = 2 and te.PCNES like '%03.01.03.017-0%') or ts.PCNES like '%03.01.03.017-0%') ", Environment.NewLine)

                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' A fixed placeholder row for a code with no query behind it. It always appears
                ' with empty CNES and name and the literal text in Valor, sorted at position 3.
                StrSql.AppendFormat(" select '', '03.01.03.008-1','Atendimento pré-hospitalar móvel pelo SAMU 192: salvamento e resgate (ambulância tipo C)', 'não possui','' , 3{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                ' Central rows take the CNES from the centrais row with padrao = 1, plus a
                ' trailing space. With no such row, SQL Server's default NULL concatenation yields
                ' NULL, and ISNULL turns that into ''. More than one padrao = 1 row makes the
                ' scalar subquery fail and aborts the whole batch.
                StrSql.AppendFormat(" select ISNULL( (select cnes from centrais where padrao = 1) + ' ',''), '03.01.03.013-8','Envio de unidade de suporte básico de vida terrestre (USB) e/ou Aquático (Equipe de Embarcação) e/ou Motolância', cast(sum(t1.valor) as varchar), 'Central de Regulação' ,4.1 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(* ) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM ( {0}", Environment.NewLine)
                ' DISTINCT on (team, patient) means several qualifying decisions of one team for
                ' one patient count once. Example: team A with two decisions and team B with one,
                ' all for patient P, gives 2.
                StrSql.AppendFormat("   SELECT DISTINCT e.cod_equipe, p.cod_paciente {0}", Environment.NewLine)
                StrSql.AppendFormat("   FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND {0}", Environment.NewLine)
                ' Two kinds of decision are accepted. The second applies only when its
                ' incident-local has TIPO_CONDUTA = 2. A decision with NULL cod_incidente_local
                ' fails the IN test and can only qualify through the first alternative.
                StrSql.AppendFormat(" 		((d.decisao = 1 and d.tipo_decisao = 1) or {0}", Environment.NewLine)
                StrSql.AppendFormat(" 		(d.decisao = 10 and d.tipo_decisao = 2 and d.cod_incidente_local in ( select cod_incidente_local from INCIDENTES_LOCAIS where TIPO_CONDUTA = 2))) {0}", Environment.NewLine)
                ' This block is limited to MOTIVO 0 or 1. Unlike the team blocks, it has no
                ' DECISAO 9 exclusion and no TIPO_CONDUTA <> 1 test.
                StrSql.AppendFormat("    INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado AND (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN equipes e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE    ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                ' Here the code is matched only against the team type's PCNES. The result is
                ' summed into a single central row with order 4.1.
                StrSql.AppendFormat(" and te.PCNES like '%03.01.03.013-8%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL)")
                StrSql.AppendFormat(" ) t2 ) t1{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                ' The block at order 5 counts decision rows directly in one central row, with no
                ' team join. The CNES-not-null rule of the team blocks does not apply here.
                StrSql.AppendFormat(" SELECT   ISNULL( (select cnes from centrais where padrao = 1) + ' ',''), '03.01.03.014-6','Atendimento das chamadas recebidas pela Central de Regulação das urgências com Orientação',cast(Count(*) as varchar) AS valor, 'Central de Regulação' , 5{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente{0}", Environment.NewLine)
                StrSql.AppendFormat(" {0}", Environment.NewLine)
                ' The first alternative takes the patient's lowest COD_DECISAO with TIPO_DECISAO =
                ' 1, and the second takes any other TIPO_DECISAO = 1 row. Together they accept
                ' every TIPO_DECISAO = 1 decision, so changing only one half changes which rows
                ' count.
                StrSql.AppendFormat("   AND ((d.cod_decisao = (SELECT Min(cod_decisao) FROM decisoes with (nolock) WHERE cod_paciente = p.cod_paciente AND tipo_decisao = 1)){0}", Environment.NewLine)
                StrSql.AppendFormat("   or{0}", Environment.NewLine)
                StrSql.AppendFormat("   (D.TIPO_DECISAO = 1  AND D.COD_DECISAO <> (SELECT MIN(COD_DECISAO)  FROM DECISOES with (nolock) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) )){0}", Environment.NewLine)
                StrSql.AppendFormat("   INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado{0}", Environment.NewLine)
                StrSql.AppendFormat("    LEFT OUTER JOIN locais lo with (nolock) on lo.cod_local = ch.cod_origem{0}", Environment.NewLine)
                StrSql.AppendFormat("    LEFT OUTER JOIN bairros bo with (nolock) on bo.cod_bairro = lo.cod_bairro{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE    (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                ' Counting is per decision row, so a patient with two decisions of value 2, 3 or 4
                ' in the window adds 2.
                StrSql.AppendFormat("       AND ( d.decisao = 2 OR d.decisao = 3 OR d.decisao = 4){0}", Environment.NewLine)
                StrSql.AppendFormat("       and d.DECISAO <> 1{0}", Environment.NewLine)
                StrSql.AppendFormat("       AND ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                StrSql.AppendFormat(" {0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' Placeholder rows for codes with no query, at orders 6 and 7. They always appear
                ' whatever the data holds.
                StrSql.AppendFormat(" select '', '03.01.03.016-2','Atendimento pré-hospitalar móvel - SAMU 192: suporte avançado de vida realizado por embarcação (ambulância tipo F)', 'não possui','' ,6{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                StrSql.AppendFormat(" select '', '03.01.03.007-3','Atendimento pré-hospitalar móvel de salvamento e resgate medicalizado', 'não possui','' ,7{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                StrSql.AppendFormat(" select ISNULL( (select cnes from centrais where padrao = 1) + ' ',''), '03.01.03.012-0','Envio de unidade de suporte avançado de vida terrestre (USA) e/ou Aquático (Equipe de Embarcação) e/ou Equipe de Aeromédico', cast(sum(t1.valor) as varchar), 'Central de Regulação' ,8.1 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(* ) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM ( {0}", Environment.NewLine)
                ' DISTINCT here spans call, patient, DECISAO and team. One team-patient pair with
                ' one decision of value 1 and another of value 10 therefore counts twice, whereas
                ' block 4.1 counts it once.
                StrSql.AppendFormat("   SELECT distinct e.CNES, e.nome as 'Equipe',ch.COD_CHAMADO as 'Chamado', p.COD_PACIENTE as 'Paciente', d.DECISAO as 'Decisão', d.COD_EQUIPE {0}", Environment.NewLine)
                StrSql.AppendFormat("   FROM    pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND {0}", Environment.NewLine)
                StrSql.AppendFormat(" 		((d.decisao = 1 and d.tipo_decisao = 1) or {0}", Environment.NewLine)
                StrSql.AppendFormat(" 		(d.decisao = 10 and d.tipo_decisao = 2 and d.cod_incidente_local in ( select cod_incidente_local from INCIDENTES_LOCAIS where TIPO_CONDUTA = 2))) {0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado AND (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN equipes e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE    ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                StrSql.AppendFormat("     AND TE.PCNES like '%03.01.03.012-0%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" ) t2 ) t1{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                StrSql.AppendFormat(" select '', '03.01.03.003-0','Atendimento pré-hospitalar móvel - SAMU 192: suporte avançado de vida realizado por avião (ambulância tipo E)', 'não possui','' ,9{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                StrSql.AppendFormat(" select isnull(t1.CNES,''), '03.01.03.015-4','Remoção em ambulância de simples transporte (ambulância tipo A)', cast(sum(t1.valor) as varchar), t1.nome, 10 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(*) AS valor, e.NOME, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND d.decisao = 1 AND d.cod_paciente NOT IN (SELECT cod_paciente FROM   decisoes WHERE  tipo_decisao = 2 AND decisao = 9 AND p.cod_paciente = cod_paciente){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado AND ch.motivo = 2{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN equipes e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE    ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) {0}", Environment.NewLine)
                StrSql.AppendFormat("     AND TE.PCNES like '%03.01.03.015-4%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" group by e.NOME, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)
                StrSql.AppendFormat(" group by t1.nome, t1.cnes{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The total for order 10 repeats the detail filters without grouping, so it yields
                ' one row, with NULL Valor when nothing matched.
                StrSql.AppendFormat(" select '', '03.01.03.015-4','Remoção em ambulância de simples transporte (ambulância tipo A)', cast(sum(t1.valor) as varchar), 'Total' ,10.1 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(* ) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND d.decisao = 1 AND d.cod_paciente NOT IN (SELECT cod_paciente FROM decisoes with (NOLOCK) WHERE  tipo_decisao = 2 AND decisao = 9 AND p.cod_paciente = cod_paciente){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado AND ch.motivo = 2{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN equipes e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE    ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) {0}", Environment.NewLine)
                StrSql.AppendFormat("     AND TE.PCNES like '%03.01.03.015-4%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                StrSql.AppendFormat(" select isnull(t1.CNES,''), '03.01.03.019-7','Atendimento pré-hospitalar Móvel (motolância)', cast(sum(t1.valor) as varchar), t1.nome, 10.5 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(* ) AS valor, e.NOME, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN decisoes d with (nolock) on d.cod_paciente = p.cod_paciente AND d.decisao = 1 AND d.cod_paciente NOT IN (SELECT cod_paciente FROM decisoes with (NOLOCK) WHERE  tipo_decisao = 2 AND decisao = 9 AND p.cod_paciente = cod_paciente){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN chamados ch with (nolock) on ch.cod_chamado = p.cod_chamado AND ch.motivo in (0,1){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN equipes e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) {0}", Environment.NewLine)
                StrSql.AppendFormat(" AND   TE.PCNES like '%03.01.03.019-7%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" group by e.NOME, e.cnes{0}", Environment.NewLine)
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)
                StrSql.AppendFormat(" group by t1.nome, t1.cnes{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The total for the 10.5 rows sorts directly after them at 10.6.
                StrSql.AppendFormat(" select '', '03.01.03.019-7','Atendimento pré-hospitalar Móvel (motolância)', cast(sum(t1.valor) as varchar), 'Total' ,10.6 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT   Count(*) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     pacientes p with (nolock){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN DECISOES d with (nolock) on d.cod_paciente = p.cod_paciente AND d.decisao = 1 AND d.cod_paciente NOT IN (SELECT cod_paciente FROM decisoes with (NOLOCK) WHERE  tipo_decisao = 2 AND decisao = 9 AND p.cod_paciente = cod_paciente){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN CHAMADOS ch with (nolock) on ch.cod_chamado = p.cod_chamado AND ch.motivo in (0,1){0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN EQUIPES e with (nolock) on e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("    INNER JOIN TIPOS_EQUIPES te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE ((ch.hora_inicio >= Convert(datetime,@datainicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) {0}", Environment.NewLine)
                StrSql.AppendFormat(" AND   TE.PCNES like '%03.01.03.019-7%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                ' Placeholder row at order 11.
                StrSql.AppendFormat(" select '', '03.01.03.004-9','Atendimento pré-hospitalar móvel realizado por Aeromédico', 'não possui','' ,11{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' One row per team name and CNES, where Valor is the number of distinct patients.
                ' The inner query already grouped, so no SUM is needed.
                StrSql.AppendFormat(" select isnull(a.CNES,''), '03.01.03.009-0','Atendimento pré-hospitalar móvel realizado pela equipe da Unidade de Suporte Avançado de Vida Terrestre (USA)', cast(a.valor as varchar), a.NOME ,12{0}", Environment.NewLine)
                StrSql.AppendFormat(" from ( {0}", Environment.NewLine)
                StrSql.AppendFormat(" select Count(*) AS Valor, b.CNES, b.nome {0}", Environment.NewLine)
                StrSql.AppendFormat(" from ({0}", Environment.NewLine)
                ' DISTINCT over CNES, name and patient means a patient seen by two teams that
                ' share CNES and name counts once here. The 12.1 total counts distinct team and
                ' patient pairs instead, so the total can exceed the sum of these detail rows: 1
                ' here versus 2 there in that case.
                StrSql.AppendFormat(" SELECT distinct e.CNES, e.nome, p.COD_PACIENTE  ")
                StrSql.AppendFormat(" FROM pacientes p with (NOLOCK){0}", Environment.NewLine)
                ' Only decisions with TIPO_DECISAO = 2 and a DECISAO other than 10 qualify.
                StrSql.AppendFormat(" INNER JOIN decisoes d with (NOLOCK) ON d.cod_paciente = p.cod_paciente and d.TIPO_DECISAO = 2 and d.decisao <> 10 {0}", Environment.NewLine)
                ' A team-patient pair is dropped when any decision of that same team for that
                ' patient is tied to an incident-local with TIPO_CONDUTA = 1, even if the current
                ' decision is not.
                StrSql.AppendFormat("  AND NOT EXISTS ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT 1 FROM DECISOES X with (NOLOCK) {0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON X.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL AND IL.TIPO_CONDUTA = 1 {0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE X.COD_PACIENTE = P.COD_PACIENTE AND X.COD_EQUIPE = D.COD_EQUIPE){0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN equipes e with (NOLOCK) ON e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN chamados ch with (NOLOCK) ON ch.cod_chamado = p.cod_chamado{0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("WHERE (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("AND ((ch.hora_inicio >= Convert(datetime,@datainicio,101){0}", Environment.NewLine)
                StrSql.AppendFormat("AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)

                StrSql.AppendFormat("AND TE.PCNES like '%03.01.03.009-0%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat("  ) b {0}", Environment.NewLine)
                StrSql.AppendFormat("GROUP BY b.NOME, b.CNES{0}", Environment.NewLine)
                StrSql.AppendFormat("  ) a {0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The total row at 12.1 sums one count, so it equals the number of distinct team
                ' and patient pairs, or NULL when nothing matched.
                StrSql.AppendFormat(" select '', '03.01.03.009-0','Atendimento pré-hospitalar móvel realizado pela equipe da Unidade de Suporte Avançado de Vida Terrestre (USA)' ,cast(sum(t1.valor) as varchar) ,'Total' ,12.1{0}", Environment.NewLine)
                StrSql.AppendFormat(" from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)

                StrSql.AppendFormat(" 	select count(*) AS Valor from ({0}", Environment.NewLine)
                StrSql.AppendFormat(" 	SELECT   distinct e.cod_equipe, p.COD_PACIENTE  {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	FROM     pacientes p with (NOLOCK){0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN decisoes d with (NOLOCK) ON d.cod_paciente = p.cod_paciente and d.TIPO_DECISAO = 2 and d.decisao <> 10 {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	          AND NOT EXISTS ( {0}", Environment.NewLine)
                StrSql.AppendFormat("               SELECT 1 FROM DECISOES X with (NOLOCK) {0}", Environment.NewLine)
                StrSql.AppendFormat("                   INNER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON X.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL AND IL.TIPO_CONDUTA = 1 {0}", Environment.NewLine)
                StrSql.AppendFormat("                   WHERE X.COD_PACIENTE = P.COD_PACIENTE AND X.COD_EQUIPE = D.COD_EQUIPE) {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN equipes e with (NOLOCK) ON e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN chamados ch with (NOLOCK) ON ch.cod_chamado = p.cod_chamado{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	WHERE    (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("   AND (e.CNES IS NOT NULL){0}", Environment.NewLine)
                StrSql.AppendFormat("   AND ((ch.hora_inicio >= Convert(datetime,@dataInicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) AND TE.PCNES like '%03.01.03.009-0%'{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	) x	")
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                StrSql.AppendFormat(" select '', '03.01.03.006-5','Atendimento pré-hospitalar móvel de salvamento e resgate', 'não possui','' ,13{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                ' The central row at order 14 counts call and patient pairs that involved more
                ' than one team.
                StrSql.AppendFormat(" select ISNULL( (select cnes from centrais where padrao = 1) + ' ',''), '03.01.03.011-1','Regulação médica de urgência da central SAMU 192 c/ acionamento de múltiplos meios', cast(count(*) as varchar), 'Central de Regulação'  ,14 from ")
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                StrSql.AppendFormat("  SELECT   ch.COD_CHAMADO, p.COD_PACIENTE{0}", Environment.NewLine)
                StrSql.AppendFormat("   FROM{0}", Environment.NewLine)
                ' Produces one row per call, patient and team, keeping the lowest COD_DECISAO
                ' among that team's decisions with DECISAO 1 or 10.
                StrSql.AppendFormat("   (SELECT  CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE, MIN(D.COD_DECISAO) as COD_DECISAO{0}", Environment.NewLine)
                StrSql.AppendFormat("  FROM PACIENTES P WITH (NOLOCK){0}", Environment.NewLine)
                StrSql.AppendFormat("  INNER JOIN DECISOES D with (nolock) on D.COD_PACIENTE = P.COD_PACIENTE AND  (D.DECISAO = 1 OR D.DECISAO = 10){0}", Environment.NewLine)
                StrSql.AppendFormat("      AND D.COD_PACIENTE NOT IN  (SELECT COD_PACIENTE FROM DECISOES with (nolock) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE){0}", Environment.NewLine)
                StrSql.AppendFormat("  INNER JOIN CHAMADOS CH with (nolock) on CH.COD_CHAMADO = P.COD_CHAMADO{0}", Environment.NewLine)
                StrSql.AppendFormat("  LEFT OUTER JOIN INCIDENTES_LOCAIS IL with (nolock) on D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL{0}", Environment.NewLine)
                StrSql.AppendFormat("  WHERE  CH.MOTIVO IN (0,1,2){0}", Environment.NewLine)
                StrSql.AppendFormat("  AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL){0}", Environment.NewLine)
                StrSql.AppendFormat("  AND (CH.HORA_INICIO >= CONVERT(DATETIME, @datainicio, 101) AND CH.HORA_INICIO < CONVERT(DATETIME, @dataFim, 101) ){0}", Environment.NewLine)
                StrSql.AppendFormat("  GROUP By CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE{0}", Environment.NewLine)
                StrSql.AppendFormat(" ) AS X{0}", Environment.NewLine)
                ' The rejoin uses inner joins to EQUIPES and TIPOS_EQUIPES, which drop X rows
                ' whose team or team type is missing. The TIPOS_CLIENTES outer join does not
                ' filter.
                StrSql.AppendFormat(" INNER JOIN PACIENTES P with (nolock) on X.COD_PACIENTE = P.COD_PACIENTE{0}", Environment.NewLine)

                StrSql.AppendFormat(" INNER JOIN DECISOES D with (nolock) on D.COD_DECISAO = X.COD_DECISAO{0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN CHAMADOS CH with (nolock) on CH.COD_CHAMADO = X.COD_CHAMADO{0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN EQUIPES E with (nolock) on E.COD_EQUIPE = X.COD_EQUIPE{0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN TIPOS_EQUIPES TE with (nolock) on TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE{0}", Environment.NewLine)
                StrSql.AppendFormat(" LEFT OUTER JOIN TIPOS_CLIENTES TC with (nolock) on TC.COD_TIPO_CL = P.TIPO_CLIENTE{0}", Environment.NewLine)
                ' Regroups per call and patient. Example: patient P on call C with teams A and B
                ' gives two X rows, so count(*) = 2 passes HAVING and adds 1. With team A alone
                ' the count is 1 and the pair is dropped.
                StrSql.AppendFormat(" GROUP BY CH.COD_CHAMADO, P.COD_PACIENTE{0}", Environment.NewLine)
                StrSql.AppendFormat(" having count(*)>1 ")

                StrSql.AppendFormat(" ) t1 {0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' Placeholder rows at orders 15 and 16.
                StrSql.AppendFormat(" select '', '03.01.03.002-2','Atendimento pré-hospitalar móvel (veículo de intervenção rápida)', 'não possui','' ,15{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                StrSql.AppendFormat(" select '', '03.01.03.005-7','Atendimento pré-hospitalar móvel realizado por Embarcação', 'não possui','' ,16{0}", Environment.NewLine)
                StrSql.AppendFormat(" union{0}", Environment.NewLine)

                StrSql.AppendFormat(" select  isnull(a.CNES,''), '03.01.03.010-3','Atendimento pré-hospitalar móvel realizado pela equipe da Unidade de Su- porte Básico de Vida Terrestre (USB)', cast(a.valor as varchar), a.NOME ,17{0}", Environment.NewLine)
                StrSql.AppendFormat(" from ({0}", Environment.NewLine)
                StrSql.AppendFormat(" select Count(*) AS Valor, b.CNES, b.nome {0}", Environment.NewLine)
                StrSql.AppendFormat(" from ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT distinct e.CNES, e.nome, p.COD_PACIENTE  ")
                StrSql.AppendFormat(" FROM pacientes p with (NOLOCK){0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN decisoes d with (NOLOCK) ON d.cod_paciente = p.cod_paciente and d.TIPO_DECISAO = 2 and d.decisao <> 10 {0}", Environment.NewLine)
                StrSql.AppendFormat("  AND NOT EXISTS ({0}", Environment.NewLine)
                StrSql.AppendFormat(" SELECT 1 FROM DECISOES X with (NOLOCK) {0}", Environment.NewLine)
                StrSql.AppendFormat(" INNER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON X.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL AND IL.TIPO_CONDUTA = 1 {0}", Environment.NewLine)
                StrSql.AppendFormat(" WHERE X.COD_PACIENTE = P.COD_PACIENTE AND X.COD_EQUIPE = D.COD_EQUIPE){0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN equipes e with (NOLOCK) ON e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN chamados ch with (NOLOCK) ON ch.cod_chamado = p.cod_chamado{0}", Environment.NewLine)
                StrSql.AppendFormat("INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat("WHERE (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("AND ((ch.hora_inicio >= Convert(datetime,@datainicio,101){0}", Environment.NewLine)

                StrSql.AppendFormat("AND ch.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                StrSql.AppendFormat("	AND     te.PCNES like '%03.01.03.010-3%' {0}", Environment.NewLine)
                StrSql.AppendFormat(" AND (e.CNES IS NOT NULL) ")
                StrSql.AppendFormat("  ) b {0}", Environment.NewLine)
                StrSql.AppendFormat("GROUP BY b.NOME, b.CNES{0}", Environment.NewLine)
                StrSql.AppendFormat("  ) a {0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The total row at 17.1 counts distinct team and patient pairs, so it can differ
                ' from the sum of the 17 rows the same way 12.1 can.
                StrSql.AppendFormat(" select '', '03.01.03.010-3','Atendimento pré-hospitalar móvel realizado pela equipe da Unidade de Suporte Básico de Vida Terrestre (USB)', cast(sum(t1.valor) as varchar), 'Total', 17.1{0}", Environment.NewLine)
                StrSql.AppendFormat(" from ({0}", Environment.NewLine)
                StrSql.AppendFormat(" 	select count(*) AS Valor from ({0}", Environment.NewLine)
                StrSql.AppendFormat(" 	SELECT   distinct e.cod_equipe, p.COD_PACIENTE  {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	FROM     pacientes p with (NOLOCK){0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN decisoes d with (NOLOCK) ON d.cod_paciente = p.cod_paciente and d.TIPO_DECISAO = 2 and d.decisao <> 10 {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	          AND NOT EXISTS ( {0}", Environment.NewLine)
                StrSql.AppendFormat("               SELECT 1 FROM DECISOES X with (NOLOCK) {0}", Environment.NewLine)
                StrSql.AppendFormat("                   INNER JOIN INCIDENTES_LOCAIS IL with (NOLOCK) ON X.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL AND IL.TIPO_CONDUTA = 1 {0}", Environment.NewLine)
                StrSql.AppendFormat("                   WHERE X.COD_PACIENTE = P.COD_PACIENTE AND X.COD_EQUIPE = D.COD_EQUIPE) {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN equipes e with (NOLOCK) ON e.cod_equipe = d.cod_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	         INNER JOIN chamados ch with (NOLOCK) ON ch.cod_chamado = p.cod_chamado{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	INNER JOIN tipos_equipes te with (nolock) on te.cod_tipo_equipe = e.cod_tipo_equipe{0}", Environment.NewLine)
                StrSql.AppendFormat(" 	WHERE    (ch.motivo = 0 OR ch.motivo = 1){0}", Environment.NewLine)
                StrSql.AppendFormat("   AND (e.CNES IS NOT NULL){0}", Environment.NewLine)
                StrSql.AppendFormat("   AND ((ch.hora_inicio >= Convert(datetime,@dataInicio,101) AND ch.hora_inicio < Convert(datetime,@dataFim,101))) AND te.PCNES like '%03.01.03.010-3%' {0}", Environment.NewLine)
                StrSql.AppendFormat(" 	) x	")
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)

                StrSql.AppendFormat(" union{0}", Environment.NewLine)
                ' The last central row, at order 18, is counted from LIGACOES alone. No patient or
                ' decision joins are involved.
                StrSql.AppendFormat(" select ISNULL( (select cnes from centrais where padrao = 1) + ' ','') , '03.01.03.001-4','Atendimento das chamadas recebidas pela Central de Regulação das Urgências', cast(sum(t1.valor) as varchar),'Central de Regulação' ,18 from{0}", Environment.NewLine)
                StrSql.AppendFormat(" ({0}", Environment.NewLine)
                ' The inner query counts per classificacao and this sum adds the groups back up,
                ' giving the plain number of matching rows. With none, the inner query has no rows
                ' and Valor comes out NULL.
                StrSql.AppendFormat(" SELECT   sum(valor) as valor{0}", Environment.NewLine)
                StrSql.AppendFormat(" FROM     (SELECT   li.classificacao AS codigo,{0}", Environment.NewLine)
                StrSql.AppendFormat("                    Count(*) AS valor{0}", Environment.NewLine)
                StrSql.AppendFormat("           FROM     ligacoes li WITH (NOLOCK){0}", Environment.NewLine)
                ' Only rows with sentido = 1 and one of the listed classificacao values count. The
                ' window uses the row's own hora_inicio rather than the call's.
                StrSql.AppendFormat("           WHERE    li.sentido = 1{0}", Environment.NewLine)
                StrSql.AppendFormat("                    AND (li.classificacao = 1{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 2{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 4{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 5{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 6{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 7{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 8{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 9{0}", Environment.NewLine)
                StrSql.AppendFormat("                          OR li.classificacao = 15){0}", Environment.NewLine)
                StrSql.AppendFormat("                    AND ((li.hora_inicio >= Convert(datetime,@datainicio,101) AND li.hora_inicio < Convert(datetime,@dataFim,101))){0}", Environment.NewLine)
                StrSql.AppendFormat("           GROUP BY li.classificacao) AS x{0}", Environment.NewLine)
                StrSql.AppendFormat(" ) t1{0}", Environment.NewLine)
                ' ORDER BY applies to the whole UNION. It sorts by ORDEMRELCNES and then by the
                ' fifth column, Nome, by position. Detail rows within a block sort by team name,
                ' and each total has its own decimal value, so it follows its block.
                StrSql.AppendFormat(" order by ORDEMRELCNES, 5{0}", Environment.NewLine)
                StrSql.AppendFormat(" end{0}", Environment.NewLine)


                ' The built text contains no parameters. The only data inserted are the two date
                ' values written into it earlier.
                dbCmd.CommandText = StrSql.ToString
                ' Multiplies the connection timeout copied earlier by ten. A 15-second connection
                ' timeout gives the command 150 seconds.
                dbCmd.CommandTimeout = 10 * dbCmd.CommandTimeout
                dbCmd.Connection = dbConn

                datatable = New DataTable()
                ' SqlDataAdapter.Fill creates the columns from the result set and adds one DataRow
                ' per result row. The adapter is disposed right after filling, and the command is
                ' disposed by the Using block.
                With New SqlDataAdapter(dbCmd)
                    .Fill(datatable)
                    .Dispose()
                End With

            End Using

        Catch ex As Exception
            ' The exception is stored rather than thrown, so execution reaches the release call
            ' below. The original error is kept as InnerException.
            vException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Runs after both a successful query and a failed one. Only a failed GetDBConnection skips
        ' it, since that path rethrows at once.
        DBControl.ReleaseDBConnection(dbConn)

        ' Rethrows the stored exception only after the connection has been returned. Otherwise the
        ' filled table is returned.
        If vException IsNot Nothing Then
            Throw vException
        Else
            Return datatable
        End If

    End Function
#End Region
End Class
