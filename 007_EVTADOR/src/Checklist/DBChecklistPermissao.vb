' Reads and writes rows of the CHECKLIST_PERMISSOES table as BOChecklistPermissao objects: loading
' one by code or by NOME, loading filtered arrays or list items, saving with an insert or an
' optimistic update, and deleting. SqlSelect and CarregaDR are shared by the readers, so the
' column list and the row-to-object mapping live in one place, and MontaFiltros appends WHERE
' conditions while carrying a bWhere flag that the caller keeps using. Each public method accepts
' an optional late-bound Trans. When Trans is Nothing, the method takes its own connection from
' DBControl and releases it at the end. When Trans is given, the method runs on that transaction's
' connection and leaves commit and release to the caller. Failures reach the caller as
' ApplicationException with the original exception inside.
Imports TeldeRex
Namespace Checklist
''' <summary>
''' Holds only Shared methods and no state, so calls never depend on each other. Every statement
''' targets CHECKLIST_PERMISSOES through connections for eDatabases.CHK.
''' </summary>
Public Class DBChecklistPermissao

    ''' <summary>
    ''' Fills obj from the row whose COD_CHECKLIST_PERMISSAO equals the given code and returns True
    ''' only when such a row exists. For a code with no row, the result is False and obj keeps
    ''' whatever values it already had.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistPermissao, _
                              ByVal CodChecklistPermissao As Integer, _
                              Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bLoad As Boolean = False

        ' Trans is late bound. When given, it must expose Connection and cast to SqlTransaction
        ' (see the command setup below), so the SELECT joins the caller's open transaction.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                ' A connection failure is thrown at once, because there is nothing yet to release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            sql = New Text.StringBuilder

            ' Comando SELECT
            sql.Append(SqlSelect())
            ' Cláusula WHERE
            sql.Append("WHERE  COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO ")

            Using cmd As New SqlClient.SqlCommand(sql.ToString(), cn)

                cmd.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", CodChecklistPermissao)
                If Trans IsNot Nothing Then cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                ' Executa o SELECT
                dr = cmd.ExecuteReader

                ' Only the first row is read. The method reports True or False and never counts
                ' rows.
                If dr.Read Then
                    bLoad = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()

            End Using

        Catch ex As Exception

            ' The error is kept in erro instead of thrown here, so the connection release below
            ' still runs before the exception leaves the method.
            DBControl.FechaDataReader(dr)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)

        End Try
        ' Only a connection this method obtained is released. A caller's transaction keeps its
        ' connection open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If erro IsNot Nothing Then Throw erro
        Return bLoad
    End Function
	''' <summary>
	''' Works like Carrega but matches NOME with plain equality (no LIKE), filling obj from the
	''' first matching row and returning whether one was found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOChecklistPermissao, _
                             	ByVal Nome As String, _
                             	Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bLoad As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            Using cmd As New SqlClient.SqlCommand

                sql = New Text.StringBuilder

                ' Comando SELECT
                sql.Append(SqlSelect())
                ' Cláusula WHERE
                sql.Append("WHERE  NOME = @NOME ")

                cmd.Parameters.AddWithValue("@NOME", Nome)

                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                ' Executa o SELECT
                dr = cmd.ExecuteReader

                If dr.Read Then
                    bLoad = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' With the reader cleared, a failure after this point passes Nothing to
                ' FechaDataReader rather than an already closed reader.
                dr = Nothing
            End Using
        Catch ex As Exception

            DBControl.FechaDataReader(dr)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)

        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If erro IsNot Nothing Then Throw erro
        Return bLoad
    End Function
    ''' <summary>
    ''' Replaces oList.Items with one SyleNia.ListItem per matching row, ordered by NOME, built from
    ''' NOME first and the code as a string second. Filtro narrows the rows, codes in oExceptionList
    ''' are left out, and nMaxReg above zero caps the count.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                    ByVal Filtro As FiltroChecklistPermissao, _
                                    ByVal oExceptionList As Object, _
                                    Optional ByVal nMaxReg As Int32 = 0, _
                                    Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                ' Selects only two columns instead of using SqlSelect. Their order is what the
                ' dr(0) and dr(1) reads further down depend on.
                sql.Append("SELECT" & ControlChars.Tab)
                If nMaxReg > 0 Then
                    ' Example: nMaxReg = 10 gives "SELECT<tab>TOP 10 COD_CHECKLIST_PERMISSAO,
                    ' NOME". A zero or negative value adds no limit.
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If

                sql.Append("COD_CHECKLIST_PERMISSAO, NOME ")
                ' The alias P is required because MontaFiltros qualifies every column with P.
                sql.Append("FROM" & ControlChars.Tab & "CHECKLIST_PERMISSOES AS P ")

                ' Cláusula WHERE
                MontaFiltros(Filtro, sql, cmd, bWhere)

                ' The exclusion is added only for a non-empty list, because an empty "NOT IN ( )"
                ' is not valid SQL. A Nothing list adds no exclusion at all.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    ' bWhere, as left by MontaFiltros, decides whether this condition opens the
                    ' WHERE clause or joins it with AND.
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" COD_CHECKLIST_PERMISSAO NOT IN ( ")
                    Dim sb As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    ' oExceptionList and oList are late bound and must expose Items. Each
                    ' exclusion item must be a SyleNia.ListItem whose Value is a code.
                    For Each obj As SyleNia.ListItem In oExceptionList.Items
                        If sb.Length > 0 Then
                            sb.Append(",")
                        End If
                        ' Each excluded code gets its own numbered parameter. Example: three items
                        ' produce "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )" with three bound
                        ' values, and these names cannot collide with the names MontaFiltros uses.
                        sb.Append("@EXCECAO" & nExcecao.ToString())
                        cmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString(), obj.Value)
                        nExcecao += 1
                    Next obj
                    sql.Append(sb.ToString())
                    sql.Append(" ) ")
                End If

                ' Cláusula ORDER BY
                sql.Append("ORDER BY NOME ")

                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                dr = cmd.ExecuteReader()
                ' The list is cleared only after the query has run. If ExecuteReader fails, oList
                ' keeps its old items. A failure during the read loop leaves the items added so
                ' far.
                oList.Items.Clear()

                While dr.Read()
                    ' The integer code is converted to String for the item. A NULL NOME fails this
                    ' conversion, and the failure is reported as a list-load error.
                    oList.Items.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                End While

                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If erro IsNot Nothing Then Throw erro
    End Sub

    ''' <summary>
    ''' Returns one new BOChecklistPermissao per row that matches Filtro, filled through CarregaDR,
    ''' in the order the database returns them, since no ORDER BY is added. When no rows match, the
    ''' result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistPermissao, _
                                  Optional ByVal nMaxReg As Int32 = 0, _
                                  Optional ByVal Trans As Object = Nothing) As BOChecklistPermissao()
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim aLista As New System.Collections.ArrayList
        Dim obj As BOChecklistPermissao

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            Using cmd As New SqlClient.SqlCommand

                sql = New Text.StringBuilder
                sql.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. At this point the builder
                    ' holds only the SqlSelect text, which has a single leading SELECT, so only
                    ' that one changes. Example: nMaxReg = 5 gives "SELECT TOP 5<tab>ATIVO ...".
                    ' This step must run before MontaFiltros appends anything.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sql, cmd, bWhere)
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                dr = cmd.ExecuteReader()

                While dr.Read()
                    obj = New BOChecklistPermissao
                    CarregaDR(dr, obj)
                    aLista.Add(obj)
                End While

                dr.Close()
                dr = Nothing

            End Using

        Catch ex As Exception

            DBControl.FechaDataReader(dr)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)

        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If erro IsNot Nothing Then Throw erro
        ' The ArrayList is converted into a typed array of BOChecklistPermissao.
        Return CType(aLista.ToArray(GetType(BOChecklistPermissao)), BOChecklistPermissao())
    End Function
    ''' <summary>
    ''' Appends one condition for each filter field that is set, joining them with AND. bWhere is
    ''' ByRef, so the caller knows whether a WHERE already exists and can keep adding conditions. A
    ''' Nothing Filtro adds nothing, and every row is returned. Each condition, except the timestamp
    ''' check, binds its value as a command parameter.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistPermissao, ByRef sb As Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(ControlChars.Tab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodChecklistPermissao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(ControlChars.Tab & "P.COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao ")
                oCmd.Parameters.AddWithValue("@CodChecklistPermissao", Filtro.CodChecklistPermissao.Value)
            End If

            ' In VB, Nothing compares equal to String.Empty, so a Nome of Nothing also adds no
            ' condition.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The pattern is used exactly as given. Example: "Adm%" matches names starting
                ' with Adm, while a value without wildcards matches only that exact name.
                sb.Append(ControlChars.Tab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.TipoPermissao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(ControlChars.Tab & "P.TIPO_PERMISSAO = @TipoPermissao ")
                oCmd.Parameters.AddWithValue("@TipoPermissao", Filtro.TipoPermissao.Value)
            End If
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps rows whose stamp, cast to INT as SqlSelect returns it, is greater than the
                ' given value. Example: 1500 keeps rows stamped 1501 and above. The number is
                ' written into the SQL text rather than bound as a parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list that CarregaDR reads by name. TSTAMP is cast to INT but keeps
    ''' its own column name, so CarregaDR can read it as an Integer.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New Text.StringBuilder

        ' Comando SELECT
        sb.Append("SELECT" & ControlChars.Tab & "ATIVO ")
        sb.Append(ControlChars.Tab & ",COD_CHECKLIST_PERMISSAO ")
        sb.Append(ControlChars.Tab & ",NOME ")
        sb.Append(ControlChars.Tab & ",TIPO_PERMISSAO ")
        sb.Append(ControlChars.Tab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & ControlChars.Tab & "CHECKLIST_PERMISSOES P ")

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Copies the current reader row into obj's fields. Every NULL becomes Nothing, except NOME,
    ''' which becomes String.Empty, the same value ParametrosSqlCommand turns back into NULL on
    ''' save. The reader must supply every column SqlSelect lists, so the two-column list query
    ''' cannot use this method.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistPermissao)

        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("COD_CHECKLIST_PERMISSAO") IsNot DBNull.Value Then
            obj._CodChecklistPermissao = CType(oDR.Item("COD_CHECKLIST_PERMISSAO"), Integer?)
        Else
            obj._CodChecklistPermissao = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If

        If oDR.Item("TIPO_PERMISSAO") IsNot DBNull.Value Then
            obj._TipoPermissao = CType(oDR.Item("TIPO_PERMISSAO"), Integer?)
        Else
            obj._TipoPermissao = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If


    End Sub
	''' <summary>
	''' Inserts the row when obj has no code and updates it otherwise. On success, obj carries the
	''' row's code and its current stamp. The method commits or rolls back only a transaction it
	''' opened itself.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOChecklistPermissao, Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing

        Dim bNew As Boolean
        Dim bReusaTrans As Boolean

        If Trans Is Nothing Then
            bReusaTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            bReusaTrans = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' Its own transaction keeps the write and the follow-up reads of the identity and the
            ' stamp on one connection, and commits them as one unit.
            If Not bReusaTrans Then Trans = cn.BeginTransaction()

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                sql = New Text.StringBuilder
                ' Comando INSERT ou UPDATE ?
                With cmd
                    If obj._CodChecklistPermissao Is Nothing Then
                        bNew = True

                        ' Comando INSERT
                        sql.Append("INSERT INTO CHECKLIST_PERMISSOES( ")
                        sql.Append(ControlChars.Tab & "ATIVO ")
                        sql.Append(ControlChars.Tab & ",NOME ")
                        sql.Append(ControlChars.Tab & ",TIPO_PERMISSAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append(ControlChars.Tab & "@ATIVO ")
                        sql.Append(ControlChars.Tab & ",@NOME ")
                        sql.Append(ControlChars.Tab & ",@TIPO_PERMISSAO ")
                        sql.Append(") ")

                    Else

                        ' Comando UPDATE
                        sql.Append("UPDATE CHECKLIST_PERMISSOES SET ")
                        sql.Append(ControlChars.Tab & "ATIVO = @ATIVO ")
                        sql.Append(ControlChars.Tab & ",NOME = @NOME ")
                        sql.Append(ControlChars.Tab & ",TIPO_PERMISSAO = @TIPO_PERMISSAO ")
                        ' Cláusula WHERE 
                        sql.Append("WHERE" & ControlChars.Tab & "COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO ")
                        ' Optimistic concurrency check: the row is updated only if its TSTAMP
                        ' still equals the value CarregaDR read. SqlSelect returned that value
                        ' cast to INT, so the row's stamp is cast to INT too for the
                        ' compare.
                        sql.Append("AND" & ControlChars.Tab & "@TSTAMP = CAST([TSTAMP] AS INT) ")

                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The code parameter is added only when obj has a code, so the INSERT gets no
                    ' unused code parameter. ATIVO, NOME and TIPO_PERMISSAO are bound for both
                    ' statements.
                    ParametrosSqlCommand(cmd, obj)
                    .CommandText = sql.ToString()
                    ' For an UPDATE, zero affected rows means the row is gone or its stamp has
                    ' changed. Exit Try skips the reads and the commit below. Finally still runs,
                    ' and erro is thrown after the Try. With a caller's transaction nothing is
                    ' rolled back here, so the caller decides what happens to it.
                    If .ExecuteNonQuery() = 0 Then
                        ' Informa que o dado foi alterado
                        erro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")))
                        If Not bReusaTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bNew Then
                    cmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection,
                    ' which gives the new row its code.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistPermissao = CType(cmd.ExecuteScalar(), Integer)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_PERMISSOES WHERE COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO"
                cmd.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", obj._CodChecklistPermissao.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar())

            End Using

            If Not bReusaTrans Then

                ' O processamento chegou até aqui, commita e 
                ' libera a transação
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A duplicate-key error is reported as a repeated NOME, and any other SQL error as a
            ' general save failure.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ' Duplicidade de chave
                erro = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabCHECKLIST_PERMISSOESSingular"), _
                String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistPermissoesColNOME"))), ex)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End If
            If Not bReusaTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection. A
                ' completed SqlTransaction no longer has one, and calling Rollback on it would
                ' throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The exception leaves from here, but Finally still runs first: it clears the code of
            ' a failed insert and releases an owned connection.
            Throw erro

        Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            If Not bReusaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw erro
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bNew AndAlso erro IsNot Nothing Then obj._CodChecklistPermissao = Nothing : obj._Tstamp = Nothing
            ' Only a connection this method obtained is released, and only after the transaction
            ' is finished.
            If Not bReusaTrans Then DBControl.ReleaseDBConnection(cn)
        End Try
        If erro IsNot Nothing Then Throw erro
    End Sub
    ''' <summary>
    ''' Deletes the row with obj's code, with no stamp check. Zero affected rows is not treated as
    ''' an error, and obj is not modified. obj must have a code, otherwise reading .Value fails and
    ''' the failure is reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistPermissao, Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim erro As ApplicationException = Nothing

        ' Booleana de reuso de transação, se já foi aberta uma na 
        ' classe de negócios, reutiliza a transação, do contrário, 
        ' cria uma nova transação 
        Dim bReusaTrans As Boolean

        ' Verifica se foi passado o objeto Transaction por parâmetro
        If Trans Is Nothing Then
            bReusaTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End Try
        Else
            bReusaTrans = True ' Define que a Transaction foi aberta por fora
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            ' Se já existe uma transação aberta por fora desta classe
            ' não abre nova Transaction
            If Not bReusaTrans Then
                Trans = cn.BeginTransaction()
            End If

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With cmd
                    sql = New Text.StringBuilder
                    ' Comando DELETE
                    sql.Append("DELETE FROM CHECKLIST_PERMISSOES ")
                    ' Cláusula WHERE 
                    sql.Append("WHERE" & ControlChars.Tab & "COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO ")
                    .Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", obj._CodChecklistPermissao.Value)
                    .CommandText = sql.ToString()
                    .ExecuteNonQuery()
                End With

            End Using

            ' Se a transação foi criada por esta classe, commita e libera
            ' a transação
            If Not bReusaTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException

            ' A dependency error gets its own message. Every other SQL error gets the general
            ' removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' Erro de chave estrangeira
                erro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)
            End If

            ' Desfaz a transação se ela foi aberta nesta classe
            If Not bReusaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception

            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_PERMISSOESSingular")), ex)

            ' Desfaz a transação se ela foi aberta nesta classe
            If Not bReusaTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try
        ' Here the errors are held rather than thrown inside the Catch blocks, so this release
        ' runs before the rethrow.
        If Not bReusaTrans Then DBControl.ReleaseDBConnection(cn)
        If erro IsNot Nothing Then Throw erro
    End Sub
    ''' <summary>
    ''' Binds ATIVO, NOME and TIPO_PERMISSAO for both statements, and the code only when present.
    ''' Missing values are bound as typed NULL parameters, so each still has a SQL type.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistPermissao)

        With oCmd
            ' Parâmetros

            If obj._CodChecklistPermissao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", obj._CodChecklistPermissao.Value)
            End If
            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = System.DBNull.Value
            End If
            ' An empty NOME and a NOME of Nothing are both stored as NULL, which CarregaDR later
            ' reads back as String.Empty.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = System.DBNull.Value
            End If
            If obj._TipoPermissao IsNot Nothing Then
                .Parameters.AddWithValue("@TIPO_PERMISSAO", obj._TipoPermissao.Value)
            Else
                .Parameters.Add("@TIPO_PERMISSAO", SqlDbType.Int)
                .Parameters("@TIPO_PERMISSAO").Value = System.DBNull.Value
            End If

        End With

    End Sub

End Class
End Namespace
