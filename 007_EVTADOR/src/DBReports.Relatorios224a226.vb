' Builds and runs three report queries over the DECISOES table against SQL Server, and each one
' returns a DataTable. Every method first gets a connection from GetDBConnection and wraps any
' failure there in an ApplicationException at once. It then assembles the SELECT text in a
' StringBuilder. Its shape depends on Filtro.TipoDadosConsulta: Dados mode gives a grouped count
' with code, description and Valor columns, and any other mode gives a detailed listing capped at
' one million rows. The text and the SqlCommand go to MontaFiltrosSAPHReports before any GROUP BY
' or ORDER BY is appended. A query failure is held until ReleaseDBConnection has run and is only
' then rethrown, and report 226 fills two consecutive queries into the same table.
Imports System.Data.SqlClient
Imports System.Text

Imports SAPHPBO
Imports EVTADOR.DBControl
Imports EVTADOR.DBEnumerators
Imports EVTADOR.GlobalControl
Imports TeldeRex.ML

Partial Public Class DBReports

#Region "DBReports1"

    ''' <summary>
    ''' Counts every decision by hour of day of D.DATAHORA under the single description 'Todas as
    ''' Regulações', or lists each decision with patient, regulator, decision text and origin place.
    ''' No WHERE clause and no ORDER BY are written in either mode.
    ''' </summary>
    Public Shared Function CarregaDTReport224(ByVal Filtro As FiltroReports,
                                              oRelatorio As Relatorio) As DataTable

        'PBO:005
        Dim oSQLConnection As SqlConnection = Nothing
        Dim oDataTable As DataTable
        ' Holds a failure from the query block so that it can be thrown only after
        ' ReleaseDBConnection has run.
        Dim oException As ApplicationException = Nothing
        Dim oStringBuilder As StringBuilder
        ' Stays False here because, unlike reports 225 and 226, no WHERE clause has been appended
        ' when the text reaches MontaFiltrosSAPHReports.
        Dim bFiltrosEstaoImplemetados = False
        Dim sAnoMesComparativo As String = String.Empty

        oDataTable = New DataTable()

        Try
            '----------------------------------------------------------------------------------
            oSQLConnection = GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            ' A connection failure is thrown at once with the original error as inner exception,
            ' so ReleaseDBConnection below is never reached on this path.
            Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"),
                                                         Valor("TabDECISOESSingular")), ex)
        End Try
        '----------------------------------------------------------------------------------

        Try
            '----------------------------------------------------------------------------------
            ' SAPH_Report224 = "Regulações - por horário"
            '           = sem GROUP BY = "Quantitativo geral de regulações"
            '----------------------------------------------------------------------------------
            Using oSQLCommand As New SqlCommand
                ' The command reuses the connection's timeout in seconds, so a long report query
                ' is cut off after that same number of seconds.
                oSQLCommand.CommandTimeout = oSQLConnection.ConnectionTimeout
                '##########################################################################
                oStringBuilder = New StringBuilder
                '##########################################################################
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    ' CONVERT style 108 yields hh:mi:ss, and VARCHAR(2) keeps only the hour, so
                    ' 14:35:10 becomes '14'. SUBSTRING(...,1,5) leaves '14' unchanged, so Codigo
                    ' is the hour of day from 00 to 23. The GROUP BY below must repeat this exact
                    ' expression.
                    oStringBuilder.Append(" SELECT SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5) AS ""Codigo"" ")

                Else '---{LISTAGEM}

                    ' Listing mode caps the result at one million rows, and since this report adds
                    ' no ORDER BY, which rows survive the cap is not defined.
                    oStringBuilder.Append(" SELECT  TOP 1000000  ")
                    oStringBuilder.Append("   CH.COD_CHAMADO AS ""Chamado"" ")
                    ' Style 103 renders day/month/year. Style 14 is hh:mi:ss:mmm, which VARCHAR(5)
                    ' cuts to hh:mi, so 09:05:30.250 shows as '09:05'.
                    oStringBuilder.Append(" , convert(varchar,D.DATAHORA,103) as ""Data"" ")
                    oStringBuilder.Append(" , convert(varchar(5),D.DATAHORA,14) as ""Horario"" ")

                    oStringBuilder.Append(" , P.NOME AS ""Nome paciente"" ")
                    oStringBuilder.Append(" , D.TIPO_DECISAO as ""Tipo Decisão"" ")
                    oStringBuilder.Append(" , D.DECISAO as ""Decisão""  ")
                    ' With SQL Server's default CONCAT_NULL_YIELDS_NULL setting, + with a NULL
                    ' operand yields NULL, so a person with no NUM_REGISTRO shows NULL instead of
                    ' just the name.
                    oStringBuilder.Append(" , PES.NOME + ' REG. ' + PES.NUM_REGISTRO  as ""REGULADOR""  ")

                    ' Turns the DECISAO code into text. Codes outside 1 to 11, and NULL, fall to
                    ' 'Decisão Não Definida'. Its alias Decisao differs from the raw column
                    ' Decisão only by the accent, which keeps the two result columns apart.
                    oStringBuilder.Append(" , Case D.DECISAO ")
                    oStringBuilder.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
                    oStringBuilder.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
                    oStringBuilder.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
                    oStringBuilder.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
                    oStringBuilder.Append(" WHEN 5  THEN 'Não Atribuída' ")
                    oStringBuilder.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                    oStringBuilder.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
                    oStringBuilder.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                    oStringBuilder.Append(" WHEN 9  THEN 'Cancelado' ")
                    oStringBuilder.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                    oStringBuilder.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                    oStringBuilder.Append(" ELSE 'Decisão Não Definida' ")
                    oStringBuilder.Append(" END AS ""Decisao"" ")

                End If

                ' Appended in both modes. In Dados mode it is the Descrição between Codigo and
                ' Valor. In listing mode it is a constant column after Decisao. Each fragment
                ' opens with its own comma, so the append order decides whether the SQL is valid.
                oStringBuilder.Append("   ,'Todas as Regulações'	AS ""Descrição"" 	")
                '############################
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' One count per hour bucket, because the GROUP BY below uses the same hour
                    ' expression as Codigo.
                    oStringBuilder.Append(" ,COUNT(*) AS ""Valor"" ")
                Else '---(LISTAGEM)
                    ' TOP 1 has no ORDER BY, so when a bairro belongs to several regions any one
                    ' of them may come back. ISNULL turns "no region" into an empty string.
                    oStringBuilder.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oStringBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    ' This lookup has no TOP 1, so the join must give at most one row per bairro,
                    ' or SQL Server raises a subquery error. When the bairro is missing, ISNULL
                    ' yields ''.
                    oStringBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    oStringBuilder.Append("   ISNULL((SELECT  B.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"" ")
                End If
                '############################
                oStringBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' A patient is paired with each of his decisions, so a patient with three
                ' decisions adds three to the count.
                oStringBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE  ")
                oStringBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                '----------------------------------------------------------------------------------------------------------------
                oStringBuilder.Append(" INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = D.COD_USUARIO ")
                ' These inner joins drop any decision whose user or person row is missing, in both
                ' modes, not only in the listing that shows REGULADOR.
                oStringBuilder.Append(" INNER JOIN PESSOAS PES WITH (NOLOCK) ON PES.COD_PESSOA = U.COD_PESSOA ")
                '----------------------------------------------------------------------------------------------------------------
                oStringBuilder.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                ' Inner join: a call whose COD_ORIGEM has no LOCAIS row is left out of both the
                ' count and the listing.
                oStringBuilder.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM   ")

                ' Called after every join and before GROUP BY, so anything it appends sits between
                ' the FROM part and the grouping. It receives the command as well as the text, and
                ' this happens before CommandText is taken from the builder.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, oStringBuilder, oSQLCommand, bFiltrosEstaoImplemetados)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' Must match the SELECT's hour expression character for character, because
                    ' Codigo is not aggregated; changing one without the other makes the query
                    ' fail.
                    oStringBuilder.Append(" GROUP BY SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5) ")
                End If

                '##########################################################################
                oSQLCommand.CommandText = oStringBuilder.ToString()
                '##########################################################################
                oSQLCommand.Connection = oSQLConnection

                oDataTable = New DataTable()

                ' Fill opens the connection itself if it is closed and closes it again afterwards;
                ' a connection that is already open is left open.
                Dim oSQLDataAdapter As New SqlDataAdapter(oSQLCommand)
                oSQLDataAdapter.Fill(oDataTable)
                oSQLDataAdapter.Dispose()

                '##########################################################################
            End Using
            '----------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' The error is stored rather than thrown so that the release call below still runs,
            ' and the original exception becomes the inner exception.
            oException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"),
                                                                Valor("TabDECISOESSingular")), ex)
        End Try

        ' Reached after success and after a caught query failure, but not when GetDBConnection
        ' threw.
        ReleaseDBConnection(oSQLConnection)
        '----------------------------------------------------------------------------------------------------------------
        If oException IsNot Nothing Then
            Throw oException
        End If
        '----------------------------------------------------------------------------------------------------------------
        Return oDataTable
        '----------------------------------------------------------------------------------------------------------------
    End Function 'CarregaDTReport224

    ''' <summary>
    ''' Counts decisions that sent a team, by hour of D.DATAHORA split by team type, by team, or as
    ''' one total, or lists them ordered by call start time. A decision qualifies with code 1, or
    ''' with code 10 when its incident place has TIPO_CONDUTA 2. In both cases the team and its type
    ''' must exist.
    ''' </summary>
    Public Shared Function CarregaDTReport225(ByVal Filtro As FiltroReports,
                                              oRelatorio As Relatorio) As DataTable

        'PBO:005
        Dim oSQLConnection As SqlConnection = Nothing
        Dim oDataTable As DataTable
        Dim oException As ApplicationException = Nothing
        Dim oStringBuilder As StringBuilder
        ' Nullable. When TipoSocorroCID is Nothing, the comparison with 1 below yields Nothing,
        ' which If treats as False, so the CID10 column is used.
        Dim tipoSocorro As Integer?
        Dim bFiltrosEstaoImplemetados = False
        Dim sAnoMesComparativo As String = String.Empty

        oDataTable = New DataTable()

        Try
            '----------------------------------------------------------------------------------
            oSQLConnection = GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"),
                                                         Valor("TabDECISOESSingular")), ex)
        End Try
        '----------------------------------------------------------------------------------

        Try
            '----------------------------------------------------------------------------------
            ' SAPH_Report225 = "Regulações Com Equipe por Horário" =  QTDE GERAL DE RET
            '----------------------------------------------------------------------------------
            Using oSQLCommand As New SqlCommand
                '##########################################################################
                oStringBuilder = New StringBuilder
                oSQLCommand.CommandTimeout = oSQLConnection.ConnectionTimeout
                '##########################################################################
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    ' The ExibicaoTipoEquipe value chooses the Descrição column here and the
                    ' matching GROUP BY further down, so the two If chains must stay in step.
                    If Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaNomeTipoEquipe Then
                        oStringBuilder.Append(" SELECT SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5) AS ""Código"", TE.NOME AS ""Descrição"",  ")
                    ElseIf Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaTodasEquipes Then
                        oStringBuilder.Append(" SELECT SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5) AS ""Código"", 'Todas as Equipes' AS ""Descrição"",   ")
                    ElseIf Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaNomeEquipe Then
                        oStringBuilder.Append(" SELECT SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5) AS ""Código"", E.NOME AS ""Descrição"",   ")
                    End If

                    ' Follows the trailing comma that each Descrição fragment leaves, giving the
                    ' columns Código, Descrição and Valor in that order.
                    oStringBuilder.Append(" COUNT(*) AS ""Valor"" ")

                Else '---{LISTAGEM}

                    oStringBuilder.Append(" SELECT  TOP 1000000  ")
                    ' Date and time come from the call's HORA_INICIO, while the grouped mode
                    ' buckets by the decision's DATAHORA. A listed row's hour can therefore differ
                    ' from the bucket it is counted in.
                    oStringBuilder.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    oStringBuilder.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    '################################
                    oStringBuilder.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    '################################
                    oStringBuilder.Append(" , P.NOME AS ""Paciente"" ")
                    oStringBuilder.Append(" , D.TIPO_DECISAO as ""Tipo Decisão""  ")
                    oStringBuilder.Append(" , D.DECISAO as ""Decisão"" ")
                    ' Ends with a trailing comma because either the socorro columns or the CID 10
                    ' column always follows, depending on the branch below.
                    oStringBuilder.Append(" , CASE D.DECISAO   ")
                    oStringBuilder.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    oStringBuilder.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    oStringBuilder.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    oStringBuilder.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    oStringBuilder.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    oStringBuilder.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    oStringBuilder.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")

                    tipoSocorro = oRelatorio.TipoSocorroCID
                    ' A value of 1 gives two TIPOS_SOCORRO columns, Tipo Socorro and Afecção. Any
                    ' other value gives one CID 10 column instead, so the listing's set of columns
                    ' depends on the Relatorio passed in.
                    If tipoSocorro = 1 Then
                        ' TS is the decision's own row and TS1 the row whose COD_TS equals
                        ' TS.COD_PAI, its parent. If D.COD_TS is 57 and row 57 has COD_PAI 12, the
                        ' description of 12 is shown. The WHERE on TS makes this LEFT join behave
                        ' as an inner one.
                        oStringBuilder.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS1.COD_TS = TS.COD_PAI WHERE TS.COD_TS = D.COD_TS), 'Não Registrado') AS ""Tipo Socorro"", ")
                        oStringBuilder.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Afecção"", ")
                    Else
                        oStringBuilder.Append(" ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""CID 10"", ")
                    End If

                    oStringBuilder.Append("   ISNULL((SELECT TOP 1 R.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oStringBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    oStringBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    oStringBuilder.Append("   ISNULL((SELECT  B.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    '-
                    oStringBuilder.Append("  TE.NOME AS ""Tipo Equipe"" ")
                    oStringBuilder.Append(" , E.NOME AS ""Equipe""  ")
                    '-
                End If
                '############################
                oStringBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' The ON clause already limits decisions to codes 10 and 1, and the WHERE below
                ' narrows code 10 further.
                oStringBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE  AND  (D.DECISAO = 10 OR D.DECISAO = 1)     ")
                oStringBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO   ")
                '----------------------------------------------------------------------------------------------------------------
                oStringBuilder.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                ' Inner joins to EQUIPES and TIPOS_EQUIPES drop decisions with no team, or whose
                ' team type has no row, in both modes.
                oStringBuilder.Append(" INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE  ")
                '----------------------------------------------------------------------------------------------------------------
                oStringBuilder.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON IL.COD_INCIDENTE_LOCAL = D.COD_INCIDENTE_LOCAL   ")
                ' LEFT join: a code 1 decision without an incident place still passes. For code
                ' 10, a missing IL row gives a NULL TIPO_CONDUTA, which fails the test for 2.
                oStringBuilder.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM  	")
                '##########################################################################################
                oStringBuilder.Append(" WHERE ( (D.DECISAO = 10 AND IL.TIPO_CONDUTA = 2) OR D.DECISAO = 1 ) ")
                ' Set True because a WHERE clause now exists in the text handed to
                ' MontaFiltrosSAPHReports.
                bFiltrosEstaoImplemetados = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, oStringBuilder, oSQLCommand, bFiltrosEstaoImplemetados)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    If Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaNomeTipoEquipe Then
                        oStringBuilder.Append(" GROUP BY SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5), TE.NOME   	")
                    ElseIf Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaTodasEquipes Then
                        oStringBuilder.Append(" GROUP BY SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5)   	")
                    ElseIf Filtro.ExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.ConsultaNomeEquipe Then
                        oStringBuilder.Append(" GROUP BY SUBSTRING (CONVERT (VARCHAR (2), D.DATAHORA, 108), 1, 5), E.NOME   	")
                    End If
                    ' Column 3 is Valor, so the buckets with the most decisions come first.
                    oStringBuilder.Append("  ORDER BY 3 DESC	")
                Else '---(LISTAGEM)
                    ' Listing rows follow the call's start time, the same field shown in Data
                    ' Início and Hora Início.
                    oStringBuilder.Append("  ORDER BY CH.HORA_INICIO ")
                End If

                '##########################################################################
                oSQLCommand.CommandText = oStringBuilder.ToString()
                '##########################################################################
                oSQLCommand.Connection = oSQLConnection

                oDataTable = New DataTable()

                Dim oSQLDataAdapter As New SqlDataAdapter(oSQLCommand)
                oSQLDataAdapter.Fill(oDataTable)
                oSQLDataAdapter.Dispose()

                '##########################################################################
            End Using
            '----------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            oException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"),
                                                                Valor("TabDECISOESSingular")), ex)
        End Try

        ReleaseDBConnection(oSQLConnection)
        '----------------------------------------------------------------------------------------------------------------
        If oException IsNot Nothing Then
            Throw oException
        End If
        '----------------------------------------------------------------------------------------------------------------
        Return oDataTable
        '----------------------------------------------------------------------------------------------------------------

    End Function 'CarregaDTReport225

    ''' <summary>
    ''' Reports decisions with TIPO_DECISAO 1 and codes 1 to 4 on calls with MOTIVO 0 or 1. The
    ''' first query takes each patient's earliest such decision and the second takes all later ones.
    ''' Results come either as a count per code or as listed rows. Both queries run on the one
    ''' connection and fill the same DataTable, first-block rows before second-block rows.
    ''' </summary>
    Public Shared Function CarregaDTReport226(ByVal Filtro As FiltroReports,
                                            oRelatorio As Relatorio) As DataTable

        'PBO:005
        Dim oSQLConnection As SqlConnection = Nothing
        Dim oDataTable As DataTable
        Dim oException As ApplicationException = Nothing
        Dim oStringBuilder As StringBuilder
        Dim bFiltrosEstaoImplemetados = False
        Dim sAnoMesComparativo As String = String.Empty

        oDataTable = New DataTable()

        Try
            '----------------------------------------------------------------------------------
            oSQLConnection = GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"),
                                                         Valor("TabDECISOESSingular")), ex)
        End Try
        '----------------------------------------------------------------------------------

        Try
            '----------------------------------------------------------------------------------
            ' SAPH_Report226 = "Regulações sem conduta definitiva"
            ' = 1o bloco 1a Decisão
            ' = 2o bloco Mudança de Decisão
            '----------------------------------------------------------------------------------

            Using oSQLCommand As New SqlCommand

                oSQLCommand.CommandTimeout = oSQLConnection.ConnectionTimeout

                oStringBuilder = New StringBuilder

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    ' In Dados mode Código is the raw decision code, followed by its label as
                    ' Descrição and then COUNT as Valor.
                    oStringBuilder.Append(" SELECT D.DECISAO AS ""Código"" ")

                Else '---{LISTAGEM}

                    oStringBuilder.Append(" SELECT  TOP 1000000  ")
                    oStringBuilder.Append(" CH.COD_CHAMADO AS ""Chamado"" ")
                    oStringBuilder.Append(" , convert(varchar,ch.HORA_INICIO,103) as ""Data"" ")
                    oStringBuilder.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora"" ")
                    oStringBuilder.Append(" , P.NOME AS ""Nome paciente"" ")

                End If

                ' Shared by both modes. It follows Código or Nome paciente, and its trailing comma
                ' leads into either Valor or Região Origem.
                oStringBuilder.Append(" , Case D.DECISAO ")
                oStringBuilder.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
                oStringBuilder.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
                oStringBuilder.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
                oStringBuilder.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
                oStringBuilder.Append(" WHEN 5  THEN 'Não Atribuída' ")
                oStringBuilder.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                oStringBuilder.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
                oStringBuilder.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                oStringBuilder.Append(" WHEN 9  THEN 'Cancelado' ")
                oStringBuilder.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                oStringBuilder.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                oStringBuilder.Append(" ELSE 'Decisão Não Definida' ")
                oStringBuilder.Append(" END AS ""Descrição"", ")

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    oStringBuilder.Append(" COUNT(*) AS ""Valor"" ")

                Else '---{LISTAGEM}

                    oStringBuilder.Append("   ISNULL((SELECT TOP 1 R.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oStringBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    oStringBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    ' No leading comma, since the Cidade fragment ends with one. E.NOME is NULL
                    ' for a decision without a team because of the LEFT join.
                    oStringBuilder.Append("  E.NOME AS ""Nome Equipe"" ")
                    ' Each part is made non-NULL before joining, so an ENDERECO with a NULL
                    ' NUMERAL yields the street text plus a trailing space instead of NULL.
                    oStringBuilder.Append(" , ISNULL(L.ENDERECO, '') + ' ' + ISNULL(L.NUMERAL, '') as ""Endereço""   ")
                    oStringBuilder.Append(" , ISNULL((SELECT  B.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"" ")

                End If

                oStringBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Joins each patient only to his lowest-COD_DECISAO decision with TIPO_DECISAO 1.
                ' For such decisions 40, 52 and 61, only 40 is used here, and 52 and 61 belong to
                ' the second block. A patient with none is dropped by the inner join.
                oStringBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) ")
                oStringBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                oStringBuilder.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                ' LEFT join, unlike reports 224 and 225, so calls with no origin place stay in.
                ' Their region, city and bairro come out as '' and the address as a single space.
                oStringBuilder.Append(" LEFT OUTER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM ")
                ' Keeps only calls with MOTIVO 0 or 1 and first decisions coded 1 to 4. Because a
                ' WHERE clause now exists, the filter flag is set True below.
                oStringBuilder.Append(" WHERE (CH.MOTIVO = 0 Or CH.MOTIVO = 1) ")
                oStringBuilder.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")
                bFiltrosEstaoImplemetados = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, oStringBuilder, oSQLCommand, bFiltrosEstaoImplemetados)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' This block adds no ORDER BY in Dados mode, unlike the second block.
                    oStringBuilder.Append(" GROUP BY D.DECISAO ")
                Else '---(LISTAGEM)
                    oStringBuilder.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                '----------------------------------------------------------------------------------------------------------------
                oSQLCommand.CommandText = oStringBuilder.ToString()
                '----------------------------------------------------------------------------------------------------------------
                oSQLCommand.Connection = oSQLConnection
                '----------------------------------------------------------------------------------------------------------------

                oDataTable = New DataTable()

                Dim oSQLDataAdapter As New SqlDataAdapter(oSQLCommand)
                oSQLDataAdapter.Fill(oDataTable)
                oSQLDataAdapter.Dispose()

                '----------------------------------------------------------------------------------------------------------------
            End Using
            '----------------------------------------------------------------------------------------------------------------

        Catch ex As Exception
            oException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"),
                                                                Valor("TabDECISOESSingular")), ex)
        End Try

        ' Runs even when the first block failed. A failure stored by the first block stays stored
        ' unless this block also fails, in which case the later error replaces it.
        Try
            '----------------------------------------------------------------------------------
            ' SAPH_Report226 = "Regulações sem conduta definitiva"
            ' = 1o bloco 1a Decisão
            ' = 2o bloco Mudança de Decisão
            '----------------------------------------------------------------------------------

            Using oSQLCommand As New SqlCommand

                oSQLCommand.CommandTimeout = oSQLConnection.ConnectionTimeout

                oStringBuilder = New StringBuilder

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    oStringBuilder.Append(" SELECT D.DECISAO AS ""Código"" ")

                Else '---{LISTAGEM}

                    oStringBuilder.Append(" SELECT  TOP 1000000  ")
                    oStringBuilder.Append(" CH.COD_CHAMADO AS ""Chamado"" ")
                    oStringBuilder.Append(" , convert(varchar,ch.HORA_INICIO,103) as ""Data"" ")
                    oStringBuilder.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora"" ")
                    oStringBuilder.Append(" , P.NOME AS ""Nome paciente"" ")

                End If


                ' Same codes as the first block, but 1 to 4 carry a 'SEG DEC:' prefix. In Dados
                ' mode, a code counted in both blocks therefore appears as two rows that differ
                ' only in Descrição.
                oStringBuilder.Append(" , Case D.DECISAO ")
                oStringBuilder.Append(" WHEN 5  THEN 'Não Atribuída'  ")
                oStringBuilder.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                oStringBuilder.Append(" WHEN 7  THEN 'Remoção Não Necessária'   ")
                oStringBuilder.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                oStringBuilder.Append(" WHEN 9  THEN 'Cancelado' ")
                oStringBuilder.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                oStringBuilder.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                oStringBuilder.Append(" WHEN 1  THEN 'SEG DEC: Intervenção Necessária e Possível'  ")
                oStringBuilder.Append(" WHEN 2  THEN 'SEG DEC: Intervenção Necessária e Sem Meios' ")
                oStringBuilder.Append(" WHEN 3  THEN 'SEG DEC: Intervenção Não Pertinente'  ")
                oStringBuilder.Append(" WHEN 4  THEN 'SEG DEC: Sem Dados Para Decidir'  ")
                oStringBuilder.Append(" ELSE 'Decisão Não Definida'  ")
                oStringBuilder.Append(" END AS ""Descrição"", ")

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then  '######{GRAFICO}

                    oStringBuilder.Append(" COUNT(*) AS ""Valor"" ")

                Else '---{LISTAGEM}

                    ' Column names and their order match the first block, so Fill appends these
                    ' rows under the same columns of the shared table rather than adding new ones.
                    oStringBuilder.Append("   ISNULL((SELECT TOP 1 R.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    oStringBuilder.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    oStringBuilder.Append("   ISNULL((SELECT  C.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    oStringBuilder.Append("   E.NOME AS ""Nome Equipe"" ")
                    oStringBuilder.Append(" , ISNULL(L.ENDERECO, '') + ' ' + ISNULL(L.NUMERAL, '') as ""Endereço""   ")
                    oStringBuilder.Append(" , ISNULL((SELECT  B.NOME ")
                    oStringBuilder.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    oStringBuilder.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"" ")
                End If

                oStringBuilder.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                ' Takes every TIPO_DECISAO 1 decision except the patient's earliest, the exact
                ' complement of the first block's join. A patient with a single such decision adds
                ' nothing here.
                oStringBuilder.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.TIPO_DECISAO = 1 ")
                oStringBuilder.Append(" AND D.COD_DECISAO <> (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) ")
                oStringBuilder.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  ")
                oStringBuilder.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
                oStringBuilder.Append(" LEFT OUTER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = CH.COD_ORIGEM ")
                oStringBuilder.Append(" WHERE (CH.MOTIVO = 0 Or CH.MOTIVO = 1) ")
                oStringBuilder.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")
                bFiltrosEstaoImplemetados = True
                MontaFiltrosSAPHReports(Filtro, oRelatorio, oStringBuilder, oSQLCommand, bFiltrosEstaoImplemetados)

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    oStringBuilder.Append(" GROUP BY D.DECISAO  ")
                    ' Column 3 is Valor. The sort applies only to this block's rows, which are
                    ' appended after the first block's, so the table as a whole is not ordered by
                    ' Valor.
                    oStringBuilder.Append("  ORDER BY 3 DESC    ")
                Else '---(LISTAGEM)
                    oStringBuilder.Append(" ORDER BY CH.HORA_INICIO ")
                End If

                '----------------------------------------------------------------------------------------------------------------
                oSQLCommand.CommandText = oStringBuilder.ToString()
                '----------------------------------------------------------------------------------------------------------------
                oSQLCommand.Connection = oSQLConnection
                '----------------------------------------------------------------------------------------------------------------
                Dim oSQLDataAdapter As New SqlDataAdapter(oSQLCommand)
                ' No new DataTable is created before this Fill, so these rows are added after the
                ' first block's rows; replacing the table here would discard them.
                oSQLDataAdapter.Fill(oDataTable)
                oSQLDataAdapter.Dispose()

                '----------------------------------------------------------------------------------------------------------------
            End Using ' oSQLCommand As New SqlCommand
            '----------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            oException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"),
                                                                Valor("TabDECISOESSingular")), ex)
        End Try

        ' Released once after both blocks, which share the single connection, whether or not
        ' either block failed.
        ReleaseDBConnection(oSQLConnection)
        '----------------------------------------------------------------------------------------------------------------
        If oException IsNot Nothing Then
            Throw oException
        End If
        '----------------------------------------------------------------------------------------------------------------
        Return oDataTable
        '----------------------------------------------------------------------------------------------------------------

    End Function 'CarregaDTReport226

#End Region 'DBReports1

End Class 'DBReports
