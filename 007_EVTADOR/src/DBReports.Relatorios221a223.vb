' Builds and runs three SQL Server report queries over calls (CHAMADOS), their patients and
' regulation decisions, and returns each result as a DataTable. Each method follows the same
' sequence. It gets a connection for Filtro.UseDB and builds the SELECT in a StringBuilder
' according to Filtro.TipoDadosConsulta. MontaFiltrosSAPHReports then appends filters to the same
' text and parameters to the same command, after which grouping and ordering are added and the
' table is filled. The connection is released before any captured error is rethrown. In Dados mode
' the result is a three-column Código/Descrição/Valor count ranked by Valor; in other modes it is
' one row per joined record, capped at 1000000 and ordered by call start time.
Imports System.Text
Imports EVTADOR.Cache
Imports TeldeRex

Partial Public Class DBReports

    '//Numero de socorro atendidos por classificacao
    Public Shared Function CarregaDTReport221(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        ' Counts joined patient rows per call classification in Dados mode; otherwise lists each
        ' classified call with start, destination hospital, origin address and classification.
        ' CLASSIFICACOES_CHAMADOS and PACIENTES both join on the call, so rows multiply: a call
        ' with two patients under one classification adds 2 to that classification's Valor.
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bFiltro As Boolean = False
        Dim DT As New DataTable
        Dim whereSQL As String = String.Empty

#Region "Abre conexão com BD"
        ' A connection failure is thrown at once, before the main Try, because there is no
        ' connection yet to release; the inner exception is kept and the message comes from the ML
        ' resource lookup.
        Try
            oDBConn = GetDBConnection(Filtro.UseDB)
        Catch x As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), x)
        End Try
