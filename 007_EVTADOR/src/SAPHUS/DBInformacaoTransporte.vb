' Saves, removes and searches transport information for calls, using TRANSPORTES_INFORMACOES and
' related call tables. Salva and Remove share one pattern. With no transaction passed, they open a
' connection, start their own transaction, commit or roll it back, and release the connection.
' With a caller's transaction passed, they run inside it and leave commit, rollback and the
' connection to the caller. Errors become an ApplicationException held in OutError and thrown only
' after cleanup. PesquisaInformacoes builds its query from SqlSelectInformacao and
' MontaFiltrosInformacao, groups it per call and maps each row through CarregaDRInformacao.
Imports TeldeRex
Imports EVTADOR.SOSGestao
Imports SAPHPBO.TipoSituacaoAndamento
Namespace SAPHUS
Public Class DBInformacaoTransporte

#Region "Metodos de Gravação"

    ''' <summary>
    ''' Salvar/Atualizar informações
    ''' </summary>
    ''' <param name="obj">Objeto com dados a salvar no BD</param>
    Friend Shared Sub Salva(ByVal obj As BOTransporteInformacao, ByVal Database As eDatabases, Optional ByVal Trans As Object = Nothing)
        ' True means the transaction came from the caller, so this method must not commit, roll
        ' back or dispose it, nor release its connection.
        Dim bTransStarted As Boolean

        Dim con As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim OutError As ApplicationException = Nothing
        If Trans Is Nothing Then
            bTransStarted = False
            Try
                con = DBControl.GetDBConnection(Database)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            End Try

        Else
            bTransStarted = True
            ' Trans is a late-bound Object here; reusing its connection lets the command join the
            ' caller's transaction.
            con = Trans.Connection
        End If
        'Começando pelo Insert/Update
        Try
            If Not bTransStarted Then Trans = con.BeginTransaction

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = con
                cmd.Transaction = Trans
                sbSql = New Text.StringBuilder
                With cmd
                    ' Upsert in one batch: if the call already has a row, only its DATAHORA is
                    ' updated, otherwise a row is inserted, so repeated saves for one call do not
                    ' add rows.
                    sbSql.Append("IF EXISTS ( SELECT 1 FROM TRANSPORTES_INFORMACOES WHERE COD_CHAMADO = @COD_CHAMADO ) ")
                    sbSql.Append(" UPDATE TRANSPORTES_INFORMACOES SET ")
                    sbSql.Append("  DATAHORA = @DATAHORA")
                    sbSql.Append("  WHERE	COD_CHAMADO = @COD_CHAMADO ")
                    sbSql.Append("ELSE ")
                    sbSql.Append(" INSERT INTO TRANSPORTES_INFORMACOES( ")
                    sbSql.Append("  COD_CHAMADO ")
                    sbSql.Append(" ,DATAHORA ")
                    sbSql.Append(") VALUES ( ")
                    sbSql.Append("  @COD_CHAMADO")
                    sbSql.Append(" ,@DATAHORA")
                    sbSql.Append(") ")
                    .Parameters.AddWithValue("@COD_CHAMADO", obj.CodChamado)
                    .Parameters.AddWithValue("@DATAHORA", obj.Datahora)
                    .CommandText = sbSql.ToString
                    ' Zero affected rows is reported as a data-changed error; a transaction of this
                    ' method is rolled back, and Exit Try skips the commit below.
                    If .ExecuteNonQuery = 0 Then
                        OutError = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")))
                        If Not bTransStarted Then Trans.Rollback()
                        Exit Try
                    End If
                End With
            End Using
            If Not bTransStarted Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Duplicate-key errors on the table or on an index are reported as the call already
            ' having transport information; any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                OutError = New ApplicationException("Este chamado já possuía informações de transporte.", ex)
            Else
                OutError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            End If
            'Rollback e erro geral.
            If Not bTransStarted AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection, since
                ' one without a connection can no longer be rolled back; disposal happens either
                ' way.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            OutError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            'Rollback e erro geral.
            If Not bTransStarted AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            ' The connection is released only when this method obtained it, and before OutError is
            ' thrown, so a failure does not keep it open.
            If Not bTransStarted Then DBControl.ReleaseDBConnection(con)
        End Try
        If OutError IsNot Nothing Then Throw OutError
    End Sub
