' Reads and writes rows of TORVILIA_COMPLEXIDADES_GRAVIDADES for BOTorviliaComplexidadeGravidade
' objects through shared methods. Each loader builds its query from SqlSelect, optionally appends
' filter conditions, and hands each matching row to CarregaDR, which copies the three columns into
' the object's fields, turning NULLs into empty Nullables. Salva inserts when the object has no
' key and updates otherwise, filling parameters through ParametrosSqlCommand, while Remove deletes
' by key. Every method takes an optional transaction: when one is passed, its connection is
' borrowed and commit, rollback and release stay with the caller; otherwise the method opens its
' own connection, and Salva and Remove also run inside their own transaction. Failures are
' rethrown as ApplicationException wrapping the original error.
Imports SAPHPBO.DBControl
Imports SAPHPBO.DBUtils
Imports TeldeRex
Namespace Torvilia
Public Class DBTorviliaComplexidadeGravidade
    
#Region "Carrega"
    ''' <summary>
    ''' Loads the row whose key equals CodTorviliaComplexidadeGravidade into obj and returns True,
    ''' or returns False and leaves obj untouched when no row matches. Only the first row is read. A
    ''' query failure is held in exc until the connection has been released, then thrown; a
    ''' connection failure is thrown at once because there is nothing to release yet.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTorviliaComplexidadeGravidade, ByVal CodTorviliaComplexidadeGravidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim exc As ApplicationException = Nothing

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim _retorno As Boolean = False

        ' Without a transaction the method owns a fresh connection and must release it at the end;
        ' with one, it borrows Trans.Connection and leaves its lifetime to the caller.
        If Trans Is Nothing Then
            Try
				cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
            End Try
        Else
			cn = Trans.Connection
        End If

        Try
            sql = New System.Text.StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_TORVILIA_COMPLEXIDADE_GRAVIDADE = @COD_TORVILIA_COMPLEXIDADE_GRAVIDADE ")

			Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
				With cmd

					.Parameters.AddWithValue("@COD_TORVILIA_COMPLEXIDADE_GRAVIDADE", CodTorviliaComplexidadeGravidade)
					' A command on a connection with an open transaction has to be enlisted in it,
					' or SqlClient refuses to execute it.
					If Not Trans Is Nothing Then .Transaction = Trans

					dr = .ExecuteReader
					If dr.Read Then
						_retorno = True
						CarregaDR(dr, obj)
					End If
					dr.Close()
				End With
			End Using
        Catch ex As Exception
            ' Closes the reader if it was opened before the failure, so the connection can be
            ' released, or reused by the caller's transaction.
            FechaDataReader(dr)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
        End Try

        ' Runs on both the success and the failure path, before the stored exception is thrown.
        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not exc Is Nothing Then Throw exc

        Return _retorno
    End Function
#End Region

#Region "CarregaAK1"
	''' <summary>
	''' Same flow as Carrega, but looks up by the GRAVIDADE column instead of the key; if several
	''' rows share the value, only the first one returned is loaded, and True is returned whenever a
	''' row was found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOTorviliaComplexidadeGravidade, ByVal Gravidade As Integer, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim exc As ApplicationException = Nothing

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim _retorno As Boolean = False

        If Trans Is Nothing Then
            Try
				cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
            End Try
        Else
			cn = Trans.Connection
        End If

        Try
			Using cmd As New SqlClient.SqlCommand
				With cmd
					sql = New System.Text.StringBuilder
					sql.Append(SqlSelect)
					sql.Append("WHERE  GRAVIDADE = @Gravidade ")

					.Parameters.AddWithValue("@Gravidade", Gravidade)
					.CommandText = sql.ToString
					.Connection = cn
					If Not Trans Is Nothing Then .Transaction = Trans

					dr = .ExecuteReader
					If dr.Read Then
						_retorno = True
						CarregaDR(dr, obj)
					End If
					dr.Close()
					dr = Nothing
				End With
			End Using
        Catch ex As Exception
            FechaDataReader(dr)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not exc Is Nothing Then Throw exc

        Return _retorno
    End Function
#End Region

#Region "CarregaArray"
	''' <summary>
	''' Returns one new object per matching row, in reader order; no match gives an empty array, and
	''' a Nothing Filtro or one with no values set adds no WHERE and returns all rows. nMaxReg above
	''' zero caps the count with TOP, while zero or less means no cap.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaComplexidadeGravidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaComplexidadeGravidade()
		Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim exc As ApplicationException = Nothing

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Dim ArrList As New ArrayList
        Dim objArrayItem As BOTorviliaComplexidadeGravidade

        If Trans Is Nothing Then
            Try
				cn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
            End Try
        Else
			cn = Trans.Connection
        End If

        Try
			Using cmd As New SqlClient.SqlCommand
				With cmd
					sql = New System.Text.StringBuilder
					sql.Append(SqlSelect)

					If nMaxReg > 0 Then
						' Replace changes every occurrence of SELECT, and the text from SqlSelect
						' contains it once, so nMaxReg = 50 gives "SELECT TOP 50
						' P.COD_TORVILIA_COMPLEXIDADE_GRAVIDADE ...".
						sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
					End If

					' bWhere is still False and SqlSelect has no WHERE, so the first filter
					' opens the WHERE.
					MontaFiltros(Filtro, sql, cmd, bWhere)
					.CommandText = sql.ToString
					.Connection = cn
					If Not Trans Is Nothing Then .Transaction = Trans

					dr = .ExecuteReader
					Do While dr.Read
						objArrayItem = New BOTorviliaComplexidadeGravidade
						CarregaDR(dr, objArrayItem)
						ArrList.Add(objArrayItem)
					Loop
					dr.Close()
					dr = Nothing
				End With
			End Using
        Catch ex As Exception
            FechaDataReader(dr)
            exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not exc Is Nothing Then Throw exc

        ' ToArray with the element type builds a typed array, so the cast succeeds; an empty list
        ' gives a zero-length array.
        Return CType(ArrList.ToArray(GetType(BOTorviliaComplexidadeGravidade)), BOTorviliaComplexidadeGravidade())
    End Function
#End Region

#Region "MontaFiltros"
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaComplexidadeGravidade, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			With Filtro
				If .IdComplexidade.HasValue Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' Conditions use the alias P defined in SqlSelect, so they only fit queries
					' built from it.
					sb.Append("	P.ID_COMPLEXIDADE = @IdComplexidade ")
					oCmd.Parameters.AddWithValue("@IdComplexidade", .IdComplexidade.Value)
				End If
				If .CodTorviliaComplexidadeGravidade.HasValue Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.COD_TORVILIA_COMPLEXIDADE_GRAVIDADE = @CodTorviliaComplexidadeGravidade ")
					oCmd.Parameters.AddWithValue("@CodTorviliaComplexidadeGravidade", .CodTorviliaComplexidadeGravidade.Value)
				End If
				If .Gravidade.HasValue Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	P.GRAVIDADE = @Gravidade ")
					oCmd.Parameters.AddWithValue("@Gravidade", .Gravidade.Value)
				End If
			End With
		End If
	End Sub
#End Region

#Region "SqlSelect"
	''' <summary>
	''' Shared SELECT ... FROM with no WHERE, ending in a space so callers can append their own
	''' clause; the column list must stay in step with the names CarregaDR reads.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sql As New System.Text.StringBuilder
		sql.Append("SELECT ")
		sql.Append("	P.COD_TORVILIA_COMPLEXIDADE_GRAVIDADE ")
		sql.Append("	,P.GRAVIDADE ")
		sql.Append("	,P.ID_COMPLEXIDADE ")
		sql.Append("FROM	TORVILIA_COMPLEXIDADES_GRAVIDADES P ")
		Return sql.ToString
	End Function
