' Loads, lists, saves and deletes rows of the TORVILIA_BAIRROS table, mapping each row to a
' BOTorviliaBairro through its underscore fields. Every method takes an optional transaction. When
' it is absent, the method opens its own connection from DBControl and releases it at the end.
' When it is given, the method reuses that transaction's connection and leaves commit, rollback
' and release to the caller. Loads share SqlSelect for the column list and CarregaDR for the
' mapping, so both must agree on column names, and query failures are wrapped in
' ApplicationException with ML texts and thrown after the connection is released.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace Torvilia
Public Class DBTorviliaBairro

#Region "Public Shared Métodos DB"
	''' <summary>
	''' Looks up one row by COD_TORVILIA_BAIRRO and fills the caller's obj from it, returning True
	''' when a row was found; when none is found it returns False and obj is left as it was. Trans
	''' is late bound, so it must be a SqlTransaction with an open Connection.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOTorviliaBairro, CodTorviliaBairro As Integer, Optional Trans As Object = Nothing) As Boolean
		Dim oDB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim retorno As Boolean = False

		' Only a connection opened here is released at the end; one taken from Trans stays with
		' the caller.
		If Trans Is Nothing Then
			Try
				oDB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				' A connection failure is thrown at once, since there is no connection yet to
				' release.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End Try
		Else
			oDB = Trans.Connection
		End If

		Try
			sb = New StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_TORVILIA_BAIRRO = @COD_TORVILIA_BAIRRO ")

			Using oCmd = New SqlClient.SqlCommand(sb.ToString, oDB)
				oCmd.Parameters.AddWithValue("@COD_TORVILIA_BAIRRO", CodTorviliaBairro)

				If Trans IsNot Nothing Then
					oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				' Only the first row read is mapped into obj.
				If oDR.Read Then
					retorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using

		Catch ex As Exception
			' The error is held in exc instead of thrown, so the connection below is still
			' released before the exception reaches the caller.
			DBControl.FechaDataReader(oDR)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
		End Try

		' Released only when this method opened the connection itself.
		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oDB)

		If exc IsNot Nothing Then Throw exc

		Return retorno
	End Function

	''' <summary>
	''' Same flow as Carrega, but it searches by COD_BAIRRO; when several rows share that value,
	''' only the first one returned is mapped.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOTorviliaBairro, CodBairro As Integer, Optional Trans As Object = Nothing)
		Dim oDB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim retorno As Boolean = False

		If Trans Is Nothing Then
			Try
				oDB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End Try
		Else
			oDB = Trans.Connection
		End If

		Try
			Using oCmd = New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				sb.Append("WHERE  COD_BAIRRO = @CodBairro ")

				oCmd.Parameters.AddWithValue("@CodBairro", CodBairro)
				oCmd.CommandText = sb.ToString()
				oCmd.Connection = oDB

				If Trans IsNot Nothing Then
					oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				If oDR.Read Then
					retorno = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				' Clearing oDR after closing it means the catch block only ever gets a reader that
				' was not closed here.
				oDR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
		End Try

		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(oDB)

		If exc IsNot Nothing Then Throw exc

		Return retorno
	End Function


	''' <summary>
	''' Returns every row matching Filtro as a new array, which is empty when nothing matches. An
	''' nMaxReg above zero caps the row count, and zero or less returns all rows.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroTorviliaBairro, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaBairro()
		Dim oDB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim alReturn As New ArrayList
		Dim obj As BOTorviliaBairro

		If (Trans Is Nothing) Then
			Try
				oDB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End Try
		Else
			oDB = Trans.Connection
		End If

		Try
			Using oCmd = New SqlClient.SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())

				' This must run before MontaFiltros, because Replace changes every "SELECT" in the
				' text and the CodCidade filter adds a subquery with its own SELECT. With nMaxReg
				' = 50 the text starts "SELECT TOP 50 P.COD_TORVILIA_BAIRRO".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oCmd.CommandText = sb.ToString()
				oCmd.Connection = oDB

				If Trans IsNot Nothing Then
					oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				While oDR.Read
					obj = New BOTorviliaBairro
					CarregaDR(oDR, obj)
					alReturn.Add(obj)
				End While
				oDR.Close()
				oDR = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

		If exc IsNot Nothing Then Throw exc

		' The untyped ArrayList is turned into a typed BOTorviliaBairro array for the caller.
		Return CType(alReturn.ToArray(GetType(BOTorviliaBairro)), BOTorviliaBairro())
	End Function

	Protected Shared Sub MontaFiltros(Filtro As FiltroTorviliaBairro, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro Is Nothing Then Return

		If Filtro.Bairro.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.BAIRRO = @Bairro ")
			oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro.Value)
		End If

		If Filtro.CodTorviliaBairro.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_TORVILIA_BAIRRO = @CodTorviliaBairro ")
			oCmd.Parameters.AddWithValue("@CodTorviliaBairro", Filtro.CodTorviliaBairro.Value)
		End If

		If Filtro.CodBairro.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_BAIRRO = @CodBairro ")
			oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
		End If

		If Filtro.CodCidade.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' CodCidade is not a column of this table, so rows are kept when their COD_BAIRRO
			' appears in BAIRROS with that COD_CIDADE.
			sb.Append("	P.COD_BAIRRO IN ( SELECT COD_BAIRRO FROM BAIRROS B WHERE B.COD_CIDADE = @CodCidade) ")
			oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
		End If

		If Filtro.Sinonimo.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.SINONIMO = @Sinonimo ")
			oCmd.Parameters.AddWithValue("@Sinonimo", Filtro.Sinonimo.Value)
		End If
	End Sub

