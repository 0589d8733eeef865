' Reads and writes rows of table PCR_VOLUNTARIOS as BOPCRVoluntario objects through shared
' methods. The loaders build their SQL from SqlSelect, optionally narrow it with MontaFiltros, and
' copy each row into an object with CarregaDR. Salva and Remove write rows, with
' ParametrosSqlCommand supplying the column values. When Trans is Nothing, a public method opens
' its own connection with DBControl.GetDBConnection and releases it before returning; when Trans
' is given, it reuses Trans.Connection and leaves that connection open. Option Strict Off lets
' Trans, oList and oExceptionList be typed As Object and used through late binding.
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
Namespace PCR
''' <summary>
''' Holds no fields: every member is Shared, and each call works only on its parameters and on its
''' own connection or the caller's transaction.
''' </summary>
Public Class DBPCRVoluntario

#Region "Carrega"

	''' <summary>
	''' Carrega um único BOPCRVoluntario no banco de dados.
	''' </summary>
	Public Shared Function Carrega(ByVal obj As BOPCRVoluntario, ByVal CodPCRVoluntario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		' Stays False when no row matches, and obj is then left exactly as the caller passed it.
		Dim bRetorno As Boolean = False
		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		' The wrapped error is held here, not thrown at once, so that the connection release
		' further down still runs before the error reaches the caller.
		Dim ae As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing

		' A failure to connect is thrown straight away, because nothing has been acquired yet that
		' would need releasing.
		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			' On a connection with a pending local transaction, SqlClient only runs commands whose
			' Transaction property is that transaction, so every command below is attached to
			' Trans when one is given.
			cn = Trans.Connection
		End If

		Try
			sb = New System.Text.StringBuilder
			sb.Append(SqlSelect())
			' SqlSelect ends with a trailing space after the alias P, so the WHERE clause can be
			' appended directly.
			sb.Append("WHERE  COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO ")

			Using oCmd As New SqlCommand(sb.ToString, cn)
				oCmd.Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", CodPCRVoluntario)
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
				dr = oCmd.ExecuteReader()

				' Only the first row is read; if several rows matched, the rest are ignored.
				If dr.Read() Then
					bRetorno = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using

		Catch ex As Exception
			' dr is still Nothing if the failure happened before ExecuteReader returned.
			DBControl.FechaDataReader(dr)
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
		End Try

		' The connection is released only when it was opened here; the caller's connection must
		' stay open for the rest of its transaction.
		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not (ae Is Nothing) Then
			Throw ae
		End If

		Return bRetorno
	End Function

	''' <summary>
	''' Carrega a BOPCRVoluntario no banco de dados para a chave alternativa 1.
	''' </summary>
	Public Shared Function CarregaAK1(ByVal obj As BOPCRVoluntario,
									ByVal Nome As String,
		 ByVal DataNascimento As DateTime,
		   Optional ByVal Trans As Object = Nothing)

		' The function has no As clause, so its result is an Object that holds this Boolean.
		Dim bRetorno As Boolean = False
		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ae As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing

		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect())

				' Both columns are matched with =, not LIKE, so this finds the one row for an
				' exact name and birth date. Salva's duplicate-key message names the same pair of
				' columns.
				sb.Append("WHERE  NOME = @NOME ")
				oCmd.Parameters.AddWithValue("@NOME", Nome)
				sb.Append("AND  DATA_NASCIMENTO = @DATA_NASCIMENTO ")
				oCmd.Parameters.AddWithValue("@DATA_NASCIMENTO", DataNascimento)

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()
				If dr.Read Then
					bRetorno = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not (ae Is Nothing) Then
			Throw ae
		End If

		Return bRetorno
	End Function

	''' <summary>
	''' Carrega uma lista de BOPCRVoluntario da chave alternativa 1 para o banco de dados com filtro e não trazendo os itens da lista de exceção.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
								 ByVal Filtro As FiltroPCRVoluntario,
							 ByVal oExceptionList As Object,
		   Optional ByVal nMaxReg As Integer = 0,
			   Optional ByVal Trans As Object = Nothing,
		Optional ByVal UseDB As eDatabases = eDatabases.Producao)


		' Fills oList, through late binding, with one ListItem per row: the text is NOME and the
		' value is COD_PCR_VOLUNTARIO.
		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ae As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If (Trans Is Nothing) Then
			Try
				' This is the only method that takes the database from UseDB; the others always
				' use eDatabases.Producao.
				cn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append("SELECT	")
				' A value of zero or less means no limit. For example, nMaxReg = 50 produces
				' "SELECT TOP 50 COD_PCR_VOLUNTARIO, NOME".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("COD_PCR_VOLUNTARIO, NOME ")
				' The alias P is needed because MontaFiltros qualifies every column it filters
				' with "P.".
				sb.Append("FROM	PCR_VOLUNTARIOS AS P ")

				' bWhere is passed ByRef, so it comes back True if MontaFiltros wrote a WHERE, and
				' the exclusion clause below then starts with AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)

				' For example, items with values "3" and "17" give " COD_PCR_VOLUNTARIO NOT IN (
				' 3,17 ) ". An empty or absent list adds nothing.
				If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(" COD_PCR_VOLUNTARIO NOT IN ( ")
					Dim sb2 As New System.Text.StringBuilder
					For Each oItem As ListItem In oExceptionList.Items
						If sb2.Length > 0 Then sb2.Append(",")
						' Each value goes through Integer.Parse, so only integers reach the SQL
						' text; a non-numeric value throws, and the whole call fails with the
						' wrapped list-loading error.
						sb2.Append(Integer.Parse(oItem.Value).ToString)
					Next
					sb.Append(sb2.ToString)
					sb.Append(" ) ")
				End If

				' Sorts by the second selected column, NOME; reordering the select list above
				' changes the sort.
				sb.Append("ORDER BY 2 ")

				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()

				' The list is cleared only after the query has succeeded, so a failed query leaves
				' the previous items in place.
				oList.Items.Clear()

				While (dr.Read())
					' dr.Item(0) arrives as an Object and is converted implicitly for the ListItem
					' value, which Option Strict Off allows.
					oList.Items.Add(New ListItem(dr.Item(1).ToString, dr.Item(0)))
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not (ae Is Nothing) Then
			Throw ae
		End If
	End Sub

	''' <summary>
	''' Carrega uma lista de BOPCRVoluntario no banco de dados.
	''' </summary>
	''' <returns>Lista em Generics List.</returns>
	Public Shared Function CarregaList(ByVal Filtro As FiltroPCRVoluntario,
		   Optional ByVal nMaxReg As Integer = 0,
			   Optional ByVal Trans As Object = Nothing) As List(Of BOPCRVoluntario)

		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ae As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		' On success the caller always gets a list, which is empty when nothing matches, never
		' Nothing.
		Dim ret As New List(Of BOPCRVoluntario)

		If (Trans Is Nothing) Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sb = New System.Text.StringBuilder

				sb.Append(SqlSelect())
				If (nMaxReg > 0) Then
					' Replace changes every "SELECT" in the builder. SqlSelect contains the word
					' once, so with nMaxReg = 10 the text "SELECT<tab>ATIVO" becomes "SELECT TOP
					' 10<tab>ATIVO". Any further "SELECT" added to SqlSelect would be changed as
					' well.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = cn
				If Not (Trans Is Nothing) Then oCmd.Transaction = Trans

				' There is no ORDER BY, so the items come back in whatever order the server
				' returns them.
				dr = oCmd.ExecuteReader()

				While (dr.Read())
					Dim obj2 As New BOPCRVoluntario
					CarregaDR(dr, obj2)
					ret.Add(obj2)
				End While
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
		End Try

		If (Trans Is Nothing) Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not (ae Is Nothing) Then
			Throw ae
		End If

		Return ret
	End Function

	''' <summary>
	''' Monta a cláusula WHERE de um SqlCommand para carregar uma lista com filtro.
	''' </summary>
	''' <param name="Filtro">Filtro usado na montagem da cláusula.</param>
	''' <param name="sb">StringBuilder usado na montagem do SQL.</param>
	''' <param name="oCmd">SqlCommand que terá acrescentado a cláusula WHERE.</param>
	''' <param name="bWhere">Indica se a cláusula já foi colocada ou não alterando a string de SQL.</param>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPCRVoluntario, ByVal sb As Text.StringBuilder, ByVal oCmd As SqlCommand, ByRef bWhere As Boolean)
		' A Nothing filter adds no clause and leaves bWhere unchanged, so the query stays
		' unfiltered.
		If Not (Filtro Is Nothing) Then

			' Each criterion that is set opens with WHERE if none has been written yet, and with
			' AND otherwise, so all criteria must hold together.
			If Filtro.Ativo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If

			' The string criteria use LIKE with the value as given, so the caller supplies any %
			' wildcards; without wildcards it acts as an equality test. Empty or whitespace-only
			' values are skipped.
			If Not (String.IsNullOrWhiteSpace(Filtro.CelularDDD)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.CELULAR_DDD LIKE @CelularDDD ")
				oCmd.Parameters.AddWithValue("@CelularDDD", Filtro.CelularDDD)
			End If

			If Not (String.IsNullOrWhiteSpace(Filtro.CelularNumero)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.CELULAR_NUMERO LIKE @CelularNumero ")
				oCmd.Parameters.AddWithValue("@CelularNumero", Filtro.CelularNumero)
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

			If Not (String.IsNullOrWhiteSpace(Filtro.Conselho)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.CONSELHO LIKE @Conselho ")
				oCmd.Parameters.AddWithValue("@Conselho", Filtro.Conselho)
			End If

			' DataNascimento matches exactly, DataNascimentoI is an inclusive lower bound and
			' DataNascimentoF an exclusive upper bound. For example, I = 2000-01-01 with F =
			' 2001-01-01 selects birth dates within the year 2000.
			If Filtro.DataNascimento.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_NASCIMENTO = @DataNascimento ")
				oCmd.Parameters.AddWithValue("@DataNascimento", Filtro.DataNascimento.Value)
			End If

			If Filtro.DataNascimentoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_NASCIMENTO >= @DataNascimentoI ")
				oCmd.Parameters.AddWithValue("@DataNascimentoI", Filtro.DataNascimentoI.Value)
			End If

			If Filtro.DataNascimentoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_NASCIMENTO < @DataNascimentoF ")
				oCmd.Parameters.AddWithValue("@DataNascimentoF", Filtro.DataNascimentoF.Value)
			End If

			If Not (String.IsNullOrWhiteSpace(Filtro.Email)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.EMAIL LIKE @Email ")
				oCmd.Parameters.AddWithValue("@Email", Filtro.Email)
			End If

			If Not (String.IsNullOrWhiteSpace(Filtro.Nome)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If

			If Not (String.IsNullOrWhiteSpace(Filtro.NumeroConselho)) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NUMERO_CONSELHO LIKE @NumeroConselho ")
				oCmd.Parameters.AddWithValue("@NumeroConselho", Filtro.NumeroConselho)
			End If

			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The stamp is compared in the same INT form that SqlSelect returns, and only rows
				' whose stamp is strictly greater are kept. The value is written into the SQL text
				' rather than passed as a parameter.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If

		End If
	End Sub

	''' <summary>
	''' Comando SELECT para carregar a partir do banco de dados um BOPCRVoluntario.
	''' </summary>
	''' <returns>String contendo comando SQL para ser usado com um DataReader.</returns>
	Protected Shared Function SqlSelect() As String
		' The column names here must match the names CarregaDR reads, and the text must begin with
		' "SELECT" for the TOP substitution in CarregaList to work.
		Dim sb As New System.Text.StringBuilder

		sb.Append("SELECT	ATIVO ")
		sb.Append(", COD_PCR_VOLUNTARIO")
		sb.Append(", NOME")
		sb.Append(", DATA_NASCIMENTO")
		sb.Append(", CELULAR_DDD")
		sb.Append(", CELULAR_NUMERO")
		sb.Append(", EMAIL")
		sb.Append(", CONSELHO")
		sb.Append(", NUMERO_CONSELHO")
		' TSTAMP is carried as INT. Salva compares it as INT for its concurrency check,
		' and the Timestamp filter compares in the same INT form.
		sb.Append(", CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		' The alias P lets the "P."-qualified filters from MontaFiltros resolve, and the trailing
		' space lets callers append WHERE directly.
		sb.Append("FROM	PCR_VOLUNTARIOS P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Carrega um BOPCRVoluntario no banco de dados SqlDataReader para um BOPCRVoluntario.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByVal resp As BOPCRVoluntario)

		' Every column is read by name. A DBNull becomes Nothing for nullable fields and
		' String.Empty for strings, so a loaded object never holds Nothing strings.
		' ParametrosSqlCommand turns empty strings back into NULL when saving.
		If Not (oDR("ATIVO") Is DBNull.Value) Then
			resp._Ativo = oDR("ATIVO")
		Else
			resp._Ativo = Nothing
		End If

		If Not (oDR("CELULAR_DDD") Is DBNull.Value) Then
			resp._CelularDDD = oDR("CELULAR_DDD")
		Else
			resp._CelularDDD = String.Empty
		End If

		If Not (oDR("CELULAR_NUMERO") Is DBNull.Value) Then
			resp._CelularNumero = oDR("CELULAR_NUMERO")
		Else
			resp._CelularNumero = String.Empty
		End If

		If Not (oDR("COD_PCR_VOLUNTARIO") Is DBNull.Value) Then
			resp._CodPCRVoluntario = oDR("COD_PCR_VOLUNTARIO")
		Else
			resp._CodPCRVoluntario = Nothing
		End If

		If Not (oDR("CONSELHO") Is DBNull.Value) Then
			resp._Conselho = oDR("CONSELHO")
		Else
			resp._Conselho = String.Empty
		End If

		If Not (oDR("DATA_NASCIMENTO") Is DBNull.Value) Then
			resp._DataNascimento = oDR("DATA_NASCIMENTO")
		Else
			resp._DataNascimento = Nothing
		End If

		If Not (oDR("EMAIL") Is DBNull.Value) Then
			resp._Email = oDR("EMAIL")
		Else
			resp._Email = String.Empty
		End If

		If Not (oDR("NOME") Is DBNull.Value) Then
			resp._Nome = oDR("NOME")
		Else
			resp._Nome = String.Empty
		End If

		If Not (oDR("NUMERO_CONSELHO") Is DBNull.Value) Then
			resp._NumeroConselho = oDR("NUMERO_CONSELHO")
		Else
			resp._NumeroConselho = String.Empty
		End If

		' _Tstamp keeps the INT form of the stamp, which Salva later sends back as @TSTAMP.
		If Not (oDR("TSTAMP") Is DBNull.Value) Then
			resp._Tstamp = oDR("TSTAMP")
		Else
			resp._Tstamp = Nothing
		End If

	End Sub

#End Region

#Region "Save"

	''' <summary>
	''' Grava a BOPCRVoluntario no banco de dados.
	''' </summary>
	''' <remarks>Utiliza as cláusulas INSERT ou UPDATE conforme a chave do objeto e em transação.</remarks>
	Public Shared Sub Salva(ByVal obj As BOPCRVoluntario, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ae As ApplicationException = Nothing
		' bTransExterna records whether the caller owns the transaction; only a transaction begun
		' here is committed, rolled back and disposed here.
		Dim bTransExterna As Boolean

		If (Trans Is Nothing) Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = Trans.Connection
		End If

		' This is captured before the write, because a successful insert assigns the id and the
		' Finally block must still know that the call was an insert.
		Dim bInsere As Boolean = Not obj._CodPCRVoluntario.HasValue
		Try
			If Not (bTransExterna) Then
				' Trans is a ByVal parameter, so storing the local transaction in it does not
				' change the caller's variable.
				Trans = cn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans

				sb = New System.Text.StringBuilder

				With oCmd

					' No id means insert. COD_PCR_VOLUNTARIO is left out of the column list, so
					' the database supplies the id.
					If Not (obj._CodPCRVoluntario.HasValue) Then
						sb.Append("INSERT INTO PCR_VOLUNTARIOS( ")
						sb.Append("ATIVO")
						sb.Append(", NOME")
						sb.Append(", DATA_NASCIMENTO")
						sb.Append(", CELULAR_DDD")
						sb.Append(", CELULAR_NUMERO")
						sb.Append(", EMAIL")
						sb.Append(", CONSELHO")
						sb.Append(", NUMERO_CONSELHO")
						sb.Append(") VALUES ( ")
						sb.Append("@ATIVO")
						sb.Append(", @NOME")
						sb.Append(", @DATA_NASCIMENTO")
						sb.Append(", @CELULAR_DDD")
						sb.Append(", @CELULAR_NUMERO")
						sb.Append(", @EMAIL")
						sb.Append(", @CONSELHO")
						sb.Append(", @NUMERO_CONSELHO")
						sb.Append(") ")
					Else
						sb.Append("UPDATE PCR_VOLUNTARIOS SET ")
						sb.Append("	ATIVO = @ATIVO ")
						sb.Append(", NOME = @NOME")
						sb.Append(", DATA_NASCIMENTO = @DATA_NASCIMENTO")
						sb.Append(", CELULAR_DDD = @CELULAR_DDD")
						sb.Append(", CELULAR_NUMERO = @CELULAR_NUMERO")
						sb.Append(", EMAIL = @EMAIL")
						sb.Append(", CONSELHO = @CONSELHO")
						sb.Append(", NUMERO_CONSELHO = @NUMERO_CONSELHO")
						sb.Append(" WHERE	COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO ")
						' The update only succeeds if the row's current stamp, as an INT, equals
						' the stamp loaded into obj. A row changed or deleted since it was loaded
						' matches nothing, and 0 rows affected leads to the WDadoAlteradoM error.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' ParametrosSqlCommand adds @COD_PCR_VOLUNTARIO only when the id has a value,
					' which is exactly the update case that needs it in the WHERE clause.
					ParametrosSqlCommand(oCmd, obj)

					.CommandText = sb.ToString

					' When no row was written, Exit Try skips the commit but ae stays set; Finally
					' then releases the connection, and the check at the end of the method throws.
					If (oCmd.ExecuteNonQuery() = 0) Then
						ae = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPCR_VOLUNTARIOSSingular")))
						If Not (bTransExterna) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					' The new stamp is read back so the object can be saved again without a false
					' conflict. For an insert, the id is not yet set, so the query uses
					' @@IDENTITY, the last identity value generated on this connection.
					oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PCR_VOLUNTARIOS WHERE COD_PCR_VOLUNTARIO = " & If(obj._CodPCRVoluntario.HasValue, "@COD_PCR_VOLUNTARIO", "@@IDENTITY")
					obj._Tstamp = CInt(oCmd.ExecuteScalar)

					If Not (obj._CodPCRVoluntario.HasValue) Then
						' The id is assigned only after the stamp query, because that query's If
						' tests HasValue to choose between the parameter and @@IDENTITY.
						.CommandText = "SELECT @@IDENTITY"
						obj._CodPCRVoluntario = CInt(.ExecuteScalar())
					End If

				End With

			End Using

			If Not (bTransExterna) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlex As SqlClient.SqlException
			' A duplicate-key error gets a message naming NOME and DATA_NASCIMENTO, the same pair
			' that CarregaAK1 looks up.
			If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ae = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabPCR_VOLUNTARIOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), String.Format("{0} e {1}", ML.Valor("frmPCRVoluntarioColNOME"), ML.Valor("frmPCRVoluntarioColDATANASCIMENTO")))), sqlex)
			Else
				ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), sqlex)
			End If
			If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection becomes Nothing once the transaction is no longer
				' usable, for example after the server has rolled it back, and Rollback is skipped
				' in that case.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Finally runs before this error leaves the method, so the connection is still
			' released and the insert id is still cleared.
			Throw ae
		Catch ex As Exception
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ae
		Finally
			' A failed insert leaves the object without an id, so saving it again inserts instead
			' of updating.
			If bInsere AndAlso ae IsNot Nothing Then obj._CodPCRVoluntario = Nothing
			If Not (bTransExterna) Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try

		If Not (ae Is Nothing) Then
			Throw ae
		End If

	End Sub

#End Region

#Region "Remove"

	''' <summary>
	''' Remove a BOPCRVoluntario no banco de dados.
	''' </summary>
	Public Shared Sub Remove(ByVal obj As BOPCRVoluntario, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ae As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		If (Trans Is Nothing) Then
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			End Try
		Else
			bTransExterna = True
			cn = Trans.Connection
		End If

		Try
			If Not (bTransExterna) Then
				Trans = cn.BeginTransaction()
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans

				With oCmd
					sb = New System.Text.StringBuilder
					sb.Append("DELETE FROM PCR_VOLUNTARIOS ")
					sb.Append("WHERE	COD_PCR_VOLUNTARIO = @COD_PCR_VOLUNTARIO ")

					' Nullable.Value throws an InvalidOperationException when the object has no
					' id; that is caught below and reported as a removal error.
					.Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", obj._CodPCRVoluntario.Value)

					.CommandText = sb.ToString

					' The number of rows affected is not checked and no stamp is compared, so
					' removing a row that is already gone completes without error.
					.ExecuteNonQuery()
				End With
			End Using

			If Not (bTransExterna) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqlex As SqlClient.SqlException
			' Only the error number held in SQL_POSSUI_DEPENDENCIAS gets the dependency message;
			' every other SQL error is reported as a general removal failure.
			If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
				ae = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), sqlex)
			Else
				ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), sqlex)
			End If
			If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			ae = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPCR_VOLUNTARIOSSingular")), ex)
			If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, there is no Finally block: the connection is released here, after any
		' rollback and before the stored error is thrown.
		If Not (bTransExterna) Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not (ae Is Nothing) Then
			Throw ae
		End If
	End Sub