#End Region

#Region "CarregaDR"
	''' <summary>
	''' Copies the current reader row into obj's fields by column name, so column order in SqlSelect
	''' does not matter. A DBNull column becomes an empty Nullable and any other value is cast, e.g.
	''' a GRAVIDADE of 3 yields _Gravidade = 3.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTorviliaComplexidadeGravidade)
		If oDR("COD_TORVILIA_COMPLEXIDADE_GRAVIDADE") IsNot DBNull.Value Then
			obj._CodTorviliaComplexidadeGravidade = CType(oDR("COD_TORVILIA_COMPLEXIDADE_GRAVIDADE"), Nullable(Of Integer))
		Else
			obj._CodTorviliaComplexidadeGravidade = New Nullable(Of Integer)
		End If
		If oDR("GRAVIDADE") IsNot DBNull.Value Then
			obj._Gravidade = CType(oDR("GRAVIDADE"), Nullable(Of Integer))
		Else
			obj._Gravidade = New Nullable(Of Integer)
		End If
		If oDR("ID_COMPLEXIDADE") IsNot DBNull.Value Then
			obj._IdComplexidade = CType(oDR("ID_COMPLEXIDADE"), Nullable(Of Guid))
		Else
			obj._IdComplexidade = New Nullable(Of Guid)
		End If
	End Sub
