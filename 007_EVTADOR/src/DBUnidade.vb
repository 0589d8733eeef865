' Reads, lists, saves and deletes rows of the UNIDADES table for BOUnidade objects through
' ADO.NET, using shared methods and no instance state. The loaders start from SqlSelect's column
' list, let MontaFiltros add WHERE conditions from a FiltroUnidade, and then use CarregaDR to copy
' each row into the object's underscore fields. Salva and Remove change UNIDADES and then make the
' same change in a second UNIDADES table named through DBControl.UserDW, inside one transaction.
' Each method takes an optional transaction. When one is passed, its connection is used and is
' neither committed nor released. Otherwise a connection comes from DBControl and is released
' before any stored error is thrown.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia

Public Class DBUnidade

    Friend BOUnidade As Object

    ''' <summary>
    ''' Loads the row whose COD equals Cod into obj and returns True. If no row matches, it returns
    ''' False and leaves obj's fields as they were. obj.CurrentDB chooses the database only when no
    ''' transaction is passed. Only the first row read is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOUnidade, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sqlCmd As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown at once, because there is nothing to release yet.
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else : Conn = Trans.Connection
        End If

        ' Failures inside this block are stored in oExcept instead of being thrown. This lets the
        ' connection release below run first; the stored exception is thrown after it.
        Try
            sqlCmd = New System.Text.StringBuilder
            sqlCmd.Append(SqlSelect)
            ' SqlSelect ends with "FROM UNIDADES AS P " and a trailing space, so the WHERE clause
            ' can be appended directly.
            sqlCmd.Append("WHERE  COD = @COD ")

            Using oCmd As New SqlClient.SqlCommand(sqlCmd.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD", Cod)
                ' The transaction is set on the command only when one was passed. ADO.NET refuses
                ' to execute a command on a connection with a pending local transaction unless
                ' that transaction is assigned to the command.
                If Trans Is Nothing Then
                Else : oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' ExecuteReader or CarregaDR can fail while the reader is still open, so it is passed
            ' to DBControl.FechaDataReader before the connection is released.
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException("Erro durante a carga da Unidade. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        Else ' se está em uma transação não fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but it matches on the COD_UNIDADE text instead of COD. No return type
    ''' is declared, so the Boolean comes back typed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOUnidade, ByVal CodUnidade As String, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sqlCmd As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else : Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sqlCmd = New System.Text.StringBuilder
                sqlCmd.Append(SqlSelect)
                ' This uses =, not LIKE, so % or _ inside CodUnidade are matched literally.
                sqlCmd.Append("WHERE  COD_UNIDADE = @COD_UNIDADE ")
                oCmd.Parameters.AddWithValue("@COD_UNIDADE", CodUnidade)
                oCmd.CommandText = sqlCmd.ToString
                oCmd.Connection = Conn
                If Trans Is Nothing Then
                Else : oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reader is cleared after closing, so the Catch has nothing to close if
                ' disposing the command fails.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException("Erro durante a carga do Unidade. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        Else ' se está em uma transação não fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Fills oList.Items with one entry per unit: the text is "COD_UNIDADE - NOME" and the value is
    ''' COD, sorted by that text. It always connects to eDatabases.Producao when no transaction is
    ''' given. Ativo = True keeps only ATIVO = 1 rows. Codes held in oExceptionList.Items are left
    ''' out. nMaxReg &gt; 0 caps the row count.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUnidade, ByVal Ativo As Boolean, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sqlCmd As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else : Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sqlCmd = New System.Text.StringBuilder
                sqlCmd.Append("SELECT	")
                ' TOP goes right after SELECT. For example, nMaxReg = 20 gives "SELECT TOP 20 COD,
                ' ...". With 0 or a negative value there is no limit.
                If nMaxReg > 0 Then sqlCmd.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' The second column is the display text. For example, COD_UNIDADE 'A1' and NOME
                ' 'Centro' give 'A1 - Centro'.
                sqlCmd.Append("COD, COD_UNIDADE + ' - ' + NOME ")
                sqlCmd.Append("FROM	UNIDADES AS P ")

                ' bWhere comes back True if MontaFiltros wrote WHERE, so the clauses below then
                ' start with AND instead.
                MontaFiltros(Filtro, sqlCmd, oCmd, bWhere)

                ' Ativo = False adds no condition at all, so inactive units are listed too. It
                ' does not mean ATIVO = 0.
                If Ativo Then
                    If Not bWhere Then
                        sqlCmd.Append(" WHERE ")
                        bWhere = True
                    Else : sqlCmd.Append(" AND ")
                    End If
                    sqlCmd.Append(" ATIVO = 1 ")
                End If
                ' The exclusion clause is skipped when the list is Nothing or empty. This avoids
                ' an empty "NOT IN ( )", which SQL Server rejects.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sqlCmd.Append(" WHERE ")
                        bWhere = True
                    Else : sqlCmd.Append(" AND ")
                    End If
                    sqlCmd.Append(" COD NOT IN ( ")
                    Dim sb As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own numbered parameter. Three items give "COD
                    ' NOT IN ( @EXC0,@EXC1,@EXC2 )", so the values are never placed in the SQL
                    ' text.
                    For Each oItem As ListItem In oExceptionList.Items
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append("@EXC" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oItem.Value)
                        nExc += 1
                    Next
                    sqlCmd.Append(sb.ToString)
                    sqlCmd.Append(" ) ")
                End If
                ' Sorts by the second selected column, the combined "code - name" text.
                sqlCmd.Append("ORDER BY 2 ")

                oCmd.CommandText = sqlCmd.ToString
                oCmd.Connection = Conn

                If Trans Is Nothing Then
                Else : oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                ' The list is cleared only after the query has run. If the query fails, the
                ' previous items stay in place.
                oList.Items.Clear()
                While oDR.Read
                    ' Passes the combined text first and COD second to ListItem, matching the
                    ' column order of the SELECT.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException("Erro durante a carga do Unidade. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        Else ' se está em uma transação não fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

    ''' <summary>
    ''' Returns one BOUnidade per row matching Filtro, ordered by COD_UNIDADE. If Filtro is Nothing,
    ''' every row is returned. If nothing matches, the result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUnidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOUnidade()
        Dim Conn As SqlConnection = Nothing
        Dim sqlCmd As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim ArrUnidade As New ArrayList

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else : Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sqlCmd = New System.Text.StringBuilder
                sqlCmd.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' StringBuilder.Replace changes every "SELECT" in the builder. At this point
                    ' it holds only SqlSelect's text, which starts with "SELECT", so nMaxReg = 50
                    ' gives "SELECT TOP 50\tATIVO ...". This has to run before MontaFiltros
                    ' appends anything.
                    sqlCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sqlCmd, oCmd, bWhere)

                ' The leading space keeps ORDER BY apart from the last clause, even when
                ' MontaFiltros added nothing.
                sqlCmd.Append(" order by COD_UNIDADE")

                oCmd.CommandText = sqlCmd.ToString
                oCmd.Connection = Conn
                If Trans Is Nothing Then
                Else : oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader

                Dim dbObj As BOUnidade
                While oDR.Read
                    dbObj = New BOUnidade
                    CarregaDR(oDR, dbObj)
                    ArrUnidade.Add(dbObj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException("Erro durante a carga do array de Unidade. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        Else ' se está em uma transação não fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        ' ToArray with the element type yields a real BOUnidade() instead of an Object() array.
        Return ArrUnidade.ToArray(GetType(BOUnidade))
    End Function

    ''' <summary>
    ''' Returns a DataTable whose columns are SqlSelect's columns, filtered by Filtro and optionally
    ''' capped by nMaxReg. There is no ORDER BY, so the row order is whatever the server returns.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroUnidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim sqlCmd As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDT As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else : Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sqlCmd = New System.Text.StringBuilder
                sqlCmd.Append(SqlSelect)

                If nMaxReg > 0 Then
                    sqlCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sqlCmd, oCmd, bWhere)

                oCmd.CommandText = sqlCmd.ToString
                oCmd.Connection = Conn
                If Trans Is Nothing Then
                Else : oCmd.Transaction = Trans
                End If

                ' Fill builds the table's columns from the result set and reads every row itself.
                ' No reader is kept, so the Catch below has nothing to close.
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            oExcept = New ApplicationException("Erro durante a carga do data table de Unidade. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        Else ' se está em uma transação não fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return oDT
    End Function

    ''' <summary>
    ''' Adds one condition for each field of Filtro that is set, joins them with AND and binds a
    ''' parameter for each. The first condition starts with WHERE unless bWhere is already True, and
    ''' bWhere is returned True once any WHERE exists. If Filtro is Nothing, both the SQL and bWhere
    ''' stay unchanged. Every condition refers to the alias P, so the FROM clause must name UNIDADES
    ''' AS P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroUnidade, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub

        ' Ativo is nullable. False still adds a condition; only an unset value skips it.
        If Filtro.Ativo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ATIVO LIKE @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If

        ' Cod, CodI and CodF can all be set together and are combined with AND. For example, CodI
        ' = 10 and CodF = 20 give "WHERE P.COD >= @CodI AND P.COD <= @CodF", an inclusive range.
        If Filtro.Cod.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD = @Cod ")
            oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
        End If

        If Filtro.CodI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD >= @CodI ")
            oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
        End If

        If Filtro.CodF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD <= @CodF ")
            oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
        End If

        ' The COD_TIPO_LAYOUT filters follow the same pattern: equality, inclusive lower bound and
        ' inclusive upper bound.
        If Filtro.CodTipoLayout.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_LAYOUT = @CodTipoLayout ")
            oCmd.Parameters.AddWithValue("@CodTipoLayout", Filtro.CodTipoLayout.Value)
        End If

        If Filtro.CodTipoLayoutI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_LAYOUT >= @CodTipoLayoutI ")
            oCmd.Parameters.AddWithValue("@CodTipoLayoutI", Filtro.CodTipoLayoutI.Value)
        End If

        If Filtro.CodTipoLayoutF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_LAYOUT <= @CodTipoLayoutF ")
            oCmd.Parameters.AddWithValue("@CodTipoLayoutF", Filtro.CodTipoLayoutF.Value)
        End If

        ' In VB, comparing a string with String.Empty treats Nothing as empty. So both Nothing and
        ' "" skip this filter.
        If Filtro.CodUnidade <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value is bound exactly as given. Partial matches need wildcards such as % inside
            ' Filtro.CodUnidade itself; without them, LIKE compares the whole text.
            sb.Append("	P.COD_UNIDADE LIKE @CodUnidade ")
            oCmd.Parameters.AddWithValue("@CodUnidade", Filtro.CodUnidade)
        End If

        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.UltimaAlteracao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ULTIMA_ALTERACAO = @UltimaAlteracao ")
            oCmd.Parameters.AddWithValue("@UltimaAlteracao", Filtro.UltimaAlteracao.Value)
        End If

        If Filtro.UltimaAlteracaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ULTIMA_ALTERACAO >= @UltimaAlteracaoI ")
            oCmd.Parameters.AddWithValue("@UltimaAlteracaoI", Filtro.UltimaAlteracaoI.Value)
        End If
        If Filtro.UltimaAlteracaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ULTIMA_ALTERACAO <= @UltimaAlteracaoF ")
            oCmd.Parameters.AddWithValue("@UltimaAlteracaoF", Filtro.UltimaAlteracaoF.Value)
        End If

    End Sub

    ''' <summary>
    ''' Builds the shared column list used by Carrega, CarregaAK1, CarregaArray and CarregaDT.
    ''' CarregaDR reads these columns by name, so a column added or renamed here must be handled
    ''' there too. The text ends with the alias P and a trailing space, so clauses can follow
    ''' directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim oSql As New System.Text.StringBuilder

        oSql.Append("SELECT	ATIVO ")
        oSql.Append("	,COD ")
        oSql.Append("	,COD_TIPO_LAYOUT ")
        oSql.Append("	,COD_UNIDADE ")
        oSql.Append("	,NOME ")
        ' The rowversion is read as INT to fit the Nullable(Of Integer) _Tstamp. Salva compares it
        ' in that form for the concurrency check.
        oSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        oSql.Append("	,ULTIMA_ALTERACAO ")
        oSql.Append("FROM	UNIDADES AS P ")

        Return oSql.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields. The reader must already be on a row and
    ''' must expose all seven columns of SqlSelect. NULLs become False for ATIVO, empty nullables
    ''' for the numeric and date fields, and String.Empty for text.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOUnidade)

        ' A NULL ATIVO is loaded as False. _Ativo therefore always has a value after loading, and
        ' ParametrosSqlCommand writes a bit instead of NULL when the object is saved.
        If Not (oDR.Item("ATIVO") Is System.DBNull.Value) Then
            If CBool(oDR.Item("ATIVO")) Then
                obj._Ativo = True
            Else : obj._Ativo = False
            End If
        Else : obj._Ativo = False
        End If

        If oDR.Item("COD") IsNot DBNull.Value Then
            obj._Cod = oDR.Item("COD")
        Else : obj._Cod = New Nullable(Of Integer)
        End If

        If oDR.Item("COD_TIPO_LAYOUT") IsNot DBNull.Value Then
            obj._CodTipoLayout = oDR.Item("COD_TIPO_LAYOUT")
        Else : obj._CodTipoLayout = New Nullable(Of Integer)
        End If

        ' NULL and empty text both load as String.Empty. ParametrosSqlCommand turns String.Empty
        ' back into NULL, so an empty code or name is stored as NULL after Salva.
        If oDR.Item("COD_UNIDADE") IsNot DBNull.Value Then
            obj._CodUnidade = oDR.Item("COD_UNIDADE")
        Else : obj._CodUnidade = String.Empty
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else : obj._Nome = String.Empty
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else : obj._Tstamp = New Nullable(Of Integer)
        End If

        If oDR.Item("ULTIMA_ALTERACAO") IsNot DBNull.Value Then
            obj._UltimaAlteracao = oDR.Item("ULTIMA_ALTERACAO")
        Else : obj._UltimaAlteracao = New Nullable(Of Date)
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _Cod is Nothing; otherwise it updates the row whose COD and TSTAMP still
    ''' match. It then repeats the change in the UserDW copy of UNIDADES and reloads _Tstamp.
    ''' Without an outer transaction it opens, commits or rolls back its own. With one, the caller
    ''' decides the outcome. A zero-row write ends in an ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOUnidade, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim oSql As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing

        Dim fInsert As Boolean
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            ' A transaction is opened only on a connection obtained here. This makes the main
            ' write and the copy write commit or roll back together.
            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                ' XACT_ABORT ON makes any runtime error abort the whole transaction. That is
                ' required for data changes through a linked server inside a transaction.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                oSql = New System.Text.StringBuilder
                With oCmd
                    ' COD is left out of the INSERT because the database generates it. The value
                    ' is read back below through @@IDENTITY.
                    If obj._Cod Is Nothing Then
                        fInsert = True
                        oSql.Append("INSERT INTO UNIDADES( ")
                        oSql.Append("	ATIVO ")
                        oSql.Append("	,COD_TIPO_LAYOUT ")
                        oSql.Append("	,COD_UNIDADE ")
                        oSql.Append("	,NOME ")
                        oSql.Append("	,ULTIMA_ALTERACAO ")
                        oSql.Append(") VALUES ( ")
                        oSql.Append("	@ATIVO ")
                        oSql.Append("	,@COD_TIPO_LAYOUT ")
                        oSql.Append("	,@COD_UNIDADE ")
                        oSql.Append("	,@NOME ")
                        ' ULTIMA_ALTERACAO always comes from the server clock, never from the
                        ' object.
                        oSql.Append("	,GETDATE() ")
                        oSql.Append(") ")
                    Else
                        oSql.Append("UPDATE UNIDADES SET ")
                        oSql.Append("	ATIVO = @ATIVO ")
                        oSql.Append("	,COD_TIPO_LAYOUT = @COD_TIPO_LAYOUT ")
                        oSql.Append("	,COD_UNIDADE = @COD_UNIDADE ")
                        oSql.Append("	,NOME = @NOME ")
                        oSql.Append("	,ULTIMA_ALTERACAO = GETDATE() ")
                        oSql.Append("WHERE	COD = @COD ")
                        ' Optimistic concurrency: the row is updated only if its TSTAMP still
                        ' matches the value read by CarregaDR. SqlSelect reads it through CAST(...
                        ' AS INT) and this line casts the column the same way, so the two must be changed
                        ' together.
                        oSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' ParametrosSqlCommand adds @COD only when _Cod is set. An insert therefore
                    ' gets no @COD, while an update gets it for its WHERE clause.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = oSql.ToString()

                    ' Zero rows on an update means the COD no longer exists or its TSTAMP has
                    ' changed since loading. The error is stored and Exit Try skips the copy
                    ' write. Finally still runs, and the stored error is thrown at the end of the
                    ' method.
                    If .ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException("Esta Unidade foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                Dim stbDW As String
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server, the copy table gets a four-part name
                    ' (server.database.dbo.UNIDADES), using UserDW as the database. Otherwise it
                    ' uses a three-part name on the same server.
                    stbDW = String.Format("SAPH_Historico.{0}.dbo.UNIDADES", DBControl.UserDW)
                Else : stbDW = String.Format("{0}.dbo.UNIDADES", DBControl.UserDW)
                End If
                oSql = New System.Text.StringBuilder
                If fInsert Then
                    ' The parameters are cleared because the next calls re-add the same names, and
                    ' the identity query needs none.
                    oCmd.Parameters.Clear()
                    ' Runs on the same connection and transaction right after the insert, so the
                    ' new COD can be stored in obj and written explicitly into the copy row.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._Cod = CInt(oCmd.ExecuteScalar)
                    oSql.Append(String.Format("INSERT INTO {0}(COD, COD_UNIDADE, NOME, COD_TIPO_LAYOUT, ATIVO, ULTIMA_ALTERACAO", stbDW))
                    oSql.Append(") VALUES ( ")
                    oSql.Append("	@COD ")
                    oSql.Append("	,@COD_UNIDADE ")
                    oSql.Append("	,@NOME ")
                    oSql.Append("	,@COD_TIPO_LAYOUT ")
                    oSql.Append("	,@ATIVO ")
                    oSql.Append("	,GETDATE() ")
                    oSql.Append(") ")

                Else
                    ' The update parameters, including @TSTAMP, are cleared so that
                    ' ParametrosSqlCommand can re-add the same names for the copy statement.
                    oCmd.Parameters.Clear()
                    oSql.Append(String.Format("UPDATE {0} SET ", stbDW))
                    oSql.Append("	ATIVO = @ATIVO ")
                    oSql.Append("	,COD_TIPO_LAYOUT = @COD_TIPO_LAYOUT ")
                    oSql.Append("	,COD_UNIDADE = @COD_UNIDADE ")
                    oSql.Append("	,NOME = @NOME ")
                    oSql.Append("	,ULTIMA_ALTERACAO = GETDATE() ")
                    oSql.Append("WHERE	COD = @COD ")
                End If
                ' For an insert, _Cod is now set, so @COD is bound this time and fills the copy
                ' row's COD.
                ParametrosSqlCommand(oCmd, obj)
                With oCmd
                    .CommandText = oSql.ToString
                    ' If the copy write affects no rows, for example because the copy row is
                    ' missing, the error is stored. When the transaction is owned here, the main
                    ' write is rolled back as well.
                    If .ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabTIPOS_TRANSPORTESingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM UNIDADES WHERE COD = @COD"
                oCmd.Parameters.AddWithValue("@COD", obj._Cod.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using

            ' Commit happens only after both writes and the TSTAMP read have succeeded.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            Else ' se está em uma transação não commita nem fecha a conexão 
            End If

        Catch ex As SqlException
            ' Duplicate-key errors get a message about the unit already existing; every other SQL
            ' error gets a generic save message. In either case the transaction is rolled back and
            ' the exception is thrown from here, after Finally runs.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcept = New ApplicationException("Esta unidade já está cadastrado no sistema. Digite Código e Nome válidos.", ex)
            Else
                oExcept = New ApplicationException("Erro durante a gravação da unidade. ", ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once the transaction has ended, for
                ' example after the server aborted it. Rollback is called only while the
                ' transaction is still active.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept
        Catch ex As Exception
            oExcept = New ApplicationException("Erro durante a gravação do unidade. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If fInsert AndAlso oExcept IsNot Nothing Then obj._Cod = Nothing : obj._Tstamp = Nothing
            ' The connection is released only if this method obtained it. A caller's connection
            ' stays open.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached only after an Exit Try on a zero-row write. The Catch blocks throw their
        ' exceptions themselves.
        If Not oExcept Is Nothing Then
            Throw oExcept
        End If
    End Sub

    ''' <summary>
    ''' Deletes the COD row from UNIDADES and from the UserDW copy table in one transaction, owned
    ''' here unless one is passed. If _Cod is Nothing, reading .Value fails and the failure is
    ''' reported as a removal error. Affected-row counts are not checked, so a COD that no longer
    ''' exists is removed without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOUnidade, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim oSql As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing

        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Unidade: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    ' The same XACT_ABORT setting as in Salva, for deletes through a linked
                    ' server.
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    oSql = New System.Text.StringBuilder
                    oSql.Append("DELETE FROM UNIDADES ")
                    oSql.Append("WHERE	COD = @COD ")
                    .Parameters.AddWithValue("@COD", obj._Cod.Value)
                    .CommandText = oSql.ToString()
                    .ExecuteNonQuery()

                    oSql = New System.Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The copy table is named as in Salva, and COD is written into the text as
                        ' a number. For example, COD 7 gives "DELETE FROM <copy table> WHERE COD =
                        ' 7 ".
                        oSql.Append(String.Format("DELETE FROM {1} WHERE COD = {0} ", obj._Cod.Value, String.Format("SAPH_Historico.{0}.dbo.UNIDADES", DBControl.UserDW)))
                    Else : oSql.Append(String.Format("DELETE FROM {1} WHERE COD = {0} ", obj._Cod.Value, String.Format("{0}.dbo.UNIDADES", DBControl.UserDW)))
                    End If
                    .CommandText = oSql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            Else ' se está em uma transação não commita nem fecha a conexão 
            End If
        Catch ex As SqlException
            ' A dependency error gets its own message. Unlike Salva, neither Catch throws; the
            ' connection is released first and the error is thrown afterward.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException("Este unidade não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                oExcept = New ApplicationException("Erro durante a remoção do unidade. ", ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcept = New ApplicationException("Erro durante a remoção do unidade. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        Else ' se está em uma transação não commita nem fecha a conexão 
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOUnidade)
        With oCmd
            If obj._Cod IsNot Nothing Then .Parameters.AddWithValue("@COD", obj._Cod.Value)
            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            If obj._CodTipoLayout IsNot Nothing Then
                .Parameters.AddWithValue("@COD_TIPO_LAYOUT", obj._CodTipoLayout.Value)
            Else
                .Parameters.Add("@COD_TIPO_LAYOUT", SqlDbType.Int)
                .Parameters("@COD_TIPO_LAYOUT").Value = DBNull.Value
            End If

            ' An empty or Nothing code is stored as NULL, not as an empty string; @NOME below is
            ' handled the same way.
            If obj._CodUnidade <> String.Empty Then
                .Parameters.AddWithValue("@COD_UNIDADE", obj._CodUnidade)
            Else
                .Parameters.Add("@COD_UNIDADE", SqlDbType.VarChar)
                .Parameters("@COD_UNIDADE").Value = DBNull.Value
            End If

            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

        End With
    End Sub

End Class
