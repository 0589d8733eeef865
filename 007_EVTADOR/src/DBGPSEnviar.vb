' Reads, writes and deletes rows of the GPS_ENVIAR table in the GPS database, mapping each row's
' COD_GE, GPS_ID and DADOS to a BOGPSEnviar object. Each public method either opens its own
' connection through DBControl or borrows the connection of a transaction passed in as Trans, and
' releases the connection only when it opened it. The loaders build their query from SqlSelect,
' add conditions through MontaFiltros and copy rows with CarregaDR. Salva and Remove run inside a
' transaction they begin and commit themselves unless the caller supplied one, and failures
' surface as ApplicationException.
Option Explicit On
Imports System.Text
Imports System.Data.SqlClient

Public Class DBGPSEnviar

	Friend BOGPSEnviar As Object

	''' <summary>
	''' Fills obj from the row whose COD_GE equals Cod and returns True; when no row matches, obj is
	''' left untouched and False is returned. A query error is held in err so the connection can be
	''' released before it is thrown.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOGPSEnviar, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Con As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim err As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bExists As Boolean = False

		' Trans is late-bound, so any transaction object with a Connection property works; the
		' caller keeps ownership of that connection, and this method will not release it.
		If Trans Is Nothing Then
			Try
				Con = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As System.Exception
				Throw New ApplicationException("GPSEnviar: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Con = Trans.Connection
		End If

		Try
			sb = New StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_GE = @COD_GE ")

			Using Cmd As New SqlCommand(sb.ToString, Con)
				Cmd.Parameters.AddWithValue("@COD_GE", Cod)
				If Not Trans Is Nothing Then Cmd.Transaction = Trans
				oDR = Cmd.ExecuteReader
				If oDR.Read Then
					bExists = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As System.Exception
			' A failure can leave the reader open, so it goes to DBControl.FechaDataReader before
			' the connection is released.
			DBControl.FechaDataReader(oDR)
			err = New ApplicationException("Erro durante a carga do GPSEnviar. ", ex)
		End Try

		' Only a connection opened here is released; a borrowed one stays open for the caller's
		' transaction.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Con)
		End If

		If Not err Is Nothing Then
			Throw err
		End If

		Return bExists
	End Function

	''' <summary>
	''' Returns one new BOGPSEnviar per row that matches Filtro, or an empty array when nothing
	''' matches; an nMaxReg above zero caps the row count.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSEnviar, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSEnviar()
		Dim Con As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim err As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim ary As New ArrayList
		Dim obj As BOGPSEnviar

		If Trans Is Nothing Then
			Try
				Con = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As System.Exception
				Throw New ApplicationException("GPSEnviar: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Con = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)

				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' bWhere starts False because SqlSelect has no WHERE, so the first filter
				' MontaFiltros adds opens the clause.
				MontaFiltros(Filtro, sb, Cmd, bWhere)

				Cmd.CommandText = sb.ToString
				Cmd.Connection = Con

				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				oDR = Cmd.ExecuteReader
				Do While oDR.Read
					obj = New BOGPSEnviar
					CarregaDR(oDR, obj)
					ary.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As System.Exception
			DBControl.FechaDataReader(oDR)
			err = New ApplicationException("Erro durante a carga do array de GPSDado. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Con)
		End If

		If Not err Is Nothing Then
			Throw err
		End If

		Return CType(ary.ToArray(GetType(BOGPSEnviar)), BOGPSEnviar())
	End Function

	''' <summary>
	''' Runs the same filtered query as CarregaArray but returns the raw columns in a DataTable and
	''' does not map them to objects.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSEnviar, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim Con As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim err As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				Con = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As System.Exception
				Throw New ApplicationException("GPSEnviar: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Con = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)

				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, Cmd, bWhere)

				Cmd.CommandText = sb.ToString
				Cmd.Connection = Con

				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				Dim da As New SqlDataAdapter(Cmd)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch ex As System.Exception
			err = New ApplicationException("Erro durante a carga do data table de GPSEnviar. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Con)
		End If

		If Not err Is Nothing Then
			Throw err
		End If

		Return dt
	End Function

	''' <summary>
	''' Appends one condition, with its parameter, for each filled field of Filtro. bWhere records
	''' whether WHERE has been written, so the first condition gets WHERE and later ones AND, and it
	''' is ByRef so the caller sees the final state. A Nothing filter adds no condition, and all
	''' rows are returned.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGPSEnviar,
									  ByRef sb As StringBuilder,
									  ByRef oCmd As SqlCommand,
									  ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Filtro.CodGE.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GE = @CodGE ")
				oCmd.Parameters.AddWithValue("@CodGE", Filtro.CodGE.Value)
			End If

			If Filtro.CodGEI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' CodGEI and CodGEF form an inclusive range; they are ANDed with CodGE, so setting
				' all three narrows the result further.
				sb.Append("	P.COD_GE >= @CodGEI ")
				oCmd.Parameters.AddWithValue("@CodGEI", Filtro.CodGEI.Value)
			End If

			If Filtro.CodGEF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_GE <= @CodGEF ")
				oCmd.Parameters.AddWithValue("@CodGEF", Filtro.CodGEF.Value)
			End If

			' In VB a Nothing string equals String.Empty, so a GpsId left as Nothing also skips
			' this filter. LIKE uses the caller's value as given, so without wildcards it matches
			' like equality.
			If Filtro.GpsId <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.GPS_ID LIKE @GpsId ")
				oCmd.Parameters.AddWithValue("@GpsId", Filtro.GpsId)
			End If

			If Filtro.Dados <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DADOS LIKE @Dados ")
				oCmd.Parameters.AddWithValue("@Dados", Filtro.Dados)
			End If

			If Not String.IsNullOrEmpty(Filtro.ListaGPSID) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' For example, "'A1', B2" splits into "'A1'" and " B2", is trimmed to A1 and B2,
				' and becomes "P.GPS_ID IN ( @ListaGPSID0, @ListaGPSID1 )", with each value bound
				' as a parameter rather than put in the SQL text.
				Dim aIds As String() = Filtro.ListaGPSID.Split(","c)
				Dim aParams As New List(Of String)
				For nIdx As Integer = 0 To aIds.Length - 1
					Dim sParam As String = "@ListaGPSID" & nIdx.ToString
					aParams.Add(sParam)
					oCmd.Parameters.AddWithValue(sParam, aIds(nIdx).Trim.Trim("'"c))
				Next
				sb.AppendFormat("	P.GPS_ID IN ( {0} ) ", String.Join(", ", aParams))
			End If

		End If
	End Sub

	''' <summary>
	''' Builds the base query with alias P, which MontaFiltros relies on. Its single "SELECT" is
	''' what the TOP replacement targets.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder

		sb.Append("SELECT	COD_GE ")
		sb.Append("	,GPS_ID ")
		sb.Append("	,DADOS ")
		sb.Append("FROM	GPS_ENVIAR P ")


		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the reader's current row without advancing it. A DBNull code becomes Nothing and
	''' DBNull text becomes an empty string, so callers never see DBNull.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOGPSEnviar)
		If Not oDR.Item("COD_GE") Is DBNull.Value Then
			obj._CodGE = oDR.Item("COD_GE")
		Else
			obj._CodGE = Nothing
		End If

		If Not oDR.Item("GPS_ID") Is DBNull.Value Then
			obj._GpsId = oDR.Item("GPS_ID").ToString
		Else
			obj._GpsId = String.Empty
		End If

		If Not oDR.Item("DADOS") Is DBNull.Value Then
			obj._Dados = oDR.Item("DADOS").ToString
		Else
			obj._Dados = String.Empty
		End If
	End Sub

	''' <summary>
	''' Inserts when obj._CodGE has no value and otherwise updates the row with that key; after an
	''' insert the new identity is stored back in obj._CodGE.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOGPSEnviar, Optional ByVal Trans As Object = Nothing)
		Dim Con As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim err As ApplicationException = Nothing
		Dim bTransExt As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bTransExt = False
			Try
				Con = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As System.Exception
				Throw New ApplicationException("GPSEnviar: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bTransExt = True
			Con = Trans.Connection
		End If

		Try
			' Beginning a transaction when none was given keeps the write and the later identity
			' read on one connection, and they commit or roll back together.
			If Not bTransExt Then Trans = Con.BeginTransaction

			Using Cmd As New SqlCommand
				Cmd.Connection = Con
				Cmd.Transaction = Trans

				sb = New StringBuilder


				With Cmd
					If Not obj._CodGE.HasValue Then
						bInsert = True
						sb.Append("INSERT INTO GPS_ENVIAR( ")
						sb.Append("	GPS_ID ")
						sb.Append(" ,DADOS ")
						sb.Append(") VALUES ( ")
						sb.Append("	@GPS_ID ")
						sb.Append("	,@DADOS ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE GPS_ENVIAR SET ")
						sb.Append("	GPS_ID = @GPS_ID ")
						sb.Append("	,DADOS = @DADOS ")
						sb.Append("WHERE	COD_GE = @COD_GE ")

						.Parameters.AddWithValue("@COD_GE", obj.CodGE.Value)
					End If

					' An empty or Nothing GpsId is stored as NULL through a VarChar parameter set
					' to DBNull; DADOS below follows the same rule.
					If obj._GpsId <> String.Empty Then
						.Parameters.AddWithValue("@GPS_ID", obj._GpsId)
					Else
						.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
						.Parameters("@GPS_ID").Value = DBNull.Value
					End If

					If Not String.IsNullOrEmpty(obj._Dados) Then
						.Parameters.AddWithValue("@DADOS", obj._Dados)
					Else
						.Parameters.Add("@DADOS", SqlDbType.VarChar)
						.Parameters("@DADOS").Value = DBNull.Value
					End If

					.CommandText = sb.ToString

					' Zero affected rows means no row had this COD_GE, which the message puts down
					' to another user's change. Only a transaction begun here is rolled back, and
					' Exit Try skips the identity read and the commit.
					If .ExecuteNonQuery = 0 Then
						err = New ApplicationException("Este GPSEnviar foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bTransExt Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				If bInsert Then
					Cmd.Parameters.Clear()
					' @@IDENTITY returns the last identity generated in this session, so it runs
					' on the same connection and transaction straight after the INSERT.
					Cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodGE = CInt(Cmd.ExecuteScalar)
				End If
			End Using

			If Not bTransExt Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			err = New ApplicationException("Erro durante a gravação do gpsenviar. ", ex)
			If Not bTransExt AndAlso Trans IsNot Nothing Then
				' A transaction whose Connection is Nothing has already finished, so rollback is
				' attempted only while it is still attached.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw err
		Catch ex As System.Exception
			err = New ApplicationException("Erro durante a gravação do gpsenviar. ", ex)
			If Not bTransExt AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw err
		Finally
			' After a failed insert the key is cleared, so obj still counts as new and a retry
			' inserts rather than updates a row that was rolled back.
			If bInsert AndAlso err IsNot Nothing Then obj._CodGE = Nothing
			' The Finally block releases a connection opened here even when an exception is being
			' rethrown.
			If Not bTransExt Then DBControl.ReleaseDBConnection(Con)
		End Try

		If Not err Is Nothing Then
			Throw err
		End If
	End Sub

	''' <summary>
	''' Deletes the row keyed by obj._CodGE. A missing key makes .Value throw, and that is wrapped
	''' like other errors; zero deleted rows does not count as an error, unlike in Salva.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOGPSEnviar, Optional ByVal Trans As Object = Nothing)
		Dim Con As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim err As ApplicationException = Nothing
		Dim bTransExt As Boolean

		If Trans Is Nothing Then
			bTransExt = False
			Try
				Con = DBControl.GetDBConnection(eDatabases.GPS)
			Catch ex As System.Exception
				Throw New ApplicationException("GPSEnviar: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bTransExt = True
			Con = Trans.Connection
		End If

		Try
			If Not bTransExt Then Trans = Con.BeginTransaction

			Using Cmd As New SqlCommand
				Cmd.Connection = Con
				Cmd.Transaction = Trans

				With Cmd
					sb = New StringBuilder
					sb.Append("DELETE FROM GPS_ENVIAR ")
					sb.Append("WHERE	COD_GE = @COD_GE ")

					.Parameters.AddWithValue("@COD_GE", obj._CodGE.Value)

					.CommandText = sb.ToString

					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransExt Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' A server error number equal to SQL_POSSUI_DEPENDENCIAS gets a message saying other
			' objects depend on this row; any other SQL error gets the generic message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				err = New ApplicationException("Este gpsenviar não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				err = New ApplicationException("Erro durante a remoção do gpsenviar. ", ex)
			End If
			If Not bTransExt AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As System.Exception
			err = New ApplicationException("Erro durante a remoção do gpsenviar. ", ex)
			If Not bTransExt AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' The catches here only record err, so this release runs on every path before the error is
		' thrown.
		If Not bTransExt Then DBControl.ReleaseDBConnection(Con)

		If Not err Is Nothing Then
			Throw err
		End If
	End Sub

End Class