#End Region

#Region "Salva"
	''' <summary>
	''' Inserts obj when it has no key and updates it otherwise. After an insert the new identity is
	''' read back into obj; if the save fails, the key is cleared again so obj still looks unsaved.
	''' A statement that affects no row is treated as an error.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOTorviliaComplexidadeGravidade, Optional ByVal Trans As Object = Nothing)
		Dim Insert As Boolean
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim bTrans As Boolean

		If Trans Is Nothing Then
			bTrans = False
			Try
				cn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
			End Try
		Else
			bTrans = True
			cn = Trans.Connection
		End If

		Try
			' The method's own transaction makes the write and the identity read one unit that is
			' rolled back together on failure.
			If Not bTrans Then Trans = cn.BeginTransaction

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans

				sql = New System.Text.StringBuilder
				With cmd
					If Not obj._CodTorviliaComplexidadeGravidade.HasValue Then
						Insert = True
						sql.Append("INSERT INTO TORVILIA_COMPLEXIDADES_GRAVIDADES( ")
						sql.Append("	GRAVIDADE ")
						sql.Append("	,ID_COMPLEXIDADE ")
						sql.Append(") VALUES ( ")
						sql.Append("	@GRAVIDADE ")
						sql.Append("	,@ID_COMPLEXIDADE ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE TORVILIA_COMPLEXIDADES_GRAVIDADES SET ")
						sql.Append("	GRAVIDADE = @GRAVIDADE ")
						sql.Append("	,ID_COMPLEXIDADE = @ID_COMPLEXIDADE ")
						sql.Append("WHERE	COD_TORVILIA_COMPLEXIDADE_GRAVIDADE = @COD_TORVILIA_COMPLEXIDADE_GRAVIDADE ")
					End If
					' For an insert the key is empty, so no key parameter is added, which matches
					' the INSERT text; an update gets the key for its WHERE.
					ParametrosSqlCommand(cmd, obj)

					.CommandText = sql.ToString

                    ' Zero affected rows means the UPDATE found no row with that key, or the
                    ' INSERT wrote nothing; the error is stored and an owned transaction is rolled
                    ' back.
                    If .ExecuteNonQuery = 0 Then
                        exc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")))
                        If Not bTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' The jump leaves the Try, so Finally still runs, clearing the key after
                        ' an insert and releasing an owned connection, before the stored exception
                        ' is thrown at Sair.
                        GoTo Sair
                    End If

					If Insert Then
						.Parameters.Clear()
						' @@IDENTITY returns the last identity value generated on this connection,
						' read inside the same transaction right after the insert.
						.CommandText = "SELECT @@IDENTITY"
						obj._CodTorviliaComplexidadeGravidade = CInt(.ExecuteScalar)
					End If
				End With
			End Using

			If Not bTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exSql As SqlClient.SqlException
			' A duplicate-key error gets a message naming GRAVIDADE as the value that cannot
			' repeat; any other SQL error gets the generic save message.
			If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaComplexidadeGravidadesColGRAVIDADE"))), exSql)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), exSql)
			End If
			If Not bTrans AndAlso Trans IsNot Nothing Then
				' The Connection check skips Rollback when the transaction is no longer usable,
				' where Rollback would throw and replace the original error.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
			If Not bTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exc
		Finally
			' Finally runs on every exit, including the rethrows and the jump to Sair, so a failed
			' insert never leaves obj holding a key from a row that was rolled back.
			If Insert AndAlso exc IsNot Nothing Then obj._CodTorviliaComplexidadeGravidade = Nothing
			If Not bTrans Then
				ReleaseDBConnection(cn)
			End If

		End Try

