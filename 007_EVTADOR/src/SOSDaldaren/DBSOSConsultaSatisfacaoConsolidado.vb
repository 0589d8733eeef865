' Aggregates the satisfaction answers of closed SOS calls into one
' BOSOSConsultaSatisfacaoConsolidado per question, holding how many answered items had each value
' from 1 to 5. Consulta builds the query from SqlSelect, an optional TOP, MontaFiltros and a GROUP
' BY appended last, then maps each grouped row with CarregaDR. The FROM always inner joins
' responses and their items, so only calls with at least one answered item contribute to the
' counts.
Imports System.Data.SqlClient
Imports EVTADOR.Coordenação

Namespace SOSDaldaren
Public Class DBSOSConsultaSatisfacaoConsolidado

#Region "Consulta DataReader"

    ''' <summary>
    ''' Produces one element per question group, so maxReg limits the number of questions returned,
    ''' not the number of answers. Errors follow the same pattern as the other queries: connection
    ''' failures are thrown at once, load failures after the release.
    ''' </summary>
    Public Shared Function Consulta(ByVal filtro As FiltroSOSConsultaPesquisaSatisfacao, Optional ByVal maxReg? As Integer = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of BOSOSConsultaSatisfacaoConsolidado)
        Dim oConn As SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim excCarga As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' True because SqlSelect's text ends inside WHERE, so each filter is added with AND.
        Dim bWhere As Boolean = True

        Dim lista As New List(Of BOSOSConsultaSatisfacaoConsolidado)
        Dim obj As BOSOSConsultaSatisfacaoConsolidado

        Try
            oConn = DBControl.GetDBConnection(useDB)
        Catch ex As Exception
            Throw New ApplicationException("SOSConsultaPesquisaSatisfacao: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            Using oCmd As New SqlCommand
                ' Monta o comando SQL do SELECT
                sql = New Text.StringBuilder
                sql.Append(SqlSelect(filtro))

                ' Se informar o máximo de registros
                If maxReg.HasValue Then
                    ' Every SELECT in the base text gets the TOP, including the EXISTS subquery.
                    ' The filters and GROUP BY come later and are not affected.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", maxReg.Value.ToString))
                End If

                ' Monta filtro por parâmetros
                MontaFiltros(filtro, sql, oCmd, bWhere)
                ' Must come after MontaFiltros, because the conditions have to precede GROUP BY in
                ' the text. It must also name the only non-aggregated column SqlSelect returns.
                sql.Append(" GROUP BY I.COD_SATISFACAO_QUESTAO ")

                ' Finalize o sql statement
                oCmd.CommandText = sql.ToString

                oCmd.Connection = oConn
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    obj = New BOSOSConsultaSatisfacaoConsolidado

                    CarregaDR(oDR, obj)

                    lista.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            Try
                If oDR IsNot Nothing Then
                    oDR.Close()
                    oDR = Nothing
                End If
            Catch
            End Try
            ' Held until the connection has been released below.
            excCarga = New ApplicationException("SOSConsultaPesquisaSatisfacao: Erro durante a carga da pesquisa. ", ex)
        End Try

        ' release connection 
        DBControl.ReleaseDBConnection(oConn)

        ' se houve erro, dispara execption
        If excCarga IsNot Nothing Then Throw excCarga

        Return lista
    End Function

    ''' <summary>
    ''' A call code excludes only Inicio, Fim and Motivo. SemAvaliacao and the item filters are
    ''' still evaluated when a call code is given.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroSOSConsultaPesquisaSatisfacao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then

            If Filtro.CodChamado.HasValue Then
                ' esse filtro é único
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	C.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            Else
                If Filtro.Inicio.HasValue Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    ' Half-open range: Inicio inclusive, Fim exclusive.
                    sb.Append("	C.HORA_INICIO >= @Inicio ")
                    oCmd.Parameters.AddWithValue("@Inicio", Filtro.Inicio.Value)
                End If

                If Filtro.Fim.HasValue Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("	C.HORA_INICIO < @Fim ")
                    oCmd.Parameters.AddWithValue("@Fim", Filtro.Fim.Value)
                End If

                If Filtro.Motivo.HasValue Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("	C.MOTIVO = @Motivo ")
                    oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo.Value)
                End If
            End If

            ' SemAvaliacao and the item filters exclude each other. When SemAvaliacao is set,
            ' CodSatisfacaoQuestao and Avaliacao are ignored.
            If Filtro.SemAvaliacao Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	NOT EXISTS ( SELECT 1 FROM SOS_SATISFACAO_RESPOSTAS R WHERE C.COD_CHAMADO = R.COD_CHAMADO ) ")
            Else
                'O filtro SemAvaliacao é possível apenas visualizar um lista de chamados com motivo específico
                If Filtro.CodSatisfacaoQuestao.HasValue Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("	I.COD_SATISFACAO_QUESTAO = @CodSatisfacaoQuestao ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestao", Filtro.CodSatisfacaoQuestao.Value)
                End If

                If Filtro.Avaliacao IsNot Nothing AndAlso Filtro.Avaliacao.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    ' The values are written into the SQL text separated by commas, not bound as
                    ' parameters. An Avaliacao holding 4 and 5 gives I.VALOR IN (4,5), while a
                    ' Nothing or empty list adds no condition.
                    sb.AppendFormat("	I.VALOR IN ({0}) ", String.Join(",", Filtro.Avaliacao.ToArray))
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Ends inside the WHERE clause without a GROUP BY, which Consulta appends after the filters.
    ''' </summary>
    Protected Shared Function SqlSelect(filtro As FiltroSOSConsultaPesquisaSatisfacao) As String
        Dim sql As New Text.StringBuilder

        sql.AppendLine("SELECT	")
        sql.AppendLine("	I.COD_SATISFACAO_QUESTAO ")
        ' COUNT skips NULLs, so each column counts only the items with that value. Items valued 1,
        ' 3, 3 and 5 under one question give V1=1, V2=0, V3=2, V4=0, V5=1, and a value outside 1
        ' to 5 is counted in no column.
        sql.AppendLine("	,COUNT(IIF(I.VALOR=1,1,NULL)) V1 ")
        sql.AppendLine("	,COUNT(IIF(I.VALOR=2,1,NULL)) V2 ")
        sql.AppendLine("	,COUNT(IIF(I.VALOR=3,1,NULL)) V3 ")
        sql.AppendLine("	,COUNT(IIF(I.VALOR=4,1,NULL)) V4 ")
        sql.AppendLine("	,COUNT(IIF(I.VALOR=5,1,NULL)) V5 ")

        ' chamados
        sql.AppendLine("FROM	CHAMADOS C ")

        ' sos_satisfacao_respostas
        sql.AppendLine("		INNER JOIN SOS_SATISFACAO_RESPOSTAS R	ON C.COD_CHAMADO = R.COD_CHAMADO ")

        ' sos_satisfacao_respostas_itens
        sql.AppendLine("		INNER JOIN SOS_SATISFACAO_RESPOSTAS_ITENS I	ON R.COD_SATISFACAO_RESPOSTA = I.COD_SATISFACAO_RESPOSTA ")

        ' Somente chamados que tem ligações SOS
        sql.AppendLine(" WHERE EXISTS ( ")
        ' Same SOS condition as the other queries: at least one linked completed call with
        ' OUTRA_PESSOA = 0.
        sql.AppendLine("  SELECT 1 FROM SOS_CHAMADOS S ")
        sql.AppendLine("   INNER JOIN SOS_LIGACOES_COMPLETADAS L	ON S.COD_SOS_LIGACAO_COMPLETADA = L.COD_SOS_LIGACAO_COMPLETADA AND L.OUTRA_PESSOA = 0 ")
        sql.AppendLine("  WHERE C.COD_CHAMADO = S.COD_CHAMADO )  ")

        ' somente chamados que foram encerrados 
        ' ( entrevista de satisfação SOS foi enviada já que depois disso segue para o SU )
        sql.AppendFormat(" AND ( C.SITUACAO = {0} OR C.SITUACAO = {1} ) ", 6, 5)

        Return sql.ToString
    End Function

    ''' <summary>
    ''' V1 to V5 need no DBNull check, since COUNT returns a number for every group.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSConsultaSatisfacaoConsolidado)
        obj.CodSatisfacaoQuestao = oDR("COD_SATISFACAO_QUESTAO")
        obj.V1 = oDR("V1")
        obj.V2 = oDR("V2")
        obj.V3 = oDR("V3")
        obj.V4 = oDR("V4")
        obj.V5 = oDR("V5")
    End Sub

#End Region

End Class
End Namespace
