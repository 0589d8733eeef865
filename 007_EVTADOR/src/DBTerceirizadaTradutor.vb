' Reads and writes rows of the TERCEIRIZADAS_TRADUTOR table for BOTerceirizadaTradutor objects,
' using parameterized ADO.NET commands. Every public method follows one pattern. With no Trans
' argument it opens its own connection through DBControl, plus its own transaction for writes, and
' releases it at the end. With a Trans it borrows that transaction's connection and leaves commit,
' rollback and release to the caller. SqlSelect supplies the shared column list, MontaFiltros
' appends WHERE conditions from a filter object and CarregaDR copies one reader row into the
' object's fields, so the three must agree on column names and the alias P.
Imports System.Text
Imports System.Data.SqlClient

Public Class DBTerceirizadaTradutor

	''' <summary>
	''' Loads the row whose primary key is CodTerceirizadaTradutor into obj and returns True. When
	''' no row matches it returns False and leaves obj untouched. The connection comes from
	''' obj.CurrentDB, so that must be set before calling without a transaction.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOTerceirizadaTradutor, ByVal CodTerceirizadaTradutor As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bOK As Boolean = False

		' Trans is late-bound (Object). When present, its Connection is reused and must already be
		' open, because this method neither opens nor releases it.
		If Trans Is Nothing Then
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			DB = Trans.Connection
		End If

		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect())
			sSQL.Append("WHERE  COD_TERCEIRIZADA_TRADUTOR = @COD_TERCEIRIZADA_TRADUTOR ")

			Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, DB)
				oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA_TRADUTOR", CodTerceirizadaTradutor)

				' A command on a connection with an active local transaction must be enlisted in
				' it, otherwise SqlClient refuses to execute it.
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					bOK = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			' The failure is only recorded here, so that an own connection is released below
			' before the wrapped exception is thrown.
			DBControl.FechaDataReader(oDR)
			oexcpt = New ApplicationException("Erro durante a carga do TerceirizadaTradutor. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(DB)
		End If

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If

		Return bOK
	End Function

	''' <summary>
	''' Looks up a row by the combination CodTerceirizada, Tipo and ValorLocal, loads the first
	''' returned row into obj and returns whether one was found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOTerceirizadaTradutor, 
	ByVal CodTerceirizada As Integer, 
	ByVal Tipo As Integer, 
ByVal ValorLocal As String, 
	Optional ByVal Trans As Object = Nothing) As Boolean

		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bOK As Boolean = False

		If Trans Is Nothing Then
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			DB = Trans.Connection
		End If

		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect())
			sSQL.Append("WHERE  TIPO = @TIPO ")
			sSQL.Append("AND  COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
			' In SQL, "= NULL" never matches, so a Nothing ValorLocal becomes an IS NULL test and
			' no @VALOR_LOCAL parameter is added. For example, (7, 2, Nothing) selects rows with
			' COD_TERCEIRIZADA 7, TIPO 2 and a null VALOR_LOCAL.
			If ValorLocal Is Nothing Then
				sSQL.Append("AND  VALOR_LOCAL IS NULL ")
			Else
				sSQL.Append("AND  VALOR_LOCAL = @VALOR_LOCAL ")
			End If
	
			Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, DB)
				oCmd.Parameters.AddWithValue("@TIPO", Tipo)
				oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA", CodTerceirizada)
				If ValorLocal IsNot Nothing Then
					oCmd.Parameters.AddWithValue("@VALOR_LOCAL", ValorLocal)
				End If
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					bOK = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oexcpt = New ApplicationException("Erro durante a carga do TerceirizadaTradutor. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(DB)
		End If

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If

		Return bOK
	End Function

	''' <summary>
	''' Returns every row matching Filtro, or all rows when Filtro is Nothing or sets no field, as a
	''' typed array. An empty result gives a zero-length array, not Nothing. Unlike Carrega, it
	''' takes the database from the database argument, which defaults to Producao.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroTerceirizadaTradutor, _
	Optional ByVal nMaxReg As Integer = 0, _
	Optional ByVal database As eDatabases = EVTADOR.eDatabases.Producao, _
	Optional ByVal Trans As Object = Nothing) As BOTerceirizadaTradutor()
		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim array As New ArrayList

		If Trans Is Nothing Then
			Try
				DB = DBControl.GetDBConnection(database)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			DB = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append(SqlSelect())
				' An nMaxReg of 0 or less means no limit. For example, 50 turns the leading
				' "SELECT" into "SELECT TOP 50", which relies on SqlSelect's text containing that
				' word once.
				If nMaxReg > 0 Then
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' The filter conditions and their parameters go onto this same command, so
				' MontaFiltros must run before CommandText is assigned and the command executed.
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = DB
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()
				Do While oDR.Read()
					Dim obj As New BOTerceirizadaTradutor
					CarregaDR(oDR, obj)
					array.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oexcpt = New ApplicationException("Erro durante a carga do array de TerceirizadaTradutor. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(DB)
		End If

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If

		Return array.ToArray(GetType(BOTerceirizadaTradutor))
	End Function

	''' <summary>
	''' Appends one condition per non-Nothing filter field, placing WHERE before the first and AND
	''' before the rest. bWhere carries that state in and out: callers pass False when their SQL has
	''' no WHERE yet, then test it afterwards to learn whether any condition was added. Conditions
	''' use the alias P, so the SQL must name TERCEIRIZADAS_TRADUTOR as P.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTerceirizadaTradutor, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodTerceirizadaTradutor IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TERCEIRIZADA_TRADUTOR = @CodTerceirizadaTradutor ")
				oCmd.Parameters.AddWithValue("@CodTerceirizadaTradutor", Filtro.CodTerceirizadaTradutor.Value)
			End If
			If Filtro.CodTerceirizada IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TERCEIRIZADA = @CodTerceirizada ")
				oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
			End If
			If Filtro.Tipo IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.TIPO = @Tipo ")
				oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
			End If
			If Filtro.ValorLocal IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_LOCAL = @ValorLocal ")
				oCmd.Parameters.AddWithValue("@ValorLocal", Filtro.ValorLocal)
			End If
			' ValorLocalNulo adds a literal test with no parameter. True gives "P.VALOR_LOCAL IS
			' NULL" and False gives "P.VALOR_LOCAL IS NOT NULL". It can be combined with
			' ValorLocal, in which case both conditions are added.
			If Filtro.ValorLocalNulo IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_LOCAL IS ")
				If Not Filtro.ValorLocalNulo Then
					sb.Append("NOT")
				End If
				sb.Append(" NULL ")
			End If
		End If

	End Sub

	''' <summary>
	''' Column list shared by every read. It ends after the FROM clause with alias P and a trailing
	''' space, so callers can append WHERE or filter text directly. CarregaDR reads exactly these
	''' columns by name.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSQL As New StringBuilder
		sSQL.Append("SELECT	COD_TERCEIRIZADA_TRADUTOR ")
		sSQL.Append("	,COD_TERCEIRIZADA ")
		sSQL.Append("	,TIPO ")
		sSQL.Append("	,VALOR_LOCAL ")
		sSQL.Append("	,VALOR_TERCEIRIZADA ")
		sSQL.Append("FROM	TERCEIRIZADAS_TRADUTOR P ")
		Return sSQL.ToString
	End Function

	''' <summary>
	''' Copies the current reader row into obj's fields. DBNull becomes Nothing for the integer
	''' columns but String.Empty for the two text columns, so Salva later writes an empty string
	''' rather than NULL for a text value that was loaded as null.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTerceirizadaTradutor)
		If oDR.Item("COD_TERCEIRIZADA_TRADUTOR") IsNot DBNull.Value Then
			obj._CodTerceirizadaTradutor = CType(oDR.Item("COD_TERCEIRIZADA_TRADUTOR"), Integer?)
		Else
			obj._CodTerceirizadaTradutor = Nothing
		End If
		If oDR.Item("COD_TERCEIRIZADA") IsNot DBNull.Value Then
			obj._CodTerceirizada = CType(oDR.Item("COD_TERCEIRIZADA"), Integer?)
		Else
			obj._CodTerceirizada = Nothing
		End If
		If oDR.Item("TIPO") IsNot DBNull.Value Then
			obj._tipo = CType(oDR.Item("TIPO"), Integer?)
		Else
			obj._tipo = Nothing
		End If
		If oDR.Item("VALOR_LOCAL") IsNot DBNull.Value Then
			obj._valorLocal = CType(oDR.Item("VALOR_LOCAL"), String)
		Else
			obj._valorLocal = String.Empty
		End If
		If oDR.Item("VALOR_TERCEIRIZADA") IsNot DBNull.Value Then
			obj._valorTerceirizada = CType(oDR.Item("VALOR_TERCEIRIZADA"), String)
		Else
			obj._valorTerceirizada = String.Empty
		End If

	End Sub

	''' <summary>
	''' Inserts obj when it has no key and updates it otherwise, inside its own transaction unless
	''' Trans is given. On the DataWarehouse database it always inserts, using the key obj already
	''' carries, and a missing key there raises "Chave primária não especificada".
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOTerceirizadaTradutor, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				DB = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bExternalTrans = True
			DB = Trans.Connection
		End If

		' bInsere records whether obj arrived without a key. The Finally block uses it to clear a
		' key assigned during an insert that later failed, leaving obj keyless as it was.
		Dim bInsere As Boolean = Not obj._CodTerceirizadaTradutor.HasValue
		Try
			If bExternalTrans = False Then
				Trans = DB.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = DB
				oCmd.Transaction = Trans

				' Examples: key Nothing on Producao gives an INSERT that takes an identity value;
				' key 12 on Producao gives an UPDATE of row 12; key 12 on DataWarehouse gives an
				' INSERT that sets COD_TERCEIRIZADA_TRADUTOR to 12.
				Dim bInsert As Boolean = (obj.CodTerceirizadaTradutor Is Nothing) Or (obj.CurrentDB = eDatabases.DataWarehouse)
				If obj.CodTerceirizadaTradutor Is Nothing AndAlso obj.CurrentDB = eDatabases.DataWarehouse Then
					Throw New ApplicationException("Chave primária não especificada")
				End If
				sSQL = New StringBuilder

				If bInsert Then
					sSQL.Append("INSERT INTO TERCEIRIZADAS_TRADUTOR( ")
					sSQL.Append("	COD_TERCEIRIZADA ")
					' The key column and its parameter are added only when obj has a key, which
					' keeps the column list and the value list aligned.
					If obj.CodTerceirizadaTradutor IsNot Nothing Then
						sSQL.Append("	,COD_TERCEIRIZADA_TRADUTOR ")
					End If
					sSQL.Append(",TIPO ")
					sSQL.Append(",VALOR_LOCAL ")
					sSQL.Append(",VALOR_TERCEIRIZADA ")
					sSQL.Append(") VALUES ( ")
					sSQL.Append("	@COD_TERCEIRIZADA ")
					If (obj._CodTerceirizadaTradutor IsNot Nothing) Then
						sSQL.Append("	,@COD_TERCEIRIZADA_TRADUTOR ")
						oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA_TRADUTOR", obj._CodTerceirizadaTradutor.Value)
					End If
					sSQL.Append(",@TIPO ")
					sSQL.Append(",@VALOR_LOCAL ")
					sSQL.Append(",@VALOR_TERCEIRIZADA ")
					sSQL.Append(") ")

				Else
					sSQL.Append("UPDATE TERCEIRIZADAS_TRADUTOR ")
					sSQL.Append("	SET COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
					sSQL.Append(",TIPO = @TIPO ")
					sSQL.Append(",VALOR_LOCAL = @VALOR_LOCAL ")
					sSQL.Append(",VALOR_TERCEIRIZADA = @VALOR_TERCEIRIZADA ")
					sSQL.Append("WHERE COD_TERCEIRIZADA_TRADUTOR = @COD_TERCEIRIZADA_TRADUTOR ")
					oCmd.Parameters.AddWithValue("@COD_TERCEIRIZADA_TRADUTOR", obj._CodTerceirizadaTradutor.Value)
				End If

				With oCmd
					' Each Nothing field is bound as DBNull with a declared SQL type, so the
					' column receives NULL.
					If obj._CodTerceirizada IsNot Nothing Then
						.Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada.Value)
					Else
						.Parameters.Add("@COD_TERCEIRIZADA", Data.SqlDbType.Int)
						.Parameters("@COD_TERCEIRIZADA").Value = DBNull.Value
					End If
					If obj._tipo IsNot Nothing Then
						.Parameters.AddWithValue("@TIPO", obj._tipo.Value)
					Else
						.Parameters.Add("@TIPO", Data.SqlDbType.Int)
						.Parameters("@TIPO").Value = DBNull.Value
					End If
					If obj._valorLocal IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR_LOCAL", obj._valorLocal)
					Else
						.Parameters.Add("@VALOR_LOCAL", Data.SqlDbType.VarChar)
						.Parameters("@VALOR_LOCAL").Value = DBNull.Value
					End If
					If obj._valorTerceirizada IsNot Nothing Then
						.Parameters.AddWithValue("@VALOR_TERCEIRIZADA", obj._valorTerceirizada)
					Else
						.Parameters.Add("@VALOR_TERCEIRIZADA", Data.SqlDbType.VarChar)
						.Parameters("@VALOR_TERCEIRIZADA").Value = DBNull.Value
					End If
					.CommandText = sSQL.ToString()
					' Zero affected rows, which for an UPDATE means no row has that key any more,
					' is reported as a change by another user. An own transaction is rolled back
					' here and Exit Try skips the commit. The Finally block still runs, and the
					' exception is thrown at the end.
					If .ExecuteNonQuery() = 0 Then
						oexcpt = New ApplicationException("Este item de tradutor terceirizada foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")

						If bExternalTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' After an identity insert, the generated key is read back with SELECT @@IDENTITY
				' on the same connection and transaction and stored in obj. The parameters are
				' cleared first because the new command text uses none.
				If obj._CodTerceirizadaTradutor Is Nothing Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodTerceirizadaTradutor = CType(oCmd.ExecuteScalar, Integer)
				End If
			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oexcpt = New ApplicationException("Este item de tradutor terceirizada já está cadastrado no sistema. ", ex)
			Else
				oexcpt = New ApplicationException("Erro durante a gravação do item de tradutor terceirizada. ", ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oexcpt
		Catch ex As Exception
			oexcpt = New ApplicationException("Erro durante a gravação do item de tradutor terceirizada. ", ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oexcpt
		Finally
			If bInsere AndAlso oexcpt IsNot Nothing Then obj._CodTerceirizadaTradutor = Nothing
			If bExternalTrans = False Then
				DBControl.ReleaseDBConnection(DB)
			End If
		End Try

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If
	End Sub

	''' <summary>
	''' Deletes the row with obj's key, always against the Producao database when no Trans is given.
	''' Deleting a key that no longer exists is not an error, because the affected-row count is not
	''' checked. A Nothing key makes .Value throw, which surfaces as the generic removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOTerceirizadaTradutor, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				DB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bExternalTrans = True
			DB = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				Trans = DB.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = DB
				oCmd.Transaction = Trans

				With oCmd
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM TERCEIRIZADAS_TRADUTOR ")
					sSQL.Append("WHERE	COD_TERCEIRIZADA_TRADUTOR = @COD_TERCEIRIZADA_TRADUTOR ")
					.Parameters.AddWithValue("@COD_TERCEIRIZADA_TRADUTOR", obj._CodTerceirizadaTradutor.Value)
					.CommandText = sSQL.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' A SqlException numbered SQL_POSSUI_DEPENDENCIAS gets a message about dependent
			' objects. All failures are held in oexcpt, so an own connection is released before
			' the exception is thrown.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oexcpt = New ApplicationException("Este item de tradutor terceirizada não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				oexcpt = New ApplicationException("Erro durante a remoção do item de tradutor terceirizada. ", ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oexcpt = New ApplicationException("Erro durante a remoção do item de tradutor terceirizada. ", ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If bExternalTrans = False Then
			DBControl.ReleaseDBConnection(DB)
		End If

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If
	End Sub

	''' <summary>
	''' Deletes every row matching filtro. It refuses to run when filtro is Nothing or sets no
	''' field, so it never deletes the whole table.
	''' </summary>
	Public Shared Sub Remove(ByVal filtro As FiltroTerceirizadaTradutor, Optional ByVal Trans As Object = Nothing)
		Dim DB As SqlConnection = Nothing
		Dim sSQL As StringBuilder
		Dim oexcpt As ApplicationException = Nothing
		Dim bWhere As Boolean
		Dim bExternalTrans As Boolean

		If filtro Is Nothing Then
			Throw New ApplicationException("Remoção sem filtro não permitida.")
		End If

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				DB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("TerceirizadaTradutor: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bExternalTrans = True
			DB = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then
				Trans = DB.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = DB
				oCmd.Transaction = Trans

				With oCmd
					bWhere = False
					sSQL = New StringBuilder
					sSQL.Append("DELETE FROM TERCEIRIZADAS_TRADUTOR ")
					' The T-SQL "DELETE ... FROM" form declares the alias P that MontaFiltros'
					' conditions refer to.
					sSQL.Append(" FROM TERCEIRIZADAS_TRADUTOR P ")
					MontaFiltros(filtro, sSQL, oCmd, bWhere)

					' bWhere still False means every filter field was Nothing. This exception is
					' caught below, an own transaction is rolled back, and it comes out wrapped in
					' the generic removal error.
					If bWhere = False Then
						Throw New ApplicationException("Remoção sem filtro não permitida.")
					End If
					.CommandText = sSQL.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oexcpt = New ApplicationException("Este item de tradutor terceirizada não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				oexcpt = New ApplicationException("Erro durante a remoção do item de tradutor terceirizada. ", ex)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oexcpt = New ApplicationException("Erro durante a remoção do item de tradutor terceirizada. ", ex)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If bExternalTrans = False Then
			DBControl.ReleaseDBConnection(DB)
		End If

		If oexcpt IsNot Nothing Then
			Throw oexcpt
		End If
	End Sub


End Class
