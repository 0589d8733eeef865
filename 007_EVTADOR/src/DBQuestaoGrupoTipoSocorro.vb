' Reads and writes rows of the QUESTOES_GRUPOS_TIPOS_SOCORRO table for BOQuestaoGrupoTipoSocorro
' objects. A row can be loaded by its key or by its three-code combination, and filtered rows can
' be loaded into a list control, an array or a DataTable. Rows are saved with an optimistic TSTAMP
' check and can be deleted. SqlSelect supplies the shared column list. MontaFiltros appends the
' WHERE clauses from a filter object, and CarregaDR copies one reader row into the object's
' fields. Every public method takes an optional Trans: when it is given, the method runs on that
' transaction's connection; otherwise it gets a connection from DBControl and releases it before
' returning or rethrowing. Option Strict Off is what lets Trans, oList and oExceptionList be typed
' As Object and be used through late-bound members such as Connection and Items.
Option Strict OFF
Imports System
Imports System.Collections
Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports SyleNia
Imports TeldeRex

Public Class DBQuestaoGrupoTipoSocorro

    Friend BOQuestaoGrupoTipoSocorro As Object

    ''' <summary>
    ''' Loads the row whose key equals CodQuestaoGrupoTipoSocorro into obj and returns True, or
    ''' returns False and leaves obj unchanged when no row matches. obj must already be an instance,
    ''' because CarregaDR writes into its fields rather than creating it.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOQuestaoGrupoTipoSocorro, ByVal CodQuestaoGrupoTipoSocorro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' With no transaction the method gets and later releases its own connection. A failure to
        ' connect is wrapped and thrown at once, because there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            ' Trans is typed As Object, so Connection is resolved at run time; the caller's
            ' transaction must be open on a live connection.
            dbConn = Trans.Connection
        End If

        Try
            sql = New StringBuilder()
            ' SqlSelect ends with "FROM ... P " and has no WHERE, so the key condition can be
            ' appended directly.
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_QUESTAO_GRUPO_TIPO_SOCORRO = @COD_QUESTAO_GRUPO_TIPO_SOCORRO ")
            Using dbCmd As New SqlCommand(sql.ToString(), dbConn)
                dbCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_SOCORRO", CodQuestaoGrupoTipoSocorro)
                ' A command on a connection that has an open transaction must be given that
                ' transaction, so the caller's Trans is attached here.
                If Not Trans Is Nothing Then dbCmd.Transaction = Trans

                dr = dbCmd.ExecuteReader()
                ' Only the first row is read. With a key match there should be at most one, and
                ' any further rows are ignored.
                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using
        Catch e As Exception
            ' The failure is stored in ex instead of being thrown, so the connection release below
            ' still runs before the error reaches the caller.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), e)
        End Try

        ' Only a connection this method obtained is released; a caller's transaction connection
        ' stays open for the caller to finish.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
        Return ret

    End Function

    ''' <summary>
    ''' Looks up the row by the combination of group code, TS code and decision, fills obj and
    ''' yields True on a match, in the same way as Carrega. All three arguments must have values:
    ''' calling .Value on an empty Nullable throws inside the Try, which surfaces as the load error.
    ''' A database NULL in any of those columns can never match, because the conditions use "=".
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestaoGrupoTipoSocorro, ByVal CodQuestaoGrupo As System.Nullable(Of Integer), ByVal CodTs As System.Nullable(Of Integer), ByVal Decisao As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            dbConn = Trans.Connection
        End If
        Try
            Using dbCmd As New SqlCommand()
                sql = New StringBuilder()
                sql.Append(SqlSelect)
                ' Each condition is appended together with its parameter, so the SQL text and the
                ' parameter collection stay in step.
                sql.Append("WHERE  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                dbCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo.Value)
                sql.Append("AND  COD_TS = @COD_TS ")
                dbCmd.Parameters.AddWithValue("@COD_TS", CodTs.Value)
                sql.Append("AND  DECISAO = @DECISAO ")
                dbCmd.Parameters.AddWithValue("@DECISAO", Decisao.Value)
                dbCmd.CommandText = sql.ToString()
                dbCmd.Connection = dbConn
                If Not Trans Is Nothing Then dbCmd.Transaction = Trans
                dr = dbCmd.ExecuteReader()
                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' The reader is cleared after closing, so the Catch block only sees a reader that
                ' is still open.
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
        Return ret
    End Function

    ''' <summary>
    ''' Fills oList.Items with one entry per filtered row: the joined code text and the row key.
    ''' Rows whose key appears among the values of oExceptionList.Items are left out. nMaxReg
    ''' greater than zero caps the row count, and zero or a negative value returns all rows. oList
    ''' and oExceptionList are late bound, so any objects exposing Items with Clear, Add and Count
    ''' work.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            dbConn = Trans.Connection
        End If
        Try
            Using dbCmd As New SqlCommand()
                sql = New StringBuilder()
                sql.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' TOP goes straight after SELECT and before the column list; for example,
                    ' nMaxReg 20 gives "SELECT TOP 20 COD_QUESTAO_GRUPO_TIPO_SOCORRO, ...".
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The second column joins the three codes as text. For example, group 3, TS 5 and
                ' decision 1 give "3 - 5 - 1", and it is NULL if any of them is NULL. It serves as
                ' the list text and as the sort key of ORDER BY 2.
                sql.Append("COD_QUESTAO_GRUPO_TIPO_SOCORRO, CAST(COD_QUESTAO_GRUPO AS VARCHAR(11)) + ' - ' + CAST(COD_TS AS VARCHAR(11)) + ' - ' + CAST(DECISAO AS VARCHAR(11)) ")
                ' The alias P is required, because MontaFiltros qualifies every column as
                ' P.<column>.
                sql.Append("FROM	QUESTOES_GRUPOS_TIPOS_SOCORRO AS P ")
                ' MontaFiltros sets bWhere to True once it has written WHERE, so the exclusion
                ' clause below knows whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, sql, dbCmd, bWhere)
                If Not oExceptionList Is Nothing Then
                    ' An empty exception list adds no clause at all, which avoids the invalid "NOT
                    ' IN ( )".
                    If oExceptionList.Items.Count > 0 Then
                        If bWhere = False Then
                            sql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sql.Append(" AND ")
                        End If
                        ' Each excluded key becomes its own parameter; for example, three items
                        ' produce "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )", with their values
                        ' bound as parameters rather than written into the text.
                        sql.Append(" COD_QUESTAO_GRUPO_TIPO_SOCORRO NOT IN ( ")
                        Dim oSb As New StringBuilder
                        Dim oExcept As ListItem
                        Dim nExcept As Integer = 0
                        For Each oExcept In oExceptionList.Items
                            If oSb.Length > 0 Then
                                oSb.Append(",")
                            End If
                            oSb.Append("@EXCECAO" & nExcept.ToString)
                            dbCmd.Parameters.AddWithValue("@EXCECAO" & nExcept.ToString, oExcept.Value)
                            nExcept += 1
                        Next
                        sql.Append(oSb.ToString)
                        sql.Append(" ) ")
                    End If
                End If
                ' The sort is by the joined text, so it is alphabetical rather than numeric: group
                ' 10 ("10 - ...") sorts before group 2 ("2 - ..."). Rows whose joined text is NULL
                ' sort first.
                sql.Append("ORDER BY 2 ")
                dbCmd.CommandText = sql.ToString()
                dbCmd.Connection = dbConn
                If Not Trans Is Nothing Then dbCmd.Transaction = Trans
                dr = dbCmd.ExecuteReader()
                ' Items are cleared only after the query has executed, so a failing query leaves
                ' the previous items in place. A failure while reading leaves only the rows added
                ' so far.
                oList.Items.Clear()
                While dr.Read
                    ' Column 1, the joined text, is passed as the first constructor argument, and
                    ' column 0, the key, as the second.
                    oList.Items.Add(New SyleNia.ListItem(dr.Item(1), dr.Item(0)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Returns one new BOQuestaoGrupoTipoSocorro per row that matches Filtro, in the order the
    ''' server returns them, since no ORDER BY is added. No matches give an empty array, and nMaxReg
    ''' greater than zero caps the count.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoTipoSocorro()
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArrRet As ArrayList = New ArrayList()
        Dim obj As BOQuestaoGrupoTipoSocorro
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            dbConn = Trans.Connection
        End If
        Try
            Using dbCmd As New SqlCommand()
                sql = New StringBuilder()
                sql.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Replace rewrites every "SELECT" in the builder. It runs before MontaFiltros,
                    ' when the builder holds only SqlSelect's text with a single SELECT, so the
                    ' result is for example "SELECT TOP 5\tCOD_QUESTAO_GRUPO ...".
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, dbCmd, bWhere)
                dbCmd.CommandText = sql.ToString()
                dbCmd.Connection = dbConn
                If Not Trans Is Nothing Then dbCmd.Transaction = Trans
                dr = dbCmd.ExecuteReader()
                While dr.Read
                    ' A fresh instance is created for each row, because CarregaDR overwrites the
                    ' fields of the object it is given.
                    obj = New BOQuestaoGrupoTipoSocorro()
                    CarregaDR(dr, obj)
                    oArrRet.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
        ' The typed ToArray overload turns the ArrayList into a BOQuestaoGrupoTipoSocorro() array,
        ' which the DirectCast then accepts.
        Return DirectCast(oArrRet.ToArray(GetType(BOQuestaoGrupoTipoSocorro)), BOQuestaoGrupoTipoSocorro())
    End Function

    ''' <summary>
    ''' Runs the same filtered SELECT as CarregaArray but returns the raw rows in a DataTable. Its
    ''' columns are named and ordered as in SqlSelect, with TSTAMP already cast to INT.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dt As DataTable = New DataTable
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            dbConn = Trans.Connection
        End If
        Try
            Using dbCmd As New SqlCommand()
                sql = New StringBuilder()
                sql.Append(SqlSelect)
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, dbCmd, bWhere)
                dbCmd.CommandText = sql.ToString()
                dbCmd.Connection = dbConn
                If Not Trans Is Nothing Then dbCmd.Transaction = Trans
                Dim da As SqlDataAdapter = New SqlDataAdapter(dbCmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
        Return dt
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestaoGrupoTipoSocorro, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            ' Exact and range conditions on the same column can be combined. Because they are
            ' ANDed, contradictory values, such as CodTs 3 with CodTsI 4, simply return no rows.
            If Filtro.CodQuestaoGrupo.HasValue Then
                If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
                ' Each condition uses its own parameter name, so any combination can be bound to
                ' one command without name clashes.
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
            End If
            If Filtro.CodQuestaoGrupoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
            End If
            If Filtro.CodQuestaoGrupoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
            End If
            If Filtro.CodQuestaoGrupoTipoSocorro.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_TIPO_SOCORRO = @CodQuestaoGrupoTipoSocorro ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoSocorro", Filtro.CodQuestaoGrupoTipoSocorro.Value)
            End If
            If Filtro.CodQuestaoGrupoTipoSocorroI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_TIPO_SOCORRO >= @CodQuestaoGrupoTipoSocorroI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoSocorroI", Filtro.CodQuestaoGrupoTipoSocorroI.Value)
            End If
            If Filtro.CodQuestaoGrupoTipoSocorroF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_TIPO_SOCORRO <= @CodQuestaoGrupoTipoSocorroF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoSocorroF", Filtro.CodQuestaoGrupoTipoSocorroF.Value)
            End If
            If Filtro.CodTs.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS = @CodTs ")
                oCmd.Parameters.AddWithValue("@CodTs", Filtro.CodTs.Value)
            End If
            If Filtro.CodTsI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS >= @CodTsI ")
                oCmd.Parameters.AddWithValue("@CodTsI", Filtro.CodTsI.Value)
            End If
            If Filtro.CodTsF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS <= @CodTsF ")
                oCmd.Parameters.AddWithValue("@CodTsF", Filtro.CodTsF.Value)
            End If
            If Filtro.Decisao.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO = @Decisao ")
                oCmd.Parameters.AddWithValue("@Decisao", Filtro.Decisao.Value)
            End If
            If Filtro.DecisaoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO >= @DecisaoI ")
                oCmd.Parameters.AddWithValue("@DecisaoI", Filtro.DecisaoI.Value)
            End If
            If Filtro.DecisaoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO <= @DecisaoF ")
                oCmd.Parameters.AddWithValue("@DecisaoF", Filtro.DecisaoF.Value)
            End If
        End If
    End Sub

	''' <summary>
	''' Builds the common column list and FROM clause, with alias P and no WHERE. TSTAMP is cast to
	''' INT and keeps its name, so CarregaDR can read it as an Integer and Salva can compare it in
	''' that same form. CarregaDR reads columns by name, so the column order here only matters to
	''' CarregaDT's output.
	''' </summary>
	Protected Shared Function SqlSelect() As String
        Dim sql As StringBuilder = New StringBuilder()
        sql.Append("SELECT	COD_QUESTAO_GRUPO ")
        sql.Append("	,COD_QUESTAO_GRUPO_TIPO_SOCORRO ")
        sql.Append("	,COD_TS ")
        sql.Append("	,DECISAO ")
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	QUESTOES_GRUPOS_TIPOS_SOCORRO P ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name. A DBNull column becomes
    ''' Nothing, so a NULL group, TS or decision comes back as an empty Nullable rather than zero.
    ''' The reader must already be positioned on a row by Read.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOQuestaoGrupoTipoSocorro)
        If Not oDR.Item("COD_QUESTAO_GRUPO") Is DBNull.Value Then
            obj._CodQuestaoGrupo = CType(oDR.Item("COD_QUESTAO_GRUPO"), Integer)
        Else
            obj._CodQuestaoGrupo = Nothing
        End If
        If Not oDR.Item("COD_QUESTAO_GRUPO_TIPO_SOCORRO") Is DBNull.Value Then
            obj._CodQuestaoGrupoTipoSocorro = CType(oDR.Item("COD_QUESTAO_GRUPO_TIPO_SOCORRO"), Integer)
        Else
            obj._CodQuestaoGrupoTipoSocorro = Nothing
        End If
        If Not oDR.Item("COD_TS") Is DBNull.Value Then
            obj._CodTs = CType(oDR.Item("COD_TS"), Integer)
        Else
            obj._CodTs = Nothing
        End If
        If Not oDR.Item("DECISAO") Is DBNull.Value Then
            obj._Decisao = CType(oDR.Item("DECISAO"), Integer)
        Else
            obj._Decisao = Nothing
        End If
        If Not oDR.Item("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts the row when obj has no key and updates it otherwise. Afterwards it writes the new
    ''' key, for an insert, and the current TSTAMP back into obj. Without Trans, the whole operation
    ''' runs in a transaction of its own that is committed on success and rolled back on failure. A
    ''' zero-row update throws the "data altered" error, and duplicate-key server errors are
    ''' reported with the three columns that must not repeat.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOQuestaoGrupoTipoSocorro, Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bInsert As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            ' Here bExternalTrans is True when the caller passed Trans. The caller then owns commit,
            ' rollback and the connection, and this method touches none of them. When it is False,
            ' the method opens its own transaction and connection and must end both.
            bExternalTrans = True
            dbConn = Trans.Connection
        End If
        Try
            ' The transaction is started before the command is built, because the command has to
            ' be bound to it.
            If bExternalTrans = False Then Trans = dbConn.BeginTransaction()
            Using dbCmd As New SqlCommand()
                dbCmd.Connection = dbConn
                dbCmd.Transaction = Trans
                sql = New StringBuilder()
                With dbCmd
                    ' An empty key marks a new object. The key column is not in the INSERT list,
                    ' so the database assigns it, and the value is read back below.
                    If obj._CodQuestaoGrupoTipoSocorro Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO QUESTOES_GRUPOS_TIPOS_SOCORRO( ")
                        sql.Append("	COD_QUESTAO_GRUPO ")
                        sql.Append("	,COD_TS ")
                        sql.Append("	,DECISAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_QUESTAO_GRUPO ")
                        sql.Append("	,@COD_TS ")
                        sql.Append("	,@DECISAO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE QUESTOES_GRUPOS_TIPOS_SOCORRO SET ")
                        sql.Append("	COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                        sql.Append("	,COD_TS = @COD_TS ")
                        sql.Append("	,DECISAO = @DECISAO ")
                        sql.Append("WHERE	COD_QUESTAO_GRUPO_TIPO_SOCORRO = @COD_QUESTAO_GRUPO_TIPO_SOCORRO ")
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_SOCORRO", obj._CodQuestaoGrupoTipoSocorro.Value)
                        ' Optimistic concurrency check. The row is updated only if its TSTAMP
                        ' still equals the value read at load time, which SqlSelect carried as an
                        ' INT and is compared in that form here. If another save changed the row in between,
                        ' no row matches, and the zero count below raises the "data altered"
                        ' error.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' A missing value is sent as a parameter explicitly typed Int and set to
                    ' DBNull, since AddWithValue cannot infer a SQL type from DBNull.
                    If obj._CodQuestaoGrupo.HasValue Then
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
                    Else
                        .Parameters.Add("@COD_QUESTAO_GRUPO", SqlDbType.Int)
                        .Parameters("@COD_QUESTAO_GRUPO").Value = DBNull.Value
                    End If
                    If obj._CodTs.HasValue Then
                        .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
                    Else
                        .Parameters.Add("@COD_TS", SqlDbType.Int)
                        .Parameters("@COD_TS").Value = DBNull.Value
                    End If
                    If obj._Decisao.HasValue Then
                        .Parameters.AddWithValue("@DECISAO", obj._Decisao.Value)
                    Else
                        .Parameters.Add("@DECISAO", SqlDbType.Int)
                        .Parameters("@DECISAO").Value = DBNull.Value
                    End If
                    .CommandText = sql.ToString()
                    ' Zero affected rows means that, for an update, no row has this key and TSTAMP
                    ' any more. The error is kept in ex, and the method's own transaction is
                    ' rolled back. Exit Try then skips the read-back and the commit, and the
                    ' Finally block and the final Throw deliver the error.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")))
                        If bExternalTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                If bInsert Then
                    dbCmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection in
                    ' any scope. It is read after the parameters are cleared and on the same
                    ' command, so it runs inside the same transaction.
                    dbCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodQuestaoGrupoTipoSocorro = CType(dbCmd.ExecuteScalar(), Integer)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                dbCmd.Parameters.Clear()
                dbCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_GRUPOS_TIPOS_SOCORRO WHERE COD_QUESTAO_GRUPO_TIPO_SOCORRO = @COD_QUESTAO_GRUPO_TIPO_SOCORRO"
                dbCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_SOCORRO", obj._CodQuestaoGrupoTipoSocorro.Value)
                obj._Tstamp = CInt(dbCmd.ExecuteScalar())
            End Using
            ' Only a transaction this method started is committed here; a caller's transaction is
            ' left for the caller to commit or roll back.
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch es As SqlClient.SqlException
            ' The server error number decides the message: either duplicate-key number yields the
            ' "already registered" text naming the group, TS and decision columns, and any other
            ' number yields the general save error.
            If es.Number = SQL_CHAVE_DUPLICADA Or es.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_QUESTAO"), ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_TS"), ML.Valor("frmQuestoesGruposTiposSocorrosColDecisao"))), es)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), es)
            End If
            ' Rollback is attempted only on a transaction this method owns that is still attached
            ' to its connection. SqlTransaction.Connection is Nothing once the transaction has
            ' ended, for example after the rollback on the zero-row path.
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' Finally runs on every exit, including the throws from both Catch blocks. After a
            ' failed insert the key is cleared again, so obj still counts as new and a retry
            ' inserts instead of updating a row that was never committed.
            If bInsert AndAlso ex IsNot Nothing Then obj._CodQuestaoGrupoTipoSocorro = Nothing
            If bExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        End Try
        ' Only the zero-row path reaches this with ex set, because both Catch blocks already
        ' throw.
        If Not ex Is Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is in obj; obj's key must have a value, or .Value fails inside the
    ''' Try and is reported as a removal error. The affected row count is not inspected, so deleting
    ''' a key that no longer exists completes without error. obj's fields are left as they were.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOQuestaoGrupoTipoSocorro, Optional ByVal Trans As Object = Nothing)
        Dim dbConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            bExternalTrans = True
            dbConn = Trans.Connection
        End If
        Try
            ' The DELETE runs in a transaction of its own when no Trans is given, committed below.
            If bExternalTrans = False Then Trans = dbConn.BeginTransaction()
            Using dbCmd As New SqlCommand()
                dbCmd.Connection = dbConn
                dbCmd.Transaction = Trans
                With dbCmd
                    sql = New StringBuilder()
                    sql.Append("DELETE FROM QUESTOES_GRUPOS_TIPOS_SOCORRO ")
                    sql.Append("WHERE	COD_QUESTAO_GRUPO_TIPO_SOCORRO = @COD_QUESTAO_GRUPO_TIPO_SOCORRO ")
                    .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_SOCORRO", obj._CodQuestaoGrupoTipoSocorro.Value)
                    .CommandText = sql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch es As SqlClient.SqlException
            ' A server error number equal to SQL_POSSUI_DEPENDENCIAS gives the dependency message,
            ' and every other error gives the general removal message. Unlike Salva, these
            ' handlers store ex and do not throw, so the connection is released before the
            ' rethrow.
            If es.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), es)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), es)
            End If
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_SOCORROSingular")), e)
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Only a connection this method opened is released, and this happens on success and
        ' failure alike before any error is rethrown.
        If bExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        If Not ex Is Nothing Then Throw ex
    End Sub
    
End Class
