' Lists closed calls (SITUACAO = 5) with their patient, client, latest-decision details and
' billing data, and can restrict the result to calls that have invoice items.
' ConsultaChamadoFaturar builds the SELECT text in a StringBuilder. It prefixes every table with
' sDatabaseLink so the same text can run against the data warehouse. MontaFiltros then appends
' parameterized conditions to the same builder and command. When billed calls are requested,
' BuscaChamadosFaturados first reads call codes from ITENS_FATURAS on the production database, and
' VerificaChamados later keeps only result rows whose code is in that list. Opcoes owns the
' connection: InicializaConnection runs before ExecutaDataAdapter, and FinalizaConnection runs
' after it even when the query fails.
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO.Enumeradores
Imports TeldeRex

''' <summary>
''' Every member is Shared and the class keeps no state, so each call builds its own StringBuilder
''' and SqlCommand.
''' </summary>
Public Class DBConsultaChamadosFaturar

    ''' <summary>
    ''' The caller must pass a builder whose query defines aliases T, PC and C. Each filter field
    ''' that is set adds one condition. bWhere is ByRef so the first condition gets WHERE, each
    ''' later one gets AND, and the caller sees the final state. Parameter names are fixed, so
    ''' calling this twice on one command would add duplicate parameters.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaChamadoFaturar, _
                                      ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean, ByVal sDatabaseLink As String)
        ' A Nothing filter appends nothing and leaves bWhere unchanged.
        If Filtro IsNot Nothing Then
            If Filtro.TipoCliente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	T.COD_TIPO_CL = @TipoCliente ")
                oCmd.Parameters.AddWithValue("@TipoCliente", Filtro.TipoCliente.Value)
            End If
            ' In VB, Nothing = String.Empty is True, so both Nothing and empty strings skip the
            ' filter. The value goes to LIKE unchanged, so the caller must supply any wildcards.
            ' Without them LIKE behaves as an equality test.
            If Not Filtro.CodClienteChamado = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PC.COD_CLIENTE LIKE @CodClienteChamado ")
                oCmd.Parameters.AddWithValue("@CodClienteChamado", Filtro.CodClienteChamado)
            End If
            If Not Filtro.NomeCliente = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PC.NOME_CLIENTE LIKE @NomeCliente ")
                oCmd.Parameters.AddWithValue("@NomeCliente", Filtro.NomeCliente)
            End If
            If Not Filtro.NomePaciente = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PC.NOME LIKE @NomePaciente ")
                oCmd.Parameters.AddWithValue("@NomePaciente", Filtro.NomePaciente)
            End If
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            ' Both bounds are inclusive and independent. For example, giving only DataAberturaI
            ' leaves the range open at the top.
            If Filtro.DataAberturaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_INICIO >= @DataAberturaI ")
                oCmd.Parameters.AddWithValue("@DataAberturaI", Filtro.DataAberturaI.Value)
            End If
            If Filtro.DataAberturaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_INICIO <= @DataAberturaF ")
                oCmd.Parameters.AddWithValue("@DataAberturaF", Filtro.DataAberturaF.Value)
            End If
            ' Attendance dates filter on HORA_FIM, while opening dates filter on HORA_INICIO.
            If Filtro.DataAtendimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_FIM >= @DataAtendimentoI ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoI", Filtro.DataAtendimentoI.Value)
            End If
            If Filtro.DataAtendimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_FIM <= @DataAtendimentoF ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoF", Filtro.DataAtendimentoF.Value)
            End If
            If Filtro.MotivoChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.MOTIVO = @MotivoChamado ")
                oCmd.Parameters.AddWithValue("@MotivoChamado", Filtro.MotivoChamado.Value)
            End If
            If Not Filtro.NomeClienteEmPaciente = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Matches on the client name stored in any patient of the same client, unlike the
                ' NomeCliente filter, which matches PC.NOME_CLIENTE of the call's own patient row.
                sb.AppendFormat("	PC.COD_CLIENTE IN (SELECT PA.COD_CLIENTE FROM {0}PACIENTES PA WHERE PA.NOME_CLIENTE LIKE @NomeClienteEmPaciente) ", sDatabaseLink)
                oCmd.Parameters.AddWithValue("@NomeClienteEmPaciente", Filtro.NomeClienteEmPaciente)
            End If
            If Filtro.TipoSolicitante.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.COD_SOLICITANTE = @TipoSolicitante ")
                oCmd.Parameters.AddWithValue("@TipoSolicitante", Filtro.TipoSolicitante.Value)
            End If
            ' Applies only when the flag is True; Nothing and False both keep cancelled patients.
            ' It excludes patients with a SemDadosParaDecidir decision. It also excludes patients
            ' with a Cancelado decision whose local incident has the CancelaMissao conduct type.
            ' The enum values are inlined as integer literals, not parameters.
            If Filtro.DesconsiderarCancelados.HasValue AndAlso Filtro.DesconsiderarCancelados.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PC.COD_PACIENTE NOT IN ( ")
                sb.Append("SELECT D.COD_PACIENTE ")
                sb.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sb.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sb.AppendFormat("AND D.DECISAO = {0}) ", CInt(eDecisoes.SemDadosParaDecidir))
                ' The AND between the two NOT IN tests is written directly because a WHERE has
                ' already been emitted at this point.
                sb.Append(" AND ")
                sb.Append("	PC.COD_PACIENTE NOT IN ( ")
                sb.Append("SELECT D.COD_PACIENTE ")
                sb.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sb.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sb.AppendFormat("AND D.DECISAO = {0} ", CInt(eDecisoes.Cancelado))
                sb.Append("AND D.COD_INCIDENTE_LOCAL IN ( ")
                sb.Append(" SELECT IL.COD_INCIDENTE_LOCAL ")
                sb.AppendFormat("FROM {0}INCIDENTES_LOCAIS IL ", sDatabaseLink)
                sb.AppendFormat("WHERE IL.TIPO_CONDUTA = {0})) ", CInt(eIncidenteLocais.CancelaMissao))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same WHERE/AND scheme as MontaFiltros, but all four date filters apply to
    ''' ITF.DATAHORA. Opening and attendance ranges therefore narrow the same column. For example,
    ''' DataAberturaI of day 1 and DataAtendimentoI of day 5 together mean DATAHORA &gt;= day 5. All
    ''' other filter fields are ignored here.
    ''' </summary>
    Protected Shared Sub MontaFiltrosFaturas(ByVal Filtro As FiltroConsultaChamadoFaturar, _
                                             ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, _
                                             ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Filtro.DataAberturaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	ITF.DATAHORA >= @DataAberturaI ")
                oCmd.Parameters.AddWithValue("@DataAberturaI", Filtro.DataAberturaI.Value)
            End If
            If Filtro.DataAberturaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	ITF.DATAHORA <= @DataAberturaF ")
                oCmd.Parameters.AddWithValue("@DataAberturaF", Filtro.DataAberturaF.Value)
            End If
            If Filtro.DataAtendimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	ITF.DATAHORA >= @DataAtendimentoI ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoI", Filtro.DataAtendimentoI.Value)
            End If
            If Filtro.DataAtendimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	ITF.DATAHORA <= @DataAtendimentoF ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoF", Filtro.DataAtendimentoF.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always reads from the production database, whatever Opcoes.UseDB says, and outside the
    ''' Opcoes connection handling. It returns the distinct call codes that have invoice items in
    ''' the filtered date range, or an empty list when there are none.
    ''' </summary>
    Protected Shared Function BuscaChamadosFaturados(ByVal Filtro As FiltroConsultaChamadoFaturar) As List(Of Integer)
        Dim oReader As SqlDataReader = Nothing
        Dim ListaCodChamado As New List(Of Integer)
        ' Disposing the connection at End Using also closes the reader, on success or error.
        Using oConn As SqlConnection = DBControl.GetDBConnection(eDatabases.Producao), oCmd As New SqlCommand
            Dim sb As New StringBuilder
            sb.Append("SELECT DISTINCT ITF.COD_CHAMADO ")
            sb.Append(" FROM ITENS_FATURAS ITF ")
            ' A literal passed to a ByRef parameter goes through a temporary, so the WHERE state
            ' set inside is discarded, which is fine since the query ends here.
            MontaFiltrosFaturas(Filtro, sb, oCmd, False)
            oCmd.CommandText = sb.ToString
            oCmd.Connection = oConn
            oReader = oCmd.ExecuteReader
            Do While oReader.Read
                ' A NULL COD_CHAMADO becomes an empty string, and Integer.Parse throws
                ' FormatException on it.
                ListaCodChamado.Add(Integer.Parse(oReader("COD_CHAMADO").ToString))
            Loop
        End Using

        Return ListaCodChamado

    End Function

    ''' <summary>
    ''' Clone copies only the schema, so the result has the same columns and holds imported copies
    ''' of the matching rows. The input table is not modified. An empty list yields an empty table.
    ''' Contains is a linear search, so cost grows with rows times list size.
    ''' </summary>
    Protected Shared Function VerificaChamados(ByVal oDT As DataTable, ByVal ListaChamadosFaturados As List(Of Integer)) As DataTable
        Dim oDTRetorno As DataTable = oDT.Clone

        For Each oRow As DataRow In oDT.Rows
            If ListaChamadosFaturados.Contains(Integer.Parse(oRow("COD_CHAMADO").ToString)) Then
                oDTRetorno.ImportRow(oRow)
            End If
        Next

        Return oDTRetorno
    End Function

    ''' <summary>
    ''' Filtro must not be Nothing here, because Filtro.Faturado is read directly, even though
    ''' MontaFiltros itself tolerates Nothing. A MaxReg of 0 or below means no TOP clause.
    ''' </summary>
    Public Shared Function ConsultaChamadoFaturar(ByVal Filtro As FiltroConsultaChamadoFaturar, ByVal Opcoes As BOConsultaChamadosFaturar.BOOpcoesChamadosFaturar, _
                                                  Optional ByVal MaxReg As Integer = 0) As DataTable


        Dim oEX As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim sSQL As StringBuilder
        Dim oDT As New DataTable

        Dim ListaCodChamadoFiltroFaturados As List(Of Integer) = Nothing

        ' This lookup runs before InicializaConnection and outside the Try. Its errors reach the
        ' caller unwrapped, and FinalizaConnection is not called for them.
        If Filtro.Faturado.HasValue AndAlso Filtro.Faturado.Value Then
            ListaCodChamadoFiltroFaturados = BuscaChamadosFaturados(Filtro)
        End If

        Opcoes.InicializaConnection(ML.Valor("TabConsultaChamadoFaturarSingular"), eGenero.Masculino)

        Try

            ' For the data warehouse the prefix is the UserDW database name plus ".dbo.", giving
            ' three-part table names. Otherwise it is empty and tables resolve in the connection's
            ' own database. IIf evaluates both arms, so String.Format and DBControl.UserDW run in
            ' either case.
            Dim sDatabaseLink As String = CStr(IIf(Opcoes.UseDB = eDatabases.DataWarehouse, String.Format("{0}.dbo.", DBControl.UserDW), String.Empty))

            Using oCmd As New SqlCommand
                sSQL = New StringBuilder   'Clear
                sSQL.Append("SELECT	")


                ' TOP limits rows before VerificaChamados filters them in memory. For example,
                ' with MaxReg 100 and only 30 of those 100 calls billed, 30 rows come back even if
                ' more billed calls exist beyond the first 100.
                If MaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If

                sSQL.Append(" ISNULL(S.NOME, '') AS TIPO_SOLICITANTE, ")
                sSQL.Append(" T.NOME AS TIPO_CLIENTE, ")
                sSQL.Append(" PC.COD_CLIENTE, ")
                sSQL.Append(" ISNULL(PC.NOME_CLIENTE, '') AS NOME_CLIENTE, ")
                sSQL.Append(" PC.NOME AS PACIENTE, ")
                sSQL.Append(" C.COD_CHAMADO, ")
                sSQL.Append(" C.HORA_INICIO, ")
                sSQL.Append(" C.HORA_FIM, ")
                ' If the local has no hospital, 'HOSPITAL ' + NULL is NULL and the inner ISNULL
                ' turns it into ''. The outer ISNULL covers the case where no local row matches. A
                ' scalar subquery that returns more than one row makes SQL Server raise an error.
                sSQL.AppendFormat(" ISNULL((SELECT ISNULL('HOSPITAL ' + HO.NOME, '') FROM {0}HOSPITAIS HO WITH (NOLOCK) ", sDatabaseLink)
                sSQL.AppendFormat("LEFT OUTER JOIN {0}LOCAIS LO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL ", sDatabaseLink)
                sSQL.Append("WHERE LO.COD_LOCAL = C.COD_ORIGEM), '') AS ORIGEM, ")
                sSQL.AppendFormat(" ISNULL((SELECT ISNULL('HOSPITAL ' + HD.NOME, '') FROM {0}HOSPITAIS HD WITH (NOLOCK) ", sDatabaseLink)
                sSQL.AppendFormat("LEFT OUTER JOIN {0}LOCAIS LD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL ", sDatabaseLink)
                sSQL.Append("WHERE LD.COD_LOCAL = C.COD_DESTINO), '') AS DESTINO, ")
                ' TOP 1 has no ORDER BY, so when a patient has several decisions with DECISAO = 1,
                ' which team type appears is not determined.
                sSQL.AppendFormat(" ISNULL((SELECT TOP 1 TE.NOME FROM {0}DECISOES D WITH (NOLOCK) ", sDatabaseLink)
                sSQL.AppendFormat("INNER JOIN {0}EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ", sDatabaseLink)
                sSQL.AppendFormat("INNER JOIN {0}TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ", sDatabaseLink)
                sSQL.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE AND D.DECISAO = 1), '') AS TIPO_EQUIPE, ")
                sSQL.Append(" CASE ")
                ' MOTIVO 0 or 1 shows a diagnosis description, MOTIVO 2 shows a transport motive,
                ' and any other value shows ''.
                sSQL.Append(" WHEN C.MOTIVO = 0 OR C.MOTIVO = 1 THEN ")

                ' ****************************************************************************************************
                ' Verifica Controle, se cliente controla por C.I.D, usamos C.I.D. para exibir o CRM
                ' ****************************************************************************************************        
                If Filtro.UsaCID.GetValueOrDefault() Then
                    ' GetValueOrDefault sends a Nothing UsaCID to the other branch. This branch
                    ' takes the CID description of the patient's decision with the highest
                    ' COD_DECISAO among those with TIPO_DECISAO = 2.
                    sSQL.Append("  (SELECT CID.DESCRICAO ")
                    sSQL.AppendFormat("   FROM {0}DECISOES D WITH (NOLOCK) ", sDatabaseLink)
                    sSQL.AppendFormat("        INNER JOIN {0}CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ", sDatabaseLink)
                    sSQL.AppendFormat("   WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE AND X.TIPO_DECISAO = 2)) ", sDatabaseLink)
                Else
                    ' ****************************************************************************************************
                    ' Neste ponto, se não for controlado por CID, usamos a coluna COD_TS da DECISOES
                    ' ****************************************************************************************************
                    sSQL.Append("  (SELECT TSPAI.DESCRICAO ")
                    ' The parent type is joined with LEFT OUTER JOIN and the subquery has no
                    ' ISNULL, so a socorro type without a parent gives NULL in MOTIVO_ATENDIMENTO
                    ' rather than ''.
                    sSQL.AppendFormat("   FROM {0}DECISOES D WITH (NOLOCK) ", sDatabaseLink)
                    sSQL.AppendFormat("        INNER JOIN {0}TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ", sDatabaseLink)
                    sSQL.AppendFormat("        LEFT OUTER JOIN {0}TIPOS_SOCORRO TSPAI WITH (NOLOCK) ON TSPAI.COD_TS = TS.COD_PAI ", sDatabaseLink)
                    sSQL.AppendFormat("   WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE AND X.TIPO_DECISAO = 2)) ", sDatabaseLink)
                End If
                sSQL.Append(" WHEN C.MOTIVO = 2 THEN ")
                ' Unlike the MOTIVO 0/1 branch, this one uses the patient's latest decision of any
                ' TIPO_DECISAO.
                sSQL.AppendFormat("  (ISNULL((SELECT ISNULL(MT.NOME , '') FROM {0}MOTIVOS_TRANSPORTE MT INNER JOIN {0}DECISOES D ON D.COD_MOTIVO_TRANSPORTE = MT.COD_MOTRAN WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE)),'')) ", sDatabaseLink)
                sSQL.Append(" ELSE '' ")
                sSQL.Append(" END AS MOTIVO_ATENDIMENTO, ")
                sSQL.Append(" CASE ")
                ' TOP 1 ordered by COD_DECISAO DESC picks the patient's latest decision, just as
                ' MAX does above. MOTIVO 2 shows its transport type; any other value shows its
                ' socorro type. A patient with no decision gets NULL.
                sSQL.Append(" WHEN C.MOTIVO = 2 THEN ")
                sSQL.Append("(SELECT ISNULL(TT.NOME, '') ")
                sSQL.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sSQL.AppendFormat("LEFT OUTER JOIN {0}TIPOS_TRANSPORTE TT WITH (NOLOCK) ON TT.COD_TPTRAN = D.COD_TPTRAN ", sDatabaseLink)
                sSQL.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sSQL.AppendFormat(" AND D.COD_DECISAO = (SELECT TOP 1 D1.COD_DECISAO FROM {0}DECISOES D1 WITH (NOLOCK) WHERE D1.COD_PACIENTE = PC.COD_PACIENTE ORDER BY D1.COD_DECISAO DESC)) ", sDatabaseLink)
                sSQL.Append(" ELSE ")
                sSQL.Append("(SELECT ISNULL(TS.DESCRICAO, '') ")
                sSQL.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sSQL.AppendFormat("LEFT OUTER JOIN {0}TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ", sDatabaseLink)
                sSQL.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sSQL.AppendFormat(" AND D.COD_DECISAO = (SELECT TOP 1 D1.COD_DECISAO FROM {0}DECISOES D1 WITH (NOLOCK) WHERE D1.COD_PACIENTE = PC.COD_PACIENTE ORDER BY D1.COD_DECISAO DESC)) ", sDatabaseLink)
                sSQL.Append(" END AS TIPO_ATENDIMENTO, ")
                ' The DECISAO value of the patient's latest decision, or NULL if the patient has
                ' none.
                sSQL.Append("(SELECT D.DECISAO ")
                sSQL.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sSQL.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sSQL.AppendFormat(" AND D.COD_DECISAO = (SELECT TOP 1 D1.COD_DECISAO FROM {0}DECISOES D1 WITH (NOLOCK) WHERE D1.COD_PACIENTE = PC.COD_PACIENTE ORDER BY COD_DECISAO DESC)) AS DECISAO, ", sDatabaseLink)
                ' The name source depends on the latest decision's TIPO_DECISAO: 1 reads
                ' INCIDENTES and 2 reads INCIDENTES_LOCAIS. Any other type has no ELSE, so the
                ' result is NULL.
                sSQL.Append("(SELECT ")
                sSQL.Append("CASE ")
                sSQL.Append("WHEN D.TIPO_DECISAO = 1 THEN ")
                sSQL.AppendFormat("     (SELECT ISNULL(I.NOME, '') FROM {0}INCIDENTES I WHERE I.COD_INCIDENTE = D.COD_INCIDENTE) ", sDatabaseLink)
                sSQL.Append("WHEN D.TIPO_DECISAO = 2 THEN ")
                sSQL.AppendFormat("     (SELECT ISNULL(IL.NOME, '') FROM {0}INCIDENTES_LOCAIS IL WHERE IL.COD_INCIDENTE_LOCAL = D.COD_INCIDENTE_LOCAL) ", sDatabaseLink)
                sSQL.Append("END ")
                sSQL.AppendFormat("FROM {0}DECISOES D ", sDatabaseLink)
                sSQL.Append("WHERE D.COD_PACIENTE = PC.COD_PACIENTE ")
                sSQL.AppendFormat(" AND D.COD_DECISAO = (SELECT TOP 1 D1.COD_DECISAO FROM {0}DECISOES D1 WITH (NOLOCK) WHERE D1.COD_PACIENTE = PC.COD_PACIENTE ORDER BY COD_DECISAO DESC)) AS INCIDENTE, ", sDatabaseLink)
                sSQL.AppendFormat(" (SELECT L.RETORNAR FROM {0}LOCAIS L WHERE L.COD_LOCAL = C.COD_ORIGEM) AS RETORNAR, ", sDatabaseLink)
                ' FA comes from a LEFT OUTER JOIN, so these columns are NULL for calls without a
                ' FATURAMENTO row. A call with several FATURAMENTO rows appears once per row.
                sSQL.Append(" FA.NR_SOLICITACAO, ")
                sSQL.AppendFormat(" ISNULL((SELECT TP.NOME FROM {0}TIPOS_ORCAMENTO TP WHERE TP.COD_ORCAMENTO = FA.COD_ORCAMENTO), '') AS TIPO_ORCAMENTO, ", sDatabaseLink)
                sSQL.AppendFormat(" ISNULL((SELECT FP.NOME FROM {0}FORMAS_PAGAMENTO FP WHERE FP.COD_FP = FA.COD_FP ), '') AS FORMA_PAGAMENTO, ", sDatabaseLink)
                sSQL.Append(" FA.VALOR_ORCADO, ")
                sSQL.Append(" FA.VALOR_PAGO_ATO, ")
                sSQL.Append(" FA.NR_RECIBO ")
                ' Each extra column starts with a comma because NR_RECIBO was appended without a
                ' trailing one. The line breaks from AppendLine are harmless whitespace in SQL.
                If Opcoes.ExibirResponsavel Then
                    sSQL.AppendLine(",FA.NOME_RESP_PGTO ")
                    sSQL.AppendLine(",FA.CPF_RESP ")
                    sSQL.AppendLine(",FA.CNPJ_RESP ")
                    sSQL.AppendLine(",FA.IE_RESP ")
                    sSQL.AppendLine(",FA.END_RESP ")
                    sSQL.AppendLine(",FA.CIDADE_RESP ")
                    sSQL.AppendLine(",FA.UF_RESP ")
                    sSQL.AppendLine(",FA.CONTATO_RESP ")
                    sSQL.AppendLine(",FA.EMAIL_RESP ")
                    sSQL.AppendLine(",FA.TELEFONE_RESP ")
                End If
                ' The INNER JOIN with PACIENTES gives one row per patient and drops calls with no
                ' patient. The INNER JOIN with TIPOS_CLIENTES drops patients whose TIPO_CLIENTE
                ' has no match.
                sSQL.AppendFormat(" FROM {0}CHAMADOS C WITH (NOLOCK) ", sDatabaseLink)
                sSQL.AppendFormat("      INNER JOIN {0}PACIENTES PC WITH (NOLOCK) ON C.COD_CHAMADO = PC.COD_CHAMADO ", sDatabaseLink)
                sSQL.AppendFormat(" 	   LEFT OUTER JOIN {0}FATURAMENTO FA (NOLOCK) ON FA.COD_CHAMADO = C.COD_CHAMADO ", sDatabaseLink)
                sSQL.AppendFormat("      INNER JOIN {0}TIPOS_CLIENTES T WITH (NOLOCK) ON PC.TIPO_CLIENTE = T.COD_TIPO_CL ", sDatabaseLink)
                sSQL.AppendFormat(" 	   LEFT OUTER JOIN {0}SOLICITANTES S (NOLOCK) ON S.COD_SOLICITANTE = C.COD_SOLICITANTE ", sDatabaseLink)
                ' This fixed condition opens the WHERE clause, which is why bWhere is set to True
                ' and every filter from MontaFiltros is joined with AND.
                sSQL.Append(" WHERE C.SITUACAO = 5 ")

                bWhere = True

                MontaFiltros(Filtro, sSQL, oCmd, bWhere, sDatabaseLink)

                ' Orders by the sixth select-list column, C.COD_CHAMADO, so a TOP query keeps the
                ' lowest call codes. Adding or removing a column before it changes the sort key.
                sSQL.Append("ORDER BY 6 ")

                ' The parameters added by MontaFiltros travel on oCmd, and the SQL text is passed
                ' separately for Opcoes to run.
                oDT = Opcoes.ExecutaDataAdapter(oCmd, sSQL.ToString)

                ' Replaces the result with the in-memory subset whose call codes had invoice
                ' items.
                If Filtro.Faturado.HasValue AndAlso Filtro.Faturado.Value Then
                    oDT = VerificaChamados(oDT, ListaCodChamadoFiltroFaturados)
                End If

            End Using
        Catch ex As Exception
            ' The exception is converted and kept, not thrown here, so that FinalizaConnection
            ' runs before it is rethrown below.
            oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oEX IsNot Nothing Then
            Throw oEX
        End If

        ' On success this is the query result, possibly empty, and with the billed-only filter
        ' applied when requested.
        Return oDT

    End Function

End Class
