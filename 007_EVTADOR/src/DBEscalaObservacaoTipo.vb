' Maps rows of the ESCALAS_OBSERVACOES_TIPOS table to and from BOEscalaObservacaoTipo objects
' through shared ADO.NET methods. SqlSelect supplies the common column list, MontaFiltros appends
' WHERE clauses and parameters, and CarregaDR copies one reader row into an object. Carrega and
' CarregaArray read through these helpers, while Salva inserts or updates and Remove deletes.
' Every method takes an optional transaction. When one is passed, its connection is borrowed and
' the caller owns commit, rollback and release. Otherwise the method opens its own connection and
' releases it before returning.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBEscalaObservacaoTipo
	Friend BOEscalaObservacaoTipo As Object

	''' <summary>
	''' Returns True and fills obj when a row with the key exists. With no row it returns False and
	''' leaves obj untouched. Trans is late-bound, so Trans.Connection is resolved at run time.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOEscalaObservacaoTipo, CodObservacaoTipo As Integer, Optional Trans As Object = Nothing) As Boolean
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bAchou As Boolean = False

		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch cex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), cex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			sb = New StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_OBSERVACAO_TIPO = @COD_OBSERVACAO_TIPO ")
		
			Using cm As New SqlCommand(sb.ToString(), cn)
				cm.Parameters.AddWithValue("@COD_OBSERVACAO_TIPO", CodObservacaoTipo)

				If Trans IsNot Nothing Then
					cm.Transaction = Trans
				End If

				dr = cm.ExecuteReader()
				If dr.Read() Then
					bAchou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' Query errors are held in er and thrown only after the connection below has been
			' released, so a failure never leaks a connection this method opened.
			DBControl.FechaDataReader(dr)
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If er IsNot Nothing Then
			Throw er
		End If

		Return bAchou
	End Function

	''' <summary>
	''' Without a transaction this always connects to eDatabases.Producao instead of an object's
	''' CurrentDB. No match yields an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroEscalaObservacaoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaObservacaoTipo()
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim Objs As ArrayList = New ArrayList
		Dim obj As BOEscalaObservacaoTipo

		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch cex As Exception
				Throw New ApplicationException("EscalaObservacaoTipo: Erro durante a conexão com o banco de dados. ", cex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cm As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())

				' Rewrites the leading keyword. For example, nMaxReg = 5 gives "SELECT TOP 5"
				' followed by the column list. Zero or a negative value leaves the row count
				' unlimited.
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, cm, bWhere)

				cm.CommandText = sb.ToString()
				cm.Connection = cn

				If Trans IsNot Nothing Then
					cm.Transaction = Trans
				End If

				dr = cm.ExecuteReader()
				While dr.Read()
					obj = New BOEscalaObservacaoTipo
					CarregaDR(dr, obj)
					Objs.Add(obj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			er = New ApplicationException("Erro durante a carga do array de EscalaObservacaoTipo. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If er IsNot Nothing Then
			Throw er
		End If

		' The ArrayList is converted to a typed array of BOEscalaObservacaoTipo for the caller.
		Return DirectCast(Objs.ToArray(GetType(BOEscalaObservacaoTipo)), BOEscalaObservacaoTipo())
	End Function

	Protected Shared Sub MontaFiltros(Filtro As FiltroEscalaObservacaoTipo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodObservacaoTipo IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "COD_OBSERVACAO_TIPO = @CodObservacaoTipo ")
				oCmd.Parameters.AddWithValue("@CodObservacaoTipo", Filtro.CodObservacaoTipo.Value)
			End If

			If Filtro.CodObservacaoTipoI IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "COD_OBSERVACAO_TIPO >= @CodObservacaoTipoI ")
				oCmd.Parameters.AddWithValue("@CodObservacaoTipoI", Filtro.CodObservacaoTipoI.Value)
			End If

			If Filtro.CodObservacaoTipoF IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "COD_OBSERVACAO_TIPO <= @CodObservacaoTipoF ")
				oCmd.Parameters.AddWithValue("@CodObservacaoTipoF", Filtro.CodObservacaoTipoF.Value)
			End If

			' VB string comparison treats Nothing as equal to String.Empty, so both skip this
			' filter. The value is passed to LIKE unchanged, so any wildcards must come from the
			' caller.
			If Filtro.Descricao <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "DESCRICAO LIKE @Descricao ")
				oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
			End If

			If Filtro.Severidade <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "SEVERIDADE LIKE @Severidade ")
				oCmd.Parameters.AddWithValue("@Severidade", Filtro.Severidade)
			End If

		End If
	End Sub

	''' <summary>
	''' Each fragment ends in a space or tab so that appended WHERE or ORDER text stays separated.
	''' CarregaArray depends on the query starting with the word SELECT.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim strSQL As StringBuilder = New StringBuilder
		strSQL.Append("SELECT" & vbTab & "COD_OBSERVACAO_TIPO ")
		strSQL.Append(vbTab & ",DESCRICAO ")
		strSQL.Append(vbTab & ",SEVERIDADE ")
		strSQL.Append("FROM" & vbTab & "ESCALAS_OBSERVACOES_TIPOS ")

		Return strSQL.ToString()
	End Function

	''' <summary>
	''' NULL text columns become String.Empty. Salva turns empty strings back into NULL, so the two
	''' round-trip consistently.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOEscalaObservacaoTipo)

		If oDR("COD_OBSERVACAO_TIPO") IsNot DBNull.Value Then
			obj._CodObservacaoTipo = oDR("COD_OBSERVACAO_TIPO")
		Else
			obj._CodObservacaoTipo = Nothing
		End If

		If oDR("DESCRICAO") IsNot DBNull.Value Then
			obj._Descricao = oDR("DESCRICAO")
		Else
			obj._Descricao = String.Empty
		End If

		If oDR("SEVERIDADE") IsNot DBNull.Value Then
			obj._Severidade = oDR("SEVERIDADE")
		Else
			obj._Severidade = String.Empty
		End If

	End Sub

	''' <summary>
	''' A Nothing key means the object is new and is inserted, and the generated key is written back
	''' into obj. Otherwise the matching row is updated. If no transaction is passed, a local one
	''' wraps the write and the identity read.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOEscalaObservacaoTipo, Optional Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim bDentroTrans As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bDentroTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch cex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), cex)
			End Try
		Else
			bDentroTrans = True
			cn = Trans.Connection
		End If

		Try
			If Not bDentroTrans Then
				Trans = cn.BeginTransaction
			End If
			Using cm As New SqlCommand
				cm.Connection = cn
				cm.Transaction = DirectCast(Trans, SqlTransaction)

				sb = New StringBuilder
				With cm
					If obj._CodObservacaoTipo Is Nothing Then
						bInsert = True

						sb.Append("INSERT INTO ESCALAS_OBSERVACOES_TIPOS( ")
						sb.Append(vbTab & "DESCRICAO ")
						sb.Append(vbTab & ",SEVERIDADE ")
						sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@DESCRICAO ")
						sb.Append(vbTab & ",@SEVERIDADE ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE ESCALAS_OBSERVACOES_TIPOS SET ")
						sb.Append(vbTab & "DESCRICAO = @DESCRICAO ")
						sb.Append(vbTab & ",SEVERIDADE = @SEVERIDADE ")
						sb.Append("WHERE" & vbTab & "COD_OBSERVACAO_TIPO = @COD_OBSERVACAO_TIPO ")
						.Parameters.AddWithValue("@COD_OBSERVACAO_TIPO", obj._CodObservacaoTipo.Value)
					End If

					' Empty text is stored as a typed VarChar NULL. AddWithValue would store an
					' empty string instead.
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If
					If obj._Severidade <> String.Empty Then
						.Parameters.AddWithValue("@SEVERIDADE", obj._Severidade)
					Else
						.Parameters.Add("@SEVERIDADE", SqlDbType.VarChar)
						.Parameters("@SEVERIDADE").Value = DBNull.Value
					End If

					.CommandText = sb.ToString()
					' Zero affected rows means the UPDATE found no row with that key. The error is
					' kept in er, the local transaction is rolled back, and Exit Try passes
					' through Finally, which releases the connection. er is then thrown at the end
					' of the method.
					If .ExecuteNonQuery() = 0 Then
						er = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")))
						If Not bDentroTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				If bInsert Then
					cm.Parameters.Clear()
					' Runs on the same connection and transaction right after the INSERT, so it
					' returns the identity value that INSERT produced.
					cm.CommandText = "SELECT @@IDENTITY"
					obj._CodObservacaoTipo = CInt(cm.ExecuteScalar())
				End If
			End Using

			If Not bDentroTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' Duplicate-key errors map to the "already registered" message, and other SQL errors
			' map to a generic write error. Rollback runs only when this method began the
			' transaction. It is skipped if the transaction's connection is already gone.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				er = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular"), String.Empty), ex)
			Else
				er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)
			End If

			If Not bDentroTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw er
		Catch ex As Exception
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)

			If Not bDentroTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw er
		Finally
			If Not bDentroTrans Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try

		If er IsNot Nothing Then
			Throw er
		End If
	End Sub

	''' <summary>
	''' Deletes by obj's key, which must not be Nothing. Affected rows are not checked, so deleting
	''' a key that is already gone completes without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEscalaObservacaoTipo, Optional Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim er As ApplicationException = Nothing
		Dim bDentroTrans As Boolean

		If Trans Is Nothing Then
			bDentroTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch cex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), cex)
			End Try
		Else
			bDentroTrans = True
			cn = Trans.Connection
		End If

		Try
			If Not bDentroTrans Then
				Trans = cn.BeginTransaction
			End If
			Using cm As New SqlCommand
				cm.Connection = cn
				cm.Transaction = DirectCast(Trans, SqlTransaction)

				With cm
					sb = New StringBuilder
					sb.Append("DELETE FROM ESCALAS_OBSERVACOES_TIPOS ")
					sb.Append("WHERE" & vbTab & "COD_OBSERVACAO_TIPO = @COD_OBSERVACAO_TIPO ")
					.Parameters.AddWithValue("@COD_OBSERVACAO_TIPO", obj._CodObservacaoTipo.Value)
					.CommandText = sb.ToString()

					.ExecuteNonQuery()
				End With
			End Using

			If Not bDentroTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' A dependency error, meaning other rows still reference this type, gets its own
			' message. Any other failure maps to a generic removal error.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				er = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)
			Else
				er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)
			End If
			If Not bDentroTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular")), ex)
			If Not bDentroTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Release runs after either catch block and before er is rethrown, so the connection is
		' freed on success and on failure.
		If Not bDentroTrans Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If er IsNot Nothing Then
			Throw er
		End If
	End Sub


End Class
