' Reads and writes rows of the SOS_FILAS_HISTORICO table, each mapped to a BOSOSFilaHistorico.
' Queries start from the column list in SqlSelect, take conditions from MontaFiltros or a fixed
' key clause, and copy each result row into an object through CarregaDR. Every public method
' accepts an optional transaction: when one is passed its connection is reused and left open,
' otherwise the method opens a connection itself, and Salva and Remove also start and finish their
' own transaction. Failures are wrapped in ApplicationException.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Namespace SOSGestao

	Public Class DBSOSFilaHistorico

		''' <summary>
		''' Loads the row whose key is CodSOSFilaHistorico into obj, which must already exist
		''' because its CurrentDB picks the database when no transaction is given. Returns True when
		''' a row was found; with no match obj is left untouched and False is returned.
		''' </summary>
		Public Shared Function Carrega(ByRef obj As BOSOSFilaHistorico, ByVal CodSOSFilaHistorico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Dim oConn As SqlConnection = Nothing
			Dim osbSql As StringBuilder
			Dim oEx As ApplicationException = Nothing
			Dim oDR As SqlDataReader = Nothing
			Dim bRet As Boolean = False

			If Trans Is Nothing Then
				Try
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					Throw New ApplicationException("SOSFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				' Trans is typed Object, so Connection is resolved at run time; callers are
				' expected to pass a SqlTransaction, since the command later casts it to one.
				oConn = CType(Trans.Connection, SqlConnection)
			End If

			Try

				osbSql = New StringBuilder
				osbSql.Append(SqlSelect)
				osbSql.Append("WHERE  P.COD_SOS_FILA_HISTORICO = @COD_SOS_FILA_HISTORICO ")

				Using oCmd As New SqlCommand(osbSql.ToString, oConn)
					oCmd.Parameters.AddWithValue("@COD_SOS_FILA_HISTORICO", CodSOSFilaHistorico)

					' A command on a connection with a pending transaction must be enlisted in it,
					' otherwise ADO.NET refuses to execute it.
					If Not (Trans Is Nothing) Then
						oCmd.Transaction = CType(Trans, SqlTransaction)
					End If

					oDR = oCmd.ExecuteReader
					If oDR.Read Then
						bRet = True
						CarregaDR(oDR, obj)
					End If
					oDR.Close()
				End Using

			Catch ex As Exception
				DBControl.FechaDataReader(oDR)
				' The error is held rather than thrown so that a connection opened here is
				' released first and the exception raised afterwards.
				oEx = New ApplicationException("Erro durante a carga do SOSFilaHistorico. ", ex)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(oConn)
			End If

			If Not (oEx Is Nothing) Then
				Throw oEx
			End If
			Return bRet
		End Function

		''' <summary>
		''' Returns the rows matching Filtro, at most nMaxReg when it is positive, in the order the
		''' database returns them; no matches give an empty array. Without a transaction it uses the
		''' TEL database rather than any CurrentDB value.
		''' </summary>
		Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSFilaHistorico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSOSFilaHistorico()
			Dim oConn As SqlConnection = Nothing
			Dim osbSql As StringBuilder
			Dim oEx As ApplicationException = Nothing
			Dim oDR As SqlDataReader = Nothing
			Dim bWhere As Boolean = False
			Dim oColArray As New ArrayList
			Dim obj As BOSOSFilaHistorico

			If Trans Is Nothing Then
				Try
					oConn = DBControl.GetDBConnection(eDatabases.TEL)
				Catch ex As Exception
					Throw New ApplicationException("SOSFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				oConn = CType(Trans.Connection, SqlConnection)
			End If

			Try

				Using oCmd As New SqlCommand
					osbSql = New StringBuilder
					osbSql.Append(SqlSelect)
					' Replace changes every SELECT in the builder, which at this point holds only
					' the column list, so for nMaxReg = 50 the text begins "SELECT TOP 50" before
					' any filter is added.
					If nMaxReg > 0 Then
						osbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
					End If
					' Conditions go after the FROM clause; bWhere starts False so the first
					' condition opens the WHERE.
					MontaFiltros(Filtro, osbSql, oCmd, bWhere)
					oCmd.CommandText = osbSql.ToString
					oCmd.Connection = oConn
					If Not (Trans Is Nothing) Then
						oCmd.Transaction = CType(Trans, SqlTransaction)
					End If

					oDR = oCmd.ExecuteReader
					Do While oDR.Read
						obj = New BOSOSFilaHistorico
						CarregaDR(oDR, obj)
						oColArray.Add(obj)
					Loop
					oDR.Close()
					oDR = Nothing
				End Using
			Catch ex As Exception
				' Any error from closing the reader is discarded so the original failure is the
				' one reported.
				Try
					If Not (oDR Is Nothing) Then
						oDR.Close()
						oDR = Nothing
					End If
				Catch
				End Try
				oEx = New ApplicationException("Erro durante a carga do array de SOSFilaHistorico. ", ex)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(oConn)
			End If
			If Not (oEx Is Nothing) Then
				Throw oEx
			End If
			Return CType(oColArray.ToArray(GetType(BOSOSFilaHistorico)), BOSOSFilaHistorico())
		End Function


		''' <summary>
		''' Returns the latest DATAHORA among rows matching Filtro, or Nothing when none match.
		''' </summary>
		Public Shared Function HorarioMaisRecente(ByVal Filtro As FiltroSOSFilaHistorico, Optional ByVal Trans As Object = Nothing) As Date?

			Dim oConn As SqlConnection = Nothing
			Dim osbSql As StringBuilder
			Dim oEx As ApplicationException = Nothing
			Dim oDR As SqlDataReader = Nothing
			Dim bWhere As Boolean = False
			Dim DtMaisRecente As Date? = Nothing

			If Trans Is Nothing Then
				Try
					oConn = DBControl.GetDBConnection(eDatabases.TEL)
				Catch ex As Exception
					Throw New ApplicationException("SOSFilaHistorico: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				oConn = CType(Trans.Connection, SqlConnection)
			End If

			Try

				Using oCmd As New SqlCommand
					osbSql = New StringBuilder
					osbSql.Append("SELECT MAX(P.DATAHORA) ")
					osbSql.Append("FROM SOS_FILAS_HISTORICO P ")
					MontaFiltros(Filtro, osbSql, oCmd, bWhere)
					oCmd.CommandText = osbSql.ToString
					oCmd.Connection = oConn
					If Not (Trans Is Nothing) Then
						oCmd.Transaction = CType(Trans, SqlTransaction)
					End If

					oDR = oCmd.ExecuteReader
					' MAX over no rows still yields one row holding NULL, so the DBNull test, not
					' Read, detects an empty match.
					If oDR.Read Then
						If oDR(0) IsNot DBNull.Value Then
							DtMaisRecente = CType(oDR(0), Date?)
						End If
					End If
					oDR.Close()
					oDR = Nothing
				End Using
			Catch ex As Exception
				Try
					If Not (oDR Is Nothing) Then
						oDR.Close()
						oDR = Nothing
					End If
				Catch
				End Try
				oEx = New ApplicationException("Erro durante a carga em SOSFilaHistorico. ", ex)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(oConn)
			End If
			If Not (oEx Is Nothing) Then
				Throw oEx
			End If
			Return DtMaisRecente
		End Function


		Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSFilaHistorico, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
			If Not (Filtro Is Nothing) Then
				If Filtro.CodSosFilaHistorico IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.COD_SOS_FILA_HISTORICO = @CodSosFilaHistorico ")
					oCmd.Parameters.AddWithValue("@CodSosFilaHistorico", Filtro.CodSosFilaHistorico.Value)
				End If
				If Filtro.Fila IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.FILA = @Fila ")
					oCmd.Parameters.AddWithValue("@Fila", Filtro.Fila.Value)
				End If
				If Filtro.Intervalo IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.INTERVALO = @Intervalo ")
					oCmd.Parameters.AddWithValue("@Intervalo", Filtro.Intervalo.Value)
				End If
				If Filtro.Datahora IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.DATAHORA = @Datahora ")
					oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
				End If
				If Filtro.DatahoraI IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' DatahoraI and DatahoraF are inclusive bounds usable alone or together, while
					' Datahora demands an exact match.
					sb.Append("	P.DATAHORA >= @DatahoraI ")
					oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
				End If
				If Filtro.DatahoraF IsNot Nothing Then
					If Not (bWhere) Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.DATAHORA <= @DatahoraF ")
					oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
				End If
			End If
		End Sub

		''' <summary>
		''' Returns the column list and FROM clause with no WHERE so callers can append their own;
		''' the filter conditions rely on the alias P.
		''' </summary>
		Protected Shared Function SqlSelect() As String
			Dim osbSql As New StringBuilder
			osbSql.Append("SELECT	COD_SOS_FILA_HISTORICO ")
			osbSql.Append("	,FILA ")
			osbSql.Append("	,INTERVALO ")
			osbSql.Append("	,DATAHORA ")
			osbSql.Append("	,MEDIA ")
			osbSql.Append("FROM	SOS_FILAS_HISTORICO P ")
			Return osbSql.ToString
		End Function

		''' <summary>
		''' Copies the five columns of the row the reader is positioned on into obj's fields,
		''' turning DBNull into Nothing.
		''' </summary>
		Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSFilaHistorico)
			If Not (oDR("COD_SOS_FILA_HISTORICO") Is DBNull.Value) Then
				obj._CodSosFilaHistorico = CType(oDR("COD_SOS_FILA_HISTORICO"), Integer?)
			Else
				obj._CodSosFilaHistorico = Nothing
			End If
			If Not (oDR("FILA") Is DBNull.Value) Then
				obj._Fila = CType(oDR("FILA"), Integer?)
			Else
				obj._Fila = Nothing
			End If
			If Not (oDR("INTERVALO") Is DBNull.Value) Then
				obj._Intervalo = CType(oDR("INTERVALO"), Integer?)
			Else
				obj._Intervalo = Nothing
			End If
			If Not (oDR("DATAHORA") Is DBNull.Value) Then
				obj._Datahora = CType(oDR("DATAHORA"), Date?)
			Else
				obj._Datahora = Nothing
			End If
			If Not (oDR("MEDIA") Is DBNull.Value) Then
				obj._Media = CType(oDR("MEDIA"), Decimal?)
			Else
				obj._Media = Nothing
			End If
		End Sub

		''' <summary>
		''' Inserts obj when its key has no value and otherwise updates the row with that key,
		''' storing the generated key back in obj after an insert. Without a transaction it connects
		''' through obj.CurrentDB and works inside its own transaction, committing on success; a
		''' passed transaction is neither committed nor rolled back here.
		''' </summary>
		Public Shared Sub Salva(ByRef obj As BOSOSFilaHistorico, Optional ByVal Trans As Object = Nothing)
			Dim oConn As SqlConnection = Nothing
			Dim sbSql As StringBuilder
			Dim oEx As ApplicationException = Nothing
			Dim bExternalTrans As Boolean
			If Trans Is Nothing Then
				bExternalTrans = False
				Try
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOSFilasHistoricoSingular")), ex)
				End Try
			Else
				bExternalTrans = True
				oConn = CType(Trans.Connection, SqlConnection)
			End If

			' Remembered before saving so a failed insert can clear a key assigned during this
			' call.
			Dim bInsere As Boolean = Not obj._CodSosFilaHistorico.HasValue
			Try
				If Not (bExternalTrans) Then
					Trans = oConn.BeginTransaction
				End If

				Using oCmd As New SqlCommand
					oCmd.Connection = oConn
					oCmd.Transaction = CType(Trans, SqlTransaction)
					sbSql = New StringBuilder
					With oCmd
						If obj._CodSosFilaHistorico Is Nothing Then
							sbSql.Append("INSERT INTO SOS_FILAS_HISTORICO( ")
							sbSql.Append("	FILA ")
							sbSql.Append("	,INTERVALO ")
							sbSql.Append("	,DATAHORA ")
							sbSql.Append("	,MEDIA ")
							sbSql.Append(") VALUES ( ")
							sbSql.Append("	@FILA ")
							sbSql.Append("	,@INTERVALO ")
							sbSql.Append("	,@DATAHORA ")
							sbSql.Append("	,@MEDIA ")
							sbSql.Append(") ")
						Else
							sbSql.Append("UPDATE SOS_FILAS_HISTORICO SET ")
							sbSql.Append("	FILA = @FILA ")
							sbSql.Append("	,INTERVALO  = @INTERVALO ")
							sbSql.Append("	,DATAHORA = @DATAHORA ")
							sbSql.Append("	,MEDIA = @MEDIA ")
							sbSql.Append("WHERE	COD_SOS_FILA_HISTORICO = @COD_SOS_FILA_HISTORICO ")
							.Parameters.AddWithValue("@COD_SOS_FILA_HISTORICO", obj._CodSosFilaHistorico.Value)
						End If
						If obj._Fila IsNot Nothing Then
							.Parameters.AddWithValue("@FILA", obj._Fila.Value)
						Else
							' Null values are bound as typed parameters holding DBNull, so the
							' column receives NULL with the proper SQL type.
							.Parameters.Add("@FILA", SqlDbType.Int)
							.Parameters("@FILA").Value = DBNull.Value
						End If
						If obj._Intervalo IsNot Nothing Then
							.Parameters.AddWithValue("@INTERVALO", obj._Intervalo.Value)
						Else
							.Parameters.Add("@INTERVALO", SqlDbType.Int)
							.Parameters("@INTERVALO").Value = DBNull.Value
						End If
						If obj._Datahora IsNot Nothing Then
							.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
						Else
							.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
							.Parameters("@DATAHORA").Value = DBNull.Value
						End If
						If obj._Media IsNot Nothing Then
							.Parameters.AddWithValue("@MEDIA", obj._Media.Value)
						Else
							.Parameters.Add("@MEDIA", SqlDbType.Decimal)
							.Parameters("@MEDIA").Value = DBNull.Value
						End If
						.CommandText = sbSql.ToString
						' Zero affected rows, which on update means no row has this key, is
						' reported as a concurrent change; Exit Try skips the key read and commit,
						' and the exception is thrown after Finally runs.
						If .ExecuteNonQuery = 0 Then
							oEx = New ApplicationException("SOSFilaHistorico:Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
							If Not (bExternalTrans) Then
								Trans.Rollback()
								Trans.Dispose()
								Trans = Nothing
							End If
							Exit Try
						End If
					End With

					' The new key is read on the same connection and transaction right after the
					' insert, before any other command runs on it.
					If obj._CodSosFilaHistorico Is Nothing Then
						oCmd.Parameters.Clear()
						oCmd.CommandText = "SELECT @@IDENTITY"
						obj._CodSosFilaHistorico = CInt(oCmd.ExecuteScalar)
					End If

				End Using

				If Not (bExternalTrans) Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If

			Catch ex As SqlException
				oEx = New ApplicationException("Erro durante a gravação em SOSFilaHistorico. ", ex)
				' Rollback is attempted only while the transaction still has a connection, because
				' one that has already ended reports none.
				If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
				Throw oEx
			Catch ex As Exception
				oEx = New ApplicationException("Erro durante a gravação em SOSFilaHistorico. ", ex)
				If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
				Throw oEx
			Finally
				' Runs on every exit path: a failed insert loses its assigned key so a retry
				' inserts again, and a connection opened here is released.
				If bInsere AndAlso oEx IsNot Nothing Then obj._CodSosFilaHistorico = Nothing
				If Not (bExternalTrans) Then
					DBControl.ReleaseDBConnection(oConn)
				End If
			End Try
			If Not (oEx Is Nothing) Then
				Throw oEx
			End If

		End Sub

		''' <summary>
		''' Deletes the row whose key is in obj; reading Value on an empty key fails and is reported
		''' as a removal error. A key with no matching row deletes nothing and raises no error.
		''' </summary>
		Public Shared Sub Remove(ByRef obj As BOSOSFilaHistorico, Optional ByVal Trans As Object = Nothing)
			Dim oConn As SqlConnection = Nothing
			Dim sbSql As StringBuilder
			Dim oEx As ApplicationException = Nothing
			Dim bExternalTrans As Boolean
			If Trans Is Nothing Then
				bExternalTrans = False
				Try
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					Throw New ApplicationException("SOSFilaHistórico: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				bExternalTrans = True
				oConn = CType(Trans.Connection, SqlConnection)
			End If

			Try
				If Not (bExternalTrans) Then
					Trans = oConn.BeginTransaction
				End If

				Using oCmd As New SqlCommand
					oCmd.Connection = oConn
					oCmd.Transaction = CType(Trans, SqlTransaction)

					With oCmd
						sbSql = New StringBuilder
						sbSql.Append("DELETE FROM SOS_FILAS_HISTORICO ")
						sbSql.Append("WHERE	COD_SOS_FILA_HISTORICO = @COD_SOS_FILA_HISTORICO ")
						.Parameters.AddWithValue("@COD_SOS_FILA_HISTORICO", obj._CodSosFilaHistorico.Value)
						.CommandText = sbSql.ToString
						.ExecuteNonQuery()
					End With
				End Using

				If Not (bExternalTrans) Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If
			Catch ex As SqlException
				' SQL_POSSUI_DEPENDENCIAS is matched against the server error number so that case
				' gets the dependency message and every other SQL error the generic one.
				If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
					oEx = New ApplicationException("Este registro de SosFilaHistorico não pode ser removido porque outros objetos dependem dele.", ex)
				Else
					oEx = New ApplicationException("Erro durante a remoção de registro em SosFilaHistorico. ", ex)
				End If
				If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
			Catch ex As Exception
				oEx = New ApplicationException("Erro durante a remoção de registro em SosFilaHistorico. ", ex)
				If Not (bExternalTrans) AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
			End Try
			' Errors from the delete are thrown only after a connection opened here has been
			' released.
			If Not (bExternalTrans) Then
				DBControl.ReleaseDBConnection(oConn)
			End If

			If Not (oEx Is Nothing) Then
				Throw oEx
			End If
		End Sub

	End Class

End Namespace
