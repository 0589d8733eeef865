' Builds and runs the SQL for two custom reports over patient decisions and their calls, returning
' each result as a DataTable. Both functions follow the same path. They open a connection through
' DBControl and build a SELECT in a StringBuilder, with columns that depend on
' Filtro.TipoDadosConsulta. They then add the shared FROM/JOIN block and hand the builder and
' command to MontaFiltrosSAPHReports. Last, they append GROUP BY/ORDER BY and fill the table. In
' Dados mode the query returns Código/Descrição/Valor counts per group; in the other mode it
' returns up to one million detail rows ordered by call start time. A query error is wrapped and
' rethrown only after the connection has been released.
Imports System.Data.SqlClient
Imports TeldeRex
Imports SAPHPBO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports EVTADOR.TrueInstances
Imports EVTADOR.WebAPI
Imports EVTADOR.SUSAppInfo
Imports SAPHPBO.wssus_congSvrAppEndPoint
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Net.Http
Imports System.Text
Imports System.Drawing.Imaging

Partial Public Class DBReports

#Region "Custom Reports"

#Region "CarregaDTReport416"

    ''' <summary>
    ''' Report 416 covers patients whose decision has DECISAO 1 on calls with MOTIVO 2. In Dados
    ''' mode it groups them per team type when oRelatorio.ConsultaPorFiltroTipoEquipe is set, and
    ''' per team otherwise. Connection errors are rethrown at once. Query errors are kept in
    ''' ExceptionVB so the connection can be released before they are thrown.
    ''' </summary>
    Public Shared Function CarregaDTReport416(ByVal Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim DbCon As SqlConnection = Nothing
        Dim ExceptionVB As ApplicationException = Nothing
        Dim SB As System.Text.StringBuilder
        ' Stays False because this query restricts rows through its JOIN conditions and never
        ' writes a WHERE of its own before MontaFiltrosSAPHReports runs.
        Dim existeClausulaWhere As Boolean = False

        Dim DTRetorno As New DataTable

        Try
            ' If opening fails, DbCon is still Nothing and there is nothing to release, so the
            ' wrapped exception can escape immediately.
            DbCon = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using Cmd As New SqlCommand

                SB = New System.Text.StringBuilder
                ' Both timeouts are in seconds, so the command gets as long as the connection
                ' does; report 417 allows ten times this.
                Cmd.CommandTimeout = DbCon.ConnectionTimeout


                ' Dados mode selects only a grouping key, its name and a row count. The other mode
                ' selects one detail row per joined patient decision.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    ' This choice must match the GROUP BY added after the filters, or the selected
                    ' columns would not be grouped.
                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        SB.Append(" SELECT TE.COD_TIPO_EQUIPE AS ""Código"", TE.NOME AS ""Descrição"",  ")
                    Else
                        SB.Append(" SELECT E.COD_EQUIPE AS ""Código"", E.NOME AS ""Descrição"",  ")
                    End If

                    ' Valor is the third column, and the final ORDER BY 3 DESC sorts on it.
                    SB.Append(" COUNT(*) AS ""Valor"" ")

                Else

                    SB.Append(" SELECT  TOP 1000000  ")

                    SB.Append(" CH.COD_CHAMADO AS ""Chamado"",   ")

                    ' Style 103 gives dd/mm/yyyy. Style 14 gives hh:mi:ss:mmm, and VARCHAR(5)
                    ' keeps only hh:mi, so 14:05:33.120 becomes 14:05.
                    SB.Append(" CONVERT(VARCHAR, CH.HORA_INICIO,103) AS ""Data"", ")
                    SB.Append(" CONVERT(VARCHAR(5),CH.HORA_INICIO,14) AS ""Hora"", ")

                    SB.Append(" CH.SOLICITANTE AS ""Solicitante"",  ")
                    SB.Append(" P.NOME AS ""Paciente"",  ")


                    ' 'F' maps to Feminino, any other non-null value maps to Masculino, and NULL
                    ' gives an empty string.
                    SB.Append(" Case  ")
                    SB.Append("    when P.SEXO is not null then  ")
                    SB.Append("         case  ")
                    SB.Append("             when P.SEXO = 'F' then  ")
                    SB.Append("                  'Feminino'  ")
                    SB.Append("             else 'Masculino'  ")
                    SB.Append("         end   ")
                    SB.Append("    else ''  ")
                    SB.Append(" end AS ""Sexo"",  ")

                    ' Zero and NULL both come out as empty text. Any other value becomes text, so
                    ' IDADE 35 gives '35', 0 gives '' and NULL gives ''.
                    SB.Append(" Case  ")
                    SB.Append("   when P.IDADE is not null and P.IDADE = 0 then '' ")
                    SB.Append("   when P.IDADE is not null and P.IDADE <> 0 then isnull(cast(P.IDADE as varchar), '') ")
                    SB.Append("   else isnull(cast(P.IDADE as varchar), '') ")
                    SB.Append(" end AS ""Idade em anos"", ")


                    ' Months follow the same rule as years, so a zero month count is shown blank
                    ' instead of 0.
                    SB.Append(" Case  ")
                    SB.Append("   when P.MESES is not null and P.MESES = 0 then '' ")
                    SB.Append("   when P.MESES is not null and P.MESES <> 0 then isnull(cast(P.MESES as varchar), '') ")
                    SB.Append("   else isnull(cast(P.MESES as varchar), '') ")
                    SB.Append(" end AS ""Idade em meses"", ")


                    ' A root TIPOS_SOCORRO entry (COD_PAI NULL) shows its own description, and a
                    ' child entry shows its parent's. This column therefore holds the group, while
                    ' Afecção holds the specific entry.
                    SB.Append("  ( ")
                    SB.Append("   SELECT ")
                    SB.Append("      CASE ")
                    SB.Append("          WHEN TS.COD_PAI IS NULL THEN ")
                    SB.Append("            TS.DESCRICAO ")
                    SB.Append("          ELSE ")
                    SB.Append("            (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS INNER JOIN TIPOS_SOCORRO TS1 ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS) ")
                    SB.Append("      END ")
                    SB.Append("   FROM TIPOS_SOCORRO TS ")
                    SB.Append("   WHERE TS.COD_TS = D.COD_TS ")
                    SB.Append("  ) AS 'Tipo de Socorro', ")

                    SB.Append(" ( SELECT ISNULL(TS.DESCRICAO, '') FROM TIPOS_SOCORRO TS WHERE TS.COD_TS = D.COD_TS) AS 'Afecção', ")

                    SB.Append("  (SELECT ISNULL(MT.NOME, '') FROM MOTIVOS_TRANSPORTE MT WITH (NOLOCK) WHERE MT.COD_MOTRAN = D.COD_MOTIVO_TRANSPORTE) AS ""Motivo Transporte"",  ")
                    SB.Append("  (SELECT ISNULL(TT.NOME, '') FROM TIPOS_TRANSPORTE TT WITH (NOLOCK) WHERE TT.COD_TPTRAN = D.COD_TPTRAN ) AS ""Tipo Transporte"", ")

                    ' When the origin location has no hospital, the subquery yields NULL and the
                    ' column reads 'Não registrado'.
                    SB.Append(" ISNULL((SELECT HO.NOME FROM HOSPITAIS HO WITH (NOLOCK) WHERE HO.COD_HOSPITAL = L.COD_HOSPITAL), 'Não registrado') AS ""Hospital Origem"", ")


                    ' NULL parts become empty strings before joining, so ENDERECO 'A' with a NULL
                    ' NUMERAL gives 'A ' with a trailing space.
                    SB.Append(" ISNULL(L.ENDERECO, '') + ' ' + ISNULL(L.NUMERAL, '') AS ""Endereço Origem"", ")
                    SB.Append(" (SELECT ISNULL(B.NOME,'') FROM BAIRROS B WITH (NOLOCK) WHERE B.COD_BAIRRO = L.COD_BAIRRO) AS ""Bairro Origem"", ")
                    SB.Append(" (SELECT ISNULL(CO.NOME,'') FROM BAIRROS B WITH (NOLOCK) INNER JOIN CIDADES CO WITH (NOLOCK) ON CO.COD_CIDADE = B.COD_CIDADE WHERE B.COD_BAIRRO = L.COD_BAIRRO) AS ""Cidade Origem"", ")

                    ' A bairro can belong to several regions through REGIOES_LOCAIS. TOP 1 without
                    ' ORDER BY keeps one of them, and which one is not defined.
                    SB.Append("  ISNULL((SELECT TOP 1 R.NOME ")
                    SB.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SB.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    SB.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    SB.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")

                    ' Destination columns are looked up from CH.COD_DESTINO. Bairro Destino has no
                    ' ISNULL, so it can come out NULL when the location has no bairro.
                    SB.Append(" (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
                    SB.Append(" (SELECT ISNULL(LD.ENDERECO, '') + ' ' + ISNULL(LD.NUMERAL, '') FROM LOCAIS LD WITH (NOLOCK) WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Endereço Destino"", ")
                    SB.Append(" (SELECT BD.NOME FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN BAIRROS BD WITH (NOLOCK) ON BD.COD_BAIRRO = LD.COD_BAIRRO WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Bairro Destino"", ")
                    SB.Append(" (SELECT ISNULL(CD.NOME,'') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN BAIRROS BD WITH (NOLOCK) ON BD.COD_BAIRRO = LD.COD_BAIRRO INNER JOIN CIDADES CD WITH (NOLOCK) ON CD.COD_CIDADE = BD.COD_CIDADE WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Cidade Destino"", ")

                    SB.Append(" (SELECT SA.NOME FROM SERVICOS_APOIO SA WHERE SA.COD_SERVICO = CH.COD_SERVICO) AS ""Serviço"",  ")

                    SB.Append(" TE.NOME AS ""Tipo Equipe"",  ")
                    SB.Append(" E.NOME AS ""Equipe"",  ")

                    ' Each event column takes the EVENTOS row with that event code from the
                    ' patient's decision with the highest COD_DECISAO. It shows that row's
                    ' DATAHORA rounded to the minute by SMALLDATETIME, or NULL when no such event
                    ' exists.
                    SB.Append("   (SELECT CAST(EVa.DATAHORA AS SMALLDATETIME) FROM EVENTOS EVa WITH (NOLOCK) WHERE EVa.EVENTO = 3 and EVa.COD_EVENTO = (SELECT TOP 1 EV1.COD_EVENTO FROM EVENTOS EV1 WITH (NOLOCK) inner join decisoes d1 WITH (NOLOCK) on d1.COD_DECISAO = ev1.COD_DECISAO and d1.cod_paciente = p.cod_paciente WHERE EV1.COD_DECISAO = D1.COD_DECISAO and EV1.EVENTO = 3 ORDER BY EV1.COD_DECISAO DESC)) AS ""Deslocamento Início"", ")
                    SB.Append("   (SELECT CAST(EVb.DATAHORA AS SMALLDATETIME) FROM EVENTOS EVb WITH (NOLOCK) WHERE EVb.EVENTO = 6 and EVb.COD_EVENTO = (SELECT TOP 1 EV1.COD_EVENTO FROM EVENTOS EV1 WITH (NOLOCK) inner join decisoes d1 WITH (NOLOCK) on d1.COD_DECISAO = ev1.COD_DECISAO and d1.cod_paciente = p.cod_paciente WHERE EV1.COD_DECISAO = D1.COD_DECISAO and EV1.EVENTO = 6 ORDER BY EV1.COD_DECISAO DESC)) AS ""No Destino"", ")
                    SB.Append("   (SELECT CAST(EVc.DATAHORA AS SMALLDATETIME) FROM EVENTOS EVc WITH (NOLOCK) WHERE EVc.EVENTO = 7 and EVc.COD_EVENTO = (SELECT TOP 1 EV1.COD_EVENTO FROM EVENTOS EV1 WITH (NOLOCK) inner join decisoes d1 WITH (NOLOCK) on d1.COD_DECISAO = ev1.COD_DECISAO and d1.cod_paciente = p.cod_paciente WHERE EV1.COD_DECISAO = D1.COD_DECISAO and EV1.EVENTO = 7 ORDER BY EV1.COD_DECISAO DESC)) AS ""Retornando"", ")

                    ' NULL counts as 0, and values are rounded to whole numbers before the INT
                    ' cast, so 12.6 gives 13.
                    SB.Append("  CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS INT) AS ""Tempo Acionamento"", ")
                    SB.Append("  CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS INT) AS ""Tempo Partida"", ")
                    SB.Append("  CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS INT) AS ""Tempo Deslocamento"", ")
                    SB.Append("  CAST(ROUND(ISNULL((D.TEMPO_ATENDIMENTO_LOCAL ), 0), 0) AS INT) AS ""Tempo Atendimento Local"",  ")

                    ' Acionamento is left out of the total, and rounding happens after summing.
                    ' For 5, 12.4 and 20.3 the total is 38, while the rounded columns add up to
                    ' 37.
                    SB.Append("  CAST(ROUND(  (ISNULL(D.TEMPO_PARTIDA, 0) + ISNULL(D.TEMPO_DESLOCAMENTO, 0) + ISNULL(D.TEMPO_ATENDIMENTO_LOCAL, 0) ), 0) AS INT) AS ""Tempo Total"" ")

                End If

                ' NOLOCK reads without shared locks, so the report may include uncommitted rows
                ' but does not block ongoing writes.
                SB.Append(" FROM PACIENTES P WITH (NOLOCK) ")

                ' Only decisions with DECISAO 1 are kept. Any patient who also has a TIPO_DECISAO
                ' 2 row with DECISAO 9 ('Cancelado' in report 417's labels) is dropped entirely.
                SB.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND  (D.DECISAO = 1) AND D.COD_PACIENTE NOT IN  ")
                SB.Append("         (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")

                ' MOTIVO 2 is labelled 'Transporte' in report 417's CASE.
                SB.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  AND (CH.MOTIVO = 2) ")
                SB.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                SB.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")
                ' These inner joins drop rows that lack a team, a team type or an origin location.
                SB.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem  	")

                ' The filters must be appended after the joins and before GROUP BY/ORDER BY, and
                ' they share Cmd so any parameters end up on the command that runs.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, SB, Cmd, existeClausulaWhere)


                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    If oRelatorio.ConsultaPorFiltroTipoEquipe Then
                        SB.Append(" GROUP BY TE.COD_TIPO_EQUIPE, TE.NOME   	")
                    Else
                        SB.Append(" GROUP BY E.COD_EQUIPE, E.NOME   	")
                    End If

                    ' Sorts groups by the Valor count, largest first.
                    SB.Append("  ORDER BY 3 DESC	")
                Else
                    SB.Append("  ORDER BY CH.HORA_INICIO ")
                End If


                Cmd.CommandText = SB.ToString()
                Cmd.Connection = DbCon

                DTRetorno = New DataTable
                ' Fill loads every returned row into DTRetorno. The adapter is disposed here,
                ' while the command is disposed when the Using block ends.
                Dim DA As SqlDataAdapter = New SqlDataAdapter(Cmd)
                DA.Fill(DTRetorno)
                DA.Dispose()

            End Using

        Catch myex As Exception

            ' The error is kept instead of thrown so that the release below runs on the failure
            ' path too.
            ExceptionVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), myex)

        End Try

        ' Runs after both success and query failure, because the catch above does not rethrow.
        DBControl.ReleaseDBConnection(DbCon)

        If Not ExceptionVB Is Nothing Then
            Throw ExceptionVB
        End If

        Return DTRetorno

    End Function
