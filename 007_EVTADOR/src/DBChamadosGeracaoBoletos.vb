' Loads chamado billing rows for boleto generation through a parameterized SQL query and returns
' them as BOChamadosGeracaoBoletos objects. Consulta drives the flow: SqlSelect supplies the base
' text, a TOP clause is inserted when a limit is given, and MontaFiltros appends conditions and
' their parameters to the same command. An ORDER BY is then added, the reader runs, and CarregaDR
' fills one object per row. The connection is released before any load error is rethrown.
Imports System.Text

Public Class DBChamadosGeracaoBoletos

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamadosGeracaoBoletos, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Return

        'CPF RESPONSAVEL
        If Not String.IsNullOrWhiteSpace(Filtro.CPFResponsavel) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append(vbTab & "F.CPF_RESP = @NomePaciente ")
            oCmd.Parameters.AddWithValue("@NomePaciente", Filtro.CPFResponsavel)
        End If

        'CODIGO DO CHAMADO
        If Filtro.CodChamado.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append(vbTab & "C.COD_CHAMADO = @CodChamado ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If

        'DATA DE ABERTURA
        If Filtro.DataAberturaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "C.HORA_INICIO >= @DataAberturaI ")
            oCmd.Parameters.AddWithValue("@DataAberturaI", Filtro.DataAberturaI.Value)
        End If

        If Filtro.DataAberturaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "C.HORA_INICIO <= @DataAberturaF ")
            oCmd.Parameters.AddWithValue("@DataAberturaF", Filtro.DataAberturaF.Value)
        End If

        'DATA DE ATENDIMENTO
        If Filtro.DataAtendimentoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append(vbTab & "C.HORA_FIM >= @DataAtendimentoI ")
            oCmd.Parameters.AddWithValue("@DataAtendimentoI", Filtro.DataAtendimentoI.Value)
        End If

        If Filtro.DataAtendimentoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append(vbTab & "C.HORA_FIM <= @DataAtendimentoF ")
            oCmd.Parameters.AddWithValue("@DataAtendimentoF", Filtro.DataAtendimentoF.Value)
        End If

        'BOLETO
        If Filtro.BoletoGerado.GetValueOrDefault(False) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append(vbTab & "F.NR_SOLICITACAO = @BoletoGerado ")
            oCmd.Parameters.AddWithValue("@BoletoGerado", "Boleto Gerado")
        End If
    End Sub

    ''' <summary>
    ''' Columns are read by name, so each name must match a column or alias produced by SqlSelect.
    ''' DBNull becomes 0 for the code, Nothing for the start time and paid value, and an empty
    ''' string for the text fields.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChamadosGeracaoBoletos)

        If Not (oDR("COD_CHAMADO") Is DBNull.Value) Then
            obj.Chamado_Cod_Chamado = oDR("COD_CHAMADO")
        Else
            obj.Chamado_Cod_Chamado = 0
        End If

        If Not (oDR("NR_SOLICITACAO") Is DBNull.Value) Then
            obj.Faturamento_NumeroSolicitacao = oDR("NR_SOLICITACAO")
        Else
            obj.Faturamento_NumeroSolicitacao = String.Empty
        End If

        If Not (oDR("TIPO_CLIENTE") Is DBNull.Value) Then
            obj.Paciente_Tipo_Cliente = oDR("TIPO_CLIENTE")
        Else
            obj.Paciente_Tipo_Cliente = String.Empty
        End If

        If Not (oDR("HORA_INICIO") Is DBNull.Value) Then
            obj.Chamado_Hora_Inicio = oDR("HORA_INICIO")
        Else
            obj.Chamado_Hora_Inicio = Nothing
        End If

        If Not (oDR("NOME") Is DBNull.Value) Then
            obj.Paciente_NomePaciente = oDR("NOME")
        Else
            obj.Paciente_NomePaciente = String.Empty
        End If

        If Not (oDR("NOME_RESP_PGTO") Is DBNull.Value) Then
            obj.Faturamento_NomeResPgto = oDR("NOME_RESP_PGTO")
        Else
            obj.Faturamento_NomeResPgto = String.Empty
        End If

        If Not (oDR("CPF_RESP") Is DBNull.Value) Then
            obj.Faturamento_CpfResp = oDR("CPF_RESP")
        Else
            obj.Faturamento_CpfResp = String.Empty
        End If

        If Not (oDR("END_RESP") Is DBNull.Value) Then
            obj.Faturamento_EndResp = oDR("END_RESP")
        Else
            obj.Faturamento_EndResp = String.Empty
        End If

        If Not (oDR("CIDADE_RESP") Is DBNull.Value) Then
            obj.Faturamento_CidadeResp = oDR("CIDADE_RESP")
        Else
            obj.Faturamento_CidadeResp = String.Empty
        End If

        If Not (oDR("UF_RESP") Is DBNull.Value) Then
            obj.Faturamento_UfResp = oDR("UF_RESP")
        Else
            obj.Faturamento_UfResp = String.Empty
        End If

        If Not (oDR("EMAIL_RESP") Is DBNull.Value) Then
            obj.Faturamento_Email_Resp = oDR("EMAIL_RESP")
        Else
            obj.Faturamento_Email_Resp = String.Empty
        End If

        If Not (oDR("CONTATO_RESP") Is DBNull.Value) Then
            obj.Faturamento_ContatoResp = oDR("CONTATO_RESP")
        Else
            obj.Faturamento_ContatoResp = String.Empty
        End If

        If Not (oDR("IE_RESP") Is DBNull.Value) Then
            obj.Faturamento_IeResp = oDR("IE_RESP")
        Else
            obj.Faturamento_IeResp = String.Empty
        End If

        If Not (oDR("TELEFONE_RESP") Is DBNull.Value) Then
            obj.Faturamento_Telefone_Resp = oDR("TELEFONE_RESP")
        Else
            obj.Faturamento_Telefone_Resp = String.Empty
        End If

        If Not (oDR("VALOR_PAGO_ATO") Is DBNull.Value) Then
            obj.Faturamento_ValorPagoAto = oDR("VALOR_PAGO_ATO")
        Else
            obj.Faturamento_ValorPagoAto = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The text starts with "SELECT", which Consulta relies on when it inserts TOP. It carries no
    ''' WHERE, so MontaFiltros can append one.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT ")
        sb.AppendLine(" F.NR_SOLICITACAO ")
        ' With the left join, a patient type that has no TIPOS_CLIENTES match falls back to the
        ' raw code stored in PACIENTES. The column therefore holds either a name or a code.
        sb.AppendLine(" ,ISNULL(TC.NOME, P.TIPO_CLIENTE) AS TIPO_CLIENTE ")
        sb.AppendLine(" ,C.COD_CHAMADO ")
        sb.AppendLine(" ,C.HORA_INICIO ")
        sb.AppendLine(" ,P.NOME ")
        sb.AppendLine(" ,F.NOME_RESP_PGTO ")
        sb.AppendLine(" ,F.CPF_RESP ")
        sb.AppendLine(" ,F.END_RESP ")
        sb.AppendLine(" ,F.CIDADE_RESP ")
        sb.AppendLine(" ,F.UF_RESP ")
        sb.AppendLine(" ,F.EMAIL_RESP ")
        sb.AppendLine(" ,F.CONTATO_RESP ")
        sb.AppendLine(" ,F.IE_RESP ")
        sb.AppendLine(" ,F.TELEFONE_RESP ")
        sb.AppendLine(" ,F.VALOR_PAGO_ATO ")
        sb.AppendLine("FROM CHAMADOS C")
        ' The inner joins drop chamados that lack a PACIENTES or FATURAMENTO row. A chamado with
        ' several matching rows yields one row for each combination.
        sb.AppendLine(vbTab & "INNER JOIN PACIENTES P" & vbTab & vbTab & "ON P.COD_CHAMADO = C.COD_CHAMADO ")
        sb.AppendLine(vbTab & "INNER JOIN FATURAMENTO F" & vbTab & "ON F.COD_CHAMADO = C.COD_CHAMADO ")
        sb.AppendLine(vbTab & "LEFT OUTER JOIN TIPOS_CLIENTES TC" & vbTab & "ON P.TIPO_CLIENTE = TC.COD_TIPO_CL ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' nMaxReg of 0 or less means no row limit. Results come back as a typed array, and a query
    ''' with no rows gives an empty array.
    ''' </summary>
    Public Shared Function Consulta(Filtro As FiltroChamadosGeracaoBoletos, _
                                    Optional nMaxReg As Int32 = 0, _
                                    Optional database As eDatabases = eDatabases.Producao) _
                                        As BOChamadosGeracaoBoletos()
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim mArray As New ArrayList
        Dim obj As BOChamadosGeracaoBoletos

        ' A connection failure is wrapped and thrown at once, because no connection exists yet to
        ' release.
        Try
            oCn = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException("Chamados Geração Boletos: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            Dim oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
            Try
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' This runs before filters are appended, so only the single SELECT of the base
                    ' text is rewritten. For example, nMaxReg 50 gives "SELECT TOP 50".
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                ' Rows are sorted by chamado code, then patient name. This keeps rows of the same
                ' chamado together.
                sSQL.Append(" ORDER BY C.COD_CHAMADO, P.NOME ")
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oCn
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    obj = New BOChamadosGeracaoBoletos
                    CarregaDR(oDR, obj)
                    mArray.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' The error is stored rather than thrown so the connection release below still runs.
            ' The open reader is closed first.
            DBControl.FechaDataReader(oDR)
            oExc = New ApplicationException("Erro durante a carga do array de Chamados Geração Boletos. ", ex)
        End Try

        DBControl.ReleaseDBConnection(oCn)
        If Not oExc Is Nothing Then
            Throw oExc
        End If
        Return mArray.ToArray(GetType(BOChamadosGeracaoBoletos))
    End Function

End Class
