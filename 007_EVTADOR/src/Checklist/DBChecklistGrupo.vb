' Reads and writes rows of the CHECKLIST_GRUPOS table as BOChecklistGrupo objects, and runs a
' permission-filtered query for the groups a user may answer. Every public method follows one
' pattern. It takes a connection from DBControl unless a transaction object is passed, and in that
' case it uses that transaction's connection and leaves it open. It then builds parameterised SQL
' text, runs it, wraps any failure in an ApplicationException whose message comes from ML.Valor,
' releases a connection it opened itself, and throws last. The readers share SqlSelect for the
' column list and CarregaDR to copy a row into the object's fields, while MontaFiltros appends
' WHERE/AND conditions from a FiltroChecklistGrupo.
Imports TeldeRex

Namespace Checklist
Public Class DBChecklistGrupo

    ''' <summary>
    ''' Loads the group with the given key into obj through SqlSelect and CarregaDR, and returns
    ''' True when a row was found. When no row matches, obj is left untouched and False is returned.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistGrupo, _
                                      ByVal CodChecklistGrupo As Integer, _
                                      Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cnn As SqlClient.SqlConnection = Nothing

        ' With no transaction, a connection is opened here and released after the query. With one,
        ' its Connection is reused and never released here, so the caller keeps ownership of it.
        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            cnn = Trans.Connection
        End If

        ' e holds the failure so the connection can still be released before the exception is
        ' rethrown at the end.
        Dim sql As System.Text.StringBuilder, e As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing, bRet As Boolean = False
        Try

            sql = New System.Text.StringBuilder
            sql.Append(DBChecklistGrupo.SqlSelect)
            ' SqlSelect ends with the FROM clause and alias P, so the WHERE can follow it
            ' directly.
            sql.Append("WHERE  COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")

            Using cmd As New SqlClient.SqlCommand(sql.ToString(), cnn)
                cmd.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", CodChecklistGrupo)

                ' A command on a connection that has an open transaction must be enlisted in that
                ' transaction, so Trans is attached whenever it is given.
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader
                ' Only the first row is copied into obj, even if more rows match.
                If dr.Read Then
                    bRet = True
                    DBChecklistGrupo.CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open if reading or CarregaDR failed, so it is closed before
            ' the connection is released.
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cnn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' Same as Carrega, but it matches NOME with an exact equality rather than LIKE. No As clause
    ''' is given, so the result is typed Object; it carries True when a row was found and False
    ''' otherwise.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistGrupo, _
                                      ByVal Nome As String, _
                                      Optional ByVal Trans As Object = Nothing)

        Dim cnn As SqlClient.SqlConnection = Nothing

        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            cnn = Trans.Connection
        End If

        Dim sql As System.Text.StringBuilder, e As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing, bRet As Boolean = False
        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder
                sql.Append(DBChecklistGrupo.SqlSelect)
                sql.Append("WHERE  NOME = @NOME ")

                cmd.Parameters.AddWithValue("@NOME", Nome)

                cmd.CommandText = sql.ToString()
                cmd.Connection = cnn
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader
                If dr.Read Then
                    bRet = True
                    DBChecklistGrupo.CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cnn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If
        Return bRet

    End Function

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                               ByVal Filtro As FiltroChecklistGrupo, _
                                               ByVal oExceptionList As Object,
                                               Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing)

        Dim cnn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            cnn = Trans.Connection
        End If
        Dim sql As System.Text.StringBuilder, e As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing, bWhere As Boolean = False
        Try
            Using cmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append("SELECT	")
                ' An nMaxReg of 0 or less means no limit. A value of 50 yields "SELECT TOP 50
                ' COD_CHECKLIST_GRUPO, NOME".
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sql.Append("COD_CHECKLIST_GRUPO, NOME ")
                ' The alias P is needed because MontaFiltros writes its conditions against P.
                sql.Append("FROM	CHECKLIST_GRUPOS AS P ")

                ' bWhere is passed ByRef, so afterwards it tells whether a WHERE was already
                ' written; the exception clause then starts with AND instead.
                Call MontaFiltros(Filtro, sql, cmd, bWhere)

                If oExceptionList IsNot Nothing Then
                    ' An empty exception list adds no clause at all, because an empty NOT IN list
                    ' is not valid SQL.
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sql.Append(" AND ")
                        End If

                        sql.Append(" COD_CHECKLIST_GRUPO NOT IN ( ")
                        Dim sb As New Text.StringBuilder
                        Dim nParam As Integer = 0
                        ' Each excluded value gets its own numbered parameter instead of being
                        ' written into the text.
                        For Each item As SyleNia.ListItem In oExceptionList.Items
                            If sb.Length > 0 Then
                                sb.Append(",")
                            End If

                            sb.Append("@Excecao" & nParam.ToString())
                            cmd.Parameters.AddWithValue("@Excecao" & nParam.ToString(), item.Value)
                            nParam += 1
                        Next
                        sql.Append(sb.ToString)
                        sql.Append(" ) ")
                    End If
                End If
                sql.Append("ORDER BY NOME ")

                cmd.CommandText = sql.ToString()
                cmd.Connection = cnn
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query keeps
                ' the previous items. A failure while reading leaves a partial list.
                oList.Items.Clear()
                While dr.Read
                    ' dr.Item(1) is NOME and dr.Item(0) is COD_CHECKLIST_GRUPO, in the order the
                    ' SELECT above lists them.
                    oList.Items.Add(New SyleNia.ListItem(dr.Item(1), dr.Item(0)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cnn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

    End Sub

    ''' <summary>
    ''' Returns every group passing Filtro as a full BOChecklistGrupo, capped at nMaxReg when it is
    ''' positive, with no ORDER BY. When nothing matches, the result is an empty array. Rows are
    ''' gathered in an ArrayList and converted at the end.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistGrupo, _
                                               Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing) As BOChecklistGrupo()

        Dim cnn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            cnn = Trans.Connection
        End If
        Dim sql As System.Text.StringBuilder, e As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing, bWhere As Boolean = False
        Dim oL As New ArrayList, o As BOChecklistGrupo
        Try
            Using cmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append(DBChecklistGrupo.SqlSelect)
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the text, and SqlSelect contains it only
                    ' once, so an nMaxReg of 20 gives "SELECT TOP 20" followed by the column list.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                Call MontaFiltros(Filtro, sql, cmd, bWhere)

                cmd.CommandText = sql.ToString()
                cmd.Connection = cnn
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader
                While dr.Read
                    o = New BOChecklistGrupo
                    DBChecklistGrupo.CarregaDR(dr, o)
                    oL.Add(o)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cnn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If
        ' Passing the element type makes ToArray build an array of BOChecklistGrupo, which matches
        ' the declared return type.
        Return oL.ToArray(GetType(BOChecklistGrupo))

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistGrupo, _
                                      ByRef sb As Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)


        If Filtro IsNot Nothing Then

            If Filtro.AceitaLacre.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ACEITA_LACRE = @AceitaLacre ")
                oCmd.Parameters.AddWithValue("@AceitaLacre", Filtro.AceitaLacre.Value)
            End If

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodChecklistGrupo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
                oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
            End If

            ' In VB, Nothing = String.Empty is True, so both an empty and a Nothing Nome mean no
            ' name filter. A set value goes to LIKE, so any wildcards in it take effect.
            If Not Filtro.Nome = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.TipoObjeto.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_OBJETO = @TipoObjeto ")
                oCmd.Parameters.AddWithValue("@TipoObjeto", Filtro.TipoObjeto.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps only rows whose TSTAMP, cast to INT the same way SqlSelect reads it, is
                ' greater than the given value. The value is written into the text by AppendFormat
                ' rather than bound as a parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds the shared column list with alias P and stops at the FROM clause, so callers can
    ''' append joins, WHERE or ORDER BY. The column names here must match the names CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New Text.StringBuilder

        sql.Append("SELECT	P.ACEITA_LACRE ")
        sql.Append(" ,P.ATIVO ")
        sql.Append("	,P.COD_CHECKLIST_GRUPO ")
        sql.Append("	,P.NOME ")
        sql.Append("	,P.REGRAS_OBJETO ")
        sql.Append("	,P.TIPO_OBJETO ")
        ' The row version is read as INT into _Tstamp. Salva casts the row's TSTAMP to INT the
        ' same way for its concurrency check.
        sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	CHECKLIST_GRUPOS P ")

        Return sql.ToString()

    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name, without advancing the
    ''' reader. DBNull becomes Nothing for most fields and String.Empty for NOME and REGRAS_OBJETO.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistGrupo)

        If oDR("ACEITA_LACRE") IsNot DBNull.Value Then
            obj._AceitaLacre = oDR("ACEITA_LACRE")
        Else
            obj._AceitaLacre = Nothing
        End If
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_CHECKLIST_GRUPO") IsNot DBNull.Value Then
            obj._CodChecklistGrupo = oDR("COD_CHECKLIST_GRUPO")
        Else
            obj._CodChecklistGrupo = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR("REGRAS_OBJETO") IsNot DBNull.Value Then
            obj._RegrasObjeto = oDR("REGRAS_OBJETO")
        Else
            obj._RegrasObjeto = String.Empty
        End If
        If oDR("TIPO_OBJETO") IsNot DBNull.Value Then
            obj._TipoObjeto = oDR("TIPO_OBJETO")
        Else
            obj._TipoObjeto = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Inserts when _CodChecklistGrupo is Nothing; otherwise it updates the row with that key, but
    ''' only while its TSTAMP still matches. Afterwards obj holds the generated key after an insert,
    ''' and the stored stamp in both cases. Without Trans, all of this runs in a transaction that is
    ''' opened and committed here.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistGrupo, Optional ByVal Trans As Object = Nothing)

        Dim cnn As SqlClient.SqlConnection = Nothing
        Dim e As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cnn = Trans.Connection
        End If

        Dim bIsNew As Boolean
        Try
            If Not bTransExterna Then
                ' Its own transaction makes the write and the follow-up reads of identity and
                ' stamp one unit, committed together.
                Trans = cnn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cnn
                cmd.Transaction = Trans
                Dim sql As New System.Text.StringBuilder
                With cmd
                    If obj._CodChecklistGrupo Is Nothing Then
                        bIsNew = True
                        sql.Append("INSERT INTO CHECKLIST_GRUPOS( ")
                        sql.Append("	ACEITA_LACRE ")
                        sql.Append("	,ATIVO ")
                        sql.Append("	,NOME ")
                        sql.Append("	,REGRAS_OBJETO ")
                        sql.Append("	,TIPO_OBJETO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@ACEITA_LACRE ")
                        sql.Append("	,@ATIVO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@REGRAS_OBJETO ")
                        sql.Append("	,@TIPO_OBJETO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE CHECKLIST_GRUPOS SET ")
                        sql.Append("	ACEITA_LACRE = @ACEITA_LACRE ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,REGRAS_OBJETO = @REGRAS_OBJETO ")
                        sql.Append("	,TIPO_OBJETO = @TIPO_OBJETO ")
                        sql.Append("WHERE	COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")
                        ' Optimistic concurrency check. _Tstamp holds the row version as read by
                        ' SqlSelect, which casts it to INT, so the column is cast to INT here.
                        ' If another save changed the row, or it was deleted, no row matches and
                        ' the update affects 0 rows.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' ParametrosSqlCommand adds @COD_CHECKLIST_GRUPO only when the key is set,
                    ' which is the UPDATE case whose WHERE needs it; the INSERT text never refers
                    ' to it.
                    DBChecklistGrupo.ParametrosSqlCommand(cmd, obj)

                    .CommandText = sql.ToString
                    ' Zero affected rows means the update matched no row, so the row is gone or
                    ' its stamp changed. The error is stored, the own transaction is rolled back,
                    ' and Exit Try skips the reads below. The exception is thrown after Finally; a
                    ' caller's transaction is left for the caller to handle.
                    If .ExecuteNonQuery = 0 Then
                        e = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_GRUPOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bIsNew Then
                    cmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value made on this connection. It is
                    ' read right after the insert, inside the same transaction.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistGrupo = CInt(cmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_GRUPOS WHERE COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO"
                cmd.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar)
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlX As SqlClient.SqlException
            ' Duplicate-key errors become a message saying NOME cannot repeat. Any other SQL error
            ' gets the generic save message.
            If sqlX.Number = SQL_CHAVE_DUPLICADA Or sqlX.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                e = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_GRUPOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistGruposColNOME"))), sqlX)
            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), sqlX)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing can no longer be rolled back, so
                ' Rollback is attempted only while it is still live.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e
        Finally
            ' A new group whose save failed does not keep the key and stamp read before the failure.
            If bIsNew AndAlso e IsNot Nothing Then
                obj._CodChecklistGrupo = Nothing
                obj._Tstamp = Nothing
            End If
            ' The release sits in Finally so the connection is returned even when the catch blocks
            ' rethrow.
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(cnn)
            End If
        End Try

        ' e can only be set here by the zero-rows case, because its Exit Try bypassed the throws
        ' inside the catch blocks.
        If e IsNot Nothing Then
            Throw e
        End If

    End Sub
    ''' <summary>
    ''' Deletes the row with obj's key, in its own transaction when none is given. The key must have
    ''' a value, since reading .Value on Nothing throws, and that lands in the generic catch. There
    ''' is no stamp check, and deleting a row that is already gone affects zero rows without any
    ''' error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistGrupo, Optional ByVal Trans As Object = Nothing)

        Dim cnn As SqlClient.SqlConnection = Nothing
        Dim e As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cnn = Trans.Connection
        End If

        Dim sql As System.Text.StringBuilder

        Try
            If Not bTransExterna Then
                Trans = cnn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cnn
                cmd.Transaction = Trans
                With cmd
                    sql = New System.Text.StringBuilder
                    sql.Append("DELETE FROM CHECKLIST_GRUPOS ")
                    sql.Append("WHERE	COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")

                    .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo.Value)

                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlX As SqlClient.SqlException
            ' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message. Unlike
            ' in Salva, both catches only store e, and the throw comes after the connection is
            ' released.
            If sqlX.Number = SQL_POSSUI_DEPENDENCIAS Then
                e = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), sqlX)
            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), sqlX)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(cnn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

    End Sub

    ''' <summary>
    ''' Adds one parameter per column that Salva writes. Unset values are sent as DBNull with an
    ''' explicit SqlDbType, so the column receives NULL, and an empty NOME or REGRAS_OBJETO is
    ''' stored as NULL rather than as an empty string.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistGrupo)
        With oCmd
            If obj._CodChecklistGrupo.HasValue Then
                .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo.Value)
            End If
            If obj._AceitaLacre IsNot Nothing Then
                .Parameters.AddWithValue("@ACEITA_LACRE", obj._AceitaLacre)
            Else
                .Parameters.Add("@ACEITA_LACRE", Data.SqlDbType.Bit)
                .Parameters("@ACEITA_LACRE").Value = DBNull.Value
            End If
            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo)
            Else
                .Parameters.Add("@ATIVO", Data.SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            ' In VB, Nothing <> String.Empty is False, so a Nothing name is also sent as NULL.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", Data.SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._RegrasObjeto <> String.Empty Then
                .Parameters.AddWithValue("@REGRAS_OBJETO", obj._RegrasObjeto)
            Else
                .Parameters.Add("@REGRAS_OBJETO", Data.SqlDbType.VarChar)
                .Parameters("@REGRAS_OBJETO").Value = DBNull.Value
            End If
            If obj._TipoObjeto IsNot Nothing Then
                .Parameters.AddWithValue("@TIPO_OBJETO", obj._TipoObjeto.Value)
            Else
                .Parameters.Add("@TIPO_OBJETO", Data.SqlDbType.Int)
                .Parameters("@TIPO_OBJETO").Value = DBNull.Value
            End If
        End With
    End Sub

    '' funcionalidades

    Protected Shared Sub MontaFiltrosCheckListsGruposAResponder(ByVal CodUsuario As Integer, ByVal CodTipoEquipe As Integer, ByVal CodChecklistTipo As Integer, _
                                                                ByRef sb As Text.StringBuilder, _
                                                                ByRef oCmd As SqlClient.SqlCommand)


        ' Links each group to its checklist types, team permissions, user permissions and
        ' permission records. One group can match through several permission rows, which is why
        ' the caller selects DISTINCT.
        sb.Append("	INNER JOIN	CHECKLIST_GRUPOS_TIPOS TG	ON P.COD_CHECKLIST_GRUPO = TG.COD_CHECKLIST_GRUPO ")
        sb.Append("	INNER JOIN	CHECKLIST_TIPOS CT	ON TG.COD_CHECKLIST_TIPO = CT.COD_CHECKLIST_TIPO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES_EQUIPES PE		ON P.COD_CHECKLIST_GRUPO = PE.COD_CHECKLIST_GRUPO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES_USUARIOS PU	ON PE.COD_CHECKLIST_PERMISSAO = PU.COD_CHECKLIST_PERMISSAO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES CP	ON PU.COD_CHECKLIST_PERMISSAO = CP.COD_CHECKLIST_PERMISSAO ")

        ' Only answer-type permissions count; the enum value is written into the text as its
        ' number.
        sb.AppendFormat("WHERE	CP.TIPO_PERMISSAO = {0} ", CStr(eChecklistTipoPermissao.Responder))
        sb.Append("AND		PU.COD_USUARIO = @CodUsuario ")
        ' A team permission with a NULL team type applies to any team; otherwise it must equal the
        ' given team type.
        sb.Append("AND		(PE.COD_TIPO_EQUIPE IS NULL OR PE.COD_TIPO_EQUIPE = @CodTipoEquipe ) ")
        sb.Append("AND		CP.ATIVO = 1")
        sb.Append("AND		P.ATIVO = 1")
        sb.Append("AND		CT.ATIVO = 1")
        ' The chosen checklist type must target the same object type as the group.
        sb.Append("AND		CT.TIPO_OBJETO = P.TIPO_OBJETO ")
        sb.Append("AND		CT.COD_CHECKLIST_TIPO = @CodChecklistTipo ")

        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
        oCmd.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
        oCmd.Parameters.AddWithValue("@CodChecklistTipo", CodChecklistTipo)
    End Sub
    ''' <summary>
    ''' Returns the active groups the user may answer for the given checklist type and team type, as
    ''' full objects. For example, a group reached through two matching team permissions yields two
    ''' identical joined rows, and DISTINCT keeps only one of them.
    ''' </summary>
    Public Shared Function ChecklistsGruposAResponder(ByVal CodUsuario As Integer, ByVal CodTipoEquipe As Integer, ByVal CodChecklistTipo As Integer, Optional Trans As Object = Nothing) As Generic.List(Of BOChecklistGrupo)

        Dim cnn As SqlClient.SqlConnection = Nothing

        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
            End Try
        Else
            cnn = Trans.Connection
        End If

        Dim sql As System.Text.StringBuilder, e As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        Dim oList As New Generic.List(Of BOChecklistGrupo)
        Dim obj As BOChecklistGrupo
        Try

            Using cmd As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder
                sql.Append(DBChecklistGrupo.SqlSelect)
                ' Replace hits the single SELECT in SqlSelect and turns it into SELECT DISTINCT
                ' before the joins are appended.
                sql.Replace("SELECT", "SELECT DISTINCT")
                MontaFiltrosCheckListsGruposAResponder(CodUsuario, CodTipoEquipe, CodChecklistTipo, sql, cmd)
                cmd.CommandText = sql.ToString
                cmd.Connection = cnn
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader
                Do While dr.Read
                    obj = New BOChecklistGrupo : CarregaDR(dr, obj)
                    oList.Add(obj)
                Loop

                dr.Close() : dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_GRUPOSSingular")), ex)
        End Try

        ' The connection is released only when it was opened here; a caller's transaction keeps
        ' its own connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)

        If e IsNot Nothing Then Throw e

        Return oList
    End Function
End Class
End Namespace
