' Reads and writes rows of the PROCEDIMENTOS table for BOProcedimento objects through shared
' methods that share one pattern: use the connection of a passed transaction or else take one from
' DBControl, run parameterized SQL, wrap any failure in an ApplicationException, and release an
' own connection before the error leaves the method. Carrega, CarregaAK1, CarregaArray and
' CarregaDT build on SqlSelect for the column list, and CarregaDR maps DBNull for the rows that
' become objects. The filtered loads add their WHERE clause through MontaFiltros, which shares a
' bWhere flag with the caller. Salva and Remove open and commit their own transaction when none is
' passed, and leave a passed one to the caller. The TSTAMP column, read as INT, backs an
' optimistic concurrency check in Salva.
Imports System.Data.SqlClient
Imports System.Text

Public Class DBProcedimento

    Friend BOProcedimento As Object

#Region " Carrega Procedimento by PK "

    ''' <summary>
    ''' Looks up one row by COD_PROCEDIMENTO and fills obj through CarregaDR, returning True when
    ''' found; when nothing matches, obj is left as it was and the result is False. obj.CurrentDB
    ''' picks the database, so obj must already exist when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProcedimento, ByVal CodProcedimento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' Without a transaction, a connection comes from DBControl and is released at the end;
        ' with one, its connection is reused and left open for the caller. A connection failure is
        ' wrapped and thrown at once, since there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE  COD_PROCEDIMENTO = @COD_PROCEDIMENTO ")

            Using oCmd As SqlCommand = New SqlCommand(sql.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO", CodProcedimento)
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                ' Only the first row is read.
                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed and the error only recorded here; it is thrown after the
            ' connection has been released, so a failed query does not keep the connection.
            DBControl.FechaDataReader(dr)
            oErro = New ApplicationException("Erro durante a carga do Procedimento. ", ex)
        Finally
        End Try

        If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return ret
    End Function

#End Region

#Region " Carrega Procedimento by AK1 "

    ''' <summary>
    ''' Same lookup as Carrega but matching DESCRICAO with plain equality, so no wildcards apply;
    ''' only the first matching row fills obj. No return type is declared, so the True/False result
    ''' comes back typed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOProcedimento, ByVal Descricao As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  DESCRICAO = @DESCRICAO ")
                oCmd.Parameters.AddWithValue("@DESCRICAO", Descricao)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader()
                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' dr is set to Nothing once closed, so a later failure hands FechaDataReader no
                ' reader.
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oErro = New ApplicationException("Erro durante a carga do Procedimento. ", ex)
        Finally
        End Try

        If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return ret
    End Function

#End Region

#Region " Carga de Listas "

#Region " Carrega Lista AK1 exceção "

    ''' <summary>
    ''' Fills a list's Items with description/code pairs, optionally capped at nMaxReg rows,
    ''' filtered by Filtro and excluding every code held in oExceptionList. An nMaxReg of zero or
    ''' less adds no TOP clause, and a Nothing or empty exception list adds no exclusion.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                              ByVal Filtro As FiltroProcedimento, _
                                              ByVal oExceptionList As Object, _
                                              Optional ByVal nMaxReg As Integer = 0, _
                                              Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                ' The database here is always the data warehouse, since no business object is
                ' passed to supply CurrentDB.
                oConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' TOP goes directly after SELECT; e.g. nMaxReg = 25 gives "SELECT TOP 25
                    ' COD_PROCEDIMENTO, DESCRICAO".
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_PROCEDIMENTO, DESCRICAO ")
                ' The alias P is required because MontaFiltros writes its columns as
                ' P.COD_PROCEDIMENTO and P.DESCRICAO.
                sql.Append("FROM	PROCEDIMENTOS AS P ")
                ' MontaFiltros sets bWhere when it writes a WHERE, so the exclusion below knows
                ' whether to open with WHERE or AND.
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                If Not oExceptionList Is Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sql.Append(" AND ")
                        End If

                        sql.Append(" COD_PROCEDIMENTO NOT IN ( ")
                        ' Each item's Value is parsed as an Integer and written back, so only
                        ' numbers reach the SQL text; e.g. values "3" and "07" give "NOT IN ( 3,7
                        ' )". A non-numeric Value raises a FormatException, which the catch block
                        ' wraps.
                        Dim sTmp As New StringBuilder
                        For Each oItem As SyleNia.ListItem In oExceptionList.Items
                            If sTmp.Length > 0 Then sTmp.Append(",")
                            sTmp.Append(Integer.Parse(oItem.Value).ToString)
                        Next
                        sql.Append(sTmp.ToString)
                        sql.Append(" ) ")
                    End If
                End If
                ' ORDER BY 2 sorts on the second selected column, DESCRICAO.
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failed query leaves its
                ' previous items in place.
                oList.Items.Clear()

                While dr.Read
                    ' Each item is built from DESCRICAO (column 1) first and COD_PROCEDIMENTO
                    ' (column 0) second, both converted to strings.
                    oList.Items.Add(New SyleNia.ListItem(CStr(dr(1)), CStr(dr(0))))
                End While

                dr.Close()
                dr = Nothing

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oErro = New ApplicationException("Erro durante a carga do Procedimento. ", ex)
        Finally
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

    End Sub

#End Region

#Region " Carrega coleção "

    ''' <summary>
    ''' Returns each row matching Filtro as a new BOProcedimento filled by CarregaDR, capped at
    ''' nMaxReg when it is positive; no match gives an empty array. No ORDER BY is added, so row
    ''' order is whatever the server returns.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimento, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal Trans As Object = Nothing) As BOProcedimento()
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList
        Dim obj As BOProcedimento

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                While dr.Read
                    ' A new instance per row keeps the array elements separate; reusing one
                    ' instance would leave every element holding the last row.
                    obj = New BOProcedimento
                    CarregaDR(dr, obj)
                    arr.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            ' Rows already read are discarded; only the wrapped error leaves the method.
            oErro = New ApplicationException("Erro durante a carga do array de Procedimento. ", ex)
        Finally
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        ' Passing the element type makes ToArray return a BOProcedimento array rather than an
        ' Object array.
        Return arr.ToArray(GetType(BOProcedimento))
    End Function

    ''' <summary>
    ''' Same query as CarregaArray, but the adapter copies the rows into a DataTable with columns
    ''' COD_PROCEDIMENTO, DESCRICAO and TSTAMP, keeping NULLs as DBNull rather than mapping them.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimento, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As SqlCommand = New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If


                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                ' The adapter runs oCmd as its select command; when nothing matches, the returned
                ' table is empty, not Nothing.
                Dim da As New SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            oErro = New ApplicationException("Erro durante a carga do data table de Procedimento. ", ex)
        Finally
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If

        Return dt
    End Function

#End Region


    ' Cria os filtros de acordo com o objeto de filtro passado.
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProcedimento, _
                                           ByRef sb As StringBuilder, _
                                           ByRef oCmd As SqlCommand, _
                                           ByRef bWhere As Boolean)
        ' A Nothing filter adds no criteria. Each criterion that is set opens with WHERE while
        ' bWhere is still False, else with AND, and adds its own parameter; e.g. CodProcedimentoI
        ' = 10 and CodProcedimentoF = 20 give " WHERE P.COD_PROCEDIMENTO >= @CodProcedimentoI AND
        ' P.COD_PROCEDIMENTO <= @CodProcedimentoF ". bWhere is ByRef, so the caller sees whether a
        ' WHERE was written.
        If Not Filtro Is Nothing Then

            If Filtro.CodProcedimento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO = @CodProcedimento ")
                oCmd.Parameters.AddWithValue("@CodProcedimento", Filtro.CodProcedimento.Value)
            End If

            ' CodProcedimentoI and CodProcedimentoF bound an inclusive range and can be used
            ' alone, together, or alongside an exact CodProcedimento.
            If Filtro.CodProcedimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO >= @CodProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoI", Filtro.CodProcedimentoI.Value)
            End If

            If Filtro.CodProcedimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO <= @CodProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoF", Filtro.CodProcedimentoF.Value)
            End If

            ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing
            ' description also adds no criterion. The value is passed to LIKE unchanged, so any %
            ' or _ wildcards must already be in it.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

        End If
    End Sub

    ' Cria o select básico de coleções deste objeto.
    Protected Shared Function SqlSelect() As String

        Dim sql As New StringBuilder
        sql.Append("SELECT	COD_PROCEDIMENTO ")
        sql.Append("	,DESCRICAO ")
        ' TSTAMP is cast to INT but keeps its column name, which is the name CarregaDR reads and
        ' the form Salva compares against.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The trailing space after the alias P lets a WHERE clause from Carrega, CarregaAK1 or
        ' MontaFiltros follow directly.
        sql.Append("FROM	PROCEDIMENTOS P ")

        Return sql.ToString
    End Function

    ' Carrega as informações a partir de um DataReader, efetuando o de-DBNull
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProcedimento)
        ' Columns are read by name, so any reader given to CarregaDR must return COD_PROCEDIMENTO,
        ' DESCRICAO and TSTAMP. NULL becomes Nothing for the code and the stamp, and String.Empty
        ' for the description. TSTAMP arrives as a boxed Integer because SqlSelect casts it to
        ' INT, so DirectCast to Integer? succeeds.
        If Not oDR("COD_PROCEDIMENTO") Is DBNull.Value Then obj._CodProcedimento = DirectCast(oDR("COD_PROCEDIMENTO"), Integer?) Else obj._CodProcedimento = Nothing
        If Not oDR("DESCRICAO") Is DBNull.Value Then obj._Descricao = CType(oDR("DESCRICAO"), String) Else obj._Descricao = String.Empty
        If Not oDR("TSTAMP") Is DBNull.Value Then obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
    End Sub
#End Region

#Region " Salva Procedimento "

    ''' <summary>
    ''' Inserts obj when _CodProcedimento is Nothing and updates it otherwise, then reads the key
    ''' and stamp back into obj. With no Trans it runs in its own transaction, committed on success
    ''' and rolled back on failure; with a Trans, commit and rollback are left to the caller and the
    ''' connection stays open.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProcedimento, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim bInheredTrans As Boolean

        If Trans Is Nothing Then
            bInheredTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bInheredTrans = True
            oConn = Trans.Connection
        End If

        Try
            If bInheredTrans = False Then Trans = oConn.BeginTransaction
            Using oCmd As SqlCommand = New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sql = New StringBuilder

                With oCmd
                    If obj._CodProcedimento Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO PROCEDIMENTOS( ")

                        sql.Append("	DESCRICAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@DESCRICAO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE PROCEDIMENTOS SET ")

                        sql.Append("	DESCRICAO = @DESCRICAO ")
                        ' The update matches only when both key and stamp agree, so a row changed
                        ' elsewhere since obj was loaded is not touched.
                        sql.Append("WHERE	COD_PROCEDIMENTO = @COD_PROCEDIMENTO ")
                        .Parameters.AddWithValue("@COD_PROCEDIMENTO", obj._CodProcedimento.Value)
                        ' The TSTAMP value that SqlSelect read as INT is compared with the column
                        ' cast to INT the same way.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If


                    ' An empty or Nothing description is sent as a NULL VarChar parameter.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If


                    .CommandText = sql.ToString
                    ' Zero affected rows is reported as a change by another user, for inserts as
                    ' well as updates. Exit Try skips the commit and the catch blocks; Finally
                    ' still runs, and oErro is thrown after it.
                    If .ExecuteNonQuery = 0 Then
                        oErro = New ApplicationException("Este Procedimento foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If bInheredTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY on this connection gives the identity value generated by the
                    ' insert, which becomes obj's key.
                    obj._CodProcedimento = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PROCEDIMENTOS WHERE COD_PROCEDIMENTO = @COD_PROCEDIMENTO"
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO", obj._CodProcedimento.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If bInheredTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' The two duplicate-key error numbers get a message about a repeated DESCRICAO; any
            ' other SQL error gets the generic message.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErro = New ApplicationException("Este procedimento já está cadastrado no sistema. Não pode haver repetição entre DESCRICAO  ", exSql)
            Else
                oErro = New ApplicationException("Erro durante a gravação do procedimento. ", exSql)
            End If

            ' Rollback is attempted only on an own transaction that is still active, since a
            ' finished SqlTransaction reports Connection as Nothing.
            If bInheredTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally first, so the key reset and the connection release
            ' happen before the caller sees the error.
            Throw oErro

        Catch ex As Exception
            oErro = New ApplicationException("Erro durante a gravação do procedimento. ", ex)
            If bInheredTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oErro
        Finally
            ' On a failed insert the key read from @@IDENTITY is cleared, so obj stays in insert
            ' state and a retry inserts again rather than updating.
            If bInsert AndAlso oErro IsNot Nothing Then obj._CodProcedimento = Nothing
            If bInheredTrans = False Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' Reached only through the Exit Try path above; the catch blocks throw on their own.
        If Not (oErro Is Nothing) Then
            Throw oErro
        End If
    End Sub

#End Region

#Region " Remove Procedimento "

    ''' <summary>
    ''' Deletes the row with obj's key in one DELETE, with no stamp check and no row-count check, so
    ''' a key with no row completes without error; obj itself is not changed. A Nothing key makes
    ''' .Value throw, and that error is caught and wrapped.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProcedimento, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim bInheredTrans As Boolean

        If Trans Is Nothing Then
            bInheredTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Procedimento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bInheredTrans = True
            oConn = Trans.Connection
        End If

        Try
            If bInheredTrans = False Then Trans = oConn.BeginTransaction

            Using oCmd As SqlCommand = New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM PROCEDIMENTOS ")
                    sql.Append("WHERE	COD_PROCEDIMENTO = @COD_PROCEDIMENTO ")
                    .Parameters.AddWithValue("@COD_PROCEDIMENTO", obj._CodProcedimento.Value)


                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With

            End Using

            If bInheredTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a delete blocked by rows that depend on this one,
            ' which gets its own message.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErro = New ApplicationException("Este procedimento não pode ser removido porque outros objetos dependem dele.", exSql)
            Else
                oErro = New ApplicationException("Erro durante a remoção do procedimento. ", exSql)
            End If

            If bInheredTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErro = New ApplicationException("Erro durante a remoção do procedimento. ", ex)
            If bInheredTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike in Salva, the catch blocks here only record the error, so the connection is
        ' released before it is thrown.
        If bInheredTrans = False Then DBControl.ReleaseDBConnection(oConn)

        If Not (oErro Is Nothing) Then
            Throw oErro
        End If
    End Sub

#End Region

End Class