#End Region
#Region "Métodos de Remoção"

    ''' <summary>
    ''' Deletes a call's transport information with the same own-or-caller transaction handling as
    ''' Salva. The row count is not checked and the EXISTS guard skips a missing row, so removing a
    ''' call without a row is not an error.
    ''' </summary>
    Friend Shared Sub Remove(ByVal CodChamado As Integer, ByVal Database As eDatabases, Optional ByVal Trans As Object = Nothing)
        Dim bTransStarted As Boolean

        Dim con As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim OutError As ApplicationException = Nothing
        If Trans Is Nothing Then
            bTransStarted = False
            Try
                con = DBControl.GetDBConnection(Database)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            End Try

        Else
            bTransStarted = True
            con = Trans.Connection
        End If
        'Começando pelo Delete
        Try
            If Not bTransStarted Then Trans = con.BeginTransaction
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = con
                cmd.Transaction = Trans

                sbSql = New Text.StringBuilder
                With cmd
                    sbSql.Append("IF EXISTS ( SELECT 1 FROM TRANSPORTES_INFORMACOES WHERE COD_CHAMADO = @COD_CHAMADO ) ")
                    sbSql.Append("DELETE FROM TRANSPORTES_INFORMACOES ")
                    sbSql.Append(" WHERE	COD_CHAMADO = @COD_CHAMADO ")
                    .Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransStarted Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A dependency error gets its own message; every other SQL error gets the generic
            ' removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                OutError = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            Else
                OutError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            End If
            If Not bTransStarted AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            OutError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            'Rollback e erro geral.
            If Not bTransStarted AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            If Not bTransStarted Then DBControl.ReleaseDBConnection(con)
        End Try

        If OutError IsNot Nothing Then Throw OutError
    End Sub
#End Region

    ''' <summary>
    ''' Returns one Informacoes per matching transport call. It never starts a transaction: a given
    ''' Trans only supplies the connection and is attached to the command. On any failure the reader
    ''' is closed, the partly filled list is dropped and the error is thrown after the connection is
    ''' released.
    ''' </summary>
    Friend Shared Function PesquisaInformacoes(filtro As BOTransporteInformacao.FiltroPesquisa, database As eDatabases, Optional ByVal Trans As Object = Nothing) As List(Of BOTransporteInformacao.Informacoes)
        Dim bTransStarted As Boolean

        Dim con As SqlClient.SqlConnection = Nothing
        Dim sbSql As Text.StringBuilder
        Dim OutError As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        ' Starts True because SqlSelectInformacao already ends in a WHERE clause, so every filter
        ' condition is joined with AND.
        Dim bWhere As Boolean = True
        Dim lista As New List(Of BOTransporteInformacao.Informacoes)
        If Trans Is Nothing Then
            Try
                con = DBControl.GetDBConnection(database)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
            End Try
        Else
            con = Trans.Connection
        End If
        'Criar o Command
        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSql = New Text.StringBuilder
                sbSql.Append(SqlSelectInformacao)
                MontaFiltrosInformacao(filtro, sbSql, oCmd, bWhere)
                ' Needed by the MIN/MAX aggregates in the select; each non-aggregated column of
                ' the select must be listed here.
                sbSql.AppendLine("GROUP BY C.COD_CHAMADO , LO.DATAHORA_PREVISTA, C.HORA_INICIO")
                oCmd.CommandText = sbSql.ToString()
                oCmd.Connection = con
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    Dim obj As New BOTransporteInformacao.Informacoes
                    CarregaDRInformacao(oDR, obj)
                    lista.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            OutError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTRANSPORTES_INFORMACOESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(con)
        If OutError IsNot Nothing Then Throw OutError
        Return lista
    End Function
    ''' <summary>
    ''' COD_CHAMADO and DATAHORA are converted directly with CInt/CDate, so a null in either would
    ''' throw. The three MAX_ columns fall back to Nothing when null, e.g. MAX_D for a call with no
    ''' matching decision.
    ''' </summary>
    Private Shared Sub CarregaDRInformacao(ByVal oDR As SqlClient.SqlDataReader, ByVal resp As BOTransporteInformacao.Informacoes)
        resp.CodChamado = CInt(oDR("COD_CHAMADO"))
        resp.Datahora = CDate(oDR("DATAHORA"))

        If oDR("MAX_C") IsNot DBNull.Value Then resp.MaxTSChamado = oDR("MAX_C") Else resp.MaxTSChamado = Nothing

        If oDR("MAX_L") IsNot DBNull.Value Then resp.MaxTSlocal = oDR("MAX_L") Else resp.MaxTSlocal = Nothing

        If oDR("MAX_D") IsNot DBNull.Value Then resp.MaxTSDecisao = oDR("MAX_D") Else resp.MaxTSDecisao = Nothing
    End Sub

    ''' <summary>
    ''' Builds the base query: calls with the transport motive, joined to their origin location and,
    ''' through patients, to decisions of type Transportar/Previsao. DATAHORA is the earliest such
    ''' decision time; without one it is the origin's DATAHORA_PREVISTA, and if that is null too,
    ''' the call's HORA_INICIO. MAX_C, MAX_L and MAX_D give the newest TSTAMP of call, location and
    ''' decision as INT.
    ''' </summary>
    Private Shared Function SqlSelectInformacao() As String
        Dim sb As New System.Text.StringBuilder

        sb.AppendLine("select	C.COD_CHAMADO, ISNULL(ISNULL(MIN(D.DATAHORA),LO.DATAHORA_PREVISTA), C.HORA_INICIO)  AS DATAHORA, CAST(MAX(C.TSTAMP) AS INT) MAX_C, CAST(MAX(LO.TSTAMP) AS INT) MAX_L, CAST(MAX(D.TSTAMP) AS INT) MAX_D")
        sb.AppendLine("FROM	CHAMADOS C")
        ' Inner join: a call whose COD_ORIGEM has no LOCAIS row is left out, while the outer joins
        ' keep calls without patients or decisions.
        sb.AppendLine("	INNER JOIN LOCAIS LO	ON C.COD_ORIGEM = LO.COD_LOCAL")
        sb.AppendLine("	LEFT OUTER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO")
        sb.AppendLine(String.Format("	LEFT OUTER JOIN DECISOES D	ON P.COD_PACIENTE = D.COD_PACIENTE AND D.DECISAO = {0} AND D.TIPO_DECISAO = {1}", CInt(SAPHPBO.Enumeradores.eDecisoes.Transportar), CInt(eTipoDecisao.Previsao)))
        sb.AppendLine(String.Format("WHERE C.MOTIVO = {0}", CInt(eMotivo.Transporte)))

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Appends optional conditions to sb and parameters to oCmd. bWhere is ByRef so the caller sees
    ''' whether a WHERE now exists. A Nothing filter adds nothing. CodChamado is sent as a
    ''' parameter, while the timestamp thresholds are formatted into the SQL text as numbers.
    ''' </summary>
    Protected Shared Sub MontaFiltrosInformacao( _
            ByVal Filtro As BOTransporteInformacao.FiltroPesquisa, _
            ByVal sb As Text.StringBuilder, _
            ByVal oCmd As SqlClient.SqlCommand, _
            ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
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


            ' The timestamp thresholds form one parenthesised OR group, so a call matches if any
            ' of its call, location or decision timestamps is newer. For example, MaxTSChamado=100
            ' and MaxTSlocal=50 give ( CAST(C.TSTAMP AS INT) > 100 OR CAST(LO.TSTAMP AS INT) > 50
            ' ).
            If Filtro.MaxTSChamado.HasValue OrElse Filtro.MaxTSDecisao.HasValue OrElse Filtro.MaxTSlocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(" ( ")
                ' Records whether a condition was already written, so OR appears only between
                ' conditions.
                Dim bOr As Boolean = Filtro.MaxTSChamado.HasValue
                If Filtro.MaxTSChamado.HasValue Then
                    sb.Append(String.Format(" CAST(C.TSTAMP AS INT) > {0} ", Filtro.MaxTSChamado.Value))
                End If
                If Filtro.MaxTSlocal.HasValue Then
                    If bOr Then
                        sb.Append(" OR ")
                    Else
                        bOr = True
                    End If
                    sb.Append(String.Format(" CAST(LO.TSTAMP AS INT) > {0} ", Filtro.MaxTSlocal.Value))
                End If
                If Filtro.MaxTSDecisao.HasValue Then
                    If bOr Then
                        sb.Append(" OR ")
                    Else
                        bOr = True
                    End If
                    ' Testing decisions through a subquery leaves the outer D rows unfiltered, so
                    ' MIN(D.DATAHORA) still sees every matching decision of the call.
                    sb.Append(String.Format(" C.COD_CHAMADO IN (SELECT DISTINCT P1.COD_CHAMADO FROM PACIENTES P1 INNER JOIN DECISOES D1 ON P1.COD_PACIENTE = D1.COD_PACIENTE AND D1.DECISAO = {0} AND D1.TIPO_DECISAO = {1} AND CAST(D1.TSTAMP AS INT) > {2} ) ", CInt(SAPHPBO.Enumeradores.eDecisoes.Transportar), CInt(eTipoDecisao.Previsao), Filtro.MaxTSDecisao.Value))
                End If
                sb.Append(" ) ")

            End If
        End If
    End Sub
End Class
End Namespace