#End Region

#Region "ParametrosSqlCommand"
	''' <summary>
	''' Empty or whitespace-only strings and nullables without a value are sent as NULL. Those
	''' parameters are created with an explicit SqlDbType, so their type does not have to be
	''' inferred from a DBNull value.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByVal oCmd As SqlCommand, ByVal obj As BOPCRVoluntario)
		With oCmd
			' The key is added only when present: the UPDATE uses it in its WHERE clause, and the
			' INSERT text never references it.
			If obj._CodPCRVoluntario.HasValue Then
				.Parameters.AddWithValue("@COD_PCR_VOLUNTARIO", obj._CodPCRVoluntario.Value)
			End If

			If obj._Ativo.HasValue Then
				.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
			Else
				.Parameters.Add("@ATIVO", SqlDbType.Bit)
				.Parameters("@ATIVO").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._CelularDDD)) Then
				.Parameters.AddWithValue("@CELULAR_DDD", obj._CelularDDD)
			Else
				.Parameters.Add("@CELULAR_DDD", SqlDbType.VarChar)
				.Parameters("@CELULAR_DDD").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._CelularNumero)) Then
				.Parameters.AddWithValue("@CELULAR_NUMERO", obj._CelularNumero)
			Else
				.Parameters.Add("@CELULAR_NUMERO", SqlDbType.VarChar)
				.Parameters("@CELULAR_NUMERO").Value = DBNull.Value
			End If

			If obj._DataNascimento.HasValue Then
				.Parameters.AddWithValue("@DATA_NASCIMENTO", obj._DataNascimento.Value)
			Else
				.Parameters.Add("@DATA_NASCIMENTO", SqlDbType.Date)
				.Parameters("@DATA_NASCIMENTO").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._Conselho)) Then
				.Parameters.AddWithValue("@CONSELHO", obj._Conselho)
			Else
				.Parameters.Add("@CONSELHO", SqlDbType.VarChar)
				.Parameters("@CONSELHO").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._Email)) Then
				.Parameters.AddWithValue("@EMAIL", obj._Email)
			Else
				.Parameters.Add("@EMAIL", SqlDbType.VarChar)
				.Parameters("@EMAIL").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._Nome)) Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If

			If Not (String.IsNullOrWhiteSpace(obj._NumeroConselho)) Then
				.Parameters.AddWithValue("@NUMERO_CONSELHO", obj._NumeroConselho)
			Else
				.Parameters.Add("@NUMERO_CONSELHO", SqlDbType.VarChar)
				.Parameters("@NUMERO_CONSELHO").Value = DBNull.Value
			End If

		End With
	End Sub
#End Region

End Class
End Namespace
