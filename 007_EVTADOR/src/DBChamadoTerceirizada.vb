' Reads and writes CHAMADOS_TERCEIRIZADAS rows for BOChamadoTerceirizada objects through shared
' methods. Every query starts from the column list built by SqlSelect. The single-row loaders add
' a fixed key condition, while CarregaArray and CarregaDT add conditions from a filter object
' through MontaFiltros. CarregaDR copies each reader row into the object's private fields. Salva
' chooses between INSERT and UPDATE, and Remove deletes by the table code. Each public method
' takes an optional transaction: with one, it reuses that transaction's connection and leaves
' commit, rollback and release to the caller; without one, it opens its own connection and, for
' writes, its own transaction.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Imports SAPHPBO

Public Class DBChamadoTerceirizada

    ''' <summary>
    ''' Loads the row whose COD_CHAMADO_TERCEIRIZADA equals the given code into obj and returns
    ''' True; returns False and leaves obj untouched when no row matches. obj must not be Nothing,
    ''' because its CurrentDB selects the database when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChamadoTerceirizada, ByVal CodChamadoTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        ' Connection rule shared by every method here: without Trans, a connection is opened
        ' through DBControl and any failure is wrapped with a connection message; with Trans, the
        ' transaction's own connection is reused and must not be released here.
        If Trans Is Nothing Then Try : oConn = DBControl.GetDBConnection(obj.CurrentDB) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        Try

            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_CHAMADO_TERCEIRIZADA = @COD_CHAMADO_TERCEIRIZADA ")

            Using oCmd As SqlCommand = New SqlCommand(sql.ToString(), oConn)

                oCmd.Parameters.AddWithValue("@COD_CHAMADO_TERCEIRIZADA", CodChamadoTerceirizada)

                ' SqlClient refuses to run a command on a connection that has a pending local
                ' transaction unless the command is enlisted in it, so the transaction is attached
                ' before executing.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                dr = oCmd.ExecuteReader()

                If dr.Read() Then
                    bFound = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()

            End Using

        Catch e As Exception
            ' The reader is closed before the error is wrapped, so the connection can be released
            ' by the lines below.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do ChamadoTerceirizada. ", e)
        End Try

        ' Runs on success and on failure, because the exception is only stored in ex and rethrown
        ' afterwards; only a connection this method opened is released.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If ex IsNot Nothing Then Throw ex

        Return bFound
    End Function

    ''' <summary>
    ''' Same flow as Carrega, keyed by COD_CHAMADO instead. There is no ORDER BY, so if several rows
    ''' share that code, only the first one the server returns is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChamadoTerceirizada, ByVal CodChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then Try : oConn = DBControl.GetDBConnection(obj.CurrentDB) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        Try

            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")

            Using oCmd As SqlCommand = New SqlCommand(sql.ToString(), oConn)

                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)

                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                dr = oCmd.ExecuteReader()

                If dr.Read() Then
                    bFound = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()

            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do ChamadoTerceirizada. ", e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If ex IsNot Nothing Then Throw ex

        Return bFound
    End Function

    ''' <summary>
    ''' Same flow as Carrega, keyed by the pair COD_CHAMADO_EXT and COD_TERCEIRIZADA; both must
    ''' match. Only the first matching row is read.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOChamadoTerceirizada, ByVal CodChamadoExt As Integer, ByVal CodTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then Try : oConn = DBControl.GetDBConnection(obj.CurrentDB) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        Try

            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_CHAMADO_EXT = @COD_CHAMADO_EXT ")
            sql.Append("AND  COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")

            Using oCmd As SqlCommand = New SqlCommand(sql.ToString(), oConn)

                oCmd.Parameters.AddWithValue("@COD_CHAMADO_EXT", CodChamadoExt)
                oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA", CodTerceirizada)

                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                dr = oCmd.ExecuteReader()

                If dr.Read() Then
                    bFound = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()

            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do ChamadoTerceirizada. ", e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If ex IsNot Nothing Then Throw ex

        Return bFound
    End Function

    ''' <summary>
    ''' Returns every row that passes the filter as a new BOChamadoTerceirizada, up to nMaxReg rows
    ''' when nMaxReg is positive. Zero or a negative value means no limit. Unlike the single-row
    ''' loaders, the database comes from the database argument, since there is no object to ask. No
    ''' match gives a zero-length array.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChamadoTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOChamadoTerceirizada()

        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then Try : oConn = DBControl.GetDBConnection(database) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alItens As New ArrayList()

        Try

            Using oCmd As New SqlCommand()

                sql = New StringBuilder
                sql.Append(SqlSelect)
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' bWhere starts False, so the first condition written opens the WHERE clause.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader()

                ' CarregaDR fills a fresh object for each row, so no field carries over from one
                ' row to the next.
                While dr.Read()
                    Dim obj As New BOChamadoTerceirizada
                    CarregaDR(dr, obj)
                    alItens.Add(obj)
                End While

                dr.Close()
                ' Clearing dr after closing makes the catch below see Nothing if a later step
                ' fails.
                dr = Nothing

            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do array de ChamadoTerceirizada. ", e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If ex IsNot Nothing Then Throw ex

        ' ArrayList.ToArray with the element type builds a typed array, which VB converts to the
        ' declared return type.
        Return alItens.ToArray(GetType(BOChamadoTerceirizada))

    End Function


    ''' <summary>
    ''' Same filtering and row limit as CarregaArray, but returns a DataTable with the six SqlSelect
    ''' columns. The connection is requested without a database argument, so DBControl chooses the
    ''' database.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroChamadoTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then Try : oConn = DBControl.GetDBConnection() : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        Try

            Using oCmd As New SqlCommand()

                sql = New StringBuilder
                sql.Append(SqlSelect)
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                ' Fill uses the command's already open connection and transaction, and no reader
                ' has to be closed by hand on failure.
                Dim da As New SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch e As Exception
            ex = New ApplicationException("Erro durante a carga do data table de ChamadoTerceirizada. ", e)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
        If ex IsNot Nothing Then Throw ex

        Return dt
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamadoTerceirizada, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)


        If Filtro IsNot Nothing Then

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.CodChamadoExt.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO_EXT = @CodChamadoExt ")
                oCmd.Parameters.AddWithValue("@CodChamadoExt", Filtro.CodChamadoExt.Value)
            End If

            If Filtro.CodChamadoExtNulo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' No parameter is needed here: True writes "IS  NULL" (rows without an external
                ' code) and False writes "IS NOT NULL".
                sb.AppendFormat("	P.COD_CHAMADO_EXT IS {0} NULL ", IIf(Filtro.CodChamadoExtNulo.Value, "", "NOT"))
            End If

            If Filtro.CodChamadoTerceirizada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO_TERCEIRIZADA = @CodChamadoTerceirizada ")
                oCmd.Parameters.AddWithValue("@CodChamadoTerceirizada", Filtro.CodChamadoTerceirizada.Value)
            End If

            If Filtro.CodTerceirizada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TERCEIRIZADA = @CodTerceirizada ")
                oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
            End If

            If Filtro.Sincronizado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The flag is written as a literal 1 or 0 rather than a parameter, so it adds no
                ' entry to oCmd.Parameters.
                sb.AppendFormat("P.SINCRONIZADO = {0} ", IIf(Filtro.Sincronizado.Value, "1", "0"))
            End If

            If Filtro.ChamadoAberto.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Links each row to CHAMADOS by COD_CHAMADO and compares SITUACAO with the
                ' Encerrado and Interrompido values of eSituacaoChamado. True keeps calls in
                ' neither situation; False writes the equality form of the same subquery.
                If Filtro.ChamadoAberto.GetValueOrDefault Then
                    sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO <> '{0}' AND SITUACAO <> '{1}' ) ", CStr(eSituacaoChamado.Encerrado), CStr(eSituacaoChamado.Interrompido))
                Else
                    sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO = '{0}' OR SITUACAO = '{1}' ) ", CStr(eSituacaoChamado.Encerrado), CStr(eSituacaoChamado.Interrompido))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the shared column list with the table aliased as P, with no WHERE clause. Every
    ''' caller appends its own conditions, and CarregaDR reads exactly these six column names.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sql As New StringBuilder

        sql.Append("SELECT	COD_CHAMADO ")
        sql.Append("	,COD_CHAMADO_EXT ")
        sql.Append("	,COD_CHAMADO_TERCEIRIZADA ")
        sql.Append("	,COD_TERCEIRIZADA ")
        sql.Append("	,SINCRONIZADO ")
        sql.Append("	,ULTIMO_SINCRONISMO ")
        sql.Append("FROM	CHAMADOS_TERCEIRIZADAS P ")

        Return sql.ToString()

    End Function

    ''' <summary>
    ''' Copies the reader's current row into the object's private fields, turning each DBNull into
    ''' Nothing, which leaves the nullable field without a value. The caller must already have
    ''' called Read with a True result.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChamadoTerceirizada)

        If oDR.Item("COD_CHAMADO") IsNot System.DBNull.Value Then
            obj._CodChamado = oDR.Item("COD_CHAMADO")
        Else
            obj._CodChamado = Nothing
        End If

        If oDR.Item("COD_CHAMADO_EXT") IsNot System.DBNull.Value Then
            obj._CodChamadoExt = oDR.Item("COD_CHAMADO_EXT")
        Else
            obj._CodChamadoExt = Nothing
        End If

        If oDR.Item("COD_CHAMADO_TERCEIRIZADA") IsNot System.DBNull.Value Then
            obj._CodChamadoTerceirizada = oDR.Item("COD_CHAMADO_TERCEIRIZADA")
        Else
            obj._CodChamadoTerceirizada = Nothing
        End If

        If oDR.Item("COD_TERCEIRIZADA") IsNot System.DBNull.Value Then
            obj._CodTerceirizada = oDR.Item("COD_TERCEIRIZADA")
        Else
            obj._CodTerceirizada = Nothing
        End If

        If oDR.Item("SINCRONIZADO") IsNot System.DBNull.Value Then
            obj._Sincronizado = oDR.Item("SINCRONIZADO")
        Else
            obj._Sincronizado = Nothing
        End If

        If oDR.Item("ULTIMO_SINCRONISMO") IsNot System.DBNull.Value Then
            obj._UltimoSincronismo = oDR.Item("ULTIMO_SINCRONISMO")
        Else
            obj._UltimoSincronismo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes obj and, on a new insert, stores the generated code back into it; that is why obj is
    ''' ByRef. A missing row or a duplicate key raises an ApplicationException with a specific
    ''' message.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChamadoTerceirizada, Optional ByVal Trans As Object = Nothing)

        Dim bExTrans As Boolean
        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then bExTrans = False : Try : oConn = DBControl.GetDBConnection(obj.CurrentDB) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else bExTrans = True : oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        ' Taken before any change so the Finally block knows whether the object entered without a
        ' code.
        Dim bNovo As Boolean = Not obj._CodChamadoTerceirizada.HasValue

        Try

            ' Without a caller transaction the write runs in a local one, so the insert and the
            ' identity read below commit or roll back together.
            If Not bExTrans Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlCommand()

                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' Choice of statement: no code with CurrentDB Producao gives an INSERT without the
                ' code column, and the code is read back afterwards. Code 15 with Producao gives
                ' an UPDATE of row 15. Code 15 with DataWarehouse gives an INSERT that includes
                ' code 15. DataWarehouse without a code is rejected on the next line before any
                ' SQL runs.
                Dim bInsertOp As Boolean = (Not obj.CodChamadoTerceirizada.HasValue Or obj.CurrentDB = eDatabases.DataWarehouse)
                If Not obj.CodChamadoTerceirizada.HasValue AndAlso obj.CurrentDB = eDatabases.DataWarehouse Then Throw (New ApplicationException("Chave primária não especificada"))

                sql = New StringBuilder
                If bInsertOp Then

                    sql.Append("INSERT INTO CHAMADOS_TERCEIRIZADAS( ")
                    sql.Append("	COD_CHAMADO ")
                    sql.Append("	,COD_CHAMADO_EXT ")
                    If obj.CodChamadoTerceirizada.HasValue Then
                        sql.Append("	,COD_CHAMADO_TERCEIRIZADA ")
                    End If
                    sql.Append("	,COD_TERCEIRIZADA ")
                    sql.Append("	,SINCRONIZADO ")
                    sql.Append("	,ULTIMO_SINCRONISMO ")
                    sql.Append(") VALUES ( ")
                    sql.Append("	@COD_CHAMADO ")
                    sql.Append("	,@COD_CHAMADO_EXT ")
                    If obj._CodChamadoTerceirizada.HasValue Then
                        sql.Append("	,@COD_CHAMADO_TERCEIRIZADA ")
                        oCmd.Parameters.AddWithValue("@COD_CHAMADO_TERCEIRIZADA", obj._CodChamadoTerceirizada.Value)
                    End If
                    sql.Append("	,@COD_TERCEIRIZADA ")
                    sql.Append("	,@SINCRONIZADO ")
                    sql.Append("	,@ULTIMO_SINCRONISMO ")
                    sql.Append(") ")

                Else

                    sql.Append("UPDATE CHAMADOS_TERCEIRIZADAS ")
                    sql.Append("	SET COD_CHAMADO = @COD_CHAMADO ")
                    sql.Append("	,COD_CHAMADO_EXT = @COD_CHAMADO_EXT ")
                    sql.Append("	,COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
                    sql.Append("	,SINCRONIZADO = @SINCRONIZADO ")
                    sql.Append("	,ULTIMO_SINCRONISMO = @ULTIMO_SINCRONISMO ")
                    sql.Append("WHERE COD_CHAMADO_TERCEIRIZADA = @COD_CHAMADO_TERCEIRIZADA ")

                    oCmd.Parameters.AddWithValue("@COD_CHAMADO_TERCEIRIZADA", obj._CodChamadoTerceirizada.Value)

                End If

                With oCmd
                    ' A nullable without a value is sent as a typed DBNull parameter, so the
                    ' column is written as NULL instead of the parameter being left out. These
                    ' five parameters serve both the INSERT and the UPDATE text.
                    If obj._CodChamado.HasValue Then .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value) Else .Parameters.Add("@COD_CHAMADO", SqlDbType.Int) : .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    If obj._CodChamadoExt.HasValue Then .Parameters.AddWithValue("@COD_CHAMADO_EXT", obj._CodChamadoExt.Value) Else .Parameters.Add("@COD_CHAMADO_EXT", SqlDbType.Int) : .Parameters("@COD_CHAMADO_EXT").Value = DBNull.Value
                    If obj._CodTerceirizada.HasValue Then .Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada.Value) Else .Parameters.Add("@COD_TERCEIRIZADA", SqlDbType.Int) : .Parameters("@COD_TERCEIRIZADA").Value = DBNull.Value
                    If obj._Sincronizado.HasValue Then .Parameters.AddWithValue("@SINCRONIZADO", obj._Sincronizado.Value) Else .Parameters.Add("@SINCRONIZADO", SqlDbType.Bit) : .Parameters("@SINCRONIZADO").Value = DBNull.Value
                    If obj._UltimoSincronismo.HasValue Then .Parameters.AddWithValue("@ULTIMO_SINCRONISMO", obj._UltimoSincronismo.Value) Else .Parameters.Add("@ULTIMO_SINCRONISMO", SqlDbType.DateTime) : .Parameters("@ULTIMO_SINCRONISMO").Value = DBNull.Value
                    .CommandText = sql.ToString()
                    ' Zero affected rows happens when the UPDATE finds no row with this code. The
                    ' method then rolls back its own transaction and leaves the Try, which skips
                    ' the commit; the Finally block and the final Throw still run.
                    If .ExecuteNonQuery() = 0 Then
                        ex = New ApplicationException("Este ChamadoTerceirizada foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If Not bExTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' Only a row inserted without an explicit code reaches this. The parameters are
                ' cleared and @@IDENTITY is read on the same connection and transaction, returning
                ' the identity value just generated by the INSERT.
                If Not obj._CodChamadoTerceirizada.HasValue Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChamadoTerceirizada = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            ' Commit happens only after the identity is read, so a failure before this point rolls
            ' back the inserted row too.
            If Not bExTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exsql As SqlException
            ' The two server error numbers for duplicate keys map to an "already registered"
            ' message; other SQL errors get the generic save message.
            If exsql.Number = SQL_CHAVE_DUPLICADA Or exsql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException("Este chamado terceirizada já está cadastrado no sistema. ", exsql)
            Else
                ex = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", exsql)
            End If
            If Not bExTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction whose Connection is Nothing has already completed, and calling
                ' Rollback on it would throw, so rollback only runs while it is still live.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw (ex)
        Catch e As Exception
            ex = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", e)
            If Not bExTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw (ex)
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bNovo AndAlso ex IsNot Nothing Then obj._CodChamadoTerceirizada = Nothing
            ' The connection is released here for every exit path, including the rethrows above,
            ' but only when this method opened it.
            If Not bExTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try


        If ex IsNot Nothing Then
            Throw ex
        End If


    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_CHAMADO_TERCEIRIZADA matches obj. Unlike Salva, the catch blocks
    ''' do not rethrow: errors are stored in ex and thrown only after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChamadoTerceirizada, Optional ByVal Trans As Object = Nothing)

        Dim bExTrans As Boolean
        Dim oConn As SqlConnection = Nothing
        If Trans Is Nothing Then bExTrans = False : Try : oConn = DBControl.GetDBConnection(obj.CurrentDB) : Catch exConn As Exception : Throw New ApplicationException("ChamadoTerceirizada: Erro durante a conexão com o banco de dados. ", exConn) : End Try Else bExTrans = True : oConn = Trans.Connection

        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing

        Try

            ' Own transaction when the caller gives none, committed below only if the DELETE
            ' succeeds.
            If Not bExTrans Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlCommand()

                oCmd.Connection = oConn
                oCmd.Transaction = Trans


                With oCmd

                    sql = New StringBuilder

                    sql.Append("DELETE FROM CHAMADOS_TERCEIRIZADAS ")
                    sql.Append("WHERE	COD_CHAMADO_TERCEIRIZADA = @COD_CHAMADO_TERCEIRIZADA ")

                    ' Reading Value from a nullable with no value throws
                    ' InvalidOperationException, which the general catch wraps with the removal
                    ' message.
                    .Parameters.AddWithValue("@COD_CHAMADO_TERCEIRIZADA", obj._CodChamadoTerceirizada.Value)
                    .CommandText = sql.ToString()

                    ' The affected-row count is not checked, so a code with no matching row
                    ' completes without an error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exSql As SqlException
            ' The server error number for rows that still have dependents maps to a message saying
            ' other objects depend on this one.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException("Este chamado terceirizada não pode ser removido porque outros objetos dependem dele.", exSql)
            Else
                ex = New ApplicationException("Erro durante a remoção do chamado terceirizada. ", exSql)
            End If
            If Not bExTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ex = New ApplicationException("Erro durante a remoção do chamado terceirizada. ", e)
            If Not bExTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Released only after any rollback has run, and only when this method opened the
        ' connection.
        If Not bExTrans Then DBControl.ReleaseDBConnection(oConn)

        If ex IsNot Nothing Then Throw ex

    End Sub

End Class
