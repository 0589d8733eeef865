' Reads and writes rows of GESTAO_USUARIOS_CIDADES through BOSAPHGestaoUsuarioCidade objects and
' list controls; each row links a COD_USUARIO to a COD_CIDADE under its own COD_USUARIO_CIDADE key
' and a TSTAMP version. The loaders build SQL from SqlSelect plus MontaFiltros and map each row
' through CarregaDR. They either take the connection from a caller's transaction or open one and
' release it themselves. Salva and both Remove overloads open their own transaction when none is
' passed, so a single call commits or rolls back alone. SalvaListaCodUsuario and
' SalvaListaCodCidade reconcile a whole list inside one transaction through the object's
' CarregaAK1, Salva and Remove.
Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.DBControl
Imports EVTADOR.DBTools
Imports TeldeRex
Imports SyleNia

Namespace SAPHGestao
Public Class DBSAPHGestaoUsuarioCidade


	''' <summary>
	''' Loads the row whose COD_USUARIO_CIDADE equals CodUsuarioCidade into obj and returns True;
	''' when no row matches it returns False and leaves obj as it was. Trans is typed Object and
	''' used late-bound, so it must expose Connection and convert to SqlTransaction. When Trans is
	''' given, its connection is used and is never released here. Errors raised after the connection
	''' is obtained are held in oAppException and thrown only after an own connection has been
	''' released.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOSAPHGestaoUsuarioCidade, CodUsuarioCidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim myConn As SqlConnection = Nothing
		Dim bRetorno As Boolean = False
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		' Without a transaction a fresh connection is obtained; a failure at this point is wrapped
		' and thrown at once, since there is nothing to release yet.
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Dim sSQL As New StringBuilder
			sSQL.Append(SqlSelect())
			sSQL.Append("WHERE  COD_USUARIO_CIDADE = @COD_USUARIO_CIDADE ")

			Using cmd As New SqlCommand(sSQL.ToString, myConn)
				cmd.Parameters.AddWithValue("@COD_USUARIO_CIDADE", CodUsuarioCidade)

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				' Only the first row is read and mapped; any further rows are ignored.
				If dr.Read() Then
					bRetorno = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch ex As Exception
			' The reader can still be open here when ExecuteReader succeeded but Read or CarregaDR
			' failed, so it goes to FechaDataReader before the connection is released.
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then
			Throw oAppException
		End If

		Return bRetorno

	End Function

	''' <summary>
	''' Loads the row matching the COD_USUARIO and COD_CIDADE pair into obj; the list-saving methods
	''' use this lookup to find an existing link before removing it. Both arguments must have
	''' values: calling .Value on an empty Integer? throws inside the Try and surfaces as the
	''' load-error ApplicationException. The function declares no return type, so callers receive
	''' the found flag as an Object holding a Boolean.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOSAPHGestaoUsuarioCidade, CodUsuario As Integer?, CodCidade As Integer?, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim bRetorno As Boolean = False
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Using cmd As New SqlCommand
				Dim sSQL As New StringBuilder
				sSQL.Append(SqlSelect())
				sSQL.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
				cmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
				sSQL.Append("AND  COD_CIDADE = @COD_CIDADE ")
				cmd.Parameters.AddWithValue("@COD_CIDADE", CodCidade.Value)

				cmd.CommandText = sSQL.ToString
				cmd.Connection = myConn

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				If dr.Read() Then
					bRetorno = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
				' Setting dr to Nothing after a normal close means the catch block never receives
				' a reader that is already closed.
				dr = Nothing
			End Using

		Catch ex As Exception
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then
			Throw oAppException
		End If

		Return bRetorno

	End Function
	''' <summary>
	''' Fills the list control oList with one item per matching row, using COD_USUARIO_CIDADE as the
	''' value and "COD_USUARIO - COD_CIDADE" as the text, and leaves out every id already held in
	''' oExceptionList. An nMaxReg above zero adds TOP n; zero or less returns all rows.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroSAPHGestaoUsuarioCidade, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Using cmd As New SqlCommand
				Dim sSQL As New StringBuilder
				sSQL.Append("SELECT	")
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' Each code is cast to VARCHAR(11), which is wide enough for any int including
				' -2147483648, before concatenation. ORDER BY 2 then sorts on this text character
				' by character, so "10 - 3" comes before "2 - 1".
				sSQL.Append("COD_USUARIO_CIDADE, CAST(COD_USUARIO AS VARCHAR(11)) + ' - ' + CAST(COD_CIDADE AS VARCHAR(11)) ")
				sSQL.Append("FROM	GESTAO_USUARIOS_CIDADES AS P ")
				MontaFiltros(Filtro, sSQL, cmd, bWhere)

				' Each exclusion item becomes its own parameter rather than inlined text, and the
				' clause takes WHERE or AND depending on what MontaFiltros left in bWhere. With
				' two items valued 4 and 9 the clause reads COD_USUARIO_CIDADE NOT IN (
				' @EXC0,@EXC1 ). An empty or missing list adds no clause, since an empty NOT IN ()
				' is not valid T-SQL.
				If oExceptionList IsNot Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If bWhere = False Then
							sSQL.Append(" WHERE ")
							bWhere = True
						Else
							sSQL.Append(" AND ")
						End If
						sSQL.Append(" COD_USUARIO_CIDADE NOT IN ( ")
						Dim sfilter As New StringBuilder()
						Dim nExc As Integer = 0
						For Each oItem As ListItem In oExceptionList.Items
							If sfilter.Length > 0 Then
								sfilter.Append(",")
							End If
							sfilter.Append("@EXC" & nExc.ToString)
							cmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oItem.Value)
							nExc = nExc + 1
						Next
						sSQL.Append(sfilter.ToString())
						sSQL.Append(" ) ")
					End If
				End If

				sSQL.Append("ORDER BY 2 ")

				cmd.CommandText = sSQL.ToString
				cmd.Connection = myConn

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				' The list is cleared only after the query has run, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				Do While dr.Read
					oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
				Loop

				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub
	''' <summary>
	''' Returns each row passing Filtro as a new BOSAPHGestaoUsuarioCidade, in the order the reader
	''' yields them. When nothing matches the result is an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroSAPHGestaoUsuarioCidade, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoUsuarioCidade()


		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oList As New List(Of BOSAPHGestaoUsuarioCidade)
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Using cmd As New SqlCommand
				Dim sSQL As New StringBuilder
				sSQL.Append(SqlSelect())
				If nMaxReg > 0 Then
					' TOP n is spliced in right after the "SELECT" plus tab that SqlSelect starts
					' with. For nMaxReg = 50 the text becomes "SELECT<tab>TOP 50 COD_USUARIO ...".
					' Changing the start of SqlSelect moves this insertion point.
					sSQL.Insert(("SELECT" & vbTab).Length, String.Format("TOP {0} ", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sSQL, cmd, bWhere)

				cmd.CommandText = sSQL.ToString
				cmd.Connection = myConn

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				Do While dr.Read
					Dim NewItem As New BOSAPHGestaoUsuarioCidade
					CarregaDR(dr, NewItem)
					oList.Add(NewItem)
				Loop

				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then Throw oAppException

		Return oList.ToArray()

	End Function
	''' <summary>
	''' Appends one condition for each filled field of Filtro (CodUsuario, CodUsuarioCidade,
	''' CodCidade), each with its own parameter, joined by AND. bWhere is ByRef, so the caller
	''' learns whether a WHERE now exists and can add more conditions with AND; passing True makes
	''' the first condition start with AND. A Nothing filter, or one with no values, appends
	''' nothing. Columns are qualified with alias P, so the statement being extended must name its
	''' source P.
	''' </summary>
	Protected Shared Sub MontaFiltros(Filtro As FiltroSAPHGestaoUsuarioCidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

		If Filtro IsNot Nothing Then

			If Filtro.CodUsuario.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If

			If Filtro.CodUsuarioCidade.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO_CIDADE = @CodUsuarioCidade ")
				oCmd.Parameters.AddWithValue("@CodUsuarioCidade", Filtro.CodUsuarioCidade.Value)
			End If

			If Filtro.CodCidade.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CIDADE = @CodCidade ")
				oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
			End If

		End If

	End Sub

	''' <summary>
	''' Returns the column list and FROM clause, with alias P and no WHERE, used by Carrega,
	''' CarregaAK1 and CarregaArray. CarregaDR reads these columns by name, so a column added here
	''' must also be mapped there.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sSQL As New StringBuilder
		sSQL.Append("SELECT	COD_USUARIO ")
		sSQL.Append("	,COD_USUARIO_CIDADE ")
		sSQL.Append("	,COD_CIDADE ")
		' TSTAMP is read as INT to fit the object. Salva casts the column to INT in its UPDATE,
		' so both casts must change together.
		sSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sSQL.Append("FROM	GESTAO_USUARIOS_CIDADES P ")
		Return sSQL.ToString()

	End Function

	''' <summary>
	''' Copies the four columns into obj's fields in place. Database NULL becomes Nothing, so the
	''' nullable fields show a missing value rather than zero.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOSAPHGestaoUsuarioCidade)

		If oDR("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = oDR("COD_USUARIO")
		Else
			obj._CodUsuario = Nothing
		End If

		If oDR("COD_USUARIO_CIDADE") IsNot DBNull.Value Then
			obj._CodUsuarioCidade = oDR("COD_USUARIO_CIDADE")
		Else
			obj._CodUsuarioCidade = Nothing
		End If

		If oDR("COD_CIDADE") IsNot DBNull.Value Then
			obj._CodCidade = oDR("COD_CIDADE")
		Else
			obj._CodCidade = Nothing
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

	''' <summary>
	''' Inserts obj when _CodUsuarioCidade is Nothing and otherwise updates the row with that id,
	''' then refreshes _Tstamp, and on insert the new id, from the database. The update matches only
	''' while the stored TSTAMP still equals obj._Tstamp. A row changed or deleted since it was
	''' loaded therefore affects zero rows and raises the WDadoAlteradoM error instead of being
	''' overwritten. With an external Trans nothing is committed or rolled back here; the caller
	''' owns that outcome.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOSAPHGestaoUsuarioCidade, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim bExternalTrans As Boolean
		Dim oAppException As ApplicationException = Nothing

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch Ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), Ex)
			End Try
		Else
			bExternalTrans = True
			myConn = Trans.Connection
		End If

		Dim bInsert As Boolean
		Try
			If bExternalTrans = False Then
				Trans = myConn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = myConn
				cmd.Transaction = Trans
				Dim sSQL As New StringBuilder
				With cmd
					' The INSERT supplies neither id nor TSTAMP, leaving both to the database;
					' both are read back after the write.
					If obj._CodUsuarioCidade Is Nothing Then
						bInsert = True
						sSQL.Append("INSERT INTO GESTAO_USUARIOS_CIDADES( ")
						sSQL.Append("	COD_USUARIO ")
						sSQL.Append("	,COD_CIDADE ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@COD_USUARIO ")
						sSQL.Append("	,@COD_CIDADE ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE GESTAO_USUARIOS_CIDADES SET ")
						sSQL.Append("	COD_USUARIO = @COD_USUARIO ")
						sSQL.Append("	,COD_CIDADE = @COD_CIDADE ")
						sSQL.Append("WHERE	COD_USUARIO_CIDADE = @COD_USUARIO_CIDADE ")
						.Parameters.AddWithValue("@COD_USUARIO_CIDADE", obj._CodUsuarioCidade.Value)
						sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' Calling .Value on an empty code would throw, so a missing code is sent as an
					' int-typed parameter holding DBNull.
					If obj._CodUsuario Is Nothing Then
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters.Item("@COD_USUARIO").Value = DBNull.Value
					Else
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					End If
					If obj._CodCidade Is Nothing Then
						.Parameters.Add("@COD_CIDADE", SqlDbType.Int)
						.Parameters.Item("@COD_CIDADE").Value = DBNull.Value
					Else
						.Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
					End If

					.CommandText = sSQL.ToString
					' Zero affected rows means the id and TSTAMP match failed. The exception is
					' recorded, an own transaction is rolled back, and Exit Try skips the
					' remaining steps. The Finally still runs, and the throw after the Try raises
					' the exception.
					If .ExecuteNonQuery = 0 Then
						oAppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")))
						If bExternalTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						Exit Try
					End If
					' After an insert the id is not set yet, so the new row is found through
					' @@IDENTITY; after an update the id parameter already on the command is
					' reused. Reading TSTAMP back lets the next Salva of the same object pass the
					' concurrency check.
					.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GESTAO_USUARIOS_CIDADES WHERE COD_USUARIO_CIDADE = " & If(obj._CodUsuarioCidade.HasValue, "@COD_USUARIO_CIDADE", "@@IDENTITY")
					obj._Tstamp = CInt(.ExecuteScalar)
				End With

				' Parameters are cleared before the identity query, which stores the new id on
				' obj.
				If bInsert Then
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodUsuarioCidade = CInt(cmd.ExecuteScalar)
				End If

			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch Exc As SqlException
			' Duplicate-key errors get a message naming both code columns as the pair that may not
			' repeat; other SQL errors get the general save message. The exception is thrown from
			' inside the catch, so the code after the Try is reached only through the zero-rows
			' path.
			If Exc.Number = SQL_CHAVE_DUPLICADA Or Exc.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmHospitaisRegioesColCOD_USUARIO"), ML.Valor("frmHospitaisRegioesColCOD_CIDADE"))), Exc)
			Else
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), Exc)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				' Rollback is attempted only while the transaction still has a connection;
				' SqlTransaction.Connection is Nothing once the transaction is no longer usable.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oAppException
		Catch Ex As Exception
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), Ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oAppException
		Finally
			' On a failed insert, any id read back before the failure is cleared, so obj still
			' reads as new and the next Salva inserts again.
			If bInsert AndAlso oAppException IsNot Nothing Then obj._CodUsuarioCidade = Nothing
			If bExternalTrans = False Then
				ReleaseDBConnection(myConn)
			End If
		End Try

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

	''' <summary>
	''' Deletes the row with obj's id. There is no TSTAMP check and no row-count check, so a row
	''' that is already gone gives no error. An object that was never saved has no id; .Value then
	''' throws, and that is reported as a removal error. A foreign-key conflict
	''' (SQL_POSSUI_DEPENDENCIAS) gets its own dependency message.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOSAPHGestaoUsuarioCidade, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim bExternalTrans As Boolean
		Dim oAppException As ApplicationException = Nothing

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch Ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), Ex)
			End Try
		Else
			bExternalTrans = True
			myConn = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				Trans = myConn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = myConn
				cmd.Transaction = Trans
				With cmd
					Dim sSQL As New StringBuilder
					sSQL.Append("DELETE FROM GESTAO_USUARIOS_CIDADES ")
					sSQL.Append("WHERE	COD_USUARIO_CIDADE = @COD_USUARIO_CIDADE ")
					.Parameters.AddWithValue("@COD_USUARIO_CIDADE", obj._CodUsuarioCidade.Value)
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exSAP As SqlException
			If exSAP.Number = SQL_POSSUI_DEPENDENCIAS Then ' CONFLITO NA INTEGRIDADE REFERENCIAL
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), exSAP)
			Else
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), exSAP)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		' Unlike Salva, the catches only record the error, and it is thrown here after an own
		' connection has been released.
		If bExternalTrans = False Then
			ReleaseDBConnection(myConn)
		End If
		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

	''' <summary>
	''' Deletes each row matching filtro, using the same MontaFiltros conditions as loading, with
	''' the same transaction handling as the other Remove. When filtro is Nothing or has no value
	''' set, no WHERE is added and the statement deletes all rows of the table.
	''' </summary>
	Public Shared Sub Remove(filtro As FiltroSAPHGestaoUsuarioCidade, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim bExternalTrans As Boolean
		Dim oAppException As ApplicationException = Nothing

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch Ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), Ex)
			End Try
		Else
			bExternalTrans = True
			myConn = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				Trans = myConn.BeginTransaction
			End If

			Using cmd As New SqlClient.SqlCommand
				Dim bWhere As Boolean = False
				cmd.Connection = myConn
				cmd.Transaction = Trans

				With cmd
					Dim sSQL As New StringBuilder
					sSQL.Append("DELETE P FROM GESTAO_USUARIOS_CIDADES AS P ")
					MontaFiltros(filtro, sSQL, cmd, bWhere)
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exSAP As SqlException
			If exSAP.Number = SQL_POSSUI_DEPENDENCIAS Then ' CONFLITO NA INTEGRIDADE REFERENCIAL
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), exSAP)
			Else
				oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), exSAP)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		If bExternalTrans = False Then
			ReleaseDBConnection(myConn)
		End If
		If oAppException IsNot Nothing Then Throw oAppException

	End Sub



	''' <summary>
	''' Fills oList with cities from CIDADES, using COD_CIDADE as the value and NOME as the text,
	''' sorted by name. With Dentro True it lists the cities linked to CodUsuario through
	''' GESTAO_USUARIOS_CIDADES; with Dentro False it lists those not linked to it.
	''' SalvaListaCodUsuario uses the Dentro True form to read the current links.
	''' </summary>
	Public Shared Sub CarregaListaFKCodUsuario(oList As Object, CodUsuario As Integer?, Dentro As Boolean, Filtro As FiltroSAPHGestaoUsuarioCidade, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Using cmd As New SqlCommand
				Dim sSQL As New StringBuilder
				sSQL.Append("SELECT	")
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sSQL.Append("P.COD_CIDADE, P.NOME ")
				sSQL.Append("FROM	CIDADES P ")
				' The False branch already opens the WHERE with the NOT IN subquery, so bWhere is
				' set and any filter conditions join it with AND.
				If Dentro = True Then
					sSQL.Append(" INNER JOIN GESTAO_USUARIOS_CIDADES F ")
					sSQL.Append("   ON P.COD_CIDADE = F.COD_CIDADE ")
				Else
					sSQL.Append(" WHERE   P.COD_CIDADE NOT IN ( ")
					sSQL.Append("     SELECT  COD_CIDADE ")
					sSQL.Append("     FROM    GESTAO_USUARIOS_CIDADES ")
					sSQL.Append("     WHERE   COD_USUARIO = @CodUsuario ")
					sSQL.Append(" ) ")
					cmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
					bWhere = True
				End If
				MontaFiltros(Filtro, sSQL, cmd, bWhere)
				' In the join branch the user condition on F is appended after the filters, taking
				' WHERE or AND depending on whether MontaFiltros already opened the clause.
				If Dentro Then
					If bWhere = False Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If
					sSQL.Append("	F.COD_USUARIO = @CodUsuario ")
					cmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
				End If
				sSQL.Append("ORDER BY 2 ")
				cmd.CommandText = sSQL.ToString
				cmd.Connection = myConn

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				oList.Items.Clear()
				Do While dr.Read
					' CStr fails on a NULL NOME, which aborts the whole load with the list-load
					' error.
					oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
				Loop

				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

	''' <summary>
	''' Works like CarregaListaFKCodUsuario with the roles swapped. It fills oList with users from
	''' USUARIOS, using COD_USUARIO as the value and NOME as the text, either linked to CodCidade
	''' (Dentro True) or not linked to it (Dentro False).
	''' </summary>
	Public Shared Sub CarregaListaFKCodCidade(oList As Object, CodCidade As Integer?, Dentro As Boolean, Filtro As FiltroSAPHGestaoUsuarioCidade, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				myConn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
			End Try
		Else
			myConn = Trans.Connection
		End If

		Try

			Using cmd As New SqlCommand
				Dim sSQL As New StringBuilder
				sSQL.Append("SELECT	")
				If nMaxReg > 0 Then
					sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sSQL.Append("P.COD_USUARIO, P.NOME ")
				sSQL.Append("FROM	USUARIOS P ")
				If Dentro = True Then
					sSQL.Append(" INNER JOIN GESTAO_USUARIOS_CIDADES F ")
					sSQL.Append("   ON P.COD_USUARIO = F.COD_USUARIO ")
				Else
					sSQL.Append(" WHERE   P.COD_USUARIO NOT IN ( ")
					sSQL.Append("     SELECT  COD_USUARIO ")
					sSQL.Append("     FROM    GESTAO_USUARIOS_CIDADES ")
					sSQL.Append("     WHERE   COD_CIDADE = @CodCidade ")
					sSQL.Append(" ) ")
					cmd.Parameters.AddWithValue("@CodCidade", CodCidade)
					bWhere = True
				End If
				MontaFiltros(Filtro, sSQL, cmd, bWhere)
				If Dentro Then
					If bWhere = False Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If
					sSQL.Append("	F.COD_CIDADE = @CodCidade ")
					cmd.Parameters.AddWithValue("@CodCidade", CodCidade)
				End If
				sSQL.Append("ORDER BY 2 ")
				cmd.CommandText = sSQL.ToString
				cmd.Connection = myConn

				If Trans IsNot Nothing Then cmd.Transaction = Trans

				dr = cmd.ExecuteReader

				oList.Items.Clear()
				Do While dr.Read
					oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
				Loop

				dr.Close()
				dr = Nothing

			End Using

		Catch ex As Exception
			FechaDataReader(dr)
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(myConn)
		End If

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

	''' <summary>
	''' Makes the set of cities linked to CodUsuario equal to the COD_CIDADE values in oList's
	''' items, inserting missing links and removing surplus ones in a single own transaction; any
	''' failure rolls everything back. The current links and the wanted values are each sorted, then
	''' walked together like a merge.
	''' </summary>
	Public Shared Sub SalvaListaCodUsuario(oList As Object, CodUsuario As Integer?)

		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim lstEx As New TListBox
		Dim oTran As SqlTransaction = Nothing

		Try
			myConn = GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
		End Try

		Try

			oTran = myConn.BeginTransaction

			' The transaction is passed along because a command on a connection with a pending
			' local transaction must be enlisted in it before it can execute.
			CarregaListaFKCodUsuario(lstEx, CodUsuario, True, Nothing, 0, oTran)
			Dim aEx As New ArrayList
			For Each oItem As ListItem In lstEx.Items
				aEx.Add(CInt(oItem.Value))
			Next
			' Sorting both arrays lets a single pass decide each value; oList item values must
			' convert to integers for CInt.
			aEx.Sort()
			Dim aExcecao() As Integer = aEx.ToArray(GetType(Integer))
			aEx = New ArrayList
			For Each oItem As ListItem In oList.Items
				aEx.Add(CInt(oItem.Value))
			Next
			aEx.Sort()
			Dim aList() As Integer = aEx.ToArray(GetType(Integer))

			Dim nListIndex As Integer = 0
			Dim nExcIndex As Integer = 0
			Dim bFoundException As Boolean
			Dim bAlgumAcessoExcluido As Boolean = False
			' Worked example: current [2,5,7], wanted [3,5]. For 3, current 2 is smaller, so link
			' 2 is removed and the walk moves on; current 5 is larger, so 3 is inserted. For 5,
			' the current 5 matches and is kept. The trailing loop then removes 7, leaving [3,5].
			Do While nListIndex < aList.Length
				bFoundException = False
				Do While bFoundException = False And nExcIndex < aExcecao.Length

					' A wanted value below the current one has no link yet. Leaving without
					' advancing nExcIndex keeps that current value for comparison with the next
					' wanted one.
					If aList(nListIndex) < aExcecao(nExcIndex) Then
						' ITEM NÃO EXISTE
						Exit Do
					ElseIf aList(nListIndex) = aExcecao(nExcIndex) Then
						bFoundException = True
					Else
						' A current value below the wanted one is absent from the wanted list, so
						' its link is looked up by the pair and removed. bAlgumAcessoExcluido
						' records that at least one link was dropped.
						Dim Item As New BOSAPHGestaoUsuarioCidade
						If Item.CarregaAK1(CodUsuario, aExcecao(nExcIndex), oTran) Then
							bAlgumAcessoExcluido = True
							Item.Remove(oTran)
						End If
					End If
					nExcIndex = nExcIndex + 1
				Loop
				' No matching current link was found, so a new link is saved. A value repeated in
				' oList finds its match already consumed and is inserted a second time.
				If bFoundException = False Then
					Dim NewBO As New BOSAPHGestaoUsuarioCidade
					NewBO.CodUsuario = CodUsuario
					NewBO.CodCidade = aList(nListIndex)
					NewBO.Salva(oTran)
				End If
				nListIndex = nListIndex + 1
			Loop

			' This removes the current links above the largest wanted value, or all of them when
			' oList is empty.
			Do While nExcIndex < aExcecao.Length
				Dim Item As New BOSAPHGestaoUsuarioCidade
				If Item.CarregaAK1(CodUsuario, aExcecao(nExcIndex), oTran) Then
					bAlgumAcessoExcluido = True
					Item.Remove(oTran)
				End If
				nExcIndex = nExcIndex + 1
			Loop
			' DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario is called for the user only when
			' some link was removed. The call runs inside the same transaction, so it commits or
			' rolls back with the list change.
			If bAlgumAcessoExcluido Then DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(CodUsuario.Value, Nothing, oTran)

			oTran.Commit()

		Catch ex As Exception
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
			If oTran IsNot Nothing Then
				If oTran.Connection IsNot Nothing Then oTran.Rollback()
				oTran.Dispose()
				oTran = Nothing
			End If
		Finally
			' The connection is released on every path, after the commit or the rollback.
			ReleaseDBConnection(myConn)
		End Try

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

	''' <summary>
	''' Uses the same sorted merge as SalvaListaCodUsuario with the roles swapped: it makes the
	''' users linked to CodCidade match the COD_USUARIO values in oList, in one own transaction.
	''' Removing links here makes no call to DBSAPHGestaoAcesso.
	''' </summary>
	Public Shared Sub SalvaListaCodCidade(oList As Object, CodCidade As Integer?)

		Dim myConn As SqlConnection = Nothing
		Dim oAppException As ApplicationException = Nothing
		Dim lstEx As New System.Windows.Forms.ListBox
		Dim oTran As SqlTransaction = Nothing

		Try
			myConn = GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGESTAO_USUARIOS_CIDADESSingular")), ex)
		End Try

		Try

			oTran = myConn.BeginTransaction

			CarregaListaFKCodCidade(lstEx, CodCidade, True, Nothing, 0, oTran)
			Dim aEx As New ArrayList
			For Each oItem As ListItem In lstEx.Items
				aEx.Add(CInt(oItem.Value))
			Next
			aEx.Sort()
			Dim aExcecao() As Integer = aEx.ToArray(GetType(Integer))
			aEx = New ArrayList
			For Each oItem As ListItem In oList.Items
				aEx.Add(CInt(oItem.Value))
			Next
			aEx.Sort()
			Dim aList() As Integer = aEx.ToArray(GetType(Integer))

			Dim nListIndex As Integer = 0
			Dim nExcIndex As Integer = 0
			Dim bFoundException As Boolean
			Do While nListIndex < aList.Length
				bFoundException = False
				Do While bFoundException = False And nExcIndex < aExcecao.Length

					If aList(nListIndex) < aExcecao(nExcIndex) Then
						' ITEM NÃO EXISTE
						Exit Do
					ElseIf aList(nListIndex) = aExcecao(nExcIndex) Then
						bFoundException = True
					Else
						Dim Item As New BOSAPHGestaoUsuarioCidade
						' CarregaAK1 takes the user code first, so the current user value is
						' passed before CodCidade.
						If Item.CarregaAK1(aExcecao(nExcIndex), CodCidade, oTran) Then
							Item.Remove(oTran)
						End If
					End If
					nExcIndex = nExcIndex + 1
				Loop
				If bFoundException = False Then
					Dim NewBO As New BOSAPHGestaoUsuarioCidade
					NewBO.CodCidade = CodCidade
					NewBO.CodUsuario = aList(nListIndex)
					NewBO.Salva(oTran)
				End If
				nListIndex = nListIndex + 1
			Loop

			Do While nExcIndex < aExcecao.Length
				Dim Item As New BOSAPHGestaoUsuarioCidade
				If Item.CarregaAK1(aExcecao(nExcIndex), CodCidade, oTran) Then
					Item.Remove(oTran)
				End If
				nExcIndex = nExcIndex + 1
			Loop

			oTran.Commit()

		Catch ex As Exception
			oAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabGESTAO_USUARIOS_CIDADESPlural")), ex)
			If oTran IsNot Nothing Then
				If oTran.Connection IsNot Nothing Then oTran.Rollback()
				oTran.Dispose()
				oTran = Nothing
			End If
		Finally
			ReleaseDBConnection(myConn)
		End Try

		If oAppException IsNot Nothing Then Throw oAppException

	End Sub

End Class
End Namespace