#End Region

        Try
            'cmd eReport3
            Using Cmd As New SqlClient.SqlCommand

                ' The command reuses the connection's ConnectionTimeout, so the query gets the
                ' same limit in seconds as opening the connection did.
                Cmd.CommandTimeout = oDBConn.ConnectionTimeout
                oSQL = New StringBuilder
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oSQL.Append(" SELECT CLCH.COD_CLASSIFICACAO  AS ""Código"", CL.NOME AS ""Descrição"", ")
                    oSQL.Append(" COUNT(*) AS ""Valor"" ")
                Else
                    ' TOP 1000000 bounds the size of the detail listing; the aggregate branch has
                    ' no cap because it returns one row per classification.
                    oSQL.Append(" SELECT  TOP 1000000  ")
                    ' Style 103 yields dd/mm/yyyy. Style 14 yields hh:mi:ss:mmm, and varchar(5)
                    ' keeps only hh:mi, so 14:30:05:123 becomes 14:30.
                    oSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    oSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    oSQL.Append(" , CH.COD_CHAMADO AS ""Chamado""  ")
                    ' Destination hospital falls back in order: the hospital of the call's
                    ' destination local (HT), then the destination hospital of the patient's
                    ' latest decision (H), then the text 'não registrado'.
                    oSQL.Append(" , isnull(HT.NOME, isnull(h.nome,'não registrado')) AS ""Hospital Destino"", ")
                    'Dados Chamado
                    'Parte Origem
                    oSQL.Append("   ISNULL((SELECT TOP 1 R.NOME ")
                    ' TOP 1 is needed because a neighbourhood can map to several regions through
                    ' REGIOES_LOCAIS; without ORDER BY, which one appears is not fixed. A missing
                    ' neighbourhood or region gives ''.
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    oSQL.Append("   ISNULL((SELECT  C.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    oSQL.Append("   ISNULL((SELECT  B.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    ' INFO_GPS is selected unaliased so the conversion after Fill can find it and
                    ' split it into Latitude and Longitude.
                    oSQL.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")

                    'Partes Incidente
                    oSQL.Append(" , CL.NOME AS ""Classificação"" ")
                End If
                ' Shared by both modes. The inner joins to classification, call, patient and
                ' origin local drop calls that lack a patient or an origin.
                oSQL.Append(" FROM CLASSIFICACOES_CHAMADOS CLCH WITH (NOLOCK) ")
                oSQL.Append(" INNER JOIN CLASSIFICACOES CL WITH (NOLOCK) ON CL.COD_CLASSIFICACAO  = CLCH.COD_CLASSIFICACAO  ")
                oSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = CLCH.COD_CHAMADO  ")
                oSQL.Append(" INNER JOIN PACIENTES P WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' Only the patient's highest COD_DECISAO is joined, so each patient contributes at
                ' most one decision row; the outer join keeps patients with no decision, whose H
                ' hospital is then NULL.
                oSQL.Append(" LEFT OUTER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                oSQL.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE ) ")
                oSQL.Append(" LEFT OUTER JOIN HOSPITAIS H WITH (NOLOCK) ON H.COD_HOSPITAL = D.COD_HOSPITAL_DESTINO	 ")
                'Inicio
                oSQL.Append(" LEFT JOIN LOCAIS LD WITH (NOLOCK) ON LD.COD_LOCAL = ch.COD_DESTINO ")
                oSQL.Append(" LEFT OUTER JOIN HOSPITAIS HT WITH (NOLOCK) ON HT.COD_HOSPITAL = LD.COD_HOSPITAL ")
                'fim
                oSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM  	")

                ' bFiltro stays False because no WHERE has been written yet. The helper extends
                ' both oSQL and Cmd, so it has to run after the last JOIN and before GROUP
                ' BY/ORDER BY.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, oSQL, Cmd, bFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oSQL.Append(" GROUP BY CLCH.COD_CLASSIFICACAO, CL.NOME ")
                    ' Column 3 is Valor, so the classifications with the most rows come first.
                    oSQL.Append(" ORDER BY 3 DESC ")
                Else
                    oSQL.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                Cmd.CommandText = oSQL.ToString
                Cmd.Connection = oDBConn

                DT = New DataTable
                ' Fill builds the DataTable columns from the quoted aliases, so renaming an alias
                ' renames the report column.
                Dim dta As New SqlClient.SqlDataAdapter(Cmd)
                dta.Fill(DT)
                dta.Dispose()

                ' Only DadosOrigem gets the Latitude/Longitude conversion, even though every
                ' non-Dados branch selects INFO_GPS.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(DT, "Latitude", "Longitude")
                End If
            End Using
        Catch x As Exception
            ' The error is stored rather than thrown so that ReleaseDBConnection below runs on
            ' both success and failure; all three reports use the same TabDECISOESSingular
            ' resource key in their messages.
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), x)
        End Try

        ReleaseDBConnection(oDBConn)

        ' The rethrow comes only after the release, and DT is returned only when no error was
        ' captured.
        If Not ex Is Nothing Then Throw ex

        Return DT

    End Function

    ''' <summary>
    ''' Counts patients whose latest type-2 decision is a code-6 decision ('Remoção Necessária e
    ''' Possível' in the CASE below), grouped by the hospital at the call's origin. Detail mode
    ''' lists those patients with severity, decision, team, incident, requester, origin address and
    ''' motive.
    ''' </summary>
    Public Shared Function CarregaDTReport222(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bFiltro As Boolean = False
        Dim DT As New DataTable
        Dim whereSQL As String = String.Empty

#Region "Abre conexão com BD"
        Try
            oDBConn = GetDBConnection(Filtro.UseDB)
        Catch x As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), x)
        End Try
#End Region

        Try
            'cmd eReport4
            Using Cmd As New SqlClient.SqlCommand

                oSQL = New StringBuilder
                Cmd.CommandTimeout = oDBConn.ConnectionTimeout
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oSQL.Append(" SELECT  ISNULL(h2.COD_HOSPITAL, 0) AS ""Código"", ")
                Else
                    oSQL.Append(" SELECT  TOP 1000000 ")
                    oSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    oSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    oSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    'INCLUSÕES6
                    oSQL.Append(" , P.NOME AS ""Nome paciente"" ")
                    oSQL.Append(" , p.idade as ""Idade"" ")
                    ' Severity codes 1–6 get a label with the code in parentheses; any other
                    ' value, including no decision value, shows ''.
                    oSQL.Append(" , case d.gravidade ")
                    oSQL.Append("  	when 1 then 'Ileso (1)' ")
                    oSQL.Append("  	when 2 then 'Pequena (2)' ")
                    oSQL.Append("  	when 3 then 'Média (3)' ")
                    oSQL.Append("  	when 4 then 'Severa (4)' ")
                    oSQL.Append("  	 when 5 then 'Indeterminada (5)' ")
                    oSQL.Append("  	when 6 then 'Morte (6)' ")
                    oSQL.Append("  	else '' ")
                    oSQL.Append("  end as ""Gravidade"", ")
                End If
                ' This column is shared by both modes: it is the second column in Dados and
                ' follows Gravidade in detail, so each branch's trailing comma has to match this
                ' line.
                oSQL.Append("  ISNULL(H2.NOME, 'Não Registrado')  AS ""Descrição"",  ")
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oSQL.Append(" COUNT(*) AS ""Valor""	")
                Else
                    'INCLUSÕES4
                    oSQL.Append("  CASE D.DECISAO   ")
                    ' Codes 21–24 are labelled as second decisions (SEG); unknown codes read
                    ' 'Decisão Não Definida'.
                    oSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    oSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    oSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    oSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    oSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    oSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    oSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    oSQL.Append(" , E.NOME AS ""Equipe""  ")
                    'INCLUSÕES2
                    oSQL.Append(" , ISNULL(IL.NOME, '') AS ""Descrição Incidente"" ")
                    oSQL.Append(" , isnull(S.NOME,'') as ""Chamado aberto por""")
                    ' In the detail rows a non-hospital origin reads 'endereço do paciente', while
                    ' Descrição on the same row reads 'Não Registrado'.
                    oSQL.Append(" , isnull(h2.NOME,'endereço do paciente') as 'Origem'	")
                    oSQL.Append(" , l.ENDERECO as 'Endereço' ")
                    oSQL.Append(" , l.NUMERAL as 'Numeral' ")
                    oSQL.Append(" , ISNULL((SELECT  C.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade Origem"" ")
                    oSQL.Append(" , ISNULL((SELECT  B.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro Origem"" ")
                    oSQL.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"" ")
                    ' There is no ELSE, so an unlisted MOTIVO would yield NULL; the WHERE below
                    ' admits only 0, 1 and 2.
                    oSQL.Append(" , case ch.MOTIVO 	")
                    oSQL.Append("  	when 0 then 'Socorro'	")
                    oSQL.Append("  	when 1 then 'Socorro Multiplas Vítimas'	")
                    oSQL.Append("  	when 2 then 'Transporte'	")
                    oSQL.Append("  	when 3 then 'Eventos'	")
                    oSQL.Append("  	end as 'Motivo'	")
                End If
                oSQL.Append(" FROM PACIENTES P WITH (NOLOCK)	")
                ' The join itself keeps only decision rows with DECISAO = 6, so patients without
                ' such a decision are dropped before the WHERE runs.
                oSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.DECISAO = 6 ")
                ' Inner join: decisions with no team are excluded.
                oSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                oSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                oSQL.Append(" LEFT OUTER JOIN SOLICITANTES S WITH (NOLOCK) ON s.COD_SOLICITANTE = ch.COD_SOLICITANTE ")
                oSQL.Append(" LEFT OUTER JOIN HOSPITAIS H WITH (NOLOCK) ON H.COD_HOSPITAL = D.COD_HOSPITAL_DESTINO ")
                oSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                oSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.COD_ORIGEM ")
                oSQL.Append(" LEFT OUTER JOIN HOSPITAIS H2 WITH (NOLOCK) ON l.COD_HOSPITAL = h2.COD_HOSPITAL ")
                ' Excludes MOTIVO 3, labelled 'Eventos' above.
                oSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1 OR CH.MOTIVO = 2) ")
                ' The explicit IS NULL is needed because comparing NULL with <> is unknown, and
                ' without it decisions with no incident local would be dropped.
                oSQL.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                oSQL.Append(" AND (D.DECISAO = 6 OR D.DECISAO = 7 OR D.DECISAO = 10)  ")
                ' Decisions are kept only if they are the patient's latest type-2 decision. For
                ' example, with type-2 decisions 10 (code 6) and 15 (code 7), the MAX is 15. The
                ' join kept only row 10, which fails this test, so the patient disappears.
                oSQL.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2) ")
                ' A WHERE clause is already present here, unlike the other two reports, so bFiltro
                ' is passed as True.
                bFiltro = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, oSQL, Cmd, bFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Both h2 columns must be grouped because both appear in the select list.
                    oSQL.Append(" GROUP BY h2.COD_HOSPITAL, H2.NOME	")
                    oSQL.Append(" ORDER BY 3 DESC	")
                Else
                    oSQL.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                Cmd.CommandText = oSQL.ToString
                Cmd.Connection = oDBConn

                ' No GPS conversion is done here, since this query selects no INFO_GPS column.
                DT = New DataTable
                Dim dta As New SqlClient.SqlDataAdapter(Cmd)
                dta.Fill(DT)
                dta.Dispose()
            End Using
        Catch x As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), x)
        End Try

        ReleaseDBConnection(oDBConn)

        If Not ex Is Nothing Then Throw ex

        Return DT
    End Function


    '@report eRep5 
    Public Shared Function CarregaDTReport223(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        ' Counts rows per client type in Dados mode; otherwise lists patients with requester,
        ' client, decision, team and origin location. Every join is LEFT OUTER from PACIENTES, and
        ' DECISOES is joined without choosing one decision, so a patient with three decisions
        ' yields three rows and adds 3 to Valor.
        Dim oDBConn As SqlClient.SqlConnection = Nothing
        Dim oSQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bFiltro As Boolean = False
        Dim DT As New DataTable
        Dim whereSQL As String = String.Empty

#Region "Abre conexão com BD"
        Try
            oDBConn = GetDBConnection(Filtro.UseDB)
        Catch x As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), x)
        End Try
