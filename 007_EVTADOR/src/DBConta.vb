' Reads, lists, saves and deletes rows of the CONTAS table for BOConta objects using parameterized
' SQL Server commands. Every public method follows one pattern: reuse the connection of a caller's
' transaction, or open one through DBControl and release it at the end. Errors are wrapped in
' ApplicationException and rethrown only after the connection is released. Read paths share
' SqlSelect for the column list, MontaFiltros for the optional WHERE clause and CarregaDR to copy
' a row into the object. Salva and Remove run their statement and the object's SalvaLog in one
' transaction, so the data change and its log commit or roll back together.
Imports System.Text
Imports SyleNia

Public Class DBConta

	Friend BOConta As Object

	''' <summary>
	'''--------------------------------------------------------------------------------------------------------
	'''Camada de acesso a dados de CONTAS - não remova este comentário, ele é necessário para o CodeSmith
	'''--------------------------------------------------------------------------------------------------------
	''' </summary>
#Region "public static methods"

	''' <summary>
	''' Loads the row whose COD_CONTA equals CodConta into obj and returns True, or returns False
	''' and leaves obj untouched when no row matches. The database is chosen from obj.CurrentDB, so
	''' obj must already be set up before the call.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOConta, ByVal CodConta As Integer, _
   Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		' With no caller transaction this method owns the connection and must release it. With a
		' transaction, the command has to use that transaction's connection and enlist in it.
		If (Trans Is Nothing) Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex1 As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", ex1)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			sql = New StringBuilder
			sql.Append(SqlSelect())
			sql.Append("WHERE  COD_CONTA = @COD_CONTA ")

			Using Cm As New SqlClient.SqlCommand(sql.ToString, Conn)
				Cm.Parameters.AddWithValue("@COD_CONTA", CodConta)
				If (Not (Trans Is Nothing)) Then
					Cm.Transaction = Trans
				End If

				' Only the first row is read. COD_CONTA is the key that Salva and Remove use, so
				' at most one row is expected.
				dr = Cm.ExecuteReader
				If (dr.Read()) Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch e As Exception
			' The failure is kept in ex rather than thrown here, so the connection release below
			' still runs before the exception leaves the method.
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException("Erro durante a carga da Conta. ", e)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return (bRet)
	End Function

	''' <summary>
	''' Same as Carrega but looks the row up by COD_PACIENTE. If several rows share the patient,
	''' only the first one returned is loaded. There is no As clause, so the Boolean result comes
	''' back typed as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOConta, ByVal CodPaciente As Integer?, _
   Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If (Trans Is Nothing) Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex1 As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", ex1)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using Cm As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect())
				sql.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")

				' CodPaciente must have a value. Reading .Value on an empty Integer? throws, and
				' the Catch below turns that into the generic load error.
				Cm.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)

				Cm.CommandText = sql.ToString
				Cm.Connection = Conn
				If (Not (Trans Is Nothing)) Then
					Cm.Transaction = Trans
				End If

				dr = Cm.ExecuteReader
				If (dr.Read()) Then
					bRet = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException("Erro durante a carga da Conta. ", e)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return (bRet)
	End Function

	''' <summary>
	''' Fills oList with one ListItem per matching row and leaves out any COD_CONTA present in
	''' oExceptionList. The database is always DataWarehouse, and nMaxReg at its default of 0 means
	''' no row limit.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroConta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bwhere As Boolean = False
		Dim oItem As ListItem

		If (Trans Is Nothing) Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch ex1 As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", ex1)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using Cm As New SqlClient.SqlCommand
				'DESM - 15796
				'OBJETIVO : ALTERA QUERY POIS ESTAVA COM TOP 1000 FIXO
				sql = New StringBuilder
				sql.Append("SELECT	")
				' For example, nMaxReg = 50 produces "SELECT TOP 50 COD_CONTA, COD_PACIENTE". Zero
				' or a negative value adds no TOP clause.
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString())

				sql.Append("COD_CONTA, COD_PACIENTE ")
				' The alias P is required because MontaFiltros writes every condition as P.column.
				sql.Append("FROM	CONTAS AS P ")
				' MontaFiltros sets bwhere when it has written a WHERE, so the exclusion clause
				' below knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sql, Cm, bwhere)
				If Not oExceptionList Is Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If Not bwhere Then
							sql.Append(" WHERE ")
							bwhere = True
						Else
							sql.Append(" AND ")
						End If
						' Each excluded item gets its own numbered parameter. With three items the
						' text becomes "COD_CONTA NOT IN (
						' @CodContaExc0,@CodContaExc1,@CodContaExc2 )", and each parameter holds
						' that item's Value.
						sql.Append(" " & "COD_CONTA NOT IN ( ")
						Dim strCodContas = New StringBuilder
						Dim nExc As Integer = 0
						For Each oItem In oExceptionList.Items
							If (strCodContas.Length > 0) Then strCodContas.Append(",")
							strCodContas.Append("@CodContaExc" & nExc.ToString())
							Cm.Parameters.AddWithValue("@CodContaExc" & nExc.ToString(), oItem.Value)
							nExc += 1
						Next
						sql.Append(strCodContas.ToString)
						sql.Append(" ) ")
					End If
				End If

				' Orders by the second selected column, COD_PACIENTE.
				sql.Append("ORDER BY 2 ")

				Cm.CommandText = sql.ToString
				Cm.Connection = Conn
				If (Not (Trans Is Nothing)) Then
					Cm.Transaction = Trans
				End If

				dr = Cm.ExecuteReader
				' The list is cleared only once the query has succeeded, so a failing query leaves
				' its previous items in place.
				oList.Items.Clear()
				While dr.Read
					' Column 1 (COD_PACIENTE) becomes the item text and column 0 (COD_CONTA)
					' becomes the item value.
					oList.Items.Add(New ListItem(dr(1), dr(0)))
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex1 As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException("Erro durante a carga da Conta. ", ex1)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If
	End Sub

	''' <summary>
	''' Returns every row matching Filtro as a new BOConta, in database order. It returns an empty
	''' array when nothing matches, and it reads from DataWarehouse.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroConta, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOConta()
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bwhere As Boolean = False
		Dim arr As New ArrayList()
		Dim obj As BOConta

		If (Trans Is Nothing) Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch ex1 As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", ex1)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using Cm As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect())
				' Replace changes every "SELECT" in the builder, but at this point it holds only
				' the SqlSelect text, where the word appears once. With nMaxReg = 10 the query
				' starts "SELECT TOP 10". The filters are appended after this step, so their text
				' is never affected.
				If (nMaxReg > 0) Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sql, Cm, bwhere)
				Cm.CommandText = sql.ToString
				Cm.Connection = Conn
				If (Not (Trans Is Nothing)) Then
					Cm.Transaction = Trans
				End If

				dr = Cm.ExecuteReader
				While dr.Read
					' A fresh object is needed per row. Reusing one instance would leave every
					' array entry pointing at the last row.
					obj = New BOConta
					CarregaDR(dr, obj)
					arr.Add(obj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException("Erro durante a carga do array de Conta. ", e)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return DirectCast(arr.ToArray(GetType(BOConta)), BOConta())
	End Function

	''' <summary>
	''' Same query as CarregaArray, but the adapter fills a DataTable whose columns match SqlSelect,
	''' including TSTAMP as INT.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroConta, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim retDs As New DataTable
		Dim bwhere As Boolean = False
		Dim dt As SqlClient.SqlDataAdapter

		If (Trans Is Nothing) Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch ex1 As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", ex1)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using Cm As New SqlClient.SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect())
				If (nMaxReg > 0) Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sql, Cm, bwhere)
				Cm.CommandText = sql.ToString
				Cm.Connection = Conn
				If (Not (Trans Is Nothing)) Then
					Cm.Transaction = Trans
				End If

				dt = New SqlClient.SqlDataAdapter(Cm)
				dt.Fill(retDs)
				dt.Dispose()
			End Using
		Catch ex1 As Exception
			ex = New ApplicationException("Erro durante a carga do data table de Conta. ", ex1)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not (ex Is Nothing) Then
			Throw ex
		End If

		Return retDs
	End Function

	''' <summary>
	''' Appends one condition for each filter member that is set and adds its parameter to oCmd.
	''' bWhere is shared with the caller: the first condition written starts with WHERE and every
	''' later one with AND. A Nothing Filtro adds nothing and returns every row.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConta, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If (Not (Filtro Is Nothing)) Then
			If Filtro.CodApropriacao.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO = @CodApropriacao ")
				oCmd.Parameters.AddWithValue("@CodApropriacao", Filtro.CodApropriacao.Value)
			End If
			' The ...I and ...F members are inclusive lower and upper bounds. For example,
			' CodContaI = 100 and CodContaF = 200 give "WHERE P.COD_CONTA >= @CodContaI AND
			' P.COD_CONTA <= @CodContaF".
			If Filtro.CodApropriacaoI.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO >= @CodApropriacaoI ")
				oCmd.Parameters.AddWithValue("@CodApropriacaoI", Filtro.CodApropriacaoI.Value)
			End If
			If Filtro.CodApropriacaoF.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_APROPRIACAO <= @CodApropriacaoF ")
				oCmd.Parameters.AddWithValue("@CodApropriacaoF", Filtro.CodApropriacaoF.Value)
			End If
			' In VB, a Nothing string also compares equal to String.Empty, so both skip this
			' filter. The value goes to LIKE unchanged, so it matches exactly unless the caller
			' includes wildcards.
			If Not (Filtro.CodCliente = String.Empty) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLIENTE LIKE @CodCliente ")
				oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
			End If
			If Filtro.CodConta.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA = @CodConta ")
				oCmd.Parameters.AddWithValue("@CodConta", Filtro.CodConta.Value)
			End If
			If Filtro.CodContaI.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA >= @CodContaI ")
				oCmd.Parameters.AddWithValue("@CodContaI", Filtro.CodContaI.Value)
			End If
			If Filtro.CodContaF.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA <= @CodContaF ")
				oCmd.Parameters.AddWithValue("@CodContaF", Filtro.CodContaF.Value)
			End If
			If Filtro.CodPaciente.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE = @CodPaciente ")
				oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
			End If
			If Filtro.CodPacienteI.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
				oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
			End If
			If Filtro.CodPacienteF.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
				oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
			End If
			If Filtro.CodTipoCl.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL = @CodTipoCl ")
				oCmd.Parameters.AddWithValue("@CodTipoCl", Filtro.CodTipoCl.Value)
			End If
			If Filtro.CodTipoClI.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL >= @CodTipoClI ")
				oCmd.Parameters.AddWithValue("@CodTipoClI", Filtro.CodTipoClI.Value)
			End If
			If Filtro.CodTipoClF.HasValue Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL <= @CodTipoClF ")
				oCmd.Parameters.AddWithValue("@CodTipoClF", Filtro.CodTipoClF.Value)
			End If
			' Works like the COD_CLIENTE filter: an empty value skips it, and any wildcards have
			' to be supplied by the caller.
			If Not (Filtro.Nome = String.Empty) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
		End If
	End Sub

	''' <summary>
	''' Shared column list for all BOConta reads. It ends after the FROM clause, so callers append
	''' WHERE text directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder

		sb.Append("SELECT	COD_APROPRIACAO ")
		sb.Append("	,COD_CLIENTE ")
		sb.Append("	,COD_CONTA ")
		sb.Append("	,COD_PACIENTE ")
		sb.Append("	,COD_TIPO_CL ")
		sb.Append("	,NOME ")
		' TSTAMP is read as INT so it fits the Integer? _Tstamp field. Salva compares it in
		' that INT form.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CONTAS P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies one reader row into obj's backing fields. Integer columns that are NULL become
	''' Nothing, and string columns that are NULL become String.Empty. Salva maps an empty string
	''' back to NULL, so a NULL name survives a load followed by a save.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOConta)
		If (oDR.Item("COD_APROPRIACAO") IsNot DBNull.Value) Then
			obj._CodApropriacao = DirectCast(oDR.Item("COD_APROPRIACAO"), Integer?)
		Else
			obj._CodApropriacao = Nothing
		End If
		If (oDR.Item("COD_CLIENTE") IsNot DBNull.Value) Then
			obj._CodCliente = CStr(oDR.Item("COD_CLIENTE"))
		Else
			obj._CodCliente = String.Empty
		End If
		If (oDR.Item("COD_CONTA") IsNot DBNull.Value) Then
			obj._CodConta = DirectCast(oDR.Item("COD_CONTA"), Integer?)
		Else
			obj._CodConta = Nothing
		End If
		If (oDR.Item("COD_PACIENTE") IsNot DBNull.Value) Then
			obj._CodPaciente = DirectCast(oDR.Item("COD_PACIENTE"), Integer?)
		Else
			obj._CodPaciente = Nothing
		End If
		If (oDR.Item("COD_TIPO_CL") IsNot DBNull.Value) Then
			obj._CodTipoCl = DirectCast(oDR.Item("COD_TIPO_CL"), Integer?)
		Else
			obj._CodTipoCl = Nothing
		End If
		If (oDR.Item("NOME") IsNot DBNull.Value) Then
			obj._Nome = CStr(oDR.Item("NOME"))
		Else
			obj._Nome = String.Empty
		End If
		If (oDR.Item("TSTAMP") IsNot DBNull.Value) Then
			' DirectCast works here only because SqlSelect casts TSTAMP to INT; a boxed Integer
			' can unbox to Integer?.
			obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

