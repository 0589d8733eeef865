' Three shared report loaders on the partial DBReports class each build a T-SQL query, run it
' through a SqlDataAdapter and return the filled DataTable. The query covers patients, their
' latest decision, the team, the call and the call's origin location. Each method switches on
' Filtro.TipoDadosConsulta: Dados gives counts with Código, Descrição and Valor, grouped by
' gravity (218), by decision (219) or by destination hospital (220); any other value gives one
' detail row per patient, sorted by call start time. MontaFiltrosSAPHReports appends the user's
' filters after the fixed WHERE conditions, so every query is built as SELECT, FROM and JOIN,
' WHERE, filters, then GROUP BY or ORDER BY. Connections come from DBControl and are handed back
' to it, and load errors are wrapped with localized ML messages.
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
Imports TeldeRex

Partial Public Class DBReports

    ''' <summary>
    ''' Builds the gravity report. In Dados mode it returns one row per gravity code with its label
    ''' and patient count. Otherwise it returns one row per patient with call time, patient, care
    ''' type or CID, gravity and decision labels, team and origin address. A connection failure is
    ''' thrown at once. Any later failure is held in localException so that the connection is
    ''' released before the exception is rethrown. In both cases callers get an ApplicationException
    ''' that wraps the original.
    ''' </summary>
    Public Shared Function CarregaDTReport218(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        'Abre a conexão com o BD para buscar os dados
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim cSql As StringBuilder
        ' Holds a load error until after DBControl.ReleaseDBConnection runs; throwing from inside
        ' the Catch would skip the release that follows the outer Try.
        Dim localException As ApplicationException = Nothing
        Dim bAdicionouWhere As Boolean = False
        Dim dtDecisoes As New DataTable
        Dim cTodos As String = String.Empty

        Try
            'Cria a conexão com o BD
            conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            ' conn is still Nothing when this throws, so this path has nothing to release; the
            ' message names the decisions table through ML lookups.
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            cmd = New SqlCommand
            Try
                'Monta o cSql
                cSql = New StringBuilder
                ' Uses the connection's timeout value as the command timeout, so the report query
                ' is cut off after the same number of seconds allowed for connecting.
                cmd.CommandTimeout = conn.ConnectionTimeout

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Dados mode wraps an inner grouped query as derived table X. This outer
                    ' SELECT turns the numeric CODIGO into a label, so the CASE runs once per
                    ' group and not once per patient.
                    cSql.Append(" SELECT  CODIGO as ""Código"", ")
                    cSql.Append(" CASE WHEN CODIGO = 1 THEN 'Ileso' WHEN CODIGO = 2 THEN 'Pequena' WHEN CODIGO = 3 THEN 'Media' WHEN CODIGO = 4 THEN 'Severa'  ")
                    cSql.Append(" WHEN CODIGO = 5 THEN 'Indeterminada' WHEN CODIGO =6 THEN 'Morte' ELSE 'sem registro' END AS ""Descrição"", ")
                    ' This opening parenthesis is closed by ") AS X" after the GROUP BY, so the
                    ' inner SELECT, joins, WHERE and filters all sit inside the derived table.
                    cSql.Append(" ""Valor"" FROM (")
                Else
                    ' Detail mode caps the result at one million rows. Every later column piece
                    ' starts with a comma because this branch opens the SELECT list with Data
                    ' Início.
                    cSql.Append(" SELECT  TOP 1000000 ")
                    ' Style 103 renders HORA_INICIO as dd/mm/yyyy. The next line keeps only the
                    ' first five characters of style 14 (hh:mi:ss:mmm), which gives hh:mi.
                    cSql.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    cSql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    cSql.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")

                End If

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' A decision with no GRAVIDADE is counted under code 0, which the outer CASE
                    ' labels 'sem registro'. For example, three decisions with gravity 2 and one
                    ' with none give the rows (2, Pequena, 3) and (0, sem registro, 1).
                    cSql.Append(" SELECT  ISNULL(D.GRAVIDADE, 0) as CODIGO, ")
                    cSql.Append(" COUNT(*) AS Valor	")
                Else
                    cSql.Append(" , P.NOME AS ""Paciente""  ")
                    cSql.Append(" , P.IDADE as ""Idade"" ")
                    cSql.Append(" , P.MESES as ""Meses"" ")

                    ' Chooses between care-type columns and a CID10 column; the same setting
                    ' decides which table is left-joined below.
                    If (oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro) Then

                        ' The correlated subquery joins TIPOS_SOCORRO to itself through COD_PAI,
                        ' so this column shows the description of the parent of the decision's
                        ' care type. When that type has no parent, or the decision has no COD_TS,
                        ' the result is 'Não Registrado'.
                        cSql.Append(", ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Descrição Tipo Socorro"" ")
                        ' Gives the decision's own care-type description, with the same 'Não
                        ' Registrado' fallback.
                        cSql.Append(", ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Atendimento"" ")

                    Else

                        cSql.Append(", ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição CID"" ")

                    End If

                    ' Uses the same gravity labels as the Dados outer query, but per row; any code
                    ' outside 1 to 6, including NULL, falls to 'sem registro'.
                    cSql.Append(" , CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
                    cSql.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS ""Descrição""  ")
                    ' Decision codes 21 to 24 have their own labels; any code not listed becomes
                    ' 'Decisão Não Definida'.
                    cSql.Append("  , CASE D.DECISAO   ")
                    cSql.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    cSql.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    cSql.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    cSql.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    cSql.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    cSql.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    cSql.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    cSql.Append(" , E.NOME AS ""Equipe""  ")
                    cSql.Append(" , ISNULL(IL.NOME, '') AS ""Local Incidente"" ")
                    ' A neighbourhood can be linked to several regions through REGIOES_LOCAIS, so
                    ' TOP 1 keeps this scalar subquery to a single value. Without it, SQL Server
                    ' raises an error when more than one region matches. ISNULL gives an empty
                    ' string when the origin has no region.
                    cSql.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    cSql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    cSql.Append("   ISNULL((SELECT  C.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    cSql.Append("   ISNULL((SELECT  B.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    ' INFO_GPS is selected raw here. After the fill it is passed to the coordinate
                    ' helper, but only in DadosOrigem mode.
                    cSql.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    cSql.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If
                ' Both modes share this FROM and join block, so the inner joins narrow the counts
                ' and the detail list alike. A decision without a matching team, call or origin
                ' location is dropped from both.
                cSql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                cSql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
                cSql.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")

                ' Joins TIPOS_SOCORRO or CID10 according to the same report setting that chose the
                ' detail columns.
                If (oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro) Then
                    cSql.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    cSql.Append(" LEFT OUTER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D.COD_CID10 ")
                End If
                cSql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                cSql.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                ' The origin comes from the call's cod_origem and not from the patient, so every
                ' patient of one call gets the same address columns.
                cSql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem	")

                'Exclui os chamados com Motivo = Eventos
                'pela definição de negócio, o motivo evento deve ser desconsiderado nos relatórios do Qualitativo
                cSql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' INCIDENTES_LOCAIS is left-joined, so decisions without a local record arrive
                ' with a NULL TIPO_CONDUTA. The IS NULL branch keeps those rows, because the
                ' inequality alone is unknown for NULL and would drop them.
                cSql.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                'Carrega a última decisão daquele chamado, desconsiderando o agendamento
                cSql.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")

                ' The MAX subquery yields NULL for a patient with no TIPO_DECISAO 2 decision, so
                ' that patient drops out entirely. The flag is raised because cSql already holds a
                ' WHERE clause, and the filter helper receives it along with cmd. Whatever the
                ' helper appends lands between these fixed conditions and the GROUP BY or ORDER
                ' BY, so the call must stay before those are added.
                bAdicionouWhere = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, cSql, cmd, bAdicionouWhere)

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Closes derived table X. ORDER BY 3 refers to the third output column, Valor,
                    ' so the largest counts come first.
                    cSql.Append(" GROUP BY D.GRAVIDADE ) AS X	")
                    cSql.Append(" ORDER BY 3 DESC	")
                Else
                    ' Detail rows come out in ascending call start time.
                    cSql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                'Atribui o cSql pra o command
                cmd.CommandText = cSql.ToString

                'Atribui a conexão para o command
                cmd.Connection = conn

                dtDecisoes = New DataTable

                'Monta o dataAdapter para retornar os dados
                Dim da As New SqlDataAdapter(cmd)
                ' Fill creates the table's columns from the aliases written above, so renaming an
                ' alias changes the column name that callers see.
                da.Fill(dtDecisoes)
                da.Dispose()

                ' Only DadosOrigem passes the filled table to the shared helper, with the column
                ' names Latitude and Longitude. Dados tables have no INFO_GPS column, and any
                ' other mode returns the table as filled.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(dtDecisoes, "Latitude", "Longitude")
                End If


            Finally
                ' Disposing in Finally runs whether the fill succeeded or threw, and it happens
                ' before the outer Catch records the error.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' Any error while building, filtering or querying becomes a localized
            ' ApplicationException with the original as its inner exception. It is thrown only
            ' after the connection is released below.
            localException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        'Termina com a conexão
        DBControl.ReleaseDBConnection(conn)
        'Caso haja exceção na leitura, lança a exceção
        If Not localException Is Nothing Then Throw localException

        'Retorna o datatable
        Return dtDecisoes
    End Function

    ''' <summary>
    ''' Builds the decision report, limited to decisions 6, 7 and 10. Dados mode counts patients per
    ''' decision code, so it returns at most three rows. Other modes list each patient with call
    ''' time, decision label, team, origin and conduct columns. Connection handling and error
    ''' wrapping follow the same steps as CarregaDTReport218.
    ''' </summary>
    Public Shared Function CarregaDTReport219(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        'Abre a conexão com o BD para buscar os dados
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim cSql As StringBuilder
        Dim localException As ApplicationException = Nothing
        Dim bAdicionouWhere As Boolean = False
        Dim dtDecisoes As New DataTable
        Dim cTodos As String = String.Empty

        Try
            'Cria a conexão com o BD
            conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            cmd = New SqlCommand
            Try
                'Monta o cSql
                cSql = New StringBuilder
                cmd.CommandTimeout = conn.ConnectionTimeout

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' No derived table is needed here. D.DECISAO is grouped directly, and the CASE
                    ' below uses only that grouped column, so the CASE can sit in the same SELECT
                    ' as COUNT(*).
                    cSql.Append(" SELECT  D.DECISAO AS ""Código"" ")
                Else
                    cSql.Append(" SELECT  TOP 1000000 ")
                    cSql.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    cSql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    cSql.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")

                    cSql.Append(" , P.NOME AS ""Paciente"" ")
                End If

                ' In Dados mode this label is column 2, after Código, so the count added next is
                ' column 3, the one that ORDER BY 3 DESC sorts on.
                cSql.Append(" ,Case D.DECISAO ")
                cSql.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
                cSql.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
                cSql.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
                cSql.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
                cSql.Append(" WHEN 5  THEN 'Não Atribuída' ")
                cSql.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                cSql.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
                cSql.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                cSql.Append(" WHEN 9  THEN 'Cancelado' ")
                cSql.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                cSql.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                cSql.Append(" ELSE 'Decisão Não Definida' ")
                cSql.Append(" END AS ""Descrição""  ")

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' For example, ten patients whose latest decision is 6 and four whose latest
                    ' decision is 10 give (6, Remoção Necessária e Possível, 10) followed by (10,
                    ' Mantido em Regulação, 4).
                    cSql.Append(" ,COUNT(*) AS ""Valor""	")
                Else
                    cSql.Append(" , E.NOME AS ""Equipe""  ")
                    cSql.Append(" , ISNULL(IL.NOME, '') AS ""Local Incidente"" ")
                    cSql.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    cSql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    cSql.Append("   ISNULL((SELECT  C.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    cSql.Append("   ISNULL((SELECT  B.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    cSql.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    cSql.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If
                cSql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                cSql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
                cSql.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                cSql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                cSql.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                cSql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem	")

                'Exclui os chamados com Motivo = Eventos
                'pela definição de negócio, o motivo evento deve ser desconsiderado nos relatórios do Qualitativo
                cSql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' The decision-code test below is combined with the latest-decision test. A
                ' patient is listed only when their latest TIPO_DECISAO 2 decision is itself 6, 7
                ' or 10; an earlier 6 followed by another code does not count.
                cSql.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                'Só considera as decisões 6 e 7 e 10, pois são aquelas com direcionamento  de hospitais
                cSql.Append(" AND (D.DECISAO = 6 OR D.DECISAO = 7 OR D.DECISAO = 10)  ")
                'Carrega a última decisão daquele chamado, desconsiderando o agendamento
                cSql.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")

                bAdicionouWhere = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, cSql, cmd, bAdicionouWhere)

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Grouping by D.DECISAO alone gives one row per decision code.
                    cSql.Append(" GROUP BY D.DECISAO	")
                    cSql.Append(" ORDER BY 3 DESC	")
                Else
                    cSql.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                'Atribui o cSql pra o command
                cmd.CommandText = cSql.ToString

                'Atribui a conexão para o command
                cmd.Connection = conn

                dtDecisoes = New DataTable

                'Monta o dataAdapter para retornar os dados
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dtDecisoes)
                da.Dispose()
                ' Same DadosOrigem-only step as in the gravity report; INFO_GPS is among this
                ' query's detail columns.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    ConverteColunaInfoGPSParaLatLong(dtDecisoes, "Latitude", "Longitude")
                End If
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            localException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        'Termina com a conexão
        DBControl.ReleaseDBConnection(conn)
        'Caso haja exceção na leitura, lança a exceção
        If Not localException Is Nothing Then Throw localException

        'Retorna o datatable
        Return dtDecisoes
    End Function

    ''' <summary>
    ''' Builds the destination-hospital report. Dados mode counts patients per COD_HOSPITAL_DESTINO
    ''' along with the hospital name. Other modes list each patient, newest call first, with
    ''' gravity, care type or CID, destination, decision, team, requester, origin hospital or
    ''' address, and call reason. Connection handling and error wrapping match the two loaders
    ''' above, but no coordinate step runs after the fill.
    ''' </summary>
    Public Shared Function CarregaDTReport220(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        'Abre a conexão com o BD para buscar os dados
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim cSql As StringBuilder
        Dim localException As ApplicationException = Nothing
        Dim bAdicionouWhere As Boolean = False
        Dim dtDecisoes As New DataTable
        Dim cTodos As String = String.Empty

        Try
            'Cria a conexão com o BD
            conn = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            cmd = New SqlCommand
            Try
                'Monta o cSql
                cSql = New StringBuilder
                cmd.CommandTimeout = conn.ConnectionTimeout

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Decisions without a destination group under code 0 with 'Não Registrado'.
                    ' Because H is left-joined, a destination code that matches no hospital also
                    ' shows 'Não Registrado' but keeps its own code.
                    cSql.Append(" SELECT  ISNULL(D.COD_HOSPITAL_DESTINO, 0) AS ""Código"" ")
                    cSql.Append(" , ISNULL(H.NOME, 'Não Registrado')  AS ""Descrição""  ")
                    cSql.Append(" , COUNT(*) AS ""Valor""	")
                Else
                    cSql.Append(" SELECT  TOP 1000000 ")
                    cSql.Append("  convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    cSql.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    cSql.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")

                    cSql.Append(" , P.NOME AS ""Nome paciente"" ")
                    cSql.Append(" , p.idade as ""Idade"" ")
                    ' Unlike the other loaders, these gravity labels include the code in
                    ' parentheses, and an unknown or NULL gravity gives an empty string.
                    cSql.Append(" , case d.gravidade ")
                    cSql.Append("  	when 1 then 'Ileso (1)' ")
                    cSql.Append("  	when 2 then 'Pequena (2)' ")
                    cSql.Append("  	when 3 then 'Média (3)' ")
                    cSql.Append("  	when 4 then 'Severa (4)' ")
                    cSql.Append("  	 when 5 then 'Indeterminada (5)' ")
                    cSql.Append("  	when 6 then 'Morte (6)' ")
                    cSql.Append("  	else '' ")
                    cSql.Append("  end as ""Gravidade"" ")

                    If (oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro) Then

                        cSql.Append(", ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Descrição Tipo Socorro"" ")
                        cSql.Append(", ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Atendimento"" ")

                    Else

                        cSql.Append(", ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição CID"" ")

                    End If

                    cSql.Append(" , ISNULL(H.NOME, 'Não Registrado')  AS ""Destino""  ")
                    cSql.Append(" , l.ENDERECO as ""Endereço"" ")
                    cSql.Append(" , l.numeral as ""Numeral"" ")

                    cSql.Append(" , CASE D.DECISAO   ")
                    cSql.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    cSql.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    cSql.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    cSql.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    cSql.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    cSql.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    cSql.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
                    cSql.Append(" , E.NOME AS ""Equipe""  ")
                    cSql.Append(" , ISNULL(IL.NOME, '') AS ""Descrição Incidente"" ")
                    ' S is left-joined, so a call without a requester keeps its row, with an empty
                    ' name.
                    cSql.Append(" , isnull(S.NOME,'') as ""Chamado aberto por""")
                    ' When the origin location is linked to a hospital through H2, its name is
                    ' shown; otherwise the origin is reported as the patient's address text given
                    ' here.
                    cSql.Append(" , isnull(h2.NOME,'endereço do paciente') as 'Origem'	")
                    cSql.Append(" , l.ENDERECO as 'Endereço Origem' ")
                    cSql.Append(" , l.NUMERAL as 'Numeral Origem' ")
                    cSql.Append(" , ISNULL((SELECT  C.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade Origem"" ")
                    cSql.Append(" , ISNULL((SELECT  B.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro Origem"" ")
                    cSql.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    cSql.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    cSql.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    cSql.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    cSql.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"" ")
                    ' The WHERE clause keeps only MOTIVO 0 and 1, so only the first two labels can
                    ' reach this report; a code outside 0 to 3 would give NULL.
                    cSql.Append("  , case ch.MOTIVO 	")
                    cSql.Append("  	when 0 then 'Socorro'	")
                    cSql.Append("  	when 1 then 'Socorro Multiplas Vítimas'	")
                    cSql.Append("  	when 2 then 'Transporte'	")
                    cSql.Append("  	when 3 then 'Eventos'	")
                    cSql.Append("  	end as 'Motivo'	")
                End If
                cSql.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' The join itself keeps only decisions with DECISAO 6, so the later test for 6, 7
                ' or 10 lets only 6 through here. Combined with the latest-decision test, a
                ' patient appears only when their latest TIPO_DECISAO 2 decision is a 6.
                cSql.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.DECISAO = 6 ")
                'precisa restringir a relacao com somente os que foram Remocao Necessaria e Possivel (Cod = 6) 
                cSql.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                cSql.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                cSql.Append(" LEFT OUTER JOIN SOLICITANTES S WITH (NOLOCK) ON s.COD_SOLICITANTE = ch.COD_SOLICITANTE ")
                cSql.Append(" LEFT OUTER JOIN HOSPITAIS H WITH (NOLOCK) ON H.COD_HOSPITAL = D.COD_HOSPITAL_DESTINO ")
                cSql.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                cSql.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.COD_ORIGEM ")
                ' H2 is a second alias of HOSPITAIS, separate from the destination alias H. The
                ' left join keeps origins that are not linked to any hospital.
                cSql.Append(" LEFT OUTER JOIN HOSPITAIS H2 WITH (NOLOCK) ON l.COD_HOSPITAL = h2.COD_HOSPITAL ")

                'Exclui os chamados com Motivo = Eventos
                'pela definição de negócio, o motivo evento deve ser desconsiderado nos relatórios do Qualitativo
                cSql.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                cSql.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")

                'Só considera as decisões 6 e 7 e 10, pois são aquelas com direcionamento  de hospitais
                cSql.Append(" AND (D.DECISAO = 6 OR D.DECISAO = 7 OR D.DECISAO = 10)  ")

                'Carrega a última decisão daquele chamado, desconsiderando o agendamento
                cSql.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2) ")

                bAdicionouWhere = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, cSql, cmd, bAdicionouWhere)

                'Monta o cSql
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' H.NOME is in the GROUP BY because it is selected beside COUNT(*); ORDER BY 3
                    ' DESC again sorts on Valor.
                    cSql.Append(" GROUP BY D.COD_HOSPITAL_DESTINO, H.NOME	")
                    cSql.Append(" ORDER BY 3 DESC	")
                Else
                    ' Detail rows here are sorted newest call first, the reverse of the other two
                    ' reports.
                    cSql.Append(" ORDER BY CH.HORA_INICIO DESC ")
                End If

                'Atribui o cSql pra o command
                cmd.CommandText = cSql.ToString

                'Atribui a conexão para o command
                cmd.Connection = conn

                dtDecisoes = New DataTable

                'Monta o dataAdapter para retornar os dados
                Dim da As New SqlDataAdapter(cmd)
                ' The table is returned as filled, because this report selects no INFO_GPS column
                ' and calls no coordinate conversion.
                da.Fill(dtDecisoes)
                da.Dispose()
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            localException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        'Termina com a conexão
        DBControl.ReleaseDBConnection(conn)
        'Caso haja exceção na leitura, lança a exceção
        If Not localException Is Nothing Then Throw localException

        'Retorna o datatable
        Return dtDecisoes
    End Function

End Class