#End Region

        Try
            'cmd eReport1
            Using Cmd As New SqlClient.SqlCommand
                oSQL = New StringBuilder
                Cmd.CommandTimeout = oDBConn.ConnectionTimeout
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' The outer SELECT reads from a derived table grouped by client type, so the
                    ' name is looked up once per group. A CODIGO of 0 or NULL shows 'sem
                    ' registro'.
                    oSQL.Append(" SELECT  CODIGO as ""Código"", ")
                    oSQL.Append(" CASE WHEN CODIGO is not null and CODIGO > 0 THEN (select Nome from TIPOS_CLIENTES WITH (NOLOCK) where COD_TIPO_CL = CODIGO)  ")
                    oSQL.Append(" ELSE 'sem registro' END AS ""Descrição"", ")
                    ' Opens the derived table X, which is closed at the GROUP BY below; filters
                    ' appended by the helper therefore land inside it, before the grouping.
                    oSQL.Append(" ""Valor"" FROM (")
                    ' ISNULL turns patients with no client type into code 0, so they form a single
                    ' group.
                    oSQL.Append(" SELECT  ISNULL(TC.COD_TIPO_CL, 0) as CODIGO, ")
                    oSQL.Append(" COUNT(*) AS Valor	")
                Else
                    oSQL.Append(" SELECT  TOP 1000000 ")
                    oSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    oSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    oSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    ' With a registered requester 'A' and free text 'B' this gives 'A - B'. With
                    ' no registered requester, NULL + ' - ' stays NULL, so only 'B' is shown.
                    oSQL.Append(" , ISNULL((SELECT NOME FROM SOLICITANTES WHERE COD_SOLICITANTE = CH.COD_SOLICITANTE)+' - ','') + ISNULL(CH.SOLICITANTE, '') AS SOLICITANTE ")
                    'INCLUSÕES5
                    oSQL.Append(" , case CH.MOTIVO when 0 then 'Socorro' when 1 then 'Socorro Múltiplo' when 2 then 'Transporte' 	when 3 then 'Outros Eventos' end as 'Motivo' ")

                    oSQL.Append(" , P.COD_CLIENTE as ""Cod Unimed"" ")
                    oSQL.Append(" , TC.NOME AS ""Tipo Cliente"" ")
                    ' The client name appears only when the client type has PJ = 1; all other rows
                    ' get ''.
                    oSQL.Append(" , case ")
                    oSQL.Append("   when TC.PJ = 1 then P.NOME_CLIENTE ")
                    oSQL.Append("   else '' end as Cliente ")
                    oSQL.Append(" , P.NOME AS ""Paciente""  ")
                    'INCLUSÕES6
                    oSQL.Append(" , P.IDADE as ""Idade"" ")
                    oSQL.Append(" , P.MESES as ""Meses"" ")
                    'INCLUSÕES7
                    oSQL.Append(" , CH.TELEFONE as ""Telefone"" ")
                    oSQL.Append(" , CH.endereco AS ""Endereço"" ")
                    ' The column name depends on this option: "Descrição Tipo Socorro" when
                    ' TipoSocorroCID is TipoSocorro, otherwise "Descrição CID". Consumers must not expect a
                    ' fixed column.
                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                        ' Builds 'parent/child' from the type and its COD_PAI parent, for example
                        ' 'A/B'. A type without a parent has a NULL TS.DESCRICAO, so only 'B' is
                        ' shown.
                        oSQL.Append(" , ISNULL((SELECT ISNULL(TS.DESCRICAO+'/', '')+TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = TS1.COD_PAI WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Descrição Tipo Socorro""  ")
                    Else
                        ' If either CODIGO or DESCRICAO is NULL the whole concatenation is NULL,
                        ' and the column falls back to 'Não Registrado'.
                        oSQL.Append(" , ISNULL((SELECT CODIGO+'/'+DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição CID"" ")
                    End If
                    ' Same severity codes as report 222 but without the numbers; anything else
                    ' reads 'sem registro'. The alias is the generic "Descrição".
                    oSQL.Append(" , CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
                    oSQL.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS ""Descrição""  ")
                    'INCLUSÕES4
                    oSQL.Append(" , CASE D.DECISAO   ")
                    oSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    oSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    oSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    oSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    oSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    oSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    oSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    'INCLUSÕES3
                    oSQL.Append(" , E.NOME AS ""Equipe""  ")
                    oSQL.Append(" , TE.NOME AS ""Tipo de Equipe""  ")
                    oSQL.Append(" , ISNULL(IL.NOME, '') AS ""Local Incidente"" ")
                    'Parte Origem
                    oSQL.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    ' Region, city and neighbourhood come from the call's origin local and default
                    ' to '' when any link is missing.
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    oSQL.Append("   ISNULL((SELECT  C.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    oSQL.Append("   ISNULL((SELECT  B.NOME ")
                    oSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    oSQL.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    oSQL.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If
                ' Because every join is outer, patients with no call, decision, team or location
                ' still produce a row, with NULLs in those columns.
                oSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                oSQL.Append(" LEFT OUTER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
                oSQL.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                oSQL.Append(" LEFT OUTER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                oSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                oSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC WITH (NOLOCK) ON TC.COD_TIPO_CL = P.TIPO_CLIENTE ")
                oSQL.Append(" LEFT OUTER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ")
                oSQL.Append(" LEFT OUTER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem	")
                'nao deve filtrar por data do SOLICITANTE.DATA_CLIENTE, pois esta nao e data de entrada do chamadode transporte
                'nao deve filtrar por COD_LUGAR_ORIGEM=3 (Hospital), pois pode ser qualquer hospital de qualque prestador parceiro

                MontaFiltrosSAPHReports(Filtro, oRelatorio, oSQL, Cmd, bFiltro)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oSQL.Append(" GROUP BY TC.COD_TIPO_CL) AS X	")
                    ' Column 3 of the outer query is Valor, so the client types with the most rows
                    ' come first.
                    oSQL.Append(" ORDER BY 3 DESC	")
                Else
                    oSQL.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                Cmd.CommandText = oSQL.ToString
                Cmd.Connection = oDBConn

                DT = New DataTable
                Dim dta As New SqlClient.SqlDataAdapter(Cmd)
                dta.Fill(DT)
                dta.Dispose()

                ' As in report 221, INFO_GPS becomes Latitude/Longitude only for DadosOrigem.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(DT, "Latitude", "Longitude")
                End If
            End Using
        Catch x As Exception
            ' The failure is stored so that the release below always runs before it propagates.
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), x)
        End Try

        ReleaseDBConnection(oDBConn)

        ' The exception is raised only after the connection has been released; otherwise the
        ' filled table is returned.
        If Not ex Is Nothing Then Throw ex

        Return DT
    End Function
End Class