#Region "Salva e Remove"

	''' <summary>
	''' Inserts when obj._CodConta has no value and updates otherwise, then refreshes the key and
	''' TSTAMP on obj. Without Trans it opens and commits its own transaction. With Trans it neither
	''' commits nor rolls back, and leaves that decision to the caller.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOConta, ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
		Dim bInsert As Boolean
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing

		Dim bTransExt As Boolean
		If Trans Is Nothing Then
			bTransExt = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch eConn As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", eConn)
			End Try
		Else
			bTransExt = True
			Conn = Trans.Connection
		End If

		Try
			' bTransExt records who owns the transaction, and every later commit, rollback and
			' release is decided by it.
			If Not (bTransExt) Then Trans = Conn.BeginTransaction()

			Using Cm As New SqlClient.SqlCommand()
				Cm.Connection = Conn
				Cm.Transaction = Trans

				sql = New StringBuilder

				With Cm
					If Not obj._CodConta.HasValue Then
						'INSERT
						bInsert = True
						sql.Append("INSERT INTO CONTAS( ")
						sql.Append("	COD_APROPRIACAO ")
						sql.Append("	,COD_CLIENTE ")
						sql.Append("	,COD_PACIENTE ")
						sql.Append("	,COD_TIPO_CL ")
						sql.Append("	,NOME ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_APROPRIACAO ")
						sql.Append("	,@COD_CLIENTE ")
						sql.Append("	,@COD_PACIENTE ")
						sql.Append("	,@COD_TIPO_CL ")
						sql.Append("	,@NOME ")
						sql.Append(") ")
					Else
						'UPDATE 
						sql.Append("UPDATE CONTAS SET ")
						sql.Append("	COD_APROPRIACAO = @COD_APROPRIACAO ")
						sql.Append("	,COD_CLIENTE = @COD_CLIENTE ")
						sql.Append("	,COD_PACIENTE = @COD_PACIENTE ")
						sql.Append("	,COD_TIPO_CL = @COD_TIPO_CL ")
						sql.Append("	,NOME = @NOME ")
						sql.Append("WHERE	COD_CONTA = @COD_CONTA ")
						' COD_CONTA is never written in the SET list. It only selects the row, and
						' an insert lets the database generate it.
						.Parameters.AddWithValue("@COD_CONTA", obj._CodConta.Value)
						' Optimistic concurrency check: the row is updated only if its TSTAMP
						' still equals the value read by SqlSelect, which returns it cast to INT,
						' so the column is cast to INT here for the comparison. If another save has changed
						' the row, zero rows are affected.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

					End If

					If obj._CodApropriacao.HasValue Then
						.Parameters.AddWithValue("@COD_APROPRIACAO", obj._CodApropriacao.Value)
					Else
						.Parameters.Add("@COD_APROPRIACAO", SqlDbType.Int)
						.Parameters("@COD_APROPRIACAO").Value = DBNull.Value
					End If

					' An empty or Nothing string is stored as NULL, the reverse of CarregaDR's
					' mapping.
					If obj._CodCliente <> String.Empty Then
						.Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
					Else
						.Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
						.Parameters("@COD_CLIENTE").Value = DBNull.Value
					End If

					If obj._CodPaciente.HasValue Then
						.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
					Else
						.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
						.Parameters("@COD_PACIENTE").Value = DBNull.Value
					End If

					If obj._CodTipoCl.HasValue Then
						.Parameters.AddWithValue("@COD_TIPO_CL", obj._CodTipoCl.Value)
					Else
						.Parameters.Add("@COD_TIPO_CL", SqlDbType.Int)
						.Parameters("@COD_TIPO_CL").Value = DBNull.Value
					End If

					If obj._Nome <> String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If

					.CommandText = sql.ToString()
					' For an update, zero affected rows means either the TSTAMP no longer matches
					' or the key no longer exists; both cases are reported as a concurrent change.
					' ex is set before jumping to fim, so the Finally block and the final Throw ex
					' still run.
					If .ExecuteNonQuery = 0 Then
						ex = New ApplicationException("Esta Conta foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not (bTransExt) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						GoTo fim
					End If
				End With


				If (bInsert) Then
					Cm.Parameters.Clear()
					' @@IDENTITY is read on the same connection and transaction right after the
					' insert to get the generated COD_CONTA.
					Cm.CommandText = "SELECT @@IDENTITY"
					obj._CodConta = CInt(Cm.ExecuteScalar())
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				Cm.Parameters.Clear()
				Cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONTAS WHERE COD_CONTA = @COD_CONTA"
				Cm.Parameters.AddWithValue("@COD_CONTA", obj._CodConta.Value)
				obj._Tstamp = CInt(Cm.ExecuteScalar())
			End Using

			' The log is written inside the same transaction, so rolling back the save also
			' discards its log entry.
			obj.SalvaLog(oLog, False, Trans)

			If Not (bTransExt) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

fim:
		Catch e As SqlClient.SqlException
			' Duplicate-key errors get their own message. Every other SQL error gets the generic
			' save message.
			If (e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
				ex = New ApplicationException("Esta conta já está cadastrada no sistema. Não pode haver repetição entre COD_PACIENTE  ", e)
			Else
				ex = New ApplicationException("Erro durante a gravação da conta. ", e)
			End If
			If Not (bTransExt) AndAlso Trans IsNot Nothing Then
				' A transaction whose Connection is already Nothing has been completed or rolled
				' back by the server, so Rollback is called only while it is still live.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Catch e As Exception
			ex = New ApplicationException("Erro durante a gravação da conta. ", e)
			If Not (bTransExt) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			' When an insert fails, the key copied from @@IDENTITY is cleared, so obj still counts
			' as new and the next Salva tries an INSERT again.
			If bInsert AndAlso ex IsNot Nothing Then obj._CodConta = Nothing
			If Not (bTransExt) Then
				DBControl.ReleaseDBConnection(Conn)
			End If
		End Try
		' This is reached only by the GoTo path, where no exception is in flight but ex holds the
		' concurrency error.
		If Not (ex Is Nothing) Then Throw ex
	End Sub

	''' <summary>
	''' Deletes the row with obj._CodConta and logs the removal in the same transaction.
	''' obj._CodConta must have a value. Transaction ownership follows the same rules as Salva.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOConta, ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlClient.SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ex As ApplicationException = Nothing

		Dim bTransExt As Boolean
		If Trans Is Nothing Then
			bTransExt = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch eConn As Exception
				Throw New ApplicationException("Conta: Erro durante a conexão com o banco de dados. ", eConn)
			End Try
		Else
			bTransExt = True
			Conn = Trans.Connection
		End If

		Try
			If Not (bTransExt) Then Trans = Conn.BeginTransaction()

			Using Cm As New SqlClient.SqlCommand()
				Cm.Connection = Conn
				Cm.Transaction = Trans
				With Cm
					sql = New StringBuilder
					sql.Append("DELETE FROM CONTAS ")
					sql.Append("WHERE	COD_CONTA = @COD_CONTA ")
					.Parameters.AddWithValue("@COD_CONTA", obj._CodConta.Value)

					.CommandText = sql.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			obj.SalvaLog(oLog, True, Trans)

			If Not (bTransExt) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch e As SqlClient.SqlException
			' A SQL_POSSUI_DEPENDENCIAS error is reported as a row that other objects still
			' reference. The failure is stored in ex and thrown after the connection is released.
			If e.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException("Esta conta não pode ser removida porque outros objetos dependem dela. ", e)
			Else
				ex = New ApplicationException("Erro durante a remoção da conta. ", e)
			End If
			If Not (bTransExt) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch e As Exception
			ex = New ApplicationException("Erro durante a remoção da conta. ", e)
			If Not (bTransExt) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, the release happens after the Try, because the Catch blocks here only
		' record ex instead of throwing.
		If Not (bTransExt) Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not (ex Is Nothing) Then Throw ex
	End Sub

#End Region

#End Region

End Class
