' Reads and writes rows of the QUESTIONARIOS table as BOQuestionario objects through SqlClient
' commands. Each public method either borrows the connection of a caller's transaction or opens
' its own through DBControl and releases it at the end, and each wraps failures in an
' ApplicationException. The read methods share SqlSelect for the column list, MontaFiltros for
' optional WHERE conditions and CarregaDR for copying fields. Salva and Remove change
' QUESTIONARIOS and a history copy of it, named from DBControl.UserDW, inside one transaction.
' Salva also uses the TSTAMP column as an optimistic concurrency check.
Imports System.Text
Imports System.Data
Imports TeldeRex.ML

''' <summary>
''' The class has only Shared methods besides one Friend field, so callers use it without creating
''' an instance.
''' </summary>
Public Class DBQuestionario
    Friend BOQuestionario As Object

    ''' <summary>
    ''' Loads the row with this primary key into obj and returns True, or returns False and leaves
    ''' obj untouched when no row matches. When Trans is given, its connection and transaction are
    ''' reused and the connection is not released here, so the caller keeps ownership. Trans is
    ''' late-bound, and the DirectCast below requires it to be a SqlTransaction.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOQuestionario, ByVal CodQuestionario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder

        ' Errors are held in this variable instead of being thrown at once, so the connection
        ' opened here is released before the exception leaves the method.
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim blnTrouxDados As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch oErr As Exception
                ' This is thrown at once because no connection exists yet that would need
                ' releasing.
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            ' The caller's connection is already open and belongs to its transaction, so it is
            ' borrowed and not opened again.
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a trailing space, so the WHERE clause can be
            ' appended directly.
            sql.Append("WHERE  COD_QUESTIONARIO = @COD_QUESTIONARIO ")

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_QUESTIONARIO", CodQuestionario)

                If Trans IsNot Nothing Then
                    ' SqlClient rejects a command whose connection has a pending transaction
                    ' unless the command is enlisted in that transaction, so this line is needed
                    ' whenever Trans is passed.
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                ' Only the first row is copied into obj, even if the query returns more than one.
                If dr.Read Then
                    blnTrouxDados = True
                    CarregaDR(dr, obj)
                End If
                ' The reader must be closed before another command runs on the same connection.
                ' This matters mainly when the connection belongs to the caller's transaction.
                dr.Close()
            End Using
        Catch oErr As Exception
            ' dr is still Nothing here when the failure happened before ExecuteReader returned.
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
        End Try

        If Trans Is Nothing Then
            ' The connection is released only when this method opened it.
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        Else
            Return blnTrouxDados
        End If
    End Function

    ''' <summary>
    ''' Loads by the pair NOME and TIPO instead of the primary key. The function has no As clause,
    ''' so it returns the Boolean as an Object. Tipo must have a value: Tipo.Value throws inside the
    ''' Try block, and that error comes back as the load ApplicationException.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestionario, ByVal Nome As String, ByVal Tipo As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim blnTrouxDados As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Without a transaction, this opens obj.CurrentDB, as Carrega does.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch oErr As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' An equality test, not LIKE as in MontaFiltros, so Nome must match the stored
                ' name as a whole.
                sql.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                sql.Append("AND  TIPO = @TIPO ")
                oCmd.Parameters.AddWithValue("@TIPO", Tipo.Value)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader

                If dr.Read Then
                    blnTrouxDados = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr means the catch block does not try to close a reader that is already
                ' closed.
                dr = Nothing
            End Using
        Catch oErr As Exception
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If

        ' A row that was not found gives False, not an error.
        Return blnTrouxDados
    End Function

    ''' <summary>
    ''' Fills oList with one item per matching questionario, excluding every code listed in
    ''' oExceptionList, ordered by ORDEM. Item text is NOME, and item value is COD_QUESTIONARIO.
    ''' oList and oExceptionList are late-bound and need an Items collection. UseDB picks the
    ''' database only when no Trans is given. An nMaxReg of zero or less means no row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestionario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim blnHasWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch oErr As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    ' The limit is formatted into the SQL text as an integer. For example, nMaxReg
                    ' = 5 gives "SELECT" + tab + "TOP 5 COD_QUESTIONARIO, NOME , TIPO ".
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The loop below reads these three columns by position, as dr(0), dr(1) and dr(2),
                ' so their order here must not change.
                sql.Append("COD_QUESTIONARIO, NOME , TIPO ")
                sql.Append("FROM" & vbTab & "QUESTIONARIOS AS P ")

                ' MontaFiltros sets blnHasWhere, so the exclusion clause below knows whether to
                ' open with WHERE or continue with AND.
                MontaFiltros(Filtro, sql, oCmd, blnHasWhere)
                ' When the exception list is empty the NOT IN clause is left out, because SQL
                ' Server rejects an empty IN list.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not blnHasWhere Then
                        sql.Append(" WHERE ")
                        blnHasWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_QUESTIONARIO NOT IN ( ")
                    Dim sbEx As New StringBuilder
                    Dim item As SyleNia.ListItem
                    Dim nEx As Integer = 0
                    ' Each excluded item gets its own parameter. For example, three items produce
                    ' "COD_QUESTIONARIO NOT IN ( @EX0,@EX1,@EX2 )", and each is bound to that
                    ' item's Value. SQL Server accepts at most 2100 parameters in one request, and
                    ' that limit counts these together with the filter parameters.
                    For Each item In oExceptionList.Items
                        If sbEx.Length > 0 Then
                            sbEx.Append(",")
                        End If
                        sbEx.Append("@EX" & nEx.ToString)
                        oCmd.Parameters.AddWithValue("@EX" & nEx.ToString, item.Value)
                        nEx += 1
                    Next item
                    sql.Append(sbEx.ToString)
                    sql.Append(" ) ")
                End If
                ' SQL Server allows ordering by ORDEM even though it is not in the select list.
                ' The clause must stay after every WHERE condition.
                sql.Append("ORDER BY ORDEM ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                ' The list is cleared only after the query succeeds, so a failed query leaves the
                ' previous items in place.
                oList.Items.Clear()
                Do While dr.Read
                    ' Filtro is dereferenced for every row, so a Nothing filter fails once a row
                    ' is read, even though MontaFiltros accepts Nothing. When the filter fixes a
                    ' single TIPO, the item text is just NOME. Otherwise the type text from
                    ' BOQuestionario_Tipo.Valor2Texto is appended after a slash.
                    If Filtro.Tipo.HasValue Then
                        oList.Items.Add(New SyleNia.ListItem(dr(1).ToString(), dr(0)))
                    Else
                        oList.Items.Add(New SyleNia.ListItem(dr(1) & "/" & BOQuestionario_Tipo.Valor2Texto(dr(2)), dr(0)))
                    End If
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch oErr As Exception
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabQUESTIONARIOSPlural")), oErr)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Returns every row matching the filter as a new BOQuestionario. When nothing matches, the
    ''' result is an empty array, not Nothing. Connection and transaction handling follow the same
    ''' rules as CarregaListaAK1Excecao.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestionario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOQuestionario()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim blnHasWhere As Boolean = False
        Dim ArrayList As New ArrayList
        Dim objQuestionario As BOQuestionario

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch oErr As Exception
                Throw New ApplicationException("Questionário: Erro durante a conexão com o banco de dados. ", oErr)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                sql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' This replaces every occurrence of "SELECT" in the text. SqlSelect contains
                    ' the word only once, as its keyword, and the replace runs before any filter
                    ' text is added. For example, nMaxReg = 10 gives "SELECT TOP 10" followed by a
                    ' tab and ATIVO. With no ORDER BY, the server decides which rows TOP keeps and
                    ' in what order.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, oCmd, blnHasWhere)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                Do While dr.Read
                    ' A new object is created for each row, so the entries in the array never
                    ' share fields.
                    objQuestionario = New BOQuestionario
                    CarregaDR(dr, objQuestionario)
                    ArrayList.Add(objQuestionario)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch oErr As Exception
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException("Erro durante a carga do array de questionário. ", oErr)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If

        Return DirectCast(ArrayList.ToArray(GetType(BOQuestionario)), BOQuestionario())
    End Function

    ''' <summary>
    ''' Fills oDados.nConta with the number of rows matching the filter and oDados.nMaxTS with their
    ''' highest TSTAMP cast to int. oDados is ByRef, so the assignments reach the caller's variable.
    ''' </summary>
    Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, ByVal oFiltro As FiltroQuestionario, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim blnHasWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch oErr As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT" & vbTab)
                sql.Append("COUNT(*) CONTA,   ")
                ' An aggregate with no GROUP BY always returns exactly one row. With no matching
                ' rows, COUNT gives 0 and MAX gives NULL, which is why MAX_TS is tested for DBNull
                ' below.
                sql.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
                sql.Append("FROM" & vbTab & "QUESTIONARIOS AS P ")

                ' The FROM clause above uses the alias P, which the P.-qualified conditions from
                ' MontaFiltros require.
                MontaFiltros(oFiltro, sql, oCmd, blnHasWhere)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    If dr("CONTA") IsNot DBNull.Value Then
                        oDados.nConta = dr("CONTA")
                    End If
                    If dr("MAX_TS") IsNot DBNull.Value Then
                        oDados.nMaxTS = dr("MAX_TS")
                    Else
                        oDados.nMaxTS = Nothing
                    End If
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch oErr As Exception
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabQUESTIONARIOSPlural")), oErr)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If
    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestionario, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            If Filtro.CodQuestionario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTIONARIO = @CodQuestionario ")
                oCmd.Parameters.AddWithValue("@CodQuestionario", Filtro.CodQuestionario.Value)
            End If
            If Filtro.CodQuestionarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTIONARIO >= @CodQuestionarioI ")
                oCmd.Parameters.AddWithValue("@CodQuestionarioI", Filtro.CodQuestionarioI.Value)
            End If
            If Filtro.CodQuestionarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTIONARIO <= @CodQuestionarioF ")
                oCmd.Parameters.AddWithValue("@CodQuestionarioF", Filtro.CodQuestionarioF.Value)
            End If
            ' VB string comparison treats Nothing as equal to "", so both skip this condition. The
            ' value goes to LIKE unchanged, so the caller adds any wildcards. Without them, LIKE
            ' matches only the exact name.
            If Filtro.Nome <> "" Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            If Filtro.Ordem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ORDEM = @Ordem ")
                oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
            End If
            If Filtro.OrdemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ORDEM >= @OrdemI ")
                oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
            End If
            If Filtro.OrdemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ORDEM <= @OrdemF ")
                oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
            End If
            ' CarregaListaAK1Excecao also reads this same field to decide how item text is built.
            If Filtro.Tipo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO = @Tipo ")
                oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
            End If
            If Filtro.TipoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO >= @TipoI ")
                oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
            End If
            If Filtro.TipoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO <= @TipoF ")
                oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
            End If
            If Filtro.Funcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.FUNCAO = @Funcao ")
                oCmd.Parameters.AddWithValue("@Funcao", Filtro.Funcao.Value)
            End If
            If Filtro.PesoGravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.PESO_GRAVIDADE = @PesoGravidade ")
                oCmd.Parameters.AddWithValue("@PesoGravidade", Filtro.PesoGravidade.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads each of
    ''' these columns by name, so the two must change together. TSTAMP is cast to INT and keeps its
    ''' name, so CarregaDR can read it as an Integer. Salva applies the same cast in its concurrency
    ''' check, so the values are compared in the same form.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As StringBuilder

        sql = New StringBuilder
        sql.Append("SELECT" & vbTab & "ATIVO ")
        sql.Append(vbTab & ",COD_QUESTIONARIO ")
        sql.Append(vbTab & ",NOME ")
        sql.Append(vbTab & ",ORDEM ")
        sql.Append(vbTab & ",TIPO ")
        sql.Append(vbTab & ",PESO_GRAVIDADE ")
        sql.Append(vbTab & ",FUNCAO ")
        sql.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM" & vbTab & "QUESTIONARIOS P ")

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields by column name. DBNull becomes Nothing, except for
    ''' NOME, which becomes String.Empty. DirectCast only unboxes, so each numeric column must come
    ''' back as exactly int, and ATIVO as bit. For example, a smallint ORDEM would raise
    ''' InvalidCastException, which the calling method wraps.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOQuestionario)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_QUESTIONARIO") IsNot DBNull.Value Then
            obj._CodQuestionario = DirectCast(oDR("COD_QUESTIONARIO"), Integer?)
        Else
            obj._CodQuestionario = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            ' ParametrosSqlCommand sends an empty name back to the database as NULL, so a NULL
            ' NOME stays NULL after a load and a save.
            obj._Nome = String.Empty
        End If
        If oDR("ORDEM") IsNot DBNull.Value Then
            obj._Ordem = DirectCast(oDR("ORDEM"), Integer?)
        Else
            obj._Ordem = Nothing
        End If
        If oDR("TIPO") IsNot DBNull.Value Then
            obj._Tipo = DirectCast(oDR("TIPO"), Integer?)
        Else
            obj._Tipo = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("FUNCAO") IsNot DBNull.Value Then
            obj._Funcao = DirectCast(oDR("FUNCAO"), Integer?)
        Else
            obj._Funcao = Nothing
        End If

        If oDR("PESO_GRAVIDADE") IsNot DBNull.Value Then
            obj._PesoGravidade = DirectCast(oDR("PESO_GRAVIDADE"), Integer?)
        Else
            obj._PesoGravidade = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj when _CodQuestionario is Nothing and updates it otherwise, writes the same
    ''' values to the history table, and then stores the new TSTAMP in obj. After an insert, obj
    ''' also holds the new key. Without Trans, the method runs and commits its own transaction. With
    ''' Trans, the caller commits or rolls back. A zero-row result throws WDadoAlteradoM. On an
    ''' update, this means the row was changed or removed since it was loaded.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOQuestionario, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim blnInTransaction As Boolean
        Dim blnInsert As Boolean

        If Trans Is Nothing Then
            blnInTransaction = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch oErr As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            blnInTransaction = True
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Abre transação se não estiver.
            If Not blnInTransaction Then
                ' One transaction keeps the main write and the history write together, so neither
                ' stays without the other.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                If DBControl.UtilizarLinkServer Then
                    ' SQL Server needs XACT_ABORT ON for most writes to a linked server inside a
                    ' transaction. The setting also makes any runtime error in the batch roll back
                    ' the whole transaction.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sql = New StringBuilder

                With oCmd
                    If obj._CodQuestionario Is Nothing Then 'Insert
                        blnInsert = True
                        sql.Append("INSERT INTO QUESTIONARIOS( ")
                        sql.Append(vbTab & "ATIVO ")
                        sql.Append(vbTab & ",NOME ")
                        sql.Append(vbTab & ",ORDEM ")
                        sql.Append(vbTab & ",TIPO ")
                        sql.Append(vbTab & ",PESO_GRAVIDADE ")
                        sql.Append(vbTab & ",FUNCAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@ATIVO ")
                        sql.Append(vbTab & ",@NOME ")
                        sql.Append(vbTab & ",@ORDEM ")
                        sql.Append(vbTab & ",@TIPO ")
                        sql.Append(vbTab & ",@PESO_GRAVIDADE ")
                        sql.Append(vbTab & ",@FUNCAO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE QUESTIONARIOS SET ")
                        sql.Append(vbTab & "ATIVO = @ATIVO ")
                        sql.Append(vbTab & ",NOME = @NOME ")
                        sql.Append(vbTab & ",ORDEM = @ORDEM ")
                        sql.Append(vbTab & ",TIPO = @TIPO ")
                        sql.Append(vbTab & ",PESO_GRAVIDADE = @PESO_GRAVIDADE ")
                        sql.Append(vbTab & ",FUNCAO = @FUNCAO ")
                        sql.Append("WHERE" & vbTab & "COD_QUESTIONARIO = @COD_QUESTIONARIO ")
                        ' The update matches only while the row's TSTAMP still equals the value
                        ' obj was loaded with. For example, if obj holds 1500 and another save has
                        ' moved the row to 1520, no row is updated and the zero-row branch below
                        ' reports the conflict.
                        sql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' On an insert the key is Nothing, so @COD_QUESTIONARIO is not added, and the
                    ' INSERT does not use it.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sql.ToString
                    ' When the command changes no rows, only a transaction opened here is rolled
                    ' back. A caller's transaction is left for the caller to handle.
                    If .ExecuteNonQuery = 0 Then
                        oApplicationException = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabQUESTIONARIOSSingular")))
                        If Not blnInTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the history write and the commit. Finally then resets an
                        ' inserted key and releases the connection, and the error is thrown after
                        ' the Try block.
                        Exit Try
                    End If
                End With

                'Grava Historico
                Dim sSchema As String
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server, the history table gets a four-part name under
                    ' SAPH_Historico. Otherwise it gets a three-part name in the database named by
                    ' DBControl.UserDW.
                    sSchema = String.Format("SAPH_Historico.{0}.dbo.QUESTIONARIOS", DBControl.UserDW)
                Else
                    sSchema = String.Format("{0}.dbo.QUESTIONARIOS", DBControl.UserDW)
                End If

                sql = New StringBuilder

                If blnInsert Then
                    ' The parameters are cleared because ParametrosSqlCommand adds them all again
                    ' below, and adding a name twice would give duplicate parameters.
                    oCmd.Parameters.Clear()

                    ' The identity value comes from the INSERT just run on this connection and
                    ' transaction. It is stored before ParametrosSqlCommand runs, so
                    ' @COD_QUESTIONARIO gets added for the history insert and for the TSTAMP read
                    ' below.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodQuestionario = CInt(oCmd.ExecuteScalar)

                    ' The history row receives the same key as the main row, passed explicitly.
                    sql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_QUESTIONARIO, NOME, ORDEM, TIPO, FUNCAO, PESO_GRAVIDADE ", sSchema))
                    sql.Append(") VALUES ( ")
                    sql.Append(vbTab & "@ATIVO ")
                    sql.Append(vbTab & ",@COD_QUESTIONARIO ")
                    sql.Append(vbTab & ",@NOME ")
                    sql.Append(vbTab & ",@ORDEM ")
                    sql.Append(vbTab & ",@TIPO ")
                    sql.Append(vbTab & ",@FUNCAO ")
                    sql.Append(vbTab & ",@PESO_GRAVIDADE ")
                    sql.Append(") ")
                Else
                    ' The history update matches on the key only, with no TSTAMP check. If the
                    ' history row is missing, the whole save fails through the zero-row branch
                    ' below.
                    oCmd.Parameters.Clear()
                    sql.Append(String.Format("UPDATE {0} SET ", sSchema))
                    sql.Append(vbTab & "ATIVO = @ATIVO ")
                    sql.Append(vbTab & ",NOME = @NOME ")
                    sql.Append(vbTab & ",ORDEM = @ORDEM ")
                    sql.Append(vbTab & ",TIPO = @TIPO ")
                    sql.Append(vbTab & ",PESO_GRAVIDADE = @PESO_GRAVIDADE ")
                    sql.Append(vbTab & ",FUNCAO = @FUNCAO ")
                    sql.Append("WHERE" & vbTab & "COD_QUESTIONARIO = @COD_QUESTIONARIO ")
                End If

                ParametrosSqlCommand(oCmd, obj)

                oCmd.CommandText = sql.ToString
                ' A history write that changes no rows is handled like a concurrency failure: same
                ' message, same rollback rule.
                If oCmd.ExecuteNonQuery = 0 Then
                    oApplicationException = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabQUESTIONARIOSSingular")))
                    If Not blnInTransaction Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                ' This reuses the @COD_QUESTIONARIO parameter still on the command. It reads the
                ' new TSTAMP inside the same transaction, so the next Salva on obj passes the
                ' concurrency check.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTIONARIOS WHERE COD_QUESTIONARIO = @COD_QUESTIONARIO"
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using
            'Se não existir transação efetua o commit.
            If Not blnInTransaction Then
                ' A commit happens only for a transaction this method opened.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oErr As SqlClient.SqlException
            ' Both duplicate-key error numbers give a message saying that NOME and TIPO together
            ' may not repeat.
            If oErr.Number = SQL_CHAVE_DUPLICADA Or oErr.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oApplicationException = New ApplicationException(String.Format(Valor("WErroJaCadastradoM"), Valor("TabQUESTIONARIOSSingular"), _
                                       String.Format("{0} {1},{2}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmQuestionariosColNOME"), Valor("frmQuestionariosColTIPO"))), oErr)
            Else
                oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End If

            If Not blnInTransaction AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has ended, for example
                ' after the server rolled it back. In that case Rollback would throw, so it is
                ' skipped.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs before this exception leaves, so the connection is released and
            ' an inserted key is reset.
            Throw oApplicationException
        Catch oErr As Exception
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
            If Not blnInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oApplicationException
        Finally
            ' After a failed insert, the key returned to Nothing, so a retry inserts again instead
            ' of updating a row that was rolled back.
            If blnInsert AndAlso oApplicationException IsNot Nothing Then obj._CodQuestionario = Nothing
            If Not blnInTransaction Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Only the Exit Try paths reach this line with an error, because both catch blocks throw.
        ' The zero-row error is therefore thrown only after Finally has released the connection.
        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key from QUESTIONARIOS and then from the history table, in one
    ''' transaction. It follows the same Trans ownership rules as Salva. _CodQuestionario must have
    ''' a value: .Value throws otherwise, and the error comes back wrapped. Row counts are not
    ''' checked, so removing a key that no longer exists completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOQuestionario, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim blnInTransaction As Boolean

        If Trans Is Nothing Then
            blnInTransaction = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch oErr As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End Try
        Else
            blnInTransaction = True
            oConn = DirectCast(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Abre transação se não estiver.
            If Not blnInTransaction Then
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                With oCmd

                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    sql = New StringBuilder
                    sql.Append("DELETE FROM QUESTIONARIOS ")
                    sql.Append("WHERE" & vbTab & "COD_QUESTIONARIO = @COD_QUESTIONARIO ")
                    ' The single key parameter serves both DELETE statements, because both use the
                    ' same parameter name.
                    .Parameters.AddWithValue("@COD_QUESTIONARIO", obj._CodQuestionario.Value)

                    .CommandText = sql.ToString
                    ' The main row is deleted first. If it fails, for example on a dependency
                    ' error, the history delete never runs, and the rollback undoes anything
                    ' already done.
                    .ExecuteNonQuery()

                    sql = New StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        sql.Append(String.Format("DELETE FROM {0} WHERE COD_QUESTIONARIO = @COD_QUESTIONARIO ", String.Format("SAPH_Historico.{0}.dbo.QUESTIONARIOS", DBControl.UserDW)))

                    Else
                        sql.Append(String.Format("DELETE FROM {0} WHERE COD_QUESTIONARIO = @COD_QUESTIONARIO ", String.Format("{0}.dbo.QUESTIONARIOS", DBControl.UserDW)))

                    End If
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using
            'Se não existir transação efetua o commit.
            If Not blnInTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oErr As SqlClient.SqlException
            ' Unlike Salva, these catch blocks do not throw. The error is thrown only after the
            ' connection below has been released.
            If oErr.Number = SQL_POSSUI_DEPENDENCIAS Then
                oApplicationException = New ApplicationException(String.Format(Valor("WErroDependenciaM"), Valor("TabQUESTIONARIOSSingular")), oErr)
            Else
                oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
            End If

            If Not blnInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oErr As Exception
            oApplicationException = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabQUESTIONARIOSSingular")), oErr)
            If Not blnInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released only when this method opened it.
        If Not blnInTransaction Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Adds one parameter for each writable column from obj's fields. Nothing values are added with
    ''' an explicit SqlDbType and DBNull.Value, so the statement stores NULL. Salva calls it twice
    ''' on the same command, clearing the parameters in between.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOQuestionario)
        With oCmd
            ' The key is added only when it has a value. This is why the INSERT path has no
            ' @COD_QUESTIONARIO until the identity value is read.
            If obj._CodQuestionario IsNot Nothing Then
                .Parameters.AddWithValue("@COD_QUESTIONARIO", obj._CodQuestionario.Value)
            End If
            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            ' Both an empty name and Nothing compare equal to "", so either is sent as a NULL
            ' varchar.
            If obj._Nome <> "" Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Ordem IsNot Nothing Then
                .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
            Else
                .Parameters.Add("@ORDEM", SqlDbType.Int)
                .Parameters("@ORDEM").Value = DBNull.Value
            End If
            If obj._Tipo IsNot Nothing Then
                .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
            Else
                .Parameters.Add("@TIPO", SqlDbType.Int)
                .Parameters("@TIPO").Value = DBNull.Value
            End If
            If obj._PesoGravidade IsNot Nothing Then
                .Parameters.AddWithValue("@PESO_GRAVIDADE", obj._PesoGravidade.Value)
            Else
                .Parameters.Add("@PESO_GRAVIDADE", SqlDbType.Int)
                .Parameters("@PESO_GRAVIDADE").Value = DBNull.Value
            End If
            If obj._Funcao IsNot Nothing Then
                .Parameters.AddWithValue("@FUNCAO", obj._Funcao.Value)
            Else
                .Parameters.Add("@FUNCAO", SqlDbType.Int)
                .Parameters("@FUNCAO").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
