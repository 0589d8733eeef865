' Reads and writes rows of the RESPOSTAS_QUESTOES_RECEPCAO table through shared methods that map
' each row onto a BORespostasQuestoesRecepcao object. Loads start from the text in SqlSelect,
' which MontaFiltros can narrow, and copy each row either into an object through CarregaDR or into
' a DataTable through an adapter. Salva and Remove run inside a transaction, which is the caller's
' or one they open, commit and dispose themselves, and ParametrosSqlCommand binds the column
' values that Salva writes. Each public method takes an optional transaction typed Object. When it
' is given, its connection is used and left to the caller; otherwise a connection comes from
' DBControl and is handed back before any wrapped ApplicationException leaves the method.
Imports System.Text
Imports TeldeRex

Public Class DBRespostasQuestoesRecepcao
    Friend BORespostasQuestoesRecepcao As Object

#Region "[ Comandos de Carga]"
    ''' <summary>
    ''' Returns the rows that pass the filter as a typed array, in whatever order the server returns
    ''' them, because no ORDER BY is added. With no filter and nMaxReg 0 the whole table is read,
    ''' and an empty result gives a zero-length array rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroRespostasQuestoesRecepcao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BORespostasQuestoesRecepcao()
        Dim oConn As SqlClient.SqlConnection = Nothing
        ' Without a transaction a connection is taken from DBControl. With one, its connection is
        ' read late bound, because Trans is typed Object, and Trans must be a SqlTransaction for
        ' the DirectCast below to succeed.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection()
            Catch ex As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Dim sb As StringBuilder
        ' A failure is stored here instead of being thrown at once, so the connection taken above
        ' can be released before the error propagates.
        Dim er As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New ArrayList
        Dim obj As BORespostasQuestoesRecepcao
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())

                ' Example: nMaxReg 50 turns the text into "SELECT TOP 50
                ' P.COD_RESPOSTA_QUESTAO_RECEPCAO ...". Replace changes every "SELECT" in the
                ' builder, and SqlSelect contains that word once. Zero or a negative value leaves
                ' the row count unlimited.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                ' bWhere starts False, so the first active filter opens the WHERE clause. Its
                ' parameters are added to this same command before the text is assigned.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                ' One new object is built and filled for each row, so entries in the list never
                ' share an instance.
                dr = oCmd.ExecuteReader
                While dr.Read
                    obj = New BORespostasQuestoesRecepcao
                    CarregaDR(dr, obj)
                    oList.Add(obj)
                End While
                ' Closing and clearing the reader here means that on the success path the catch
                ' block has no reader left to close.
                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            ' On a failure during execution or reading, the reader may still be open, so it is
            ' passed to DBControl before the error is recorded.
            DBControl.FechaDataReader(dr)
            er = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not er Is Nothing Then Throw er
        ' ArrayList.ToArray with an element type yields a BORespostasQuestoesRecepcao array boxed
        ' as Array, which is cast back here.
        Return DirectCast(oList.ToArray(GetType(BORespostasQuestoesRecepcao)), BORespostasQuestoesRecepcao())
    End Function


    ''' <summary>
    ''' Fills the given object in place from the row whose key equals CodRespostaQuestaoRecepcao and
    ''' returns True. When no row matches it returns False and obj keeps its previous values.
    ''' Without a transaction, obj must already exist, because its CurrentDB selects the connection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BORespostasQuestoesRecepcao, CodRespostaQuestaoRecepcao As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Dim sb As StringBuilder
        Dim er As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends after the FROM clause with a trailing space, so the key condition is
            ' appended directly instead of going through MontaFiltros.
            sb.Append("WHERE  COD_RESPOSTA_QUESTAO_RECEPCAO = @COD_RESPOSTA_QUESTAO_RECEPCAO ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_RESPOSTA_QUESTAO_RECEPCAO", CodRespostaQuestaoRecepcao)

                If Not Trans Is Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                ' Only the first row returned is copied into obj.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not er Is Nothing Then Throw er
        Return bRet
    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroRespostasQuestoesRecepcao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

            If Filtro.CodRespostaQuestaoRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_RESPOSTA_QUESTAO_RECEPCAO = @CodRespostaQuestaoRecepcao ")
                oCmd.Parameters.AddWithValue("@CodRespostaQuestaoRecepcao", Filtro.CodRespostaQuestaoRecepcao.Value)
            End If

            If Filtro.CodRespostaRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_RESPOSTA_RECEPCAO = @CodRespostaRecepcao ")
                oCmd.Parameters.AddWithValue("@CodRespostaRecepcao", Filtro.CodRespostaRecepcao.Value)
            End If

            If Filtro.CodQuestaoRecepcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_RECEPCAO = @CodQuestaoRecepcao ")
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcao", Filtro.CodQuestaoRecepcao.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            ' The timestamp value is formatted into the text instead of being bound as a
            ' parameter. It keeps rows whose TSTAMP, cast to INT, is strictly greater: Timestamp
            ' 1000 keeps a row stamped 1001 but drops one stamped 1000.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Defines the P alias that every filter and the ORDER BY in CarregaDT rely on. TSTAMP is cast
    ''' to INT and re-aliased under its own name, so CarregaDR can read it as an Integer and Salva
    ''' can compare it in the same form.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	P.COD_RESPOSTA_QUESTAO_RECEPCAO ")
        sb.Append("	,P.COD_RESPOSTA_RECEPCAO ")
        sb.Append("	,P.COD_QUESTAO_RECEPCAO ")
        sb.Append("	,P.COD_CHAMADO ")
        sb.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        sb.Append("FROM	RESPOSTAS_QUESTOES_RECEPCAO P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the five columns of the current reader row into obj's backing fields, which bypasses
    ''' the property setters. A DBNull column becomes Nothing instead of 0, so callers can tell a
    ''' missing value from a stored zero.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BORespostasQuestoesRecepcao)

        If oDR("COD_RESPOSTA_QUESTAO_RECEPCAO") IsNot Convert.DBNull Then
            obj._CodRespostaQuestaoRecepcao = CType(oDR("COD_RESPOSTA_QUESTAO_RECEPCAO"), Integer?)
        Else
            obj._CodRespostaQuestaoRecepcao = Nothing
        End If

        If oDR("COD_RESPOSTA_RECEPCAO") IsNot Convert.DBNull Then
            obj._CodRespostaRecepcao = CType(oDR("COD_RESPOSTA_RECEPCAO"), Integer?)
        Else
            obj._CodRespostaRecepcao = Nothing
        End If

        If oDR("COD_QUESTAO_RECEPCAO") IsNot Convert.DBNull Then
            obj._CodQuestaoRecepcao = CType(oDR("COD_QUESTAO_RECEPCAO"), Integer?)
        Else
            obj._CodQuestaoRecepcao = Nothing
        End If

        If oDR("COD_CHAMADO") IsNot Convert.DBNull Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If

        If oDR("TSTAMP") IsNot Convert.DBNull Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region


    ''' <summary>
    ''' Applies the same filter and row limit as CarregaArray but returns an untyped DataTable. Its
    ''' rows are sorted by COD_RESPOSTA_RECEPCAO and then COD_CHAMADO.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroRespostasQuestoesRecepcao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As Data.DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection()
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Dim sb As StringBuilder
        Dim er As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' The ORDER BY is appended only after MontaFiltros, because it has to follow the
                ' WHERE clause in the text.
                sb.Append(" ORDER BY P.COD_RESPOSTA_RECEPCAO, P.COD_CHAMADO ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                ' Fill runs the command and adds one DataRow per result row. The column names are
                ' those from SqlSelect, including the re-aliased TSTAMP.
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()
            End Using

        Catch ex As Exception
            er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not er Is Nothing Then Throw er
        Return dt

    End Function


#Region "[ Comandos de Gravação ]"
    ''' <summary>
    ''' Inserts or updates obj, then stores the generated key and the current TSTAMP back on it.
    ''' When Salva opens its own transaction, it commits or rolls back itself. With a caller's
    ''' transaction it does neither, even on failure, and the caller decides.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BORespostasQuestoesRecepcao, Optional Trans As Object = Nothing)
        Dim bInclusao As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Dim sb As StringBuilder
        Dim er As ApplicationException = Nothing
        Try
            If Not bExternalTrans Then
                ' Opening its own transaction puts the write and the read-backs that follow it
                ' into one unit, which is committed or rolled back together.
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                sb = New StringBuilder

                With oCmd
                    ' This is an insert when there is no key yet, or when SaveAs is set on an
                    ' object that has one. With SaveAs and a key the caller's key is written into
                    ' COD_RESPOSTA_QUESTAO_RECEPCAO. bInclusao is then cleared, so no generated
                    ' key is read back. With no key SaveAs stays a plain insert.
                    If Not obj._CodRespostaQuestaoRecepcao.HasValue Or (obj.SaveAs And obj._CodRespostaQuestaoRecepcao.HasValue) Then
                        bInclusao = True

                        sb.Append("INSERT INTO RESPOSTAS_QUESTOES_RECEPCAO( ")
                        sb.Append("	COD_RESPOSTA_RECEPCAO ")
                        If obj.SaveAs AndAlso obj._CodRespostaQuestaoRecepcao.HasValue Then
                            bInclusao = False
                            sb.Append(", COD_RESPOSTA_QUESTAO_RECEPCAO ")
                        End If
                        sb.Append("	,COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_CHAMADO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_RESPOSTA_RECEPCAO ")
                        If obj.SaveAs AndAlso obj._CodRespostaQuestaoRecepcao.HasValue Then
                            sb.Append(", @COD_RESPOSTA_QUESTAO_RECEPCAO ")
                        End If
                        sb.Append("	,@COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,@COD_CHAMADO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE RESPOSTAS_QUESTOES_RECEPCAO SET ")
                        sb.Append("	COD_RESPOSTA_RECEPCAO = @COD_RESPOSTA_RECEPCAO ")
                        sb.Append("	,COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_CHAMADO = @COD_CHAMADO ")
                        sb.Append("WHERE	COD_RESPOSTA_QUESTAO_RECEPCAO = @COD_RESPOSTA_QUESTAO_RECEPCAO ")
                        ' The row matches only while its stored TSTAMP still equals the value read
                        ' at load, which SqlSelect cast to INT and which is compared in that form
                        ' here. If another writer changed the row after it was loaded, no row is
                        ' updated.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                End With

                ' Column values are bound after the statement text has been chosen. The key
                ' parameter is bound only when obj has a key, and the plain INSERT text never
                ' refers to it.
                ParametrosSqlCommand(oCmd, obj)

                oCmd.CommandText = sb.ToString
                ' For an UPDATE, zero rows affected means the key or the TSTAMP test did not
                ' match. Exit Try skips the read-backs and the commit. Finally then releases the
                ' connection, and the stored error is thrown at the end of the method.
                If oCmd.ExecuteNonQuery = 0 Then
                    er = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")))
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                ' SELECT @@IDENTITY gives the last identity value produced on this connection, so
                ' it runs straight after the INSERT on the same command. Example: a new row keyed
                ' 42 sets obj's key to 42, and the TSTAMP read below then uses that key.
                If bInclusao Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj.CodRespostaQuestaoRecepcao = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM RESPOSTAS_QUESTOES_RECEPCAO WHERE COD_RESPOSTA_QUESTAO_RECEPCAO = @COD_RESPOSTA_QUESTAO_RECEPCAO"
                    ' After either an insert or an update the key is set at this point, so .Value
                    ' does not throw.
                    oCmd.Parameters.AddWithValue("@COD_RESPOSTA_QUESTAO_RECEPCAO", obj.CodRespostaQuestaoRecepcao.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End If
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlClient.SqlException
            ' Duplicate-key errors get a message naming the column that cannot repeat, and any
            ' other SqlException gets the generic save message. An own transaction is rolled back
            ' only while it still reports a connection, because a completed SqlTransaction reports
            ' none. It is then disposed and the error is thrown, with Finally running first.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                er = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRespostasRecepcaoColNOME"))), sqlex)
            Else
                er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), sqlex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw er

        Catch ex As Exception
            er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw er

        Finally
            ' Clears the key taken from @@IDENTITY, so the object does not keep a key from an
            ' insert that failed in this call. With SaveAs and a key, bInclusao is False, so the
            ' caller's own key stays.
            If bInclusao AndAlso er IsNot Nothing Then obj.CodRespostaQuestaoRecepcao = Nothing
            ' Only a connection taken by this method is handed back. A caller's connection and
            ' transaction stay as they are.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' Reached with an error only through Exit Try, because both catch blocks throw on their
        ' own.
        If Not er Is Nothing Then Throw er

    End Sub


    ''' <summary>
    ''' Deletes the row holding obj's key inside a transaction, either its own or the caller's. The
    ''' affected-row count is not checked, so a key with no row raises no error. An object with no
    ''' key makes .Value throw, and the general catch turns that into the removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BORespostasQuestoesRecepcao, Optional Trans As Object = Nothing)
        Dim bExternalTrans As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Dim sb As StringBuilder
        Dim er As ApplicationException = Nothing
        Try
            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM RESPOSTAS_QUESTOES_RECEPCAO ")
                    sb.Append("WHERE	COD_RESPOSTA_QUESTAO_RECEPCAO = @COD_RESPOSTA_QUESTAO_RECEPCAO ")

                    .Parameters.AddWithValue("@COD_RESPOSTA_QUESTAO_RECEPCAO", obj._CodRespostaQuestaoRecepcao.Value)

                    .CommandText = sb.ToString

                    .ExecuteNonQuery()
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlClient.SqlException
            ' A SqlException whose number equals SQL_POSSUI_DEPENDENCIAS gets the
            ' WErroDependenciaF message, and any other SqlException gets the generic removal
            ' message. Unlike in Salva, these catch blocks do not throw, so the connection is
            ' released before the error is raised.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                er = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), sqlex)
            Else
                er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), sqlex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabRESPOSTAS_QUESTOES_RECEPCAOSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' As in Salva, a caller's connection and transaction are left to the caller. An own
        ' transaction has already been committed or rolled back above.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
        If Not er Is Nothing Then Throw er
    End Sub


    ''' <summary>
    ''' Binds the three data columns, plus the key when obj has one. The same bindings serve both
    ''' the INSERT and the UPDATE text built in Salva. A missing value is sent as DBNull.Value
    ''' through a parameter added with an explicit type, so the row receives NULL rather than a
    ''' default.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BORespostasQuestoesRecepcao)
        With oCmd
            If obj._CodRespostaQuestaoRecepcao.HasValue Then .Parameters.AddWithValue("@COD_RESPOSTA_QUESTAO_RECEPCAO", obj._CodRespostaQuestaoRecepcao.Value)

            If obj._CodRespostaRecepcao.HasValue Then
                .Parameters.AddWithValue("@COD_RESPOSTA_RECEPCAO", obj._CodRespostaRecepcao)
            Else
                .Parameters.Add("@COD_RESPOSTA_RECEPCAO", SqlDbType.VarChar)
                .Parameters("@COD_RESPOSTA_RECEPCAO").Value = DBNull.Value
            End If

            If obj._CodQuestaoRecepcao.HasValue Then
                .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao)
            Else
                .Parameters.Add("@COD_QUESTAO_RECEPCAO", SqlDbType.VarChar)
                .Parameters("@COD_QUESTAO_RECEPCAO").Value = DBNull.Value
            End If

            If obj._CodChamado.HasValue Then
                .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado)
            Else
                .Parameters.Add("@COD_CHAMADO", SqlDbType.VarChar)
                .Parameters("@COD_CHAMADO").Value = DBNull.Value
            End If
        End With
    End Sub
#End Region

End Class