#End Region

#Region "CarregaDTReport417"

    ''' <summary>
    ''' Report 417 uses the same patient and call rows, restricted by an explicit WHERE. In Dados
    ''' mode it counts them per destination hospital; in the other mode it lists call, patient,
    ''' decision, origin and team details.
    ''' </summary>
    Public Shared Function CarregaDTReport417(ByVal Filtro As FiltroReports, oRelatorio As Relatorio) As DataTable

        Dim DbCon As SqlConnection = Nothing
        Dim ExceptionVB As ApplicationException = Nothing
        Dim SB As System.Text.StringBuilder
        Dim existeClausulaWhere As Boolean = False
        Dim strOrdenar As String = String.Empty

        Dim DTRetorno As New DataTable

        Try
            DbCon = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try

            Using Cmd As New SqlCommand

                SB = New System.Text.StringBuilder
                ' Ten times the connection timeout, so a 15-second connection timeout gives the
                ' query 150 seconds.
                Cmd.CommandTimeout = 10 * DbCon.ConnectionTimeout

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then

                    ' Destinations without a hospital come through the LEFT JOIN as NULL. GROUP BY
                    ' puts them in one group, shown as code 0 with 'Não Registrado'.
                    SB.Append(" SELECT  ISNULL(HD.COD_HOSPITAL, 0) AS ""Código"" ")
                    SB.Append("  ,ISNULL(HD.NOME, 'Não Registrado')  AS ""Descrição""  ")
                    SB.Append("  ,COUNT(*) AS ""Valor""	")


                Else

                    SB.Append(" SELECT  TOP 1000000 ")
                    SB.Append("   convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    SB.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    SB.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    SB.Append(" , P.NOME AS ""Nome paciente"" ")
                    ' The raw age is shown here, so zero and NULL are not blanked as they are in
                    ' report 416.
                    SB.Append(" , p.idade as ""Idade"" ")
                    ' With no ELSE, unlisted codes give NULL. Because of the WHERE below, every
                    ' row here reads 'Transporte'.
                    SB.Append("  	 , case ch.MOTIVO 	")
                    SB.Append("  	when 0 then 'Socorro'	")
                    SB.Append("  	when 1 then 'Socorro Multiplas Vítimas'	")
                    SB.Append("  	when 2 then 'Transporte'	")
                    SB.Append("  	when 3 then 'Eventos'	")
                    SB.Append("  	end as 'Motivo'	")

                    ' Values outside 1 to 6, including NULL, show an empty string.
                    SB.Append("  , case d.gravidade ")
                    SB.Append("  	when 1 then 'Ileso (1)' ")
                    SB.Append("  	when 2 then 'Pequena (2)' ")
                    SB.Append("  	when 3 then 'Média (3)' ")
                    SB.Append("  	when 4 then 'Severa (4)' ")
                    SB.Append("  	 when 5 then 'Indeterminada (5)' ")
                    SB.Append("  	when 6 then 'Morte (6)' ")
                    SB.Append("  	else '' ")
                    SB.Append("  end as ""Gravidade"" ")

                    SB.Append("  , ISNULL(HD.NOME, 'Não Registrado')  AS ""Destino""  ")

                    ' Because the WHERE keeps only DECISAO 1, every row shows the first label.
                    ' Other codes would map as listed, with unknown ones read as 'Decisão Não
                    ' Definida'.
                    SB.Append("  , CASE D.DECISAO   ")
                    SB.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    SB.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    SB.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    SB.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    SB.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    SB.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    SB.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")

                    ' The same TOP 1 region lookup as report 416, so a bairro in several regions
                    ' yields one undefined choice.
                    SB.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    SB.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SB.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    SB.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    SB.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"" ")

                    SB.Append(" ,  ISNULL((SELECT  C.NOME ")
                    SB.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SB.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    SB.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade Origem"" ")

                    SB.Append(" ,  ISNULL((SELECT  B.NOME ")
                    SB.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    SB.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro Origem"" ")


                    ' An origin location without a hospital is shown as the patient's address.
                    SB.Append("  , isnull(HO.NOME,'endereço do paciente') as 'Origem'	")
                    SB.Append("  , l.ENDERECO as 'Endereço Origem' ")
                    SB.Append("  , l.NUMERAL as 'Numeral Origem' ")
                    SB.Append("  , E.NOME AS ""Equipe""  ")
                    SB.Append("  , ISNULL(IL.NOME, '') AS ""Descrição Incidente"" ")
                    ' SOLICITANTES is left-joined, so calls without a matching requester show an
                    ' empty name instead of being dropped.
                    SB.Append("  , isnull(S.NOME,'') as ""Chamado aberto por""")

                End If

                SB.Append(" FROM PACIENTES P WITH (NOLOCK) 	")

                ' The same exclusion as report 416 removes patients with a TIPO_DECISAO 2 /
                ' DECISAO 9 decision. Here the DECISAO 1 restriction sits in the WHERE instead of
                ' the join.
                SB.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT IN  ")
                SB.Append("         (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")

                SB.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                SB.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                SB.Append(" LEFT OUTER JOIN SOLICITANTES S WITH (NOLOCK) ON s.COD_SOLICITANTE = CH.COD_SOLICITANTE ")
                SB.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                ' Destination and origin locations are inner-joined, so a call missing either
                ' location is dropped. Their hospitals are left-joined and may be NULL.
                SB.Append(" INNER JOIN LOCAIS LD WITH (NOLOCK) ON LD.COD_LOCAL = CH.COD_DESTINO ")
                SB.Append(" LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL")
                SB.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM ")
                SB.Append(" LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = L.COD_HOSPITAL")
                SB.Append(" WHERE CH.MOTIVO = 2 ")
                SB.Append(" AND D.DECISAO = 1 ")
                ' Set because the WHERE is already in the text when MontaFiltrosSAPHReports
                ' appends its conditions.
                existeClausulaWhere = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, SB, Cmd, existeClausulaWhere)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Groups on both code and name so the NULL-hospital rows form one group
                    ' matching the selected ISNULL columns.
                    SB.Append(" GROUP BY HD.COD_HOSPITAL, HD.NOME	")

                    SB.Append(" ORDER BY 3 DESC	")
                Else
                    SB.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                Cmd.CommandText = SB.ToString()
                Cmd.Connection = DbCon

                DTRetorno = New DataTable
                Dim DA As SqlDataAdapter = New SqlDataAdapter(Cmd)
                DA.Fill(DTRetorno)
                DA.Dispose()

            End Using

        Catch myex As Exception

            ExceptionVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), myex)

        End Try

        ' Released on both success and failure paths before any held error is thrown.
        DBControl.ReleaseDBConnection(DbCon)

        If Not ExceptionVB Is Nothing Then
            Throw ExceptionVB
        End If

        ' Returns the filled table. If a query fails, the exception above is thrown instead and no
        ' table is returned.
        Return DTRetorno

    End Function
#End Region

#End Region


End Class
