' Builds and runs three SQL Server queries over patients, their decisions and calls with
' CHAMADOS.MOTIVO = 2, each returning a DataTable for one reportlet (411, 412, 413). Each function
' follows the same sequence: get a connection from DBControl, build the SQL text in a
' StringBuilder, let MontaFiltrosSAPHReports append the report filters to that same builder and
' command, add grouping or ordering, fill the table through a SqlDataAdapter, release the
' connection and only then rethrow any stored error. Filtro.TipoDadosConsulta chooses between an
' aggregated form (Código, Descrição and a Valor count per group, largest first) and a detail form
' with one row per decision plus descriptive columns. Report 411 groups by local incident, 412 by
' transport type and 413 by transport reason.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DBReports

#Region "Relatorios SAPH"

#Region "Proprias do SAPH"

#Region "Decisoes"

  ''' <summary>
  ''' DATATABLE COM A DESCRIÇÃO REPORTLET 411    
  ''' </summary>
  ''' <param name="Filtro">Objeto de Filtros do Relatorio</param>
  ''' <returns></returns>
  Shared Function CarregaDTReport411(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
    ' Report 411 counts or lists decisions that carry a local incident whose TIPO_CONDUTA is 1,
    ' grouping the counts by that incident.
    Dim DBConex As System.Data.SqlClient.SqlConnection = Nothing
    Dim sSQL As System.Text.StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim bTemFiltro As Boolean = False
    Dim DT As New DataTable

    Try
      ' If the connection cannot be obtained, the localized connection error is thrown at once;
      ' DBConex is still Nothing on this path, so the method leaves before the release call
      ' further down.
      DBConex = DBControl.GetDBConnection(Filtro.UseDB)
    Catch objException As Exception
      Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    'Monta o comando para Carga do ReportLet
    Try

      Using cmd As New System.Data.SqlClient.SqlCommand
        sSQL = New System.Text.StringBuilder
        ' The command reuses the connection's timeout value, in seconds, as its execution timeout.
        cmd.CommandTimeout = DBConex.ConnectionTimeout

        ' Dados mode returns one row per incident: code, name and the row count under the alias
        ' Valor, which the ORDER BY 3 appended later sorts on.
        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          sSQL.Append(" SELECT IL.COD_INCIDENTE_LOCAL AS ""Código"", IL.NOME AS ""Descrição"", ")
          sSQL.Append(" COUNT(*) AS ""Valor"" ")
        Else
          ' Detail mode caps the result at one million rows, which are ordered later by call start
          ' time.
          sSQL.Append(" SELECT TOP 1000000  ")
          ' Style 103 renders the date as dd/mm/yyyy; style 14 renders hh:mi:ss:mmm and varchar(5)
          ' keeps only hh:mi, so a start of 14:05:33:120 is shown as 14:05.
          sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
          sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
          sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
          sSQL.Append(" P.NOME AS ""Paciente"",  ")
          sSQL.Append(" P.IDADE as ""Idade"",  ")
          sSQL.Append(" P.MESES as ""Meses"",  ")
          sSQL.Append(" D.GRAVIDADE as ""Gravidade"",  ")
          ' Turns the numeric decision code into a label; codes 1 to 11 and 21 to 24 are mapped,
          ' and any other value, NULL included, falls to 'Decisão Não Definida'.
          sSQL.Append("  CASE D.DECISAO   ")
          sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
          sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
          sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
          sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
          sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
          sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
          sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
          ' These are per-row scalar subqueries: the left join yields 'Não registrado' when the
          ' location has no hospital, but when no LOCAIS row matches the call's origin or
          ' destination the column comes back NULL.
          sSQL.Append("  (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"",  ")
          sSQL.Append("  (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
          sSQL.Append("  (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"", ")
          'REGIAO DO LOCAL 
          sSQL.Append("   ISNULL((SELECT TOP 1 R.NOME ")
          ' TOP 1 keeps the region subquery scalar when the origin neighbourhood is linked to
          ' several regions through REGIOES_LOCAIS; ISNULL turns a missing region into an empty
          ' string.
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
          sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
          'CIDADE DO LOCAL ATENDIDO
          sSQL.Append("   ISNULL((SELECT  C.NOME ")
          ' Region, city and neighbourhood are all read through L, which is joined on the call's
          ' origin, so they describe where the call came from.
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
          'BAIRRO DO LOCAL ATENDIDO	
          sSQL.Append("   ISNULL((SELECT  B.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
          sSQL.Append("  ISNULL(IL.NOME, '') AS ""Descrição""  ")
        End If
        ' Both SELECT forms share this FROM/WHERE body; the inner join to LOCAIS on the origin
        ' drops calls whose origin has no location row.
        sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
        sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN  ")
        ' A decision is kept only when its own code appears among that patient's decisions with
        ' TIPO_DECISAO 2; the IS NOT NULL test reads the outer row D, so decisions without a local
        ' incident are excluded.
        sSQL.Append("         (SELECT COD_DECISAO  FROM DECISOES WITH (NOLOCK) WHERE COD_PACIENTE = P.COD_PACIENTE AND TIPO_DECISAO = 2 AND D.COD_INCIDENTE_LOCAL IS NOT NULL) ")
        sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
        sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL WITH (NOLOCK) ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL ")
        sSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem   	")
        sSQL.Append(" WHERE (CH.MOTIVO = 2) ")
        ' Testing IL in the WHERE clause discards rows for which the left join found no incident,
        ' so only incidents with TIPO_CONDUTA 1 reach the count.
        sSQL.Append(" AND IL.TIPO_CONDUTA = 1 ")
        ' The WHERE clause is already open when the filter builder runs, so the flag is passed as
        ' True; the filters must be appended here, before the GROUP BY and ORDER BY that SQL
        ' requires to come after them.
        bTemFiltro = True
        MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, cmd, bTemFiltro)

        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          ' ORDER BY 3 refers to Valor, the third selected column, so the most frequent incident
          ' comes first.
          sSQL.Append(" GROUP BY IL.COD_INCIDENTE_LOCAL, IL.NOME 	")
          sSQL.Append("  ORDER BY 3 DESC	")
        Else
          sSQL.Append("  ORDER BY CH.HORA_INICIO ")
        End If
        cmd.CommandText = sSQL.ToString
        cmd.Connection = DBConex
        DT = New DataTable
        ' Fill opens the connection if it is closed and returns it to its earlier state
        ' afterwards.
        Dim dpt As New SqlDataAdapter(cmd)
        dpt.Fill(DT)
        dpt.Dispose()

      End Using
    Catch objException As Exception
      ' The error is stored instead of thrown so that the connection release below runs on both
      ' success and failure.
      oErro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    DBControl.ReleaseDBConnection(DBConex)

    ' The stored error is raised only after the connection has been released; its inner exception
    ' holds the original database failure.
    If oErro IsNot Nothing Then
      Throw oErro
    End If

    Return DT

  End Function

  ''' <summary>
  ''' DATATABLE COM A DESCRIÇÃO REPORTLET 412    
  ''' </summary>
  ''' <param name="Filtro">Objeto de Filtros do Relatorio</param>
  ''' <returns></returns>
  Shared Function CarregaDTReport412(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
    ' Report 412 covers decisions with DECISAO 1 for patients that have no decision of
    ' TIPO_DECISAO 2 with DECISAO 9, counting or listing them by transport type.
    Dim DBConex As System.Data.SqlClient.SqlConnection = Nothing
    Dim sSQL As System.Text.StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim bTemFiltro As Boolean = False
    Dim DT As New DataTable

    Try
      DBConex = DBControl.GetDBConnection(Filtro.UseDB)
    Catch objException As Exception
      Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    'Monta o comando para Carga do ReportLet
    Try

      Using cmd As New System.Data.SqlClient.SqlCommand
        sSQL = New System.Text.StringBuilder
        cmd.CommandTimeout = DBConex.ConnectionTimeout

        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          ' Decisions without a transport type end up in one group whose Código is NULL and whose
          ' Descrição is 'Não Registrado', because GROUP BY puts all NULL codes together.
          sSQL.Append(" SELECT  TT.COD_TPTRAN AS ""Código"",  ISNULL( (TT.NOME ), 'Não Registrado') AS ""Descrição"",  ")
          sSQL.Append(" COUNT(*) AS ""Valor"" ")

        Else
          sSQL.Append(" SELECT TOP 1000000  ")
          sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
          sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
          sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
          sSQL.Append(" P.NOME AS ""Paciente"",  ")
          sSQL.Append(" P.IDADE as ""Idade"",  ")
          sSQL.Append(" P.MESES as ""Meses"",  ")
          sSQL.Append(" D.GRAVIDADE as ""Gravidade"",  ")
          sSQL.Append("  CASE D.DECISAO   ")
          sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
          sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
          sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
          sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
          sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
          sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
          sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
          '	REGIAO DO LOCAL 
          sSQL.Append("  ISNULL((SELECT TOP 1 R.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
          sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
          'CIDADE DO LOCAL ATENDIDO
          sSQL.Append("  ISNULL((SELECT  C.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
          'BAIRRO DO LOCAL ATENDIDO	
          sSQL.Append("  ISNULL((SELECT  B.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
          sSQL.Append("  (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
          sSQL.Append("  (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
          sSQL.Append("  (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"", ")
          ' The last detail column is the transport type, with the same 'Não Registrado' fallback
          ' as the aggregated form.
          sSQL.Append("  ISNULL(TT.NOME, 'Não Registrado') AS ""Tipo Transporte"" ")
        End If
        sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
        ' The correlated NOT IN drops a patient completely once any of their decisions has
        ' TIPO_DECISAO 2 and DECISAO 9; for example, a patient with decisions (2, 9) and (1, 1)
        ' yields no rows at all.
        sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT IN  ")
        sSQL.Append("         (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")
        sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
        ' Both transport joins are outer joins, so decisions without transport data stay in the
        ' result.
        sSQL.Append(" LEFT OUTER JOIN TIPOS_TRANSPORTE TT WITH (NOLOCK) ON TT.COD_TPTRAN = D.COD_TPTRAN  ")
        sSQL.Append(" LEFT OUTER JOIN MOTIVOS_TRANSPORTE MT WITH (NOLOCK) ON MT.COD_MOTRAN  = D.COD_MOTIVO_TRANSPORTE  ")
        sSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem  	")
        sSQL.Append(" WHERE (CH.MOTIVO = 2) ")
        ' Of the patients that remain, only decisions with DECISAO 1 are counted or listed.
        sSQL.Append(" AND D.DECISAO = 1 ")
        bTemFiltro = True
        MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, cmd, bTemFiltro)

        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          ' Grouping by both code and name matches the selected columns; ORDER BY 3 again sorts by
          ' the Valor count, largest first.
          sSQL.Append(" GROUP BY TT.COD_TPTRAN, TT.NOME 	")
          sSQL.Append("  ORDER BY 3 DESC	")
        Else
          sSQL.Append(" ORDER BY CH.HORA_INICIO ")
        End If
        cmd.CommandText = sSQL.ToString
        cmd.Connection = DBConex
        DT = New DataTable
        Dim dpt As New SqlDataAdapter(cmd)
        dpt.Fill(DT)
        dpt.Dispose()

      End Using
    Catch objException As Exception
      oErro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    ' The release runs after the command has been disposed by the Using block, whether or not the
    ' fill succeeded.
    DBControl.ReleaseDBConnection(DBConex)

    If oErro IsNot Nothing Then
      Throw oErro
    End If

    Return DT

  End Function

  ''' <summary>
  ''' DATATABLE COM A DESCRIÇÃO REPORTLET 413    
  ''' </summary>
  ''' <param name="Filtro">Objeto de Filtros do Relatorio</param>
  ''' <returns></returns>
  Shared Function CarregaDTReport413(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As System.Data.DataTable
    ' Report 413 uses the same FROM and WHERE as report 412 but counts or lists by transport
    ' reason.
    Dim DBConex As System.Data.SqlClient.SqlConnection = Nothing
    Dim sSQL As System.Text.StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim bTemFiltro As Boolean = False
    Dim DT As New DataTable

    Try
      DBConex = DBControl.GetDBConnection(Filtro.UseDB)
    Catch objException As Exception
      Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    'Monta o comando para Carga do ReportLet
    Try

      Using cmd As New System.Data.SqlClient.SqlCommand
        sSQL = New System.Text.StringBuilder
        cmd.CommandTimeout = DBConex.ConnectionTimeout

        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          ' Unlike report 412, a missing reason shows Código 0 instead of NULL; the GROUP BY on
          ' MT.COD_MOTRAN still gathers all unmatched rows into that single group.
          sSQL.Append(" SELECT ISNULL(MT.COD_MOTRAN, 0) AS ""Código"",   ISNULL(MT.NOME, 'Não Registrado') AS ""Descrição"",   ")
          sSQL.Append(" COUNT(*) AS ""Valor"" ")
        Else
          sSQL.Append(" SELECT TOP 1000000  ")
          sSQL.Append(" convert(varchar,ch.HORA_INICIO,103) as ""Data Início"" ")
          sSQL.Append(" , convert(varchar(5),ch.HORA_INICIO,14) as ""Hora Início"" ")
          sSQL.Append(" , CH.COD_CHAMADO AS ""Chamado"",  ")
          sSQL.Append(" P.NOME AS ""Paciente"",  ")
          sSQL.Append(" P.IDADE as ""Idade"",  ")
          sSQL.Append(" P.MESES as ""Meses"",  ")
          sSQL.Append(" D.GRAVIDADE as ""Gravidade"",  ")
          sSQL.Append("  CASE D.DECISAO   ")
          sSQL.Append("  WHEN 1 THEN 'Intervenção Necessária e Possível'       WHEN 2  THEN 'Intervenção Necessária e Sem Meios'    ")
          sSQL.Append("  WHEN 3 THEN 'Intervenção Não Pertinente'			   WHEN 4  THEN 'Sem Dados Para Decidir'        WHEN 5  THEN 'Não Atribuída'    ")
          sSQL.Append("  WHEN 6 THEN 'Remoção Necessária e Possível'           WHEN 7   THEN 'Remoção Não Necessária'       WHEN 8  THEN 'APH Não Realizado'   ")
          sSQL.Append("  WHEN 9 THEN 'Cancelado'                               WHEN 10 THEN 'Mantido em Regulação'          WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
          sSQL.Append("  WHEN 21 THEN 'SEG DEC: Intervenção Necessária e Possível' WHEN 22 THEN 'SEG DEC: Intervenção Necessária e Sem Meios'     ")
          sSQL.Append("  WHEN 23 THEN 'SEG DEC: Intervenção Não Pertinente'        WHEN 24 THEN 'SEG: Sem Dados Para Decidir'    ")
          sSQL.Append("  ELSE 'Decisão Não Definida'    END AS ""Descrição Decisão"",  ")
          '	REGIAO DO LOCAL 
          sSQL.Append("  ISNULL((SELECT TOP 1 R.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
          sSQL.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Região Origem"", ")
          'CIDADE DO LOCAL ATENDIDO
          sSQL.Append("  ISNULL((SELECT  C.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Cidade"", ")
          'BAIRRO DO LOCAL ATENDIDO	
          sSQL.Append("  ISNULL((SELECT  B.NOME ")
          sSQL.Append("         FROM BAIRROS B WITH (NOLOCK) ")
          sSQL.Append("         WHERE B.COD_BAIRRO = L.COD_BAIRRO) , '') AS ""Bairro"", ")
          sSQL.Append("  (SELECT ISNULL(HO.NOME, 'Não registrado') FROM LOCAIS LO WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = CH.COD_ORIGEM) AS ""Hospital Origem"", ")
          sSQL.Append("  (SELECT ISNULL(HD.NOME, 'Não registrado') FROM LOCAIS LD WITH (NOLOCK) LEFT OUTER JOIN HOSPITAIS HD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = CH.COD_DESTINO) AS ""Hospital Destino"", ")
          sSQL.Append("  (SELECT E.NOME FROM EQUIPES E WHERE E.COD_EQUIPE = D.COD_EQUIPE) AS ""Equipe"", ")
          ' The last detail column is the transport reason, shown as 'Não Registrado' when the
          ' decision has none.
          sSQL.Append("  ISNULL(MT.NOME, 'Não Registrado') AS ""Motivo"" ")
        End If
        sSQL.Append(" FROM PACIENTES P WITH (NOLOCK) ")
        sSQL.Append(" INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_PACIENTE NOT IN  ")
        ' The exclusion is the same as in report 412: any patient with a decision of TIPO_DECISAO
        ' 2 and DECISAO 9 is left out entirely.
        sSQL.Append("         (SELECT COD_PACIENTE FROM DECISOES WITH (NOLOCK) WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE) ")
        sSQL.Append(" INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO ")
        sSQL.Append(" LEFT OUTER JOIN TIPOS_TRANSPORTE TT WITH (NOLOCK) ON TT.COD_TPTRAN = D.COD_TPTRAN  ")
        sSQL.Append(" LEFT OUTER JOIN MOTIVOS_TRANSPORTE MT WITH (NOLOCK) ON MT.COD_MOTRAN  = D.COD_MOTIVO_TRANSPORTE  ")
        sSQL.Append(" INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_LOCAL = ch.cod_origem  	")
        sSQL.Append(" WHERE (CH.MOTIVO = 2) ")
        sSQL.Append(" AND D.DECISAO = 1 ")
        bTemFiltro = True
        ' Filters are appended after the fixed DECISAO = 1 condition and before grouping, matching
        ' the other two reports.
        MontaFiltrosSAPHReports(Filtro, oRelatorio, sSQL, cmd, bTemFiltro)
        If Filtro.TipoDadosConsulta = eTipoDadosConsultaSaphReports.Dados Then
          ' The grouping uses the raw MT.COD_MOTRAN, not the ISNULL form, so the selected code 0
          ' stands for the NULL group and does not merge with any real reason coded 0 under a
          ' separate name.
          sSQL.Append(" GROUP BY MT.COD_MOTRAN, MT.NOME 	")
          sSQL.Append("  ORDER BY 3 DESC	")
        Else
          sSQL.Append(" ORDER BY CH.HORA_INICIO ")
        End If
        cmd.CommandText = sSQL.ToString
        cmd.Connection = DBConex
        DT = New DataTable
        Dim dpt As New SqlDataAdapter(cmd)
        dpt.Fill(DT)
        dpt.Dispose()

      End Using
    Catch objException As Exception
      oErro = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabDECISOESSingular")), objException)
    End Try

    ' The connection is released before any stored error is rethrown, keeping the same order as
    ' the other two reports.
    DBControl.ReleaseDBConnection(DBConex)

    If oErro IsNot Nothing Then
      Throw oErro
    End If

    Return DT

  End Function

#End Region

#End Region


#End Region

End Class
