' Two report loaders build one SQL query each over patients, their latest regulation decision,
' teams, calls and origin locations, then return the result as a DataTable. Each has two modes.
' Dados returns one counted row per category, largest count first. Any other mode returns one
' detailed row per patient with call, address and decision columns. Both follow the same order of
' steps: get a connection from DBControl, build the SELECT, build the FROM and base WHERE, hand
' the builder and the command to MontaFiltrosSAPHReports, then add GROUP BY/ORDER BY, fill,
' post-process GPS data and release the connection. CarregaDTReport215 differs from
' CarregaDTReport214 in letting Filtro.TipoSocorroFilho choose between child-level and
' parent-level categories.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports EVTADOR.tsrcRelatorio

Partial Public Class DBReports
#Region "GERENCIAL DE OCORREÊNCIAS"



    'Basicão; procedimentos
    '231      Resumo Gerencial -Procedimentos; PROCEDIMENTO REALIZADO (SRC_PROCEDIMENTOS)
    '232      Resumo Gerencial -Procedimentos; PROCEDIMENTOS e MEDICAMENTOS (SRC_PROCEDIMENTOS_MEDICAMENTOS)
    Public Shared Function CarregaDTReport214(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        ' Stays Nothing if GetDBConnection fails; that failure is rethrown before anything else
        ' runs, so there is no release path for it.
        Dim myConnection As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        ' Holds a load error so the connection can be released before the error is rethrown.
        Dim oEx As ApplicationException = Nothing
        Dim lBLPrimeiroCampoNaClausula As Boolean = False
        Dim oDT As New DataTable

        Dim sEntidadeRelat As String = String.Empty

        Try
            myConnection = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using myCommand As New SqlClient.SqlCommand

                sSQL = New StringBuilder()
                ' The command gets the same number of seconds as the connection timeout. For
                ' example, 15 s here, whereas CarregaDTReport215 multiplies it by ten.
                myCommand.CommandTimeout = myConnection.ConnectionTimeout


                '<--- motivo, pois as decisões de regulação não trazem médicos, equipes e etc...
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    sSQL.Append(" SELECT   ")
                Else
                    'Relatorio 171 detalhado
                    sSQL.Append(" SELECT  TOP 1000000 ")
                    ' Style 103 renders the date as dd/mm/yyyy. Style 14 truncated to varchar(5)
                    ' keeps only hh:mi, so 14:37:52:120 becomes 14:37.
                    sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    sSQL.Append(" , P.NOME AS ""Paciente"" ")
                    sSQL.Append(" , P.IDADE as ""Idade"" ")
                    ' Every SELECT fragment ends with a trailing comma, so the category columns
                    ' appended next join the list correctly in both modes.
                    sSQL.Append(" , P.MESES as ""Meses"",  ")
                End If

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        ' In Dados mode, decisions are counted under the parent type. A type
                        ' without a parent shows code 0, and its description subquery finds no
                        ' row, so it falls back to 'Não Registrado'.
                        sSQL.Append(" ISNULL(TS.COD_PAI, 0) AS ""Código"", ")
                    End If
                    sSQL.Append(" ISNULL((SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS ""Descrição"", ")
                Else
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        sSQL.Append(" ISNULL(D.COD_CID10, 0) AS ""Código"", ")
                    End If
                    ' The description is read through a correlated subquery on D.COD_CID10 rather
                    ' than from the joined CID10 row. This keeps it valid next to GROUP BY
                    ' D.COD_CID10, since it depends only on the grouped column.
                    sSQL.Append(" ISNULL((SELECT DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição"", ")
                End If

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    ' COUNT(*) is the third column, which is what ORDER BY 3 DESC sorts on.
                    sSQL.Append(" COUNT(*) AS ""Valor""	")
                Else
                    'Relatorio 171 detalhado
                    sSQL.Append("  CASE D.DECISAO   ")
                    ' Decision codes not listed in this CASE, including NULL, are labelled
                    ' 'Decisão Não Definida' instead of being dropped.
                    sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    sSQL.Append("   E.NOME AS ""Equipe""  ")
                    sSQL.Append(" , ISNULL(IL.NOME, '') AS ""Local Incidente"" ")
                    ' TOP 1 keeps the subquery scalar when one neighbourhood is linked to several
                    ' regions through REGIOES_LOCAIS. An unlinked neighbourhood yields an empty
                    ' string.
                    sSQL.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    sSQL.Append("   ISNULL((SELECT  C.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    sSQL.Append("   ISNULL((SELECT  B.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    sSQL.Append("  TE.NOME AS ""Tipo Equipe"" ")
                    sSQL.Append(" , E.NOME AS ""Equipe""  ")
                    ' INFO_GPS is returned raw. The GPS column step after the fill works on this
                    ' column when the mode is DadosOrigem.
                    sSQL.Append(" , L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS")
                    sSQL.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If

                sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                ' Only the highest COD_DECISAO with TIPO_DECISAO = 2 is joined, so each patient
                ' contributes at most one row. For example, decisions 10 (type 2), 12 (type 2) and
                ' 15 (type 1) leave only 12. Patients with no type 2 decision drop out.
                sSQL.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")
                sSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    sSQL.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    sSQL.Append(" INNER JOIN CID10 WITH (NOLOCK) ON CID10.COD_CID10 = D.COD_CID10 ")
                End If
                ' Inner joins to CHAMADOS, and below to LOCAIS on the call's origin, exclude
                ' patients whose call or origin location is missing.
                sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                sSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem 	")
                sSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' The IS NULL branch keeps decisions with no incident place from the outer join.
                ' Without it, NULL <> 1 is not true and those rows would be filtered out.
                sSQL.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                ' Set only after the WHERE clause exists with its two base conditions, before the
                ' shared filter routine appends to the same builder.
                lBLPrimeiroCampoNaClausula = True

                ' Must run after the base WHERE and before GROUP BY/ORDER BY, because its output
                ' lands in the middle of the statement. It also receives the command that will
                ' execute the text.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, myCommand, lBLPrimeiroCampoNaClausula)


                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        ' Grouping by TS.COD_PAI matches both the ISNULL code column and the
                        ' subquery keyed on TS.COD_PAI. Types with no parent therefore fall into a
                        ' single row with code 0.
                        sSQL.Append(" GROUP BY TS.COD_PAI	")
                        sSQL.Append(" ORDER BY 3 DESC	")
                    End If
                Else
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        sSQL.Append(" GROUP BY D.COD_CID10	")
                        sSQL.Append(" ORDER BY 3 DESC	")
                    End If
                End If

                myCommand.CommandText = sSQL.ToString()
                myCommand.Connection = myConnection
                oDT = New DataTable
                Dim odaTable As New SqlDataAdapter(myCommand)
                ' The finished text is executed once here. Any error from building or filling is
                ' caught below rather than escaping directly.
                odaTable.Fill(oDT)
                odaTable.Dispose()

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then ConverteColunaInfoGPSParaLatLong(oDT, "Latitude", "Longitude")

            End Using
        Catch ex As Exception
            ' The error is stored instead of thrown so that ReleaseDBConnection still runs. It is
            ' raised afterwards with the original exception as inner exception.
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Runs on both success and failure of the load, because the catch above does not rethrow.
        DBControl.ReleaseDBConnection(myConnection)
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        ' On success this is the table filled inside the Using block. In Dados mode its columns
        ' are Código, Descrição and Valor.
        Return oDT
    End Function


    'Basicão; Causa externa
    '215      Resumo Gerencial-Qualificações; CAUSA EXTERNA (SRC_TIPO_SOCORRO_FILHO)
    Public Shared Function CarregaDTReport215(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim myConnection As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim lBLPrimeiroCampoNaClausula As Boolean = False
        Dim oDT As New DataTable

        Dim sEntidadeRelat As String = String.Empty

        Try
            myConnection = DBControl.GetDBConnection(Filtro.UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        Try
            Using myCommand As New SqlClient.SqlCommand

                sSQL = New StringBuilder()
                ' Ten times the connection timeout, so a 15 s connection timeout gives the command
                ' 150 s. This query can use the multi-level CID10 derived table built below.
                myCommand.CommandTimeout = myConnection.ConnectionTimeout * 10


                '<--- motivo, pois as decisões de regulação não trazem médicos, equipes e etc...
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    sSQL.Append(" SELECT   ")
                Else
                    'Relatorio 171 detalhado
                    sSQL.Append(" SELECT  TOP 1000000 ")
                    sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
                    sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
                    sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
                    sSQL.Append(" , P.NOME AS ""Paciente"" ")
                    sSQL.Append(" , P.IDADE as ""Idade"" ")
                    sSQL.Append(" , P.MESES as ""Meses"",  ")
                End If

                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    ' TipoSocorroFilho is tested for Nothing first. Both Nothing and False select
                    ' the parent level, and only an explicit True selects the child level.
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            sSQL.Append(" TS.COD_TS AS ""Código"",  ")
                        End If
                        ' At child level, the row's own type code and description are shown. The
                        ' ISNULL fallback covers a description subquery that finds nothing.
                        sSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS ""Descrição"", ")
                    Else
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            sSQL.Append(" ISNULL(TS.COD_PAI, 0) AS ""Código"", ")
                        End If
                        sSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS ""Descrição"", ")
                    End If
                Else
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            sSQL.Append(" CID.COD_CID10 AS ""Código"", ")
                        End If
                        sSQL.Append(" CID.DESCRICAO AS ""Descrição"", ")
                    Else
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            sSQL.Append(" CID.COD AS ""Código"", ")
                        End If
                        ' In detail mode the derived table is not used, so this is the decision's
                        ' own CID10 description at either level.
                        sSQL.Append(" CID.DESCRICAO AS ""Descrição"", ")
                    End If
                End If

                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                    sSQL.Append(" COUNT(*) AS ""Valor""	")
                Else
                    'Relatorio 171 detalhado
                    sSQL.Append("  CASE D.DECISAO   ")
                    sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
                    sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
                    sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
                    sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
                    sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
                    sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
                    sSQL.Append("  E.NOME AS ""Equipe""  ")
                    sSQL.Append(" , ISNULL(IL.NOME, '') AS ""Local Incidente"" ")
                    sSQL.Append(" , ISNULL((SELECT TOP 1 R.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                    sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
                    sSQL.Append("   ISNULL((SELECT  C.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
                    sSQL.Append("   ISNULL((SELECT  B.NOME ")
                    sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
                    sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
                    sSQL.Append("  L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
                    ' Gravity codes 1 to 6 map to labels, and any other value, including NULL,
                    ' becomes 'sem registro'.
                    sSQL.Append(" , CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
                    sSQL.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS ""Gravidade""  ")
                    sSQL.Append(" , ISNULL(HD.NOME, '') AS ""Destino"" ")
                    sSQL.Append(" , ISNULL(IL.NOME, '') AS ""Conduta"" ")
                End If

                sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
                sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                sSQL.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")
                sSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    sSQL.Append(" INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ")
                Else
                    ' The rolled-up derived table is used only for parent-level counting. Child
                    ' level and detail mode join CID10 directly under the same CID alias, so later
                    ' clauses can refer to CID either way.
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados And (Filtro.TipoSocorroFilho Is Nothing OrElse Not Filtro.TipoSocorroFilho) Then
                        sSQL.AppendLine(vbTab & "INNER JOIN (")
                        ' Maps each CID10 code to its top-level ancestor. Roots map to themselves,
                        ' children to their root parent, and grandchildren to their root
                        ' grandparent. For example, with X under Y and Y under root Z, X yields
                        ' (X, Z, Z's description).
                        sSQL.AppendLine(vbTab & vbTab & "SELECT COD_CID10, COD_CID10 AS COD, DESCRICAO FROM CID10 WITH (NOLOCK)")
                        sSQL.AppendLine(vbTab & vbTab & "WHERE COD_PAI IS NULL")
                        sSQL.AppendLine(vbTab & vbTab & "UNION")
                        sSQL.AppendLine(vbTab & vbTab & "SELECT FILHO.COD_CID10, PAI.COD_CID10 AS COD, PAI.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        sSQL.AppendLine(vbTab & vbTab & vbTab & "INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        sSQL.AppendLine(vbTab & vbTab & "WHERE PAI.COD_PAI IS NULL")
                        sSQL.AppendLine(vbTab & vbTab & "UNION")
                        sSQL.AppendLine(vbTab & vbTab & "SELECT FILHO.COD_CID10, AVO.COD_CID10 AS COD, AVO.DESCRICAO FROM CID10 FILHO  WITH (NOLOCK)")
                        sSQL.AppendLine(vbTab & vbTab & vbTab & "INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        sSQL.AppendLine(vbTab & vbTab & vbTab & "INNER JOIN CID10  AS AVO WITH (NOLOCK) ON PAI.COD_PAI = AVO.COD_CID10")
                        ' Only three levels are covered. A decision whose code sits deeper has no
                        ' row in CID and is dropped by the inner join.
                        sSQL.AppendLine(vbTab & vbTab & "WHERE AVO.COD_PAI IS NULL")
                        sSQL.AppendLine(vbTab & vbTab & ") AS CID ON CID.COD_CID10 = D.COD_CID10 ")
                    Else
                        sSQL.Append(" INNER JOIN CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ")
                    End If
                End If
                sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
                sSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")
                ' Destination joins are outer joins, so calls without a destination still appear.
                ' They are added only for DadosOrigem.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
                    sSQL.Append(" LEFT OUTER JOIN LOCAIS LD WITH (NOLOCK) ON LD.COD_LOCAL = CH.COD_DESTINO ")
                    sSQL.Append(" LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.cod_hospital")
                End If
                ' Same base conditions as CarregaDTReport214: call MOTIVO 0 or 1, and incident
                ' places whose TIPO_CONDUTA is not 1 or is absent.
                sSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                sSQL.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                lBLPrimeiroCampoNaClausula = True

                MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, myCommand, lBLPrimeiroCampoNaClausula)


                If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                    If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                        If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                            ' At child level, grouping by code and description allows the
                            ' description subquery on TS.COD_TS in the select list.
                            sSQL.Append(" GROUP BY TS.COD_TS, TS.DESCRICAO	")
                        Else
                            sSQL.Append(" GROUP BY TS.COD_PAI	")
                        End If
                        sSQL.Append(" ORDER BY 3 DESC	")
                    Else
                        ' Detail rows for the TIPOS_SOCORRO dimension are listed chronologically
                        ' by call start.
                        sSQL.Append(" ORDER BY CH.HORA_INICIO	")
                    End If
                Else
                    If Filtro.TipoSocorroFilho IsNot Nothing AndAlso Filtro.TipoSocorroFilho Then
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            ' Grouping by description as well as code lets CID.DESCRICAO appear in
                            ' the select list without an aggregate.
                            sSQL.Append(" GROUP BY CID.COD_CID10, CID.DESCRICAO ")
                            sSQL.Append(" ORDER BY 3 DESC ")
                        Else
                            sSQL.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    Else
                        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
                            ' Grouping on the rolled-up code counts all descendants together with
                            ' their root. For example, one decision on root Z and two on codes
                            ' under Z give a single row with Valor 3.
                            sSQL.Append(" GROUP BY CID.COD, CID.DESCRICAO ")
                            sSQL.Append(" ORDER BY 3 DESC ")
                        Else
                            sSQL.Append(" ORDER BY CH.HORA_INICIO	")
                        End If
                    End If
                End If

                myCommand.CommandText = sSQL.ToString()
                myCommand.Connection = myConnection
                oDT = New DataTable
                Dim odaTable As New SqlDataAdapter(myCommand)
                odaTable.Fill(oDT)
                odaTable.Dispose()

                ' Runs after the fill because it works on the filled table, passing the column
                ' names Latitude and Longitude.
                If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then ConverteColunaInfoGPSParaLatLong(oDT, "Latitude", "Longitude")

            End Using
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Same release-then-rethrow order as CarregaDTReport214, so the connection is returned
        ' even when the query fails.
        DBControl.ReleaseDBConnection(myConnection)
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oDT
    End Function


#End Region

End Class
