' Reads and writes rows of the CHECKLIST_ACOES table for BOChecklistAcao objects through shared
' methods that all follow one pattern. If the caller passes a transaction, they use it and its
' connection; otherwise they borrow a connection from DBControl and release it before returning.
' SqlSelect supplies the column list that CarregaDR maps by name onto the object's fields, and
' MontaFiltros appends optional WHERE clauses from a FiltroChecklistAcao for the list and array
' loaders. Salva inserts or updates depending on whether the key is set, uses TSTAMP (read as INT)
' as an optimistic concurrency check, and refreshes key and stamp afterwards. Failures are wrapped
' in ApplicationException with messages looked up through ML.Valor.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Namespace Checklist
''' <summary>
''' Holds no state: every member is Shared, and each connection or transaction either lives for one
''' call or belongs to the caller.
''' </summary>
Public Class DBChecklistAcao

#Region "Carrega"

		''' <summary>
		''' Loads one row by its key into the object the caller passes and returns True when a row
		''' was found.
		''' </summary>
		Public Shared Function Carrega(ByRef obj As BOChecklistAcao, ByVal CodChecklistAcao As Integer, Optional ByVal Trans As Object = Nothing) as Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
			Dim bFound As Boolean = False

        'Abre conexão
        If Trans Is Nothing Then
            ' A failure to get a connection is rethrown at once, before any reader exists, so
            ' there is nothing to close or release yet.
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
						Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
				End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time and Trans must be a
            ' SqlTransaction, as the DirectCast below requires. The connection belongs to the
            ' caller and is not released here.
            Conn = Trans.Connection
        End If

        Try 'Carrega
            sql = New StringBuilder
				sql.Append(SqlSelect())
				sql.Append("WHERE  COD_CHECKLIST_ACAO = @COD_CHECKLIST_ACAO ")
            Using oCmd As New SqlCommand(sql.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_ACAO", CodChecklistAcao)
                ' SqlClient refuses to run a command on a connection with a pending transaction
                ' unless the command is enlisted in it, so the caller's transaction is attached
                ' here.
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' Only the first row is mapped. When nothing matches, obj keeps whatever values it
                ' already had and the function returns False.
                If oDR.Read Then
						bFound = True
						CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The exception is stored, not thrown, so the connection release below still runs
            ' before it reaches the caller.
            DBControl.FechaDataReader(oDR)
				oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
        End Try 'Carrega

        'Libera conexao
			If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

			If Not oExc Is Nothing Then Throw oExc
			Return bFound
			
		End Function

    ''' <summary>
    ''' Looks a row up by response, user, action type and date-time together, and returns True when
    ''' found, as Carrega does. DATAHORA is matched by equality, so the value must be exactly the
    ''' stored one.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistAcao, ByVal CodChecklistResposta As Integer, ByVal TipoAcao As Integer, ByVal CodUsuario As Integer, ByVal Datahora As DateTime, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        'Abre conexão
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try 'Carrega
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  COD_USUARIO = @CodUsuario ")
                ' Each clause and its parameter are added together, so the text and the parameter
                ' collection stay in step.
                oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                sql.Append("AND  COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                oCmd.Parameters.AddWithValue("@CodChecklistResposta", CodChecklistResposta)
                sql.Append("AND  TIPO_ACAO = @TipoAcao ")
                oCmd.Parameters.AddWithValue("@TipoAcao", TipoAcao)
                sql.Append("AND  DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Datahora)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader

                If oDR.Read Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Setting the reader to Nothing after closing it leaves the catch below with
                ' nothing to close if disposing the command fails.
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
        End Try 'Carrega

        'Libera conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not oExc Is Nothing Then Throw oExc
        Return bFound

    End Function

    ''' <summary>
    ''' Fills a list control with key and label pairs for the rows that pass the filter, leaving out
    ''' every key held in oExceptionList. oList and oExceptionList are late-bound and need an Items
    ''' collection; oExceptionList's items must be ListItem.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistAcao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Abre conexão
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try 'Carrega Lista
            Using oCmd As New SqlClient.SqlCommand

                sql = New StringBuilder
                sql.Append("SELECT	")
                ' The limit is applied only when positive; zero or a negative value returns every
                ' matching row. Because nMaxReg is an Integer, only digits are inlined.
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' Column 1 is a label joined from the four lookup columns. Response 12, user 5 and
                ' type 3 give "12 - 5 - 3 - " followed by DATAHORA in CONVERT style 120
                ' (year-month-day hour:minute:second, 19 characters).
                sql.Append("COD_CHECKLIST_ACAO, CAST(COD_CHECKLIST_RESPOSTA AS VARCHAR(11)) + ' - ' + CAST(COD_USUARIO AS VARCHAR(11)) + ' - ' + CAST(TIPO_ACAO AS VARCHAR(11)) + ' - ' + CONVERT(VARCHAR(19), DATAHORA, 120) ")
                ' The alias P is required because MontaFiltros qualifies every column with it.
                sql.Append("FROM	CHECKLIST_ACOES AS P ")

                ' bWhere comes back true if any filter clause was written, which decides below
                ' whether the exclusion clause starts with WHERE or AND.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' A missing or empty exception list adds no clause at all, so no empty NOT IN is
                ' produced.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_CHECKLIST_ACAO NOT IN ( ")

                    Dim sbList As System.Text.StringBuilder = New System.Text.StringBuilder()
                    Dim oItem As ListItem
                    Dim nExcecao As Integer = 0
                    ' Each excluded key gets its own numbered parameter. Three items give "NOT IN
                    ' ( @Excecao0,@Excecao1,@Excecao2 )", with each parameter bound to that item's
                    ' Value.
                    For Each oItem In oExceptionList.Items
                        If sbList.Length > 0 Then sbList.Append(",")
                        sbList.Append("@Excecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, oItem.Value)
                        nExcecao += 1
                    Next
                    sql.Append(sbList.ToString)
                    sql.Append(" ) ")
                End If

                ' Sorts by the label text, so ordering is by string: response 12 sorts before
                ' response 9 because "1" precedes "9".
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failed query leaves the
                ' previous items in place.
                oList.Items.Clear()

                While oDR.Read
                    ' The label from column 1 and the key from column 0 are both converted to
                    ' strings for the item.
                    oList.Items.Add(New ListItem(CType(oDR(1), String), CType(oDR(0), String)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
        End Try 'Carrega Lista

        'Libera conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not oExc Is Nothing Then Throw oExc
    End Sub

    ''' <summary>
    ''' Returns every row that passes the filter as objects mapped by CarregaDR, optionally capped
    ''' at nMaxReg rows.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistAcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistAcao()
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oColl As New System.Collections.ArrayList
        Dim obj As BOChecklistAcao

        'Abre conexão
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try 'Carrega
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' The only "SELECT" in SqlSelect's text is the leading one. With nMaxReg = 50 the
                ' query starts "SELECT TOP 50\tP.COD_CHECKLIST_ACAO".
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' No ORDER BY is added, so the query does not fix the order of the returned rows.
                While oDR.Read
                    obj = New BOChecklistAcao
                    CarregaDR(oDR, obj)
                    oColl.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
        End Try 'Carrega

        'Libera conexao
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not oExc Is Nothing Then Throw oExc
        ' When no row matches, the result is an empty array, not Nothing.
        Return CType(oColl.ToArray(GetType(BOChecklistAcao)), BOChecklistAcao())
	End Function

    '***********************************************************************
    '* Monta os filtros 
    '***********************************************************************
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistAcao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        ' A Nothing filter adds no clause and leaves bWhere unchanged, so every row qualifies.
        ' Each set property adds one condition, and all conditions are joined with AND.
        If Not Filtro Is Nothing Then

            ' bWhere is passed ByRef, so the first clause written anywhere gets WHERE and every
            ' later one, including clauses the caller appends afterwards, gets AND.
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If

            If Filtro.CodChecklistAcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_ACAO = @CodChecklistAcao ")
                oCmd.Parameters.AddWithValue("@CodChecklistAcao", Filtro.CodChecklistAcao.Value)
            End If

            If Filtro.CodChecklistResposta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                oCmd.Parameters.AddWithValue("@CodChecklistResposta", Filtro.CodChecklistResposta.Value)
            End If

            If Filtro.Datahora.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            ' DatahoraI is inclusive and DatahoraF exclusive. Setting DatahoraI to a day's
            ' midnight and DatahoraF to the next midnight selects exactly that day.
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA < @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            If Filtro.TipoAcao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ACAO = @TipoAcao ")
                oCmd.Parameters.AddWithValue("@TipoAcao", Filtro.TipoAcao.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The timestamp is inlined, not bound as a parameter, and selects rows whose
                ' stamp, cast to INT, is greater than the given value, in line with how SqlSelect
                ' reads TSTAMP.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

    '***********************************************************************
    '* Monta o Select básico, para ser complementado com o WHERE 
    '***********************************************************************
    Protected Shared Function SqlSelect() As String
        ' Ends with the FROM clause and alias P, so callers append WHERE or filters directly after
        ' it.
        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append("SELECT	P.COD_CHECKLIST_ACAO ")
        sb.Append("	,P.COD_CHECKLIST_RESPOSTA ")
        sb.Append("	,P.COD_USUARIO ")
        sb.Append("	,P.DATAHORA ")
        sb.Append("	,P.TIPO_ACAO ")
        ' TSTAMP is read as INT so it fits the object's Integer? field. Salva compares it with
        ' the row's TSTAMP cast to INT.
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHECKLIST_ACOES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so their order in SqlSelect does not matter, but all six must be
    ''' present. Each DBNull becomes Nothing in the matching nullable field.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistAcao)
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = CType(oDR("COD_USUARIO"), Nullable(Of Integer))
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("COD_CHECKLIST_RESPOSTA") IsNot DBNull.Value Then
            obj._CodChecklistResposta = CType(oDR("COD_CHECKLIST_RESPOSTA"), Nullable(Of Integer))
        Else
            obj._CodChecklistResposta = Nothing
        End If
        If oDR("COD_CHECKLIST_ACAO") IsNot DBNull.Value Then
            obj._CodChecklistAcao = CType(oDR("COD_CHECKLIST_ACAO"), Nullable(Of Integer))
        Else
            obj._CodChecklistAcao = Nothing
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = CType(oDR("DATAHORA"), Nullable(Of DateTime))
        Else
            obj._Datahora = Nothing
        End If
        If oDR("TIPO_ACAO") IsNot DBNull.Value Then
            obj._TipoAcao = CType(oDR("TIPO_ACAO"), Nullable(Of Integer))
        Else
            obj._TipoAcao = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region


#Region "Persiste"

    ''' <summary>
    ''' Inserts when the object has no key and updates otherwise. On success, obj carries the row's
    ''' key and current TSTAMP.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistAcao, Optional ByVal Trans As Object = Nothing)
        Dim sql As StringBuilder
        Dim Conn As SqlConnection = Nothing
        Dim oExc As ApplicationException = Nothing
        Dim bTransBD As Boolean
        Dim bInsert As Boolean

        'Abre conexão
        If Trans Is Nothing Then
            bTransBD = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            End Try
        Else
            bTransBD = True
            Conn = Trans.Connection
        End If

        Try 'Salva
            'Inicia transação
            If Not bTransBD Then Trans = Conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                sql = New StringBuilder
                With oCmd
                    ' The insert omits COD_CHECKLIST_ACAO, so the database generates the key,
                    ' which is read back after execution.
                    If Not obj._CodChecklistAcao.HasValue Then 'Insert
						bInsert = True
						sql.Append("INSERT INTO CHECKLIST_ACOES( ")
						sql.Append("	COD_CHECKLIST_RESPOSTA ")
						sql.Append("	,COD_USUARIO ")
						sql.Append("	,DATAHORA ")
						sql.Append("	,TIPO_ACAO ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_CHECKLIST_RESPOSTA ")
						sql.Append("	,@COD_USUARIO ")
						sql.Append("	,@DATAHORA ")
						sql.Append("	,@TIPO_ACAO ")
						sql.Append(") ")

                    Else 'Update
						sql.Append("UPDATE CHECKLIST_ACOES SET ")
						sql.Append("	COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA ")
						sql.Append("	,COD_USUARIO = @COD_USUARIO ")
						sql.Append("	,DATAHORA = @DATAHORA ")
                        sql.Append("	,TIPO_ACAO = @TIPO_ACAO ")
						sql.Append("WHERE	COD_CHECKLIST_ACAO = @COD_CHECKLIST_ACAO ")
						' The update matches only while the stored TSTAMP still equals the value
						' loaded into the object, which was read as INT by SqlSelect, so the column
						' is cast to INT here for the comparison. If the row was changed or deleted since it
						' was loaded, no row matches.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If

                    'Monta SqlCommand
                    ParametrosSqlCommand(oCmd, obj)

                    'Executa
                    .CommandText = sql.ToString
                    ' Zero affected rows means the update found no row with this key and stamp. A
                    ' local transaction is rolled back, while a caller's is left for the caller.
                    ' Exit Try skips the refresh and commit, the Finally still runs, and the
                    ' stored exception is thrown at the end.
                    If .ExecuteNonQuery() = 0 Then
                        oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_ACOESSingular")))
                        If Not bTransBD Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                'retorno
                If bInsert Then
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert, so it returns the identity generated in this session.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistAcao = CType(oCmd.ExecuteScalar, Integer)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' Runs after both insert and update, so the object always leaves with the stamp
                ' the database now holds.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_ACOES WHERE COD_CHECKLIST_ACAO = @COD_CHECKLIST_ACAO"
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_ACAO", obj._CodChecklistAcao.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using

            'Comita transação local
            If Not bTransBD Then
                ' Commit happens only after the stamp has been re-read, so a failure while
                ' refreshing rolls the whole write back.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oExSql As SqlException
            ' Duplicate-key errors get a message saying an evaluation and user pair cannot repeat;
            ' every other SQL error gets the generic save message.
            If oExSql.Number = SQL_CHAVE_DUPLICADA Or oExSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_ACOESSingular"), String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_AVALIACAOSSingular"), ML.Valor("TabUSUARIOSSingular"))), oExSql)
            Else
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_ACOESSingular")), oExSql)
            End If
            If Not bTransBD AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection becomes Nothing once it has completed or been
                ' ended by the server, so Rollback is attempted only on one that is still open.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally block runs before this exception leaves the method.
            Throw oExc
        Catch ex As Exception
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            If Not bTransBD AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExc
        Finally
            ' A failed insert does not keep the key and stamp read before the failure.
            If bInsert AndAlso oExc IsNot Nothing Then
                ' Clears what a failed insert may have set, so a retry on the same object inserts
                ' again and does not try to update.
                obj._CodChecklistAcao = Nothing
                obj._Tstamp = Nothing
            End If
            If Not bTransBD Then
                ' Runs on every path, including rethrown exceptions, so a borrowed connection is
                ' always returned.
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        If Not oExc Is Nothing Then Throw oExc
    End Sub

    '***********************************************************************
    '* Remove registros 
    '***********************************************************************
    Public Shared Sub Remove(ByRef obj As BOChecklistAcao, Optional ByVal Trans As Object = Nothing)
        Dim sql As StringBuilder
        Dim Conn As SqlConnection = Nothing
        Dim oExc As ApplicationException = Nothing
        Dim bTransBD As Boolean

        'Abre conexão
        If Trans Is Nothing Then
            bTransBD = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            End Try
        Else
            bTransBD = True
            Conn = Trans.Connection
        End If

        Try 'Remove
            'Inicia transação
            If Not bTransBD Then Trans = Conn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                'Monta instrução SQL
                With oCmd
                    sql = New StringBuilder
                    ' Deletes by key alone, with no TSTAMP check, so a row changed since it was
                    ' loaded is still removed.
                    sql.Append("DELETE FROM CHECKLIST_ACOES ")
                    sql.Append("WHERE	COD_CHECKLIST_ACAO = @COD_CHECKLIST_ACAO ")

                    'Monta SqlCommand
                    .Parameters.AddWithValue("@COD_CHECKLIST_ACAO", obj._CodChecklistAcao.Value)

                    'Executa
                    .CommandText = sql.ToString
                    ' The affected-row count is not checked, so removing a row that no longer
                    ' exists completes without error.
                    .ExecuteNonQuery()
                End With
            End Using

            'Comita transação local
            If Not bTransBD Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oExSql As SqlException
            ' A foreign-key violation gets the dependency message, meaning other rows still
            ' reference this action.
            If oExSql.Number = SQL_POSSUI_DEPENDENCIAS Then 'Foreign Key
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_ACOESSingular")), oExSql)
            Else
                oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_ACOESSingular")), oExSql)
            End If
            If Not bTransBD AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ' This catch also receives the exception thrown when the object has no key, since
            ' .Value on an empty nullable throws before the delete runs.
            oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_ACOESSingular")), ex)
            If Not bTransBD AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try 'Remove

        'libera conexao
        If Not bTransBD Then
            ' Both catch blocks store the exception and do not rethrow, so control always reaches
            ' this release before the stored exception is thrown.
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oExc Is Nothing Then Throw oExc
    End Sub

    ''' <summary>
    ''' Binds the object's fields to the parameter names that Salva's INSERT and UPDATE texts use.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOChecklistAcao)
        With oCmd
            ' The key parameter is added only when set. The UPDATE's WHERE needs it, while the
            ' INSERT text never references it.
            If obj._CodChecklistAcao.HasValue Then
			    .Parameters.AddWithValue("@COD_CHECKLIST_ACAO", obj._CodChecklistAcao.Value)
            End If
		    If obj._CodChecklistResposta.HasValue Then 
			    .Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", obj._CodChecklistResposta) 
		    Else
			    ' Null fields are bound with an explicit type and DBNull so the column receives
			    ' SQL NULL with a known parameter type.
			    .Parameters.Add("@COD_CHECKLIST_RESPOSTA", SqlDbType.Int)
			    .Parameters("@COD_CHECKLIST_RESPOSTA").Value = DBNull.Value		
		    End If
		    If obj._CodUsuario.HasValue Then 
			    .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario) 
		    Else
			    .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
			    .Parameters("@COD_USUARIO").Value = DBNull.Value		
		    End If
		    If obj._Datahora.HasValue Then 
			    .Parameters.AddWithValue("@DATAHORA", obj._Datahora) 
		    Else
			    .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
			    .Parameters("@DATAHORA").Value = DBNull.Value		
            End If
            If obj._TipoAcao.HasValue Then
                .Parameters.AddWithValue("@TIPO_ACAO", obj._TipoAcao.Value)
            Else
                .Parameters.Add("@TIPO_ACAO", SqlDbType.Int)
            .Parameters("@TIPO_ACAO").Value = DBNull.Value
            End If
		End With
    End Sub

#End Region

End Class
End Namespace