Sair:

		If Not exc Is Nothing Then Throw exc

	End Sub
#End Region

#Region "Remove"
	''' <summary>
	''' Deletes the row whose key is obj's key. obj must have a key: reading Value of an empty
	''' Nullable throws, and that error surfaces as the generic removal message. Unlike Salva, a
	''' delete that matches no row is not treated as an error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOTorviliaComplexidadeGravidade, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder
		Dim exc As ApplicationException = Nothing
		Dim bTrans As Boolean

		If Trans Is Nothing Then
			bTrans = False
			Try
				cn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
			End Try
		Else
			bTrans = True
			cn = Trans.Connection
		End If

		Try
			If Not bTrans Then Trans = cn.BeginTransaction

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans

				With cmd
					sql = New System.Text.StringBuilder
					sql.Append("DELETE FROM TORVILIA_COMPLEXIDADES_GRAVIDADES ")
					sql.Append("WHERE	COD_TORVILIA_COMPLEXIDADE_GRAVIDADE = @COD_TORVILIA_COMPLEXIDADE_GRAVIDADE ")
					.Parameters.AddWithValue("@COD_TORVILIA_COMPLEXIDADE_GRAVIDADE", obj._CodTorviliaComplexidadeGravidade.Value)
					.CommandText = sql.ToString

					.ExecuteNonQuery()

				End With
			End Using

			If Not bTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exSql As SqlClient.SqlException
			' When the error number equals SQL_POSSUI_DEPENDENCIAS, the dependency message is used
			' instead of the generic removal one.
			If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
				exc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), exSql)
			Else
				exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), exSql)
			End If

			If Not bTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			exc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")), ex)
			If Not bTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Finally
			If Not bTrans Then
				ReleaseDBConnection(cn)
			End If
		End Try


		' Errors are stored and thrown only here, after Finally has released an owned connection.
		If Not exc Is Nothing Then Throw exc

	End Sub
#End Region

#Region "ParametrosSqlCommand"
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOTorviliaComplexidadeGravidade)
		With oCmd

			If obj._CodTorviliaComplexidadeGravidade.HasValue Then
				.Parameters.AddWithValue("@COD_TORVILIA_COMPLEXIDADE_GRAVIDADE", obj._CodTorviliaComplexidadeGravidade.Value)
			End If
			If obj._Gravidade.HasValue Then
				' Boxing a Nullable that has a value yields its underlying Integer, so the
				' parameter receives a plain number.
				.Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade)
			Else
				.Parameters.Add("@GRAVIDADE", SqlDbType.Int)
				.Parameters("@GRAVIDADE").Value = DBNull.Value
			End If
			If obj._IdComplexidade.HasValue Then
				.Parameters.AddWithValue("@ID_COMPLEXIDADE", obj._IdComplexidade)
			Else
				.Parameters.Add("@ID_COMPLEXIDADE", SqlDbType.UniqueIdentifier)
				.Parameters("@ID_COMPLEXIDADE").Value = DBNull.Value
			End If

		End With
	End Sub
#End Region

End Class
End Namespace
