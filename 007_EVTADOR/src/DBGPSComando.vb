' Reads and writes rows of the GPS_COMANDO table for BOGPSComando objects over ADO.NET. Each
' public method either opens its own connection from DBControl and releases it at the end, or
' borrows the connection of a transaction passed in Trans and leaves that transaction for the
' caller to commit or roll back. All queries share one column list from SqlSelect. The list
' readers add a WHERE clause built from a FiltroGPSComando by MontaFiltros, and each row is copied
' into an object by CarregaDR. Salva inserts or updates depending on whether the object already
' has a key, and Remove deletes by key; both wrap their statement in a transaction of their own
' when none is given.
Imports System.Text
Imports System.Data.SqlClient
Imports SAPHPBO

Public Class DBGPSComando

	Friend BOGPSComando As Object

	#Region "Métodos Públicos"

	''' <summary>
	''' Loads the row whose COD_GC equals Cod into obj and returns True; returns False and leaves
	''' obj untouched when no row matches. Only the first row read is used. Trans is late-bound, so
	''' its Connection is resolved at run time, and Cmd.Transaction must be set whenever a
	''' transaction is active on that connection.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOGPSComando, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Cn As SqlClient.SqlConnection = Nothing

		Dim SQL As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bOK As Boolean = False

		' Without a transaction, a connection is taken here and must be released below; with one,
		' its connection is reused and stays open for the caller.
		If Trans Is Nothing Then
			Try
				Cn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch eX2 As Exception
				Throw New ApplicationException("GPSComando: Erro durante a conexão com o banco de dados. ", eX2)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			SQL = New StringBuilder
			SQL.Append(SqlSelect)
			' SqlSelect ends with the alias P and a trailing space, so the clause can be appended
			' directly.
			SQL.Append("WHERE  COD_GC = @COD_GC ")

			Using Cmd As New SqlClient.SqlCommand(SQL.ToString(), Cn)
				Cmd.Parameters.AddWithValue("@COD_GC", Cod)

				If Not Trans Is Nothing Then Cmd.Transaction = Trans
				DR = Cmd.ExecuteReader

				If DR.Read Then
					bOK = True
					CarregaDR(DR, obj)
				End If

				' Fecha o DataReader.
				DR.Close()
			End Using
		Catch eErro As Exception
			' The reader may still be open when the failure came from Read or CarregaDR. The error
			' is stored rather than thrown so the connection release below still runs.
			DBControl.FechaDataReader(DR)
			ex = New ApplicationException("Erro durante a carga do GPSComando. ", eErro)
		End Try

		' Release comes before the rethrow so an owned connection is returned even on failure; a
		' borrowed one is left alone.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
		If Not ex Is Nothing Then Throw ex

		Return bOK
	End Function

	''' <summary>
	''' Returns each matching row as a new BOGPSComando, in reader order, or an empty array when
	''' nothing matches. A positive nMaxReg caps the count; zero or a negative value means no cap.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSComando, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSComando()
		Dim Cn As SqlClient.SqlConnection = Nothing

		Dim SQL As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim ArrayList As New ArrayList
		Dim obj As BOGPSComando

		If Trans Is Nothing Then
			Try
				Cn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch eX2 As Exception
				Throw New ApplicationException("GPSComando: Erro durante a conexão com o banco de dados. ", eX2)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlClient.SqlCommand
				SQL = New StringBuilder
				SQL.Append(SqlSelect)
				' Replace acts on every "SELECT" in the builder, which at this point holds only
				' the SqlSelect text, so it touches just the leading keyword. For example, nMaxReg
				' 50 gives "SELECT TOP 50" followed by the column list.
				If nMaxReg > 0 Then SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				' bWhere starts False, so the first filter present opens the WHERE clause and each
				' later one is joined with AND.
				MontaFiltros(Filtro, SQL, Cmd, bWhere)

				Cmd.CommandText = SQL.ToString()
				Cmd.Connection = Cn
				If Not Trans Is Nothing Then Cmd.Transaction = Trans
				DR = Cmd.ExecuteReader
				Do While DR.Read
					obj = New BOGPSComando
					CarregaDR(DR, obj)
					ArrayList.Add(obj)
				Loop

				' Fecha o DataReader.
				DR.Close()
				DR = Nothing
			End Using
		Catch eErro As Exception
			DBControl.FechaDataReader(DR)
			ex = New ApplicationException("Erro durante a carga do array de GPSComando. ", eErro)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
		If Not ex Is Nothing Then Throw ex

		'Converte o ArrayList num Array de BOGPSComando
		Return CType(ArrayList.ToArray(GetType(BOGPSComando)), BOGPSComando())
	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but returns the raw rows in a DataTable whose columns
	''' follow the SqlSelect list, without CarregaDR's null replacements.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSComando, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim Cn As SqlClient.SqlConnection = Nothing

		Dim SQL As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim DT As New DataTable
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				Cn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch eX2 As Exception
				Throw New ApplicationException("GPSComando: Erro durante a conexão com o banco de dados. ", eX2)
			End Try
		Else
			Cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlClient.SqlCommand
				SQL = New StringBuilder
				SQL.Append(SqlSelect)
				If nMaxReg > 0 Then SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, SQL, Cmd, bWhere)

				Cmd.CommandText = SQL.ToString()
				Cmd.Connection = Cn
				If Not Trans Is Nothing Then Cmd.Transaction = Trans

				Dim DA As SqlClient.SqlDataAdapter
				DA = New SqlClient.SqlDataAdapter(Cmd)
				' Fill opens and closes the connection only if it is closed; a connection that is
				' already open, as with a transaction, is left open.
				DA.Fill(DT)
				DA.Dispose()

			End Using
		Catch eErro As Exception
			ex = New ApplicationException("Erro durante a carga do data table de GPSComando. ", eErro)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
		If Not ex Is Nothing Then Throw ex

		Return DT
	End Function

	#End Region

	#Region "Métodos Protegidos"

	''' <summary>
	''' Appends one condition per filled field of Filtro, each bound to its own parameter on oCmd,
	''' so the same command must later run the text in sb. Nullable fields count as filled when
	''' HasValue is true, and string fields when they are not empty; VB treats Nothing as equal to
	''' String.Empty. A Nothing filter adds nothing, so every row is returned.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGPSComando, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro Is Nothing Then Return

		If Filtro.CodGC.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.COD_GC = @CodGC ")
			oCmd.Parameters.AddWithValue("@CodGC", Filtro.CodGC.Value)
		End If


		If Filtro.CodGCI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' CodGCI and CodGCF are inclusive bounds and may combine with CodGC. For example,
			' CodGCI 10 and CodGCF 20 yield P.COD_GC >= @CodGCI AND P.COD_GC <= @CodGCF.
			sb.Append(vbTab + "P.COD_GC >= @CodGCI ")
			oCmd.Parameters.AddWithValue("@CodGCI", Filtro.CodGCI.Value)
		End If

		If Filtro.CodGCF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.COD_GC <= @CodGCF ")
			oCmd.Parameters.AddWithValue("@CodGCF", Filtro.CodGCF.Value)
		End If

		If Filtro.Comando <> String.Empty Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' The text goes to LIKE unchanged, so the caller supplies any % or _ wildcards;
			' without them it matches as an equality.
			sb.Append(vbTab + "P.COMANDO LIKE @Comando ")
			oCmd.Parameters.AddWithValue("@Comando", Filtro.Comando)
		End If

		If Filtro.Horario.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.HORARIO = @Horario ")
			oCmd.Parameters.AddWithValue("@Horario", Filtro.Horario.Value)
		End If

		If Filtro.HorarioI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.HORARIO >= @HorarioI ")
			oCmd.Parameters.AddWithValue("@HorarioI", Filtro.HorarioI.Value)
		End If

		If Filtro.HorarioF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.HORARIO <= @HorarioF ")
			oCmd.Parameters.AddWithValue("@HorarioF", Filtro.HorarioF.Value)
		End If

		If Filtro.GpsId <> String.Empty Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.GPS_ID LIKE @GpsId ")
			oCmd.Parameters.AddWithValue("@GpsId", Filtro.GpsId)
		End If

		If Filtro.Resposta <> String.Empty Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append(vbTab + "P.RESPOSTA LIKE @Resposta ")
			oCmd.Parameters.AddWithValue("@Resposta", Filtro.Resposta)
		End If

		If Not String.IsNullOrEmpty(Filtro.ListaGPSID) Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If

			' The comma list becomes one parameter per item, with spaces and single quotes trimmed
			' from each. For example, "'A1', B2" yields @ListaGPSID0 = A1 and @ListaGPSID1 = B2,
			' and the clause P.GPS_ID IN ( @ListaGPSID0, @ListaGPSID1 ).
			Dim aGpsIds As String() = Filtro.ListaGPSID.Split(","c)
			Dim sbParams As New StringBuilder
			For nIdx As Integer = 0 To aGpsIds.Length - 1
				If nIdx > 0 Then sbParams.Append(", ")
				sbParams.Append("@ListaGPSID" & nIdx.ToString())
				oCmd.Parameters.AddWithValue("@ListaGPSID" & nIdx.ToString(), aGpsIds(nIdx).Trim().Trim("'"c))
			Next

			sb.AppendFormat(vbTab + "P.GPS_ID IN ( {0} ) ", sbParams.ToString())
		End If
	End Sub

	''' <summary>
	''' Column list shared by every reader. The alias P is what MontaFiltros' conditions refer to,
	''' and CarregaDR and CarregaDT depend on these column names.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim Str As New StringBuilder

		Str.Append("SELECT" + vbTab + "COD_GC ")
		Str.Append(vbTab + ",GPS_ID ")
		Str.Append(vbTab + ",COMANDO ")
		Str.Append(vbTab + ",HORARIO ")
		Str.Append(vbTab + ",RESPOSTA ")
		Str.Append("FROM" + vbTab + "GPS_COMANDO P ")

		Return Str.ToString()
	End Function

	''' <summary>
	''' Copies the current reader row into obj's fields. Database nulls become an empty key,
	''' String.Empty or DateTime.MinValue, so callers never see DBNull.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOGPSComando)
		If Not oDR("COD_GC") Is DBNull.Value Then
			obj._CodGC = DirectCast(oDR("COD_GC"), Integer?)
		Else
			obj._CodGC = New Nullable(Of Integer)
		End If


		If Not oDR("COMANDO") Is DBNull.Value Then
			obj._Comando = oDR("COMANDO").ToString()
		Else
			obj._Comando = String.Empty
		End If

		If Not oDR("HORARIO") Is DBNull.Value Then
			obj._Horario = CDate(oDR("HORARIO"))
		Else
			obj._Horario = DateTime.MinValue
		End If

		If Not oDR("GPS_ID") Is DBNull.Value Then
			obj._GpsId = oDR("GPS_ID").ToString()
		Else
			obj._GpsId = String.Empty
		End If

		If Not oDR("RESPOSTA") Is DBNull.Value Then
			obj._Resposta = oDR("RESPOSTA").ToString()
		Else
			obj._Resposta = String.Empty
		End If
	End Sub

	#End Region

	#Region "Métodos de Manutenção"

	''' <summary>
	''' Inserts when obj has no key and updates by COD_GC otherwise. An owned transaction is
	''' committed here; with an external one, nothing is committed or rolled back and the caller
	''' decides.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOGPSComando, Optional ByVal Trans As Object = Nothing)
		Dim bNew As Boolean
		Dim Cn As SqlClient.SqlConnection = Nothing

		Dim SQL As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				Cn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch eX2 As Exception
				Throw New ApplicationException("GPSComando: Erro durante a conexão com o banco de dados. ", eX2)
			End Try
		Else
			bExternalTrans = True
			Cn = Trans.Connection
		End If

		Try
			If Not bExternalTrans Then Trans = Cn.BeginTransaction

			Using Cmd As New SqlClient.SqlCommand
				Cmd.Connection = Cn
				Cmd.Transaction = Trans
				SQL = New StringBuilder
				With Cmd
					' A key-less object marks an insert. COD_GC is left out of the column list
					' because its value is read back after the insert.
					If Not obj._CodGC.HasValue Then
						bNew = True
						SQL.Append("INSERT INTO GPS_COMANDO( ")
						SQL.Append(vbTab + "COMANDO ")
						SQL.Append(" ,GPS_ID ")
						SQL.Append(vbTab + ",HORARIO ")
						SQL.Append(" ,RESPOSTA ")
						SQL.Append(") VALUES ( ")
						SQL.Append(vbTab + "@COMANDO ")
						SQL.Append(" ,@GPS_ID ")
						SQL.Append(vbTab + ",@HORARIO ")
						SQL.Append(" ,@RESPOSTA ")
						SQL.Append(") ")

					Else
						SQL.Append("UPDATE GPS_COMANDO SET ")
						SQL.Append(vbTab + "COMANDO = @COMANDO ")
						SQL.Append(" ,GPS_ID = @GPS_ID ")
						SQL.Append(vbTab + ",HORARIO = @HORARIO ")
						SQL.Append(" ,RESPOSTA = @RESPOSTA ")
						SQL.Append("WHERE" + vbTab + "COD_GC = @COD_GC ")
						.Parameters.AddWithValue("@COD_GC", obj.CodGC.Value)
					End If

					' Empty strings are stored as NULL, matching CarregaDR, which turns NULL back
					' into String.Empty, so a value round-trips.
					If Not String.IsNullOrEmpty(obj._Comando) Then
						.Parameters.AddWithValue("@COMANDO", obj._Comando)
					Else
						.Parameters.Add("@COMANDO", SqlDbType.VarChar)
						.Parameters("@COMANDO").Value = DBNull.Value
					End If

					If obj._GpsId <> String.Empty Then
						.Parameters.AddWithValue("@GPS_ID", obj._GpsId)
					Else
						.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
						.Parameters("@GPS_ID").Value = DBNull.Value
					End If

					.Parameters.AddWithValue("@HORARIO", obj._Horario)

					If Not String.IsNullOrEmpty(obj._Resposta) Then
						.Parameters.AddWithValue("@RESPOSTA", obj._Resposta)
					Else
						.Parameters.Add("@RESPOSTA", SqlDbType.VarChar)
						.Parameters("@RESPOSTA").Value = DBNull.Value
					End If

					.CommandText = SQL.ToString()

					' Zero affected rows means the UPDATE found no row with that key. The owned
					' transaction is undone, and the jump still runs the Finally block, releasing
					' the connection before the stored error is thrown at FimTrans.
					If .ExecuteNonQuery() = 0 Then
						ex = New ApplicationException("Este GPSComando foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bExternalTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						GoTo FimTrans
					End If
				End With

				If bNew Then
					Cmd.Parameters.Clear()
					' Runs on the same connection and transaction as the INSERT, so @@IDENTITY
					' reads the identity value that statement generated.
					Cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodGC = CInt(Cmd.ExecuteScalar())
				End If
			End Using

			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch SqlEx As SqlClient.SqlException
			ex = New ApplicationException("Erro durante a gravação do GPSComando. ", SqlEx)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				' A transaction whose connection has already gone reports Connection as Nothing,
				' and Rollback would throw there, so it is only disposed.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			' atira a exceção pra cima
			Throw ex

		Catch eErro As Exception
			ex = New ApplicationException("Erro durante a gravação do GPSComando. ", eErro)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			' If a new object's save failed after the key was read back, the key is cleared so the
			' next Salva tries an insert again.
			If bNew AndAlso ex IsNot Nothing Then obj._CodGC = Nothing
			If bExternalTrans = False Then
				DBControl.ReleaseDBConnection(Cn)
			End If
		End Try

'''' EXIT POINT
FimTrans:

		If Not ex Is Nothing Then Throw ex
	End Sub

	''' <summary>
	''' Deletes the row with obj's key, inside an owned transaction when Trans is Nothing. obj's key
	''' must have a value. The object itself is not changed.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOGPSComando, Optional ByVal Trans As Object = Nothing)
		Dim Cn As SqlClient.SqlConnection = Nothing

		Dim SQL As StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				Cn = DBControl.GetDBConnection(eDatabases.GPS)
			Catch eX2 As Exception
				Throw New ApplicationException("GPSComando: Erro durante a conexão com o banco de dados. ", eX2)
			End Try
		Else
			bExternalTrans = True
			Cn = Trans.Connection
		End If

		Try
			If bExternalTrans = False Then Trans = Cn.BeginTransaction
			Using Cmd As New SqlClient.SqlCommand
				Cmd.Connection = Cn
				Cmd.Transaction = Trans
				With Cmd
					SQL = New StringBuilder
					SQL.Append("DELETE FROM GPS_COMANDO ")
					SQL.Append("WHERE" + vbTab + "COD_GC = @COD_GC ")

					.Parameters.AddWithValue("@COD_GC", obj._CodGC.Value)

					.CommandText = SQL.ToString()
					.ExecuteNonQuery()
				End With
			End Using
			If bExternalTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch SqlEx As SqlClient.SqlException
			' A dependency error number gets its own message so callers can tell the row is still
			' referenced.
			If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
				ex = New ApplicationException("Este GPSComando não pode ser removido porque outros objetos dependem dele.", SqlEx)
			Else
				ex = New ApplicationException("Erro durante a remoção do GPSComando. ", SqlEx)
			End If
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch eErro As Exception
			ex = New ApplicationException("Erro durante a remoção do GPSComando. ", eErro)
			If bExternalTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' The catches store errors rather than throw them, so the owned connection is released
		' before the rethrow.
		If bExternalTrans = False Then DBControl.ReleaseDBConnection(Cn)
		If Not ex Is Nothing Then Throw ex
	End Sub

	#End Region

End Class
