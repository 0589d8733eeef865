Imports System.Data.SqlClient
Imports EVTADOR.Coordenação

Namespace SOSDaldaren
Public Class DBSOSConsultaSatisfacaoItem

#Region "Consulta DataReader"

    ''' <summary>
    ''' Returns either the whole list or an ApplicationException. A load failure is thrown only
    ''' after the connection has been released.
    ''' </summary>
    Public Shared Function Consulta(ByVal filtro As FiltroSOSConsultaPesquisaSatisfacao, Optional ByVal maxReg? As Integer = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of BOSOSConsultaSatisfacaoItem)
        Dim oConn As SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim excCarga As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' True because the base text already has a WHERE clause, so every added condition starts
        ' with AND. The EXISTS subquery in MontaFiltros relies on this as well.
        Dim bWhere As Boolean = True

        Dim lista As New List(Of BOSOSConsultaSatisfacaoItem)
        Dim obj As BOSOSConsultaSatisfacaoItem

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
                    ' The TOP reaches every SELECT in the base text, including the EXISTS
                    ' subquery, but not the filters appended afterwards.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", maxReg.Value.ToString))
                End If

                ' Monta filtro por parâmetros
                MontaFiltros(filtro, sql, oCmd, bWhere)

                ' Finalize o sql statement
                oCmd.CommandText = sql.ToString

                oCmd.Connection = oConn
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    obj = New BOSOSConsultaSatisfacaoItem

                    CarregaDR(oDR, obj)
                    ' Must match the test in SqlSelect that adds COD_SATISFACAO_QUESTAO,
                    ' COD_SATISFACAO_RESPOSTA, COD_SATISFACAO_RESPOSTA_ITEM and VALOR.
                    If filtro Is Nothing OrElse filtro.UtilizarAvaliacao Then CarregaDRAvaliacao(oDR, obj)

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
            ' Stored so that the connection is released before the exception is thrown.
            excCarga = New ApplicationException("SOSConsultaPesquisaSatisfacao: Erro durante a carga da pesquisa. ", ex)
        End Try

        ' release connection 
        DBControl.ReleaseDBConnection(oConn)

        ' se houve erro, dispara execption
        If excCarga IsNot Nothing Then Throw excCarga

        Return lista
    End Function

    ''' <summary>
    ''' Appends conditions and binds their parameters. A Nothing filter adds nothing, and its SELECT
    ''' then includes the item join.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroSOSConsultaPesquisaSatisfacao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then

            ' A call code replaces only Inicio, Fim and Motivo. The answer filters below still
            ' apply.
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

            ' When SemAvaliacao is set, the question and value filters are ignored.
            If Filtro.SemAvaliacao Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	NOT EXISTS ( SELECT 1 FROM SOS_SATISFACAO_RESPOSTAS R WHERE C.COD_CHAMADO = R.COD_CHAMADO ) ")
            Else
                'O filtro SemAvaliacao é possível apenas visualizar um lista de chamados com motivo específico
                ' Sem UtilizarAvaliacao o alias I não está no FROM, então os filtros de item vão numa subconsulta
                Dim bSubItens As Boolean = Not Filtro.UtilizarAvaliacao AndAlso (Filtro.CodSatisfacaoQuestao.HasValue OrElse (Filtro.Avaliacao IsNot Nothing AndAlso Filtro.Avaliacao.Count > 0))
                ' Opens an EXISTS whose WHERE already holds the call correlation. Because bWhere
                ' is True, the item conditions below start with AND and land inside it, and the
                ' parenthesis is closed after them. With UtilizarAvaliacao off, question 3 and
                ' Avaliacao 1 and 2 give EXISTS ( SELECT 1 ... WHERE C.COD_CHAMADO = R.COD_CHAMADO
                ' AND I.COD_SATISFACAO_QUESTAO = @CodSatisfacaoQuestao AND I.VALOR IN (1,2) ),
                ' which keeps a call once if any single item matches both.
                If bSubItens Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("	EXISTS ( SELECT 1 FROM SOS_SATISFACAO_RESPOSTAS R INNER JOIN SOS_SATISFACAO_RESPOSTAS_ITENS I ON R.COD_SATISFACAO_RESPOSTA = I.COD_SATISFACAO_RESPOSTA WHERE C.COD_CHAMADO = R.COD_CHAMADO ")
                End If
                ' With UtilizarAvaliacao set, this filters the outer item rows directly. Otherwise
                ' it sits inside the subquery opened above.
                If Filtro.CodSatisfacaoQuestao.HasValue Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append("	I.COD_SATISFACAO_QUESTAO = @CodSatisfacaoQuestao ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestao", Filtro.CodSatisfacaoQuestao.Value)
                End If

                If Filtro.Avaliacao IsNot Nothing AndAlso Filtro.Avaliacao.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    ' The values go into the SQL text joined by commas, not as parameters. An
                    ' Avaliacao holding 1 and 2 gives I.VALOR IN (1,2).
                    sb.AppendFormat("	I.VALOR IN ({0}) ", String.Join(",", Filtro.Avaliacao.ToArray))
                End If
                ' Closes the subquery only if it was opened. Any further item condition must be
                ' added before this line to stay inside it.
                If bSubItens Then sb.Append(" ) ")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Ends inside the WHERE clause so that MontaFiltros can append AND conditions.
    ''' </summary>
    Protected Shared Function SqlSelect(filtro As FiltroSOSConsultaPesquisaSatisfacao) As String
        Dim sql As New Text.StringBuilder

        sql.AppendLine("SELECT	")
        sql.AppendLine("	C.COD_CHAMADO, ")
        sql.AppendLine("	P.COD_PACIENTE, ")
        sql.AppendLine("	P.NOME AS NOME_PACIENTE, ")
        sql.AppendLine("	C.MOTIVO ")
        ' The item columns come from the joins added below under the same test.
        If filtro Is Nothing OrElse filtro.UtilizarAvaliacao Then
            ' para sql de avaliação
            sql.AppendLine("	,R.COD_SATISFACAO_RESPOSTA ")
            sql.AppendLine("	,I.COD_SATISFACAO_RESPOSTA_ITEM")
            sql.AppendLine("	,I.COD_SATISFACAO_QUESTAO ")
            sql.AppendLine("	,I.VALOR ")
        End If

        ' chamados
        sql.AppendLine("FROM	CHAMADOS C ")

        ' pacientes
        sql.AppendLine("		INNER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO ")

        ' Two inner joins give one row per response item, so a call with five answered items
        ' returns five rows and a call without items drops out.
        If filtro Is Nothing OrElse filtro.UtilizarAvaliacao Then
            ' se informar UtilizarAvaliacao, sql para consultar as respostas
            sql.AppendLine("		INNER JOIN SOS_SATISFACAO_RESPOSTAS R	ON C.COD_CHAMADO = R.COD_CHAMADO ")
            ' sos_satisfacao_respostas_itens
            sql.AppendLine("		INNER JOIN SOS_SATISFACAO_RESPOSTAS_ITENS I	ON R.COD_SATISFACAO_RESPOSTA = I.COD_SATISFACAO_RESPOSTA ")
        End If

        ' Somente chamados que tem ligações SOS
        sql.AppendLine(" WHERE EXISTS ( ")
        ' A call qualifies only if one of its SOS records links to a completed call with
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
    ''' COD_CHAMADO is a join key and is read without a DBNull check. A NULL patient code becomes
    ''' Nothing, a NULL name an empty string and a NULL reason 0.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSConsultaSatisfacaoItem)
        obj.CodChamado = oDR("COD_CHAMADO")
        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            obj.CodPaciente = oDR("COD_PACIENTE")
        Else
            obj.CodPaciente = Nothing
        End If
        If oDR("NOME_PACIENTE") IsNot DBNull.Value Then
            obj.NomePaciente = oDR("NOME_PACIENTE")
        Else
            obj.NomePaciente = String.Empty
        End If
        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj.Motivo = oDR("MOTIVO")
        Else
            obj.Motivo = 0
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the item columns were selected. Every NULL here becomes Nothing, whereas the
    ''' comment query maps a NULL response code to 0.
    ''' </summary>
    Protected Shared Sub CarregaDRAvaliacao(ByVal oDR As SqlDataReader, ByRef obj As BOSOSConsultaSatisfacaoItem)
        If oDR("COD_SATISFACAO_QUESTAO") IsNot DBNull.Value Then
            obj.CodSatisfacaoQuestao = oDR("COD_SATISFACAO_QUESTAO")
        Else
            obj.CodSatisfacaoQuestao = Nothing
        End If
        If oDR("COD_SATISFACAO_RESPOSTA") IsNot DBNull.Value Then
            obj.CodSatisfacaoResposta = oDR("COD_SATISFACAO_RESPOSTA")
        Else
            obj.CodSatisfacaoResposta = Nothing
        End If
        If oDR("COD_SATISFACAO_RESPOSTA_ITEM") IsNot DBNull.Value Then
            obj.CodSatisfacaoRespostaItem = oDR("COD_SATISFACAO_RESPOSTA_ITEM")
        Else
            obj.CodSatisfacaoRespostaItem = Nothing
        End If
        If oDR("VALOR") IsNot DBNull.Value Then
            obj.Valor = oDR("VALOR")
        Else
            obj.Valor = Nothing
        End If
    End Sub

#End Region

End Class
End Namespace