#End Region

	''' <summary>
	''' Holds the column list and the alias P shared by all loads; filter conditions refer to that
	''' alias. The trailing space lets callers append WHERE directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder

		sb.Append("SELECT ")
		sb.Append("	P.COD_TORVILIA_BAIRRO ")
		sb.Append("	,P.COD_BAIRRO ")
		sb.Append("	,P.BAIRRO ")
		sb.Append("	,P.SINONIMO ")
		sb.Append("FROM	TORVILIA_BAIRROS P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the current reader row into obj's fields, turning each DBNull into an empty nullable.
	''' BAIRRO is read as an Integer and SINONIMO as a Boolean, so the stored values must convert to
	''' those types.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaBairro)
		If oDR("COD_TORVILIA_BAIRRO") IsNot DBNull.Value Then
			obj._CodTorviliaBairro = CType(oDR("COD_TORVILIA_BAIRRO"), Integer?)
		Else
			obj._CodTorviliaBairro = New Integer?
		End If

		If oDR("COD_BAIRRO") IsNot DBNull.Value Then
			obj._CodBairro = CType(oDR("COD_BAIRRO"), Integer?)
		Else
			obj._CodBairro = New Integer?
		End If

		If oDR("BAIRRO") IsNot DBNull.Value Then
			obj._Bairro = CType(oDR("BAIRRO"), Integer?)
		Else
			obj._Bairro = New Integer?
		End If

		If oDR("SINONIMO") IsNot DBNull.Value Then
			obj._Sinonimo = CType(oDR("SINONIMO"), Boolean?)
		Else
			obj._Sinonimo = New Boolean?
		End If
	End Sub

	''' <summary>
	''' Inserts obj when its key is empty, otherwise updates the row with that key, and after an
	''' insert writes the new key back into obj. Without Trans it runs in its own transaction, which
	''' is committed on success and rolled back on failure.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOTorviliaBairro, Optional Trans As Object = Nothing)
		Dim IsInsert As Boolean
		Dim oDB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		'Estamos no meio da transação, ou só em um salva?
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oDB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oDB = Trans.Connection
		End If

		Try
			' A transaction is begun here only when the caller did not pass one, so an external
			' transaction is never committed by this method.
			If Not bTransExterna Then Trans = oDB.BeginTransaction
			Using oCmd = New SqlClient.SqlCommand
				oCmd.Connection = oDB
				oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

				'-------------------------------------------------------------------------------
				'Monta e executa o comando
				'-------------------------------------------------------------------------------
				sb = New StringBuilder
				With oCmd
					' A missing key means a new row. The database assigns COD_TORVILIA_BAIRRO, and
					' it is read back after the insert.
					If obj._CodTorviliaBairro Is Nothing Then
						IsInsert = True
						sb.Append("INSERT INTO TORVILIA_BAIRROS( ")
						sb.Append("	COD_BAIRRO ")
						sb.Append("	,BAIRRO ")
						sb.Append("	,SINONIMO ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_BAIRRO ")
						sb.Append("	,@BAIRRO ")
						sb.Append("	,@SINONIMO ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE TORVILIA_BAIRROS SET ")
						sb.Append("	COD_BAIRRO = @COD_BAIRRO ")
						sb.Append("	,BAIRRO = @BAIRRO ")
						sb.Append("	,SINONIMO = @SINONIMO ")
						sb.Append("WHERE	COD_TORVILIA_BAIRRO = @COD_TORVILIA_BAIRRO ")
					End If

					'inclui os parameters
					ParametrosSqlCommand(oCmd, obj)

					.CommandText = sb.ToString
					' Zero affected rows, for example on an update whose key no longer exists, is
					' reported as changed data rather than as a SQL exception.
					If .ExecuteNonQuery = 0 Then
						exc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_BAIRROSSingular")))
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Exit Try skips the commit and goes to Finally; the exc set above is then
						' thrown after the Try block.
						Exit Try
					End If

					If IsInsert Then
						oCmd.Parameters.Clear()
						' The command runs on the same connection and transaction right after the
						' insert, so @@IDENTITY yields the last identity value generated in this
						' session.
						oCmd.CommandText = "SELECT @@IDENTITY"
						obj._CodTorviliaBairro = CInt(oCmd.ExecuteScalar)
					End If
				End With
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' A duplicate-key error gets a message saying the value of the column labelled by
			' frmTorviliaBairrosColCOD_BAIRRO cannot repeat; any other SQL error gets the generic
			' save text.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_BAIRROSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaBairrosColCOD_BAIRRO"))), ex)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				' A SqlTransaction whose Connection is Nothing can no longer be rolled back, so
				' Rollback is skipped but the transaction is still disposed.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Finally
			' A failed insert clears the key again, so obj still counts as new and a retry inserts
			' instead of updating.
			If IsInsert AndAlso exc IsNot Nothing Then obj._CodTorviliaBairro = Nothing
			' Finally runs even when a catch block throws, so a connection opened here is always
			' released.
			If (Not bTransExterna) Then DBControl.ReleaseDBConnection(oDB)
		End Try

		If exc IsNot Nothing Then Throw exc
	End Sub

	'Método adicional para isolar o funcionamento de remoção
	Public Shared Sub Remove(ByRef obj As BOTorviliaBairro, Optional Trans As Object = Nothing)
		Dim oDB As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		'Estamos no meio da transação, ou só em um save?
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oDB = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oDB = Trans.Connection
		End If

		Try
			If Not bTransExterna Then Trans = oDB.BeginTransaction
			Using oCmd = New SqlClient.SqlCommand
				oCmd.Connection = oDB
				oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM TORVILIA_BAIRROS ")
					sb.Append("WHERE	COD_TORVILIA_BAIRRO = @COD_TORVILIA_BAIRRO ")
					.Parameters.AddWithValue("@COD_TORVILIA_BAIRRO", obj._CodTorviliaBairro.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' A SQL error number equal to SQL_POSSUI_DEPENDENCIAS gets the dependency message; any
			' other SQL error gets the generic removal text.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_BAIRROSSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, the catch blocks only store exc, so release happens here first and the
		' throw follows.
		If Not bTransExterna Then DBControl.ReleaseDBConnection(oDB)

		If exc IsNot Nothing Then Throw exc
	End Sub

	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOTorviliaBairro)
		With oCmd
			If obj._CodTorviliaBairro IsNot Nothing Then
				.Parameters.AddWithValue("@COD_TORVILIA_BAIRRO", obj._CodTorviliaBairro.Value)
			End If
			If obj._CodBairro IsNot Nothing Then
				.Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro)
			Else
				.Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
				.Parameters("@COD_BAIRRO").Value = DBNull.Value
			End If
			If obj._Bairro IsNot Nothing Then
				.Parameters.AddWithValue("@BAIRRO", obj._Bairro)
			Else
				.Parameters.Add("@BAIRRO", SqlDbType.Int)
				.Parameters("@BAIRRO").Value = DBNull.Value
			End If
			If obj._Sinonimo IsNot Nothing Then
				.Parameters.AddWithValue("@SINONIMO", obj._Sinonimo)
			Else
				.Parameters.Add("@SINONIMO", SqlDbType.Bit)
				.Parameters("@SINONIMO").Value = DBNull.Value
			End If
		End With
	End Sub

End Class
End Namespace
