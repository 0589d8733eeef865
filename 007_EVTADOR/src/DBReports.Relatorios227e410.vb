' Builds report DataTables by assembling T-SQL text, letting MontaFiltrosSAPHReports add the
' caller's filters, and filling a DataTable through a SqlDataAdapter. CarregaDTReport227 covers
' calls with MOTIVO 0 or 1 and uses each patient's latest type 2 decision. CarregaDTReport410
' covers MOTIVO 2 calls and runs two queries into one table: the patient's first type 1 decision,
' then every later type 1 decision. In both, the Dados mode returns Código/Descrição/Valor count
' rows and any other mode returns one row per decision. In both, a load failure is held until the
' connection is released, then thrown.
Partial Public Class DBReports

#Region "CarregaDTReport227"

   ''' <summary>
   ''' Builds the rescue-call report (MOTIVO 0 or 1) from each patient's latest type 2 decision.
   ''' TipoDadosConsulta Dados gives counts per client type or per client. Any other value gives a
   ''' detailed list.
   ''' </summary>
   Public Shared Function CarregaDTReport227(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

      Dim DBConn As SqlClient.SqlConnection = Nothing
      Dim sSQL As System.Text.StringBuilder
      Dim ReportException As ApplicationException = Nothing
      Dim dtReport As New DataTable

      '################################################################################
      'ABRE CONEXAO COM DataWareHouse
      '################################################################################
      Try
         DBConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
      Catch ex As Exception
         Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
      End Try

      '################################################################################
      'CARREGA A DataTable COM OS MOTIVO 
      '################################################################################
      Try
         Using DBcmd As New SqlClient.SqlCommand
            sSQL = New System.Text.StringBuilder
            ' The command waits as long as the connection's timeout allows, so long report queries
            ' are not cut off by the shorter command default.
            DBcmd.CommandTimeout = DBConn.ConnectionTimeout
            ' Dados mode opens an outer SELECT over a derived table X, which is closed after the
            ' filters. X yields CODIGO and Valor, and the outer level turns CODIGO into a readable
            ' Descrição.
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" SELECT  CODIGO as ""Código"", ")
               ' A client type code above zero switches the count from per client type to per
               ' individual client (P.COD_CLIENTE).
               If Filtro.TipoClienteCod.HasValue AndAlso Filtro.TipoClienteCod.Value > 0 Then
                  sSQL.Append(" NOME_CLIENTE AS ""Descrição"", ")
                  sSQL.Append(" ""Valor"" FROM (")
                  ' The client name comes from any one patient row with the same client code,
                  ' because TOP 1 has no ORDER BY.
                  sSQL.Append(" SELECT  ISNULL(P.COD_CLIENTE, 0) as CODIGO,  (SELECT TOP 1 P2.NOME_CLIENTE FROM PACIENTES P2 WHERE P2.COD_CLIENTE = P.COD_CLIENTE) AS NOME_CLIENTE,  ")
               Else
                  ' Patients with no client type group under NULL, and ISNULL turns that into
                  ' CODIGO 0, which lands in the 'sem registro' branch. For example, three such
                  ' patients give the row 0, 'sem registro', 3.
                  sSQL.Append(" CASE WHEN CODIGO is not null and CODIGO > 0 THEN (select Nome from TIPOS_CLIENTES WITH (NOLOCK) where COD_TIPO_CL = CODIGO)  ")
                  sSQL.Append(" ELSE 'sem registro' END AS ""Descrição"", ")
                  sSQL.Append(" ""Valor"" FROM (")
                  sSQL.Append(" SELECT  ISNULL(TC.COD_TIPO_CL, 0) as CODIGO, ")
               End If
               sSQL.Append(" COUNT(*) AS Valor	")
            Else
               'Lista de beneficiários
               sSQL.Append(" SELECT  TOP 1000000 ")
               ' Style 103 gives dd/mm/yyyy. Style 14 on the next line gives hh:mi:ss:mmm, which
               ' varchar(5) cuts to hh:mi, so 14:07:33:120 shows as 14:07.
               sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
               sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
               sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"" ")
               ' A coded requester shows as 'name - free text'. Without one, NULL + ' - ' is NULL,
               ' ISNULL gives '', and only CH.SOLICITANTE remains.
               sSQL.Append(" , ISNULL((SELECT NOME FROM SOLICITANTES WHERE COD_SOLICITANTE = CH.COD_SOLICITANTE)+' - ','') + ISNULL(CH.SOLICITANTE, '') AS Solicitante ")
               sSQL.Append(" , case CH.MOTIVO when 0 then 'Socorro' when 1 then 'Socorro Múltiplo' when 2 then 'Transporte' 	when 3 then 'Outros Eventos' end as 'Motivo' ")
               sSQL.Append(" , P.COD_CLIENTE as ""Cod Daldaren"" ")
               sSQL.Append(" , TC.NOME AS ""Tipo Cliente"" ")
               sSQL.Append(" , case ")
               ' The client name is shown only when the client type has PJ = 1. Other types get an
               ' empty Cliente.
               sSQL.Append("   when TC.PJ = 1 then P.NOME_CLIENTE ")
               sSQL.Append("   else '' end as Cliente ")
               sSQL.Append(" , P.NOME AS ""Paciente""  ")
               sSQL.Append(" , P.IDADE as ""Idade"" ")
               sSQL.Append(" , P.MESES as ""Meses"" ")
               sSQL.Append(" , CH.TELEFONE as ""Telefone"" ")
               sSQL.Append(" , CH.endereco AS ""Endereço"" ")

               ' The report setting picks one column: either the rescue-type description or the
               ' CID10 code and description. Both fall back to 'Não Registrado'.
               If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then
                  ' Shows the parent's description followed by the decision's rescue type, as
                  ' 'parent/type', or the type alone when it has no parent. When the decision has
                  ' no type, it falls back to 'Não Registrado'.
                  sSQL.Append(" , ISNULL((SELECT ISNULL(TS.DESCRICAO+'/', '')+TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WITH (NOLOCK) LEFT OUTER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = TS1.COD_PAI WHERE TS1.COD_TS = D.COD_TS), 'Não Registrado') AS ""Descrição Tipo Socorro""  ")
               Else
                  sSQL.Append(" , ISNULL((SELECT CODIGO+'/'+DESCRICAO FROM CID10 WITH (NOLOCK) WHERE CID10.COD_CID10 = D.COD_CID10), 'Não Registrado') AS ""Descrição CID"" ")
               End If
               ' The numeric severity and decision codes become Portuguese labels, and codes
               ' outside the lists get the ELSE text.
               sSQL.Append(" , CASE D.GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Media' WHEN 4 THEN 'Severa'  ")
               sSQL.Append("      WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE 'sem registro' END AS ""Descrição""  ")
               sSQL.Append(" , CASE D.DECISAO   ")
               sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível' " &
                  "      WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
               sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir' " &
                  "       WHEN 5  THEN 'Não Atribuída'    ")
               sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'  " &
                     "     WHEN 8  THEN 'APH Não Realizado'   ")
               sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'      " &
                     "    WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
               sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
               sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
               sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão""  ")
               sSQL.Append(" , E.NOME AS ""Equipe""  ")
               sSQL.Append(" , TE.NOME AS ""Tipo de Equipe""  ")
               ' A neighbourhood can map to several regions through REGIOES_LOCAIS. TOP 1 keeps
               ' one, and with no ORDER BY which one is not fixed. A call with no origin
               ' neighbourhood gets ''.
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
               ' INFO_GPS is returned raw. It is split into Latitude and Longitude after the fill
               ' in DadosOrigem mode.
               sSQL.Append("   L.ENDERECO AS ""Logradouro"", L.NUMERAL AS ""Numeral"", L.REFERENCIA AS ""Referencia"", L.INFO_GPS ")
            End If
            sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
            ' These joins are LEFT OUTER, but the WHERE conditions below test CH and D columns, so
            ' rows without a call or a decision are still removed.
            sSQL.Append(" LEFT OUTER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE") 'Decisões no E-SOCORRO
            sSQL.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
            sSQL.Append(" LEFT OUTER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
            sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
            sSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC WITH (NOLOCK) ON TC.COD_TIPO_CL = P.TIPO_CLIENTE ")
            sSQL.Append(" LEFT OUTER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ")
            sSQL.Append(" LEFT OUTER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem ")
            ' Only MOTIVO 0 and 1 calls are kept.
            sSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1)  ")
            ' The IS NULL branch keeps decisions with no incident-local row. Without it,
            ' IL.TIPO_CONDUTA <> 1 would be unknown for NULL and those rows would be dropped.
            sSQL.Append(" AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
            ' Keeps only the patient's highest-coded type 2 decision. For decisions 5 (type 1), 8
            ' (type 2) and 12 (type 2), only 12 survives. A patient with no type 2 decision
            ' compares against NULL and is excluded.
            sSQL.Append(" AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 ) ")

            ' Whatever this appends lands between the WHERE conditions above and the GROUP
            ' BY/ORDER BY below, so it must stay right here.
            MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, DBcmd, True)

            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               If Filtro.TipoClienteCod.HasValue AndAlso Filtro.TipoClienteCod.Value > 0 Then
                  ' Closes derived table X. The grouping key must match the CODIGO chosen in the
                  ' SELECT branch above.
                  sSQL.Append(" GROUP BY P.COD_CLIENTE) AS X ")
               Else
                  sSQL.Append(" GROUP BY TC.COD_TIPO_CL) AS X ")
               End If
               ' Column 3 is the count, so the largest groups come first.
               sSQL.Append(" ORDER BY 3 DESC ")
            Else
               sSQL.Append(" ORDER BY CH.HORA_INICIO	")
            End If

            '###############################################################
            'CARREGA A DATATABLE
            '###############################################################
            DBcmd.CommandText = sSQL.ToString
            ' The connection is attached only after the SQL text and the filters are complete.
            DBcmd.Connection = DBConn

            dtReport = New DataTable
            Dim odtAdapter As New SqlClient.SqlDataAdapter(DBcmd)
            odtAdapter.Fill(dtReport)
            odtAdapter.Dispose()

            ' Only DadosOrigem rows are converted, turning the INFO_GPS column into Latitude and
            ' Longitude columns.
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.DadosOrigem Then
               ConverteColunaInfoGPSParaLatLong(dtReport, "Latitude", "Longitude")
            End If

         End Using
      Catch ex As Exception
         ' The error is held, not thrown, so the connection release below still runs. A failure to
         ' open the connection was already thrown before this point.
         ReportException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
      End Try

      ' Returns the connection to DBControl on both the success path and the failure path.
      DBControl.ReleaseDBConnection(DBConn)

      If Not ReportException Is Nothing Then
         Throw ReportException
      End If

      Return dtReport

   End Function

#End Region

#Region "CarregaDTReport410"
   ''' <summary>
   ''' Builds the MOTIVO 2 decision report from two queries filled into the same DataTable. The
   ''' first query takes each patient's first type 1 decision, and the second takes every later type
   ''' 1 decision. Both keep only DECISAO 1 to 4. In Dados mode each query gives counts per decision
   ''' code. In any other mode each gives one row per decision, with hospitals, team and origin
   ''' location. Later type 1 decisions carry a 'SEG DEC:' label so the two sets can be told apart.
   ''' </summary>
   Public Shared Function CarregaDTReport410(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

      Dim DBConn As SqlClient.SqlConnection = Nothing
      Dim sSQL As System.Text.StringBuilder
      Dim ReportException As ApplicationException = Nothing
      Dim EhNecessarioPmtoDecisao As Boolean = False
      Dim dtReport As New DataTable
      Dim sComplemento As String = String.Empty
      '################################################################################
      'ABRE CONEXAO COM DataWareHouse
      '################################################################################
      Try
         ' Unlike report 227, the database is chosen by the filter (Filtro.UseDB) rather than
         ' fixed to the DataWarehouse.
         DBConn = DBControl.GetDBConnection(Filtro.UseDB)
      Catch ex As Exception
         Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
      End Try

      '#####################################################################
      'BUSCA AS DECISOES DO PACIENTE NAS DISPOSIÇÕES DA EQUIPE
      '#####################################################################
      Try
         Using DBcmd As New SqlClient.SqlCommand
            sSQL = New System.Text.StringBuilder
            DBcmd.CommandTimeout = DBConn.ConnectionTimeout
            ' In Dados mode the decision code is the grouping key. The CASE label and COUNT(*)
            ' follow, giving Código, Descrição and Valor.
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" SELECT D.DECISAO AS ""Código"", ")
            Else
               sSQL.Append(" SELECT TOP 1000000   ")
               sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
               sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
               sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
               sSQL.Append(" P.NOME AS ""Paciente"",  ")
               sSQL.Append(" P.IDADE as ""Idade"",  ")
               sSQL.Append(" P.MESES as ""Meses"",  ")
               ' Severity is returned as its raw number here, not as the label used by report 227.
               sSQL.Append(" D.GRAVIDADE as ""Gravidade"",  ")
            End If
            sSQL.Append(" Case D.DECISAO ")
            sSQL.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
            sSQL.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
            sSQL.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
            sSQL.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
            sSQL.Append(" WHEN 5  THEN 'Não Atribuída' ")
            sSQL.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
            sSQL.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
            sSQL.Append(" WHEN 8  THEN 'APH Não Realizado' ")
            sSQL.Append(" WHEN 9  THEN 'Cancelado' ")
            sSQL.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
            sSQL.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
            sSQL.Append(" ELSE 'Decisão Não Definida' ")
            sSQL.Append(" END AS ""Descrição"", ")
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" COUNT(*) AS ""Valor"" ")
            Else
               ' If the call's origin location exists but has no hospital, 'Não registrado' is
               ' shown. If there is no matching LOCAIS row at all, the subquery returns NULL.
               sSQL.Append(" (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
               sSQL.Append(" (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
               sSQL.Append(" E.NOME AS ""Equipe"", ")
               ' TOP 1 keeps a single region when the neighbourhood belongs to several. With no
               ' ORDER BY, which region is kept is not fixed.
               sSQL.Append(" ISNULL((SELECT TOP 1 R.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) 	")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
               sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
               sSQL.Append(" ISNULL((SELECT  C.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Cidade"", ")
               sSQL.Append(" ISNULL((SELECT  B.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Bairro"" ")
            End If
            sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
            ' MIN(COD_DECISAO) picks the patient's first type 1 decision. For type 1 decisions 10,
            ' 15 and 20, this query keeps 10 and the second query keeps 15 and 20. Patients with
            ' no type 1 decision drop out through the INNER JOIN.
            sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE ")
            sSQL.Append(" AND TIPO_DECISAO = 1) ")

            sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")

            ' The team join is optional here, so a first decision with no team still counts. The
            ' second query requires a team.
            sSQL.Append(" LEFT OUTER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
            ' Only MOTIVO 2 calls, with decision codes 1 to 4, are kept.
            sSQL.Append(" WHERE (CH.MOTIVO = 2) ")
            sSQL.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")
            EhNecessarioPmtoDecisao = True
            ' Both queries pass True, so the filter builder is told that a decision alias D is
            ' present.
            MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, DBcmd, EhNecessarioPmtoDecisao)
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" GROUP BY D.DECISAO ")
               ' Column 3 is the count, so larger counts come first. The order applies within this
               ' first block only.
               sSQL.Append("  ORDER BY 3 DESC	")
            Else
               sSQL.Append("  ORDER BY CH.HORA_INICIO ")
            End If

            '###############################################################
            'CARREGA A DATATABLE COM AS DECISOES
            '###############################################################
            DBcmd.CommandText = sSQL.ToString
            DBcmd.Connection = DBConn

            ' The table is created here only. The second query fills the same instance.
            dtReport = New DataTable
            Dim odtAdapter As New SqlClient.SqlDataAdapter(DBcmd)
            odtAdapter.Fill(dtReport)
            odtAdapter.Dispose()

         End Using
      Catch ex As Exception
         ' The held error does not stop the second query, which still runs on the same connection.
         ReportException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
      End Try

      '#####################################################################
      'BUSCA AS DECISOES FINAIS APOS AS DISPOSICOES DE EQUIPE
      '#####################################################################
      Try
         Using DBcmd As New SqlClient.SqlCommand
            sSQL = New System.Text.StringBuilder
            DBcmd.CommandTimeout = DBConn.ConnectionTimeout
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" SELECT D.DECISAO AS ""Código"", ")
            Else
               sSQL.Append(" SELECT TOP 1000000   ")
               sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
               sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
               sSQL.Append(" , CH.COD_CHAMADO as ""Chamado"", ")
               sSQL.Append(" P.NOME as ""Paciente"", ")
               sSQL.Append(" P.IDADE as ""Idade"", ")
               sSQL.Append(" P.MESES as ""Meses"", ")
               sSQL.Append(" D.GRAVIDADE as ""Gravidade"",  ")
            End If
            sSQL.Append(" Case D.DECISAO ")
            sSQL.Append(" WHEN 5  THEN 'Não Atribuída'  ")
            sSQL.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
            sSQL.Append(" WHEN 7  THEN 'Remoção Não Necessária'   ")
            sSQL.Append(" WHEN 8  THEN 'APH Não Realizado' ")
            sSQL.Append(" WHEN 9  THEN 'Cancelado' ")
            sSQL.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
            sSQL.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
            ' Codes 1 to 4 carry the 'SEG DEC:' prefix so Dados rows stay distinct from the first
            ' query's. For example, code 1 gives (1, 'Intervenção Necessária e Possível', 5) from
            ' the first query and (1, 'SEG DEC: Intervenção Necessária e Possível', 2) from this
            ' one.
            sSQL.Append(" WHEN 1  THEN 'SEG DEC: Intervenção Necessária e Possível'  ")
            sSQL.Append(" WHEN 2  THEN 'SEG DEC: Intervenção Necessária e Sem Meios' ")
            sSQL.Append(" WHEN 3  THEN 'SEG DEC: Intervenção Não Pertinente'  ")
            sSQL.Append(" WHEN 4  THEN 'SEG DEC: Sem Dados Para Decidir'  ")
            sSQL.Append(" ELSE 'Decisão Não Definida'  ")
            sSQL.Append(" END AS ""Descrição"", ")
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" COUNT(*) AS Valor ")
            Else
               sSQL.Append(" (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
               sSQL.Append(" (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
               sSQL.Append(" E.NOME AS ""Equipe"", ")
               sSQL.Append(" ISNULL((SELECT TOP 1 R.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) 	")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
               sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Região Origem"", ")
               sSQL.Append(" ISNULL((SELECT  C.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Cidade"", ")
               sSQL.Append(" ISNULL((SELECT  B.NOME ")
               sSQL.Append("         FROM LOCAIS L WITH (NOLOCK) ")
               sSQL.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
               sSQL.Append("         WHERE L.COD_LOCAL = CH.COD_ORIGEM) , '') AS ""Bairro"" ")
            End If
            sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
            ' Takes every type 1 decision of the patient except the first. A patient with a single
            ' type 1 decision adds no rows here.
            sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.TIPO_DECISAO = 1 ")
            sSQL.Append(" AND D.COD_DECISAO <> (SELECT MIN(COD_DECISAO)  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 1) ")

            sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  ")
            ' The INNER JOIN drops later decisions that have no team.
            sSQL.Append(" INNER JOIN EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE  ")
            sSQL.Append(" WHERE (CH.MOTIVO = 2) ")
            sSQL.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4) ")
            EhNecessarioPmtoDecisao = True
            MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, DBcmd, EhNecessarioPmtoDecisao)
            ' The columns match the first query's in each mode, so both result sets share one
            ' column layout in the table.
            If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
               sSQL.Append(" GROUP BY D.DECISAO 	")
               sSQL.Append("  ORDER BY 3 DESC	")
            Else
               sSQL.Append("  ORDER BY CH.HORA_INICIO ")
            End If

            '###############################################################
            'CARREGA A DATATABLE; DECISAO FINAL
            '###############################################################
            DBcmd.CommandText = sSQL.ToString
            DBcmd.Connection = DBConn

            Dim odtAdapter As New SqlClient.SqlDataAdapter(DBcmd)
            ' Fills the table already loaded by the first query. The DataAdapter maps columns by
            ' name and appends these rows after the first block, so there is no single ordering
            ' across the table.
            odtAdapter.Fill(dtReport)
            odtAdapter.Dispose()

         End Using
      Catch ex As Exception
         ' If both queries fail, this exception replaces the first one, and only this one is
         ' thrown.
         ReportException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), ex)
      End Try

      ' Releases the connection only after both queries have run, whatever their outcome.
      DBControl.ReleaseDBConnection(DBConn)

      If Not ReportException Is Nothing Then
         Throw ReportException
      End If

      ' When only the first query failed, the exception above is thrown and this table is not
      ' returned.
      Return dtReport

   End Function
#End Region

End Class
