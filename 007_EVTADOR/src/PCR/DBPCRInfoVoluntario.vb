' Reads and writes rows of the PCR_INFO_VOLUNTARIOS table for BOPCRInfoVoluntario objects on the
' DataWarehouse database. Carrega and CarregaList build their query from SqlSelect, and
' CarregaList adds WHERE criteria through MontaFiltros; both fill objects through CarregaDR. Salva
' and Remove write, and Salva takes its values from ParametrosSqlCommand. Each public method takes
' an optional transaction: without one it opens and releases its own connection (and, for writes,
' its own transaction); with one it runs on that transaction's connection and leaves commit,
' rollback and release to the caller. Option Strict Off lets the transaction, typed as Object, be
' used late-bound.
Option Strict Off

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections.Generic
Imports TeldeRex


Namespace PCR
''' <summary>
''' Has no fields, and every member is Shared, so each call works only with its arguments and the
''' connection it gets or is handed.
''' </summary>
Public Class DBPCRInfoVoluntario

	''' <summary>
	''' Loads the row whose key is CodPCRInfoVoluntario into obj and returns True; returns False and
	''' leaves obj unchanged when no row matches. Connection errors are thrown at once, while query
	''' errors are held in ex until the connection is released and then thrown.
	''' </summary>
	Public Shared Function Carrega(ByVal obj As BOPCRInfoVoluntario, ByVal CodPCRInfoVoluntario As Integer, _
			Optional ByVal Trans As System.Object = Nothing) As Boolean
		Dim Conn As SqlConnection = Nothing
		Dim Sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing

		Dim Result As Boolean = False

		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch Exp As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Sql = New StringBuilder
			Sql.Append(SqlSelect)
			Sql.Append("WHERE  COD_PCR_INFO_VOLUNTARIO = @COD_PCR_INFO_VOLUNTARIO ")

			Using comm As SqlCommand = New SqlCommand(Sql.ToString(), Conn)
				comm.Parameters.AddWithValue("@COD_PCR_INFO_VOLUNTARIO", CodPCRInfoVoluntario)
				' When the connection already has the caller's transaction open, SqlCommand
				' refuses to run unless the command is given that transaction.
				If Not Trans Is Nothing Then comm.Transaction = Trans
				DR = comm.ExecuteReader()
				' Only the first row read is copied into obj.
				If DR.Read Then
					Result = True
					CarregaDR(DR, obj)
				End If
				DR.Close()
			End Using
		Catch Exp As Exception
			' Closes a reader the failure left open, before the connection is released below.
			DBControl.FechaDataReader(DR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
		End Try

		' Only a connection this method opened is released; a caller's connection stays open for
		' its transaction.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

		If Not ex Is Nothing Then Throw ex

		Return Result

	End Function

	''' <summary>
	''' Returns the rows matching Filtro, capped at nMaxReg when that is above zero, or an empty
	''' list when none match; zero or a negative nMaxReg means no cap.
	''' </summary>
	Public Shared Function CarregaList(ByVal Filtro As FiltroPCRInfoVoluntario, Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As System.Object = Nothing) As List(Of BOPCRInfoVoluntario)
		Dim Conn As SqlConnection = Nothing
		Dim Sql As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing

		Dim bWhere As Boolean = False

		Dim myResult As New List(Of BOPCRInfoVoluntario)

		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch Exp As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
				Sql = New StringBuilder
				Sql.Append(SqlSelect)

				' Runs before MontaFiltros, so only the SELECT at the start of SqlSelect's text is
				' rewritten: with nMaxReg 50 the query starts SELECT TOP 50. No ORDER BY is added,
				' so which rows the cap keeps is left to the server.
				If nMaxReg > 0 Then Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				' bWhere starts False because SqlSelect writes no WHERE; MontaFiltros sets it when
				' it writes one.
				MontaFiltros(Filtro, Sql, oCmd, bWhere)

				oCmd.CommandText = Sql.ToString()
				oCmd.Connection = Conn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				DR = oCmd.ExecuteReader()
				Do While DR.Read()
					Dim Resp As New BOPCRInfoVoluntario()
					CarregaDR(DR, Resp)
					myResult.Add(Resp)
				Loop
				DR.Close()
				' Cleared once closed, so a failure after this point passes Nothing to
				' FechaDataReader in the Catch.
				DR = Nothing
			End Using
		Catch Exp As Exception
			DBControl.FechaDataReader(DR)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

		If Not ex Is Nothing Then Throw ex
		Return myResult
	End Function
	''' <summary>
	''' Appends one condition per filled criterion of Filtro to sb, and the matching parameter to
	''' oCmd. bWhere is ByRef and carried across criteria: the first condition writes WHERE and sets
	''' it, and each later one writes AND. A Nothing Filtro adds nothing, so every row is returned.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPCRInfoVoluntario, ByVal sb As StringBuilder, ByVal oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			' Text criteria are skipped when Nothing, empty or only whitespace. Otherwise they are
			' matched with LIKE using the value as given: 11 finds only 11, while 1% finds every
			' value starting with 1, so wildcards are the caller's to add.
			If Not String.IsNullOrWhiteSpace(Filtro.CelularDDD) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.CELULAR_DDD LIKE @CelularDDD ")
				oCmd.Parameters.AddWithValue("@CelularDDD", Filtro.CelularDDD)
			End If

			If Not String.IsNullOrWhiteSpace(Filtro.CelularNumero) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.CELULAR_NUMERO LIKE @CelularNumero ")
				oCmd.Parameters.AddWithValue("@CelularNumero", Filtro.CelularNumero)
			End If

			If Filtro.CodPaciente.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_PACIENTE = @CodPaciente ")
				oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
			End If

			If Filtro.CodPCRInfoVoluntario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_PCR_INFO_VOLUNTARIO = @CodPCRInfoVoluntario ")
				oCmd.Parameters.AddWithValue("@CodPCRInfoVoluntario", Filtro.CodPCRInfoVoluntario.Value)
			End If

			If Filtro.CodPCRVoluntario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_PCR_VOLUNTARIO = @CodPCRVoluntario ")
				oCmd.Parameters.AddWithValue("@CodPCRVoluntario", Filtro.CodPCRVoluntario.Value)
			End If

			If Not String.IsNullOrWhiteSpace(Filtro.Conselho) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.CONSELHO LIKE @Conselho ")
				oCmd.Parameters.AddWithValue("@Conselho", Filtro.Conselho)
			End If

			' Datahora matches one exact instant. DatahoraI and DatahoraF below give an inclusive
			' lower and an exclusive upper bound, so a day's start and the next day's start
			' together select exactly that day.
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

			If Not String.IsNullOrWhiteSpace(Filtro.Email) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.EMAIL LIKE @Email ")
				oCmd.Parameters.AddWithValue("@Email", Filtro.Email)
			End If

			If Not String.IsNullOrWhiteSpace(Filtro.Nome) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If

			If Not String.IsNullOrWhiteSpace(Filtro.NumeroConselho) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.NUMERO_CONSELHO LIKE @NumeroConselho ")
				oCmd.Parameters.AddWithValue("@NumeroConselho", Filtro.NumeroConselho)
			End If

			If Filtro.Situacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.SITUACAO = @Situacao ")
				oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
			End If

			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				' Keeps rows whose stamp, cast to INT as in SqlSelect, is greater than the given
				' value.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the column list and FROM clause shared by both loads, with the table aliased as P so
	''' MontaFiltros can qualify columns. The text ends without a WHERE, so callers append one.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As StringBuilder = New StringBuilder

		sb.Append("SELECT ")
		sb.Append(" CELULAR_DDD")
		sb.Append(", CELULAR_NUMERO")
		sb.Append(", COD_PACIENTE ")
		sb.Append(", COD_PCR_INFO_VOLUNTARIO")
		sb.Append(", COD_PCR_VOLUNTARIO")
		sb.Append(", CONSELHO")
		sb.Append(", DATAHORA")
		sb.Append(", EMAIL")
		sb.Append(", NOME")
		sb.Append(", NUMERO_CONSELHO")
		sb.Append(", SITUACAO")
		' The stamp is read as INT so it fits the object's field. Salva compares it as INT
		' for its check.
		sb.Append(", CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	PCR_INFO_VOLUNTARIOS P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the current reader row into resp's fields by column name, so any query using it must
	''' return every column SqlSelect lists. NULL text becomes String.Empty, and NULL numbers and
	''' dates become Nothing; Option Strict Off lets each Object convert implicitly to its field's
	''' type.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByVal resp As BOPCRInfoVoluntario)
		If oDR.Item("CELULAR_DDD") IsNot DBNull.Value Then
			resp._CelularDDD = oDR.Item("CELULAR_DDD")
		Else
			' ParametrosSqlCommand writes empty text back as NULL, so NULL and empty strings
			' round-trip as the same value.
			resp._CelularDDD = String.Empty
		End If

		If oDR.Item("CELULAR_NUMERO") IsNot DBNull.Value Then
			resp._CelularNumero = oDR.Item("CELULAR_NUMERO")
		Else
			resp._CelularNumero = String.Empty
		End If

		If oDR.Item("COD_PACIENTE") IsNot DBNull.Value Then
			resp._CodPaciente = oDR.Item("COD_PACIENTE")
		Else
			resp._CodPaciente = Nothing
		End If

		If oDR.Item("COD_PCR_INFO_VOLUNTARIO") IsNot DBNull.Value Then
			resp._CodPCRInfoVoluntario = oDR.Item("COD_PCR_INFO_VOLUNTARIO")
		Else
			resp._CodPCRInfoVoluntario = Nothing
		End If

		If oDR.Item("COD_PCR_VOLUNTARIO") IsNot DBNull.Value Then
			resp._CodPCRVoluntario = oDR.Item("COD_PCR_VOLUNTARIO")
		Else
			resp._CodPCRVoluntario = Nothing
		End If

		If oDR.Item("CONSELHO") IsNot DBNull.Value Then
			resp._Conselho = oDR.Item("CONSELHO")
		Else
			resp._Conselho = String.Empty
		End If

		If oDR.Item("DATAHORA") IsNot DBNull.Value Then
			resp._Datahora = oDR.Item("DATAHORA")
		Else
			resp._Datahora = Nothing
		End If

		If oDR.Item("EMAIL") IsNot DBNull.Value Then
			resp._Email = oDR.Item("EMAIL")
		Else
			resp._Email = String.Empty
		End If

		If oDR.Item("NOME") IsNot DBNull.Value Then
			resp._Nome = oDR.Item("NOME")
		Else
			resp._Nome = String.Empty
		End If

		If oDR.Item("NUMERO_CONSELHO") IsNot DBNull.Value Then
			resp._NumeroConselho = oDR.Item("NUMERO_CONSELHO")
		Else
			resp._NumeroConselho = String.Empty
		End If

		If oDR.Item("SITUACAO") IsNot DBNull.Value Then
			resp._Situacao = oDR.Item("SITUACAO")
		Else
			resp._Situacao = Nothing
		End If

		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			' Kept for Salva, whose update compares it with the stored stamp.
			resp._Tstamp = oDR.Item("TSTAMP")
		Else
			resp._Tstamp = Nothing
		End If


	End Sub

	''' <summary>
	''' Inserts obj when it has no key, otherwise updates the row with that key, then reads the
	''' row's current stamp back into obj._Tstamp. Without a caller transaction it opens one,
	''' commits on success and rolls back on failure; with one, it only reports failures and leaves
	''' the outcome to the caller.
	''' </summary>
	Public Shared Sub Salva(ByVal obj As BOPCRInfoVoluntario, Optional ByVal Trans As System.Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim Sql As StringBuilder
		Dim ex As ApplicationException = Nothing

		Dim bShared As Boolean

		If Trans Is Nothing Then
			bShared = False
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch Exp As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			End Try
		Else
			bShared = True
			Conn = Trans.Connection
		End If

		Try
			' Its own transaction makes the write and the stamp read one unit.
			If Not bShared Then Trans = Conn.BeginTransaction()

			Using oCmd As SqlCommand = New SqlCommand
				oCmd.Connection = Conn
				oCmd.Transaction = Trans
				Sql = New StringBuilder
				With oCmd
					' An object with no key is inserted, otherwise updated. The new key is not
					' read back into obj, so saving the same object again inserts again; the new
					' stamp is, so an updated object can be saved again.
					If Not obj._CodPCRInfoVoluntario.HasValue Then
						Sql.Append("INSERT INTO PCR_INFO_VOLUNTARIOS( ")

						Sql.Append(" CELULAR_DDD")
						Sql.Append(", CELULAR_NUMERO")
						Sql.Append(", COD_PACIENTE")
						Sql.Append(", COD_PCR_VOLUNTARIO")
						Sql.Append(", CONSELHO")
						Sql.Append(", DATAHORA")
						Sql.Append(", EMAIL")
						Sql.Append(", NOME")
						Sql.Append(", NUMERO_CONSELHO")
						Sql.Append(", SITUACAO")
						Sql.Append(") VALUES ( ")

						Sql.Append(" @CELULAR_DDD")
						Sql.Append(", @CELULAR_NUMERO")
						Sql.Append(", @COD_PACIENTE")
						Sql.Append(", @COD_PCR_VOLUNTARIO")
						Sql.Append(", @CONSELHO")
						Sql.Append(", @DATAHORA")
						Sql.Append(", @EMAIL")
						Sql.Append(", @NOME")
						Sql.Append(", @NUMERO_CONSELHO")
						Sql.Append(", @SITUACAO")
						Sql.Append(") ")
					Else
						Sql.Append("UPDATE PCR_INFO_VOLUNTARIOS SET ")

						Sql.Append(" CELULAR_DDD = @CELULAR_DDD")
						Sql.Append(", CELULAR_NUMERO = @CELULAR_NUMERO")
						Sql.Append(", COD_PACIENTE = @COD_PACIENTE")
						Sql.Append(", COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO")
						Sql.Append(", CONSELHO = @CONSELHO")
						Sql.Append(", DATAHORA = @DATAHORA")
						Sql.Append(", EMAIL = @EMAIL")
						Sql.Append(", NOME = @NOME")
						Sql.Append(", NUMERO_CONSELHO = @NUMERO_CONSELHO")
						Sql.Append(", SITUACAO = @SITUACAO")

						Sql.Append(" WHERE	COD_PCR_INFO_VOLUNTARIO = @COD_PCR_INFO_VOLUNTARIO ")
						' The timestamp guard makes the update touch zero rows when someone else
						' changed or deleted the row since it was loaded. The stamp was read as
						' INT by SqlSelect and compared here with the stored value cast the
						' same way.
						Sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' The INSERT text never refers to the key parameter, which is added only when
					' the key exists.
					ParametrosSqlCommand(oCmd, obj)
					.CommandText = Sql.ToString

					' For an update, zero rows means the key is gone or the stamp no longer
					' matches. The error is kept in ex, Exit Try skips the stamp read and commit,
					' Finally releases the connection, and the last line throws it. A caller's
					' transaction is not rolled back here.
					If .ExecuteNonQuery() = 0 Then
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")))
						If Not bShared Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					' An inserted obj has no key, so the new row is found through @@IDENTITY, the
					' last identity value made on this connection; an update reuses the key
					' parameter.
					.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PCR_INFO_VOLUNTARIOS WHERE COD_PCR_INFO_VOLUNTARIO = " & If(obj._CodPCRInfoVoluntario.HasValue, "@COD_PCR_INFO_VOLUNTARIO", "@@IDENTITY")
					' Storing the stamp this write left lets the next Salva on the same object
					' pass the update guard.
					obj._Tstamp = CInt(.ExecuteScalar)
				End With
			End Using

			If Not bShared Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch dbEx As SqlException
			' Either duplicate-key number gets a fixed message saying the volunteer is already
			' linked to this patient; other database errors get the general save message.
			If dbEx.Number = SQL_CHAVE_DUPLICADA Or dbEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ex = New ApplicationException("Voluntário já está vinculado a este paciente.", dbEx)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), dbEx)
			End If

			If Not bShared AndAlso Trans IsNot Nothing Then
				' A transaction the server has already ended has no Connection, and calling
				' Rollback on it would throw, so the check skips it.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Thrown from inside the Catch; Finally still releases the connection.
			Throw ex
		Catch Exp As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			If Not bShared AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			' Runs on success, on the zero-rows exit and after the throws above, so a connection
			' this method opened is released in every case.
			If Not bShared Then DBControl.ReleaseDBConnection(Conn)
		End Try
		If Not ex Is Nothing Then Throw ex
	End Sub

	''' <summary>
	''' Deletes the row with obj's key, handling its own or a shared transaction the same way Salva
	''' does. Deleting a key that no longer exists affects zero rows and is not reported. A row
	''' still referenced elsewhere raises the dependency message instead of the general one.
	''' </summary>
	Public Shared Sub Remove(ByVal obj As BOPCRInfoVoluntario, Optional ByVal Trans As System.Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim Sql As StringBuilder
		Dim ex As ApplicationException = Nothing

		Dim bShared As Boolean

		If Trans Is Nothing Then
			bShared = False
			Try
				Conn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch Exp As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			End Try
		Else
			bShared = True
			Conn = Trans.Connection
		End If

		Try
			If Not bShared Then Trans = Conn.BeginTransaction()

			Using oCmd As SqlCommand = New SqlCommand
				oCmd.Connection = Conn
				oCmd.Transaction = Trans
				With oCmd
					Sql = New StringBuilder
					Sql.Append("DELETE FROM PCR_INFO_VOLUNTARIOS ")
					Sql.Append("WHERE	COD_PCR_INFO_VOLUNTARIO = @COD_PCR_INFO_VOLUNTARIO ")
					' An obj with no key makes .Value throw, and the general Catch turns that into
					' the removal error.
					.Parameters.AddWithValue("@COD_PCR_INFO_VOLUNTARIO", obj._CodPCRInfoVoluntario.Value)
					.CommandText = Sql.ToString
					.ExecuteNonQuery()
				End With
			End Using

			If Not bShared Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch DbEx As SqlException
			If DbEx.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), DbEx)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), DbEx)
			End If

			' Unlike in Salva, errors are kept in ex and thrown only after the connection is
			' released below.
			If Not bShared AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch Exp As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_INFO_VOLUNTARIOSSingular")), Exp)
			If Not bShared AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not bShared Then DBControl.ReleaseDBConnection(Conn)

		If Not ex Is Nothing Then Throw ex
	End Sub

	''' <summary>
	''' Adds one parameter for each column in the INSERT and UPDATE text, plus the key parameter
	''' when obj has a key. Blank text and missing values go as NULL with an explicit SqlDbType, so
	''' the parameter has a type even when its value is DBNull.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByVal oCmd As SqlCommand, ByVal obj As BOPCRInfoVoluntario)
		With oCmd
			If Not String.IsNullOrWhiteSpace(obj._CelularDDD) Then
				.Parameters.AddWithValue("@CELULAR_DDD", obj._CelularDDD)
			Else
				.Parameters.Add("@CELULAR_DDD", SqlDbType.VarChar)
				.Parameters("@CELULAR_DDD").Value = DBNull.Value
			End If

			If Not String.IsNullOrWhiteSpace(obj._CelularNumero) Then
				.Parameters.AddWithValue("@CELULAR_NUMERO", obj._CelularNumero)
			Else
				.Parameters.Add("@CELULAR_NUMERO", SqlDbType.VarChar)
				.Parameters("@CELULAR_NUMERO").Value = DBNull.Value
			End If

			' Needed by the UPDATE's WHERE and by the stamp re-read after it; an insert has no key
			' and never refers to this name.
			If obj._CodPCRInfoVoluntario.HasValue Then
				.Parameters.AddWithValue("@COD_PCR_INFO_VOLUNTARIO", obj._CodPCRInfoVoluntario.Value)
			End If

			If obj._CodPaciente.HasValue Then
				.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
			Else
				.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
				.Parameters("@COD_PACIENTE").Value = DBNull.Value
			End If

			If obj._CodPCRVoluntario.HasValue Then
				.Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", obj._CodPCRVoluntario.Value)
			Else
				.Parameters.Add("@COD_PCR_VOLUNTARIO", SqlDbType.Int)
				.Parameters("@COD_PCR_VOLUNTARIO").Value = DBNull.Value
			End If

			If Not String.IsNullOrWhiteSpace(obj._Conselho) Then
				.Parameters.AddWithValue("@CONSELHO", obj._Conselho)
			Else
				.Parameters.Add("@CONSELHO", SqlDbType.VarChar)
				.Parameters("@CONSELHO").Value = DBNull.Value
			End If

			If obj._Datahora.HasValue Then
				.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
			Else
				.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
				.Parameters("@DATAHORA").Value = DBNull.Value
			End If

			If Not String.IsNullOrWhiteSpace(obj._Email) Then
				.Parameters.AddWithValue("@EMAIL", obj._Email)
			Else
				.Parameters.Add("@EMAIL", SqlDbType.VarChar)
				.Parameters("@EMAIL").Value = DBNull.Value
			End If

			If Not String.IsNullOrWhiteSpace(obj._Nome) Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If

			If Not String.IsNullOrWhiteSpace(obj._NumeroConselho) Then
				.Parameters.AddWithValue("@NUMERO_CONSELHO", obj._NumeroConselho)
			Else
				.Parameters.Add("@NUMERO_CONSELHO", SqlDbType.VarChar)
				.Parameters("@NUMERO_CONSELHO").Value = DBNull.Value
			End If

			If obj._Situacao.HasValue Then
				.Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
			Else
				.Parameters.Add("@SITUACAO", SqlDbType.Int)
				.Parameters("@SITUACAO").Value = DBNull.Value
			End If

		End With
	End Sub
End Class
End Namespace
