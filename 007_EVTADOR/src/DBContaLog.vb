' Maps rows of the CONTAS_LOG table to BOContaLog objects and back, using parameterized SQL over
' SqlClient: it loads one record by key, loads filtered arrays, DataTables and display lists, and
' inserts, updates or deletes a record. The read methods build text from SqlSelect and
' MontaFiltros, run it, and turn rows into objects through CarregaDR, so a new column must be
' added to all three. Every method either takes its own connection from DBControl or reuses the
' connection of a caller's transaction. In the first case it releases that connection itself
' before throwing any wrapped error.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia

''' <summary>
''' All methods here are Shared and keep no state between calls; each call builds its own SqlCommand
''' and parameter set.
''' </summary>
Public Class DBContaLog

	Friend BOContaLog As Object

	''' <summary>
	''' Recupera um objeto da classe da instância ContaLog com base no identificador do registro
	''' </summary>	
    Public Shared Function Carrega(ByRef obj As BOContaLog, ByVal CodContaLog As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlConnection = Nothing

        ' Ownership rule used by every method: with no transaction, the connection comes from
        ' DBControl and is released at the end; with a transaction, its connection belongs to the
        ' caller and is left open.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is late bound and is also assigned to cmd.Transaction, so at run time it must
            ' be a SqlTransaction whose Connection is usable.
            cn = Trans.Connection
        End If

        Dim ok As Boolean = False
        Dim oDR As SqlDataReader = Nothing

        Dim sb As StringBuilder
        ' A failure is held in ex2 rather than thrown at once, so the connection is released
        ' before the error reaches the caller.
        Dim ex2 As ApplicationException = Nothing

        Try
            'MONTANDO O SELECT

            sb = New StringBuilder
            ' SqlSelect ends with its FROM clause, so the key condition can be appended directly
            ' after it.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_CONTA_LOG = @COD_CONTA_LOG ")

            Using cmd As SqlCommand = 'Abre novo Comando
                New SqlCommand(sb.ToString(), cn)

                'PARAMETROS 
                cmd.Parameters.AddWithValue("@COD_CONTA_LOG", CodContaLog)

                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader

                ' Only the first row is read. When no row matches, ok stays False and obj keeps
                ' whatever values it already had.
                If oDR.Read() Then
                    ok = True
                    CarregaDR(oDR, obj)
                End If

                'FECHANDO O DATAREADER
                oDR.Close()
            End Using
        Catch ex As Exception

            ' oDR is still Nothing if the failure happened before ExecuteReader returned.
            DBControl.FechaDataReader(oDR)

            ex2 = New ApplicationException("Erro durante a carga da ContaLog. ", ex)
        End Try

        ' The connection is released first and the held error is thrown afterwards, so an error
        ' never leaves an owned connection open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not ex2 Is Nothing Then Throw ex2

        Return ok
    End Function

	''' <summary>
	''' Carrega um objeto de uma das classes gerada a partir da chave alternada 1
	''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOContaLog, _
			ByVal CodConta As Nullable(Of Integer), _
			ByVal CodContaLog As Nullable(Of Integer), _
			Optional ByVal Trans As Object = Nothing) 

        Dim cn As SqlConnection = Nothing

        If Trans Is Nothing Then
            Try
                ' Like Carrega, this reads from the database named by the object's CurrentDB, not
                ' from a fixed one.
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Dim ok As Boolean = False
        Dim oDR As SqlDataReader = Nothing

        Dim sb As StringBuilder
        Dim ex2 As ApplicationException = Nothing

        Try
            'MONTANDO O SELECT

            Using cmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' Both keys are required. Calling Value on a Nothing argument raises
                ' InvalidOperationException inside the Try, and that error surfaces as the wrapped
                ' "Erro durante a carga" ApplicationException.
                sb.Append("WHERE  COD_CONTA = @COD_CONTA ")

                'Parametros
                cmd.Parameters.AddWithValue("@COD_CONTA", CodConta.Value)
                sb.Append("AND  COD_CONTA_LOG = @COD_CONTA_LOG ")

                'Parametros
                cmd.Parameters.AddWithValue("@COD_CONTA_LOG", CodContaLog.Value)
                cmd.CommandText = sb.ToString()
                cmd.Connection = cn

                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader

                If oDR.Read() Then
                    ok = True
                    CarregaDR(oDR, obj)
                End If

                'FECHANDO O DATAREADER
                oDR.Close()
                ' The reader is cleared after it is closed, so a later failure does not pass an
                ' already closed reader to FechaDataReader.
                oDR = Nothing
            End Using
        Catch ex As Exception

            DBControl.FechaDataReader(oDR)
            ex2 = New ApplicationException("Erro durante a carga da ContaLog. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not ex2 Is Nothing Then Throw ex2
        Return ok
    End Function


	''' <summary>
	''' Carrega um TWList de itens com exclusão a partir da chave alternada 1
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
			ByVal Filtro As FiltroContaLog, _
			ByVal oExceptionList As Object, _
			Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlConnection = Nothing

		If Trans Is Nothing Then
			Try
				' This list always reads from eDatabases.Producao unless a transaction supplies
				' the connection.
				cn = DBControl.GetDBConnection(eDatabases.Producao)	
			Catch ex As Exception
				Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			cn = Trans.Connection
		End If


		Dim bWhere As Boolean = False
		Dim oDR As SqlDataReader = Nothing

		Dim sb As StringBuilder
		Dim ex2 As ApplicationException = Nothing

		Try
			'MONTANDO O SELECT

			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT	")

				' TOP is written straight after SELECT. With nMaxReg = 20 the text starts "SELECT
				' TOP 20 COD_CONTA_LOG, ..."; zero or a negative value returns every row.
				If (nMaxReg > 0) Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())

				' The second column is the display text. For COD_CONTA 12 and COD_CONTA_LOG 345 it
				' is "12 - 345". The later ORDER BY 2 sorts by this text, so "10 - 1" comes before
				' "9 - 1".
				sb.Append("COD_CONTA_LOG, CAST(COD_CONTA AS VARCHAR(11)) + ' - ' + CAST(COD_CONTA_LOG AS VARCHAR(11)) ")
				sb.Append("FROM	CONTAS_LOG AS P ")

				'*******************************
				'inserindo os filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				' bWhere tells whether MontaFiltros already wrote WHERE. Each excluded value gets its
				' own parameter, so three items produce "COD_CONTA_LOG NOT IN ( @EXC0,@EXC1,@EXC2
				' )". A Nothing or empty list adds no clause.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If

					sb.Append(" COD_CONTA_LOG NOT IN ( ")

					Dim sbException = New System.Text.StringBuilder
					Dim nExc As Integer = 0
					' Each ListItem's Value is sent as the parameter. The values compare against
					' COD_CONTA_LOG, so they are expected to hold log keys.
					For Each oItem As ListItem In oExceptionList.Items
						If sbException.Length > 0 Then sbException.Append(",")
						sbException.Append("@EXC" & nExc.ToString())
						cmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), oItem.Value)
						nExc += 1
					Next
					sb.Append(sbException.ToString())
					sb.Append(" ) ")

				End If

				'ordenando
				sb.Append("ORDER BY 2 ")

				'FIM DOS FILTROS
				'*******************************

				cmd.CommandText = sb.ToString()
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If

				oDR = cmd.ExecuteReader
				' The list is cleared only after the query has run, so a failing query leaves the
				' caller's existing items in place.
				oList.Items.Clear()

				Do While oDR.Read()
					' Column 1, the combined text, becomes the item text, and column 0,
					' COD_CONTA_LOG, becomes the item value.
					oList.Items.Add(New ListItem(oDR(1), oDR(0)))
				Loop

				'FECHANDO O DATAREADER
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception

			DBControl.FechaDataReader(oDR)

			ex2 = New ApplicationException("Erro durante a carga da ContaLog. ", ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If Not ex2 Is Nothing Then Throw ex2

	End Sub


	''' <summary>
	''' Carrega uma coleção de objetos da classe baseado em um filtro. Pode ser utilizada paginação ou não.
	''' </summary>	
	Public Shared Function CarregaArray(ByVal Filtro As FiltroContaLog, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOContaLog()

		Dim cn As SqlConnection = Nothing
		Dim obj As BOContaLog

		If Trans Is Nothing Then
			Try
				' This array always reads from eDatabases.DataWarehouse unless a transaction
				' supplies the connection.
				cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
			Catch ex As Exception
				Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Dim bWhere As Boolean = False
		Dim oDR As SqlDataReader = Nothing
		Dim coll As New ArrayList
		Dim sb As StringBuilder
		Dim ex2 As ApplicationException = Nothing

		Try
			'MONTANDO O SELECT

			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)
				' Replace works on the whole builder, but at this point it holds only SqlSelect,
				' which contains SELECT once. With nMaxReg = 50 the text starts "SELECT TOP 50
				' ACAO".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

				'*******************************
				'inserindo os filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				'FIM DOS FILTROS
				'*******************************

				cmd.CommandText = sb.ToString()
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If

				oDR = cmd.ExecuteReader

				Do While oDR.Read()
					obj = New BOContaLog
					CarregaDR(oDR, obj)
					coll.Add(obj)
				Loop

				'FECHANDO O DATAREADER
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception

			DBControl.FechaDataReader(oDR) 
			ex2 = New ApplicationException("Erro durante a carga do array de ContaLog. ", ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If Not ex2 Is Nothing Then Throw ex2

		' With no matching rows the result is an empty BOContaLog array, not Nothing.
		Return CType(coll.ToArray(GetType(BOContaLog)), BOContaLog())
	End Function

	''' <summary>
	''' Carrega um DataTable baseado em um filtro. Pode ser utilizada paginação ou não.
	''' </summary>	
	Public Shared Function CarregaDT(ByVal Filtro As FiltroContaLog, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

		Dim cn As SqlConnection = Nothing

		If Trans Is Nothing Then
			Try
				' Unlike CarregaArray, the DataTable is read from eDatabases.Producao.
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			cn = Trans.Connection
		End If

		Dim sb As StringBuilder
		Dim ex2 As ApplicationException = Nothing
		Dim ret As New DataTable
		Dim bWhere As Boolean = False

		Try
			'MONTANDO O SELECT

			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

				'*******************************
				'inserindo os filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				'FIM DOS FILTROS
				'*******************************

				cmd.CommandText = sb.ToString()
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = Trans
				End If

				' The adapter fills ret with one column per selected field, named as in SqlSelect.
				' Because no reader is held here, the catch below has nothing to close.
				Dim da As New SqlDataAdapter(cmd)
				da.Fill(ret)
				da.Dispose()
				da = Nothing
			End Using
		Catch ex As Exception
			' When a failure occurs, the partly filled table is not returned, because ex2 is
			' thrown after the connection is released.
			ex2 = New ApplicationException("Erro durante a carga do data table de ContaLog. ", ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
		If Not ex2 Is Nothing Then Throw ex2

		Return ret
	End Function
	
	''' <summary>
	''' Limpa e mapeia uma stringBuilder, um SqlCommand e um booleano onde há filtros.
	''' </summary>	
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroContaLog, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		'*******************************
		'inserindo os filtros
			
		If Not Filtro Is Nothing Then

			'*******************************
			'INSERINDO TESTES DE FILTROS
			

			If Not Filtro.Acao Is Nothing Then
				' Each set filter opens with WHERE if none has been written yet and with AND
				' otherwise. bWhere is ByRef so callers can keep appending. Example: Acao = 3 and
				' DataI set give " WHERE P.ACAO = @Acao AND P.DATA >= @DataI ". A Nothing Filtro
				' adds nothing.
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ACAO = @Acao ")
				oCmd.Parameters.AddWithValue("@Acao", Filtro.Acao.Value)
			End If

			
			If Not Filtro.AcaoI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ACAO >= @AcaoI ")
				oCmd.Parameters.AddWithValue("@AcaoI", Filtro.AcaoI.Value)
			End If
			If Not Filtro.AcaoF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ACAO <= @AcaoF ")
				oCmd.Parameters.AddWithValue("@AcaoF", Filtro.AcaoF.Value)
			End If

			' Parameter names are distinct for every filter, so any mix of filters can share one
			' command without name clashes.
			If Not Filtro.CodConta Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA = @CodConta ")
				oCmd.Parameters.AddWithValue("@CodConta", Filtro.CodConta.Value)
			End If

			
			If Not Filtro.CodContaI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA >= @CodContaI ")
				oCmd.Parameters.AddWithValue("@CodContaI", Filtro.CodContaI.Value)
			End If
			If Not Filtro.CodContaF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA <= @CodContaF ")
				oCmd.Parameters.AddWithValue("@CodContaF", Filtro.CodContaF.Value)
			End If

			' An exact key filter, combined with the range filters on the same column, can only
			' narrow the result further.
			If Not Filtro.CodContaLog Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA_LOG = @CodContaLog ")
				oCmd.Parameters.AddWithValue("@CodContaLog", Filtro.CodContaLog.Value)
			End If

			
			If Not Filtro.CodContaLogI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA_LOG >= @CodContaLogI ")
				oCmd.Parameters.AddWithValue("@CodContaLogI", Filtro.CodContaLogI.Value)
			End If
			If Not Filtro.CodContaLogF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CONTA_LOG <= @CodContaLogF ")
				oCmd.Parameters.AddWithValue("@CodContaLogF", Filtro.CodContaLogF.Value)
			End If

			If Not Filtro.CodUsuario Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If

			
			If Not Filtro.CodUsuarioI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Not Filtro.CodUsuarioF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If

			' This is an equality test on the full stored value, so it matches only rows whose
			' DATA equals @Data exactly.
			If Not Filtro.Data Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA = @Data ")
				oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
			End If

			
			If Not Filtro.DataI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA >= @DataI ")
				oCmd.Parameters.AddWithValue("@DataI", Filtro.DataI.Value)
			End If
			If Not Filtro.DataF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA <= @DataF ")
				oCmd.Parameters.AddWithValue("@DataF", Filtro.DataF.Value)
			End If
			

			'FIM DOS FILTROS
			'*******************************
		End If
    End Sub
	
	''' <summary>
	''' Retorna o select básico da classe ContaLog
	''' </summary>	
    Protected Shared Function SqlSelect() As String
        ' The text starts with "SELECT" so the TOP substitution can find it. It ends with "FROM
        ' CONTAS_LOG AS P " so callers can append WHERE directly.
        Dim sb As New StringBuilder
        ' CarregaDR reads these columns by name, and CarregaDT exposes them in this order.
        ' Renaming or removing one affects both.
        sb.Append("SELECT	ACAO ")
        sb.Append("	,COD_CONTA ")
        sb.Append("	,COD_CONTA_LOG ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,DATA ")
        sb.Append("FROM	CONTAS_LOG AS P ")

        Return sb.ToString
    End Function
	
	''' <summary>
	''' Carrega um objeto de um SqlDataReader. Disponível apenas para as outras classes da BO.
	''' </summary>
	''' <remarks>Utilizada por outras classes da BO</remarks>	
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOContaLog)

		' A DBNull column becomes Nothing in the object's field. Any other value is assigned
		' directly through late conversion to the field's type.
		If Not oDR.Item("ACAO") Is DBNull.Value Then
			obj._Acao = oDR.Item("ACAO")
		Else
			obj._Acao = Nothing
		End If

		If Not oDR.Item("COD_CONTA") Is DBNull.Value Then
			obj._CodConta = oDR.Item("COD_CONTA")
		Else
			obj._CodConta = Nothing
		End If

		If Not oDR.Item("COD_CONTA_LOG") Is DBNull.Value Then
			obj._CodContaLog = oDR.Item("COD_CONTA_LOG")
		Else
			obj._CodContaLog = Nothing
		End If

		If Not oDR.Item("COD_USUARIO") Is DBNull.Value Then
			obj._CodUsuario = oDR.Item("COD_USUARIO")
		Else
			obj._CodUsuario = Nothing
		End If

		If Not oDR.Item("DATA") Is DBNull.Value Then
			obj._Data = oDR.Item("DATA")
		Else
			obj._Data = Nothing
		End If

    End Sub
	
	''' <summary>
	''' Grava um objeto ContaLog no banco de dados; se o item ainda não existir, ele é criado, senão ele é alterado.
	''' </summary>	
	Public Shared Sub Salva(ByRef obj as BOContaLog, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlConnection = Nothing
		' overTrans is True when the caller supplied the transaction. The caller then decides on
		' commit or rollback, and the connection is not released here.
		Dim overTrans As Boolean = False

		If Trans Is Nothing Then
			overTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exc As Exception
				Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", exc)
			End Try
		Else
			overTrans = True
			cn = Trans.Connection
		End If

		Dim sb As StringBuilder
		Dim lInsert As Boolean
		Dim ex As ApplicationException = Nothing
		Try

			' Without a caller transaction, the write and the identity read below run inside a
			' transaction owned by this method.
			If Not overTrans Then Trans = cn.BeginTransaction

			Using cmd As New SqlCommand()
				cmd.Connection = cn
				cmd.Transaction = Trans

				'MONTANDO O INSERT/UPDATE
				sb = New StringBuilder

				With cmd

					' A Nothing key means a new record, so an INSERT is built and the key is left
					' to the database. Otherwise an UPDATE by COD_CONTA_LOG is built.
					If (obj._CodContaLog Is Nothing) Then

						lInsert = True

						sb.Append("INSERT INTO CONTAS_LOG( ")
						
						sb.Append("	ACAO ")
						sb.Append("	,COD_CONTA ")
						sb.Append("	,COD_USUARIO ")
						sb.Append("	,DATA ")
						sb.Append(") VALUES ( ")
						sb.Append("	@ACAO ")
						sb.Append("	,@COD_CONTA ")
						sb.Append("	,@COD_USUARIO ")
						sb.Append("	,@DATA ")
						sb.Append(") ")

					Else

						sb.Append("UPDATE CONTAS_LOG SET ")
						sb.Append("	ACAO = @ACAO ")
						sb.Append("	,COD_CONTA = @COD_CONTA ")
						sb.Append("	,COD_USUARIO = @COD_USUARIO ")
						sb.Append("	,DATA = @DATA ")
						sb.Append("WHERE	COD_CONTA_LOG = @COD_CONTA_LOG ")
						.Parameters.AddWithValue("@COD_CONTA_LOG",obj._CodContaLog.Value)

					End If

					If Not obj._Acao Is Nothing Then
						.Parameters.AddWithValue("@ACAO", obj._Acao.Value)
					Else
						' Nothing values are sent as DBNull with an explicit SQL type, because
						' there is no value from which a type could be inferred.
						.Parameters.Add("@ACAO", SqlDbType.Int)
						.Parameters("@ACAO").Value = DBNull.Value
					End If

					If Not obj._CodConta Is Nothing Then
						.Parameters.AddWithValue("@COD_CONTA", obj._CodConta.Value)
					Else
						.Parameters.Add("@COD_CONTA", SqlDbType.Int)
						.Parameters("@COD_CONTA").Value = DBNull.Value
					End If

					If Not obj._CodUsuario Is Nothing Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If

					If Not obj._Data Is Nothing Then
						.Parameters.AddWithValue("@DATA", obj._Data.Value)
					Else
						.Parameters.Add("@DATA", SqlDbType.DateTime)
						.Parameters("@DATA").Value = DBNull.Value
					End If

					.CommandText = sb.ToString()

					' Zero affected rows is treated as a concurrency conflict. For an UPDATE this
					' happens when no row with that COD_CONTA_LOG exists any longer.
					If .ExecuteNonQuery() = 0 Then

						ex = New ApplicationException("Esta ContaLog foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")

						' Only an owned transaction is rolled back here. A caller's transaction is
						' left open for the caller to handle.
						If Not overTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						' Exit Try skips the identity read and the commit. The Finally block
						' releases the connection, and the error is then thrown at the end of the
						' method.
						Exit Try

					End If

				End With

				'SE FOR INSERT E AS CHAVES NÃO EXISTIREM AINDA
				'BUSCA O ULTIMO VALOR GERADO
				If lInsert Then

					' The same command is reused, so the INSERT parameters must be removed before
					' the identity query runs.
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT @@IDENTITY"
					' SELECT @@IDENTITY runs on the same connection and transaction right after
					' the INSERT, and its result is stored as the new key on obj. For example,
					' after inserting row 101, obj._CodContaLog becomes 101.
					obj._CodContaLog = CInt(cmd.ExecuteScalar)

				End If
			End Using

			If Not overTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqle As SqlException

			' The two duplicate-key error numbers get a specific message; every other SqlException
			' gets the generic save message.
			If sqle.Number = SQL_CHAVE_DUPLICADA Or sqle.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				ex = New ApplicationException("Esta contalog já está cadastrada no sistema. Não pode haver repetição entre (COD_CONTA,COD_CONTA_LOG)  ", sqle)
			Else
				ex = New ApplicationException("Erro durante a gravação da contalog. ", sqle)
			End If

			If Not overTrans AndAlso Trans IsNot Nothing Then
				' Rollback is called only while the transaction still has a connection; after that
				' the transaction is disposed whether or not it was rolled back.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			
			' Throwing here still runs the Finally block, so an owned connection is released
			' before the error propagates.
			Throw ex
		Catch exc As Exception

			ex = New ApplicationException("Erro durante a gravação da contalog. ", exc)

			If Not overTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw ex

		Finally

			If Not overTrans Then DBControl.ReleaseDBConnection(cn)

		End Try
		
		' This is reached with ex set only from the zero-rows path, because both catch blocks
		' throw on their own.
		If Not ex Is Nothing Then Throw ex

    End Sub
	
	''' <summary>
	''' Remove um objeto da base de dados. A BO objeto já deve estar carregada.
	''' </summary>	
	Public Shared Sub Remove(ByRef obj as BOContaLog, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlConnection = Nothing
		Dim overTrans As Boolean = False

		If Trans Is Nothing Then
			overTrans = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exc As Exception
				Throw New ApplicationException("ContaLog: Erro durante a conexão com o banco de dados. ", exc)
			End Try
		Else
			overTrans = True
			cn = Trans.Connection
		End If

		Dim ex As ApplicationException = Nothing
		Dim sb As StringBuilder

		Try

			' The delete runs in its own transaction unless the caller supplied one.
			If Not overTrans Then Trans = cn.BeginTransaction

			Using cmd As New SqlCommand()
				cmd.Connection = cn
				cmd.Transaction = Trans

				With cmd
				 
					sb = New StringBuilder
					sb.Append("DELETE FROM CONTAS_LOG ")
					sb.Append("WHERE	COD_CONTA_LOG = @COD_CONTA_LOG ")
					' obj must already hold a key. A Nothing key raises InvalidOperationException,
					' which is reported as a removal error.
					.Parameters.AddWithValue("@COD_CONTA_LOG",obj._CodContaLog.Value)
					.CommandText = sb.ToString()
					' The number of affected rows is not checked, so deleting a key that no longer
					' exists completes without an error.
					.ExecuteNonQuery()

				End With
			End Using
			
			If Not overTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sql As SqlException

			' The dependency error number gets its own message; other SQL errors get the generic
			' removal message.
			If sql.Number = SQL_POSSUI_DEPENDENCIAS Then
				'objeto possui filhos não pode ser removido
				ex = New ApplicationException("Esta contalog não pode ser removida porque outros objetos dependem dela. ", sql)
			Else
				ex = New ApplicationException("Erro durante a remoção da contalog. ", sql)
			End If

			If Not overTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exc as Exception

			ex = New ApplicationException("Erro durante a remoção da contalog. ", exc)

			If Not overTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try


		' Unlike Salva, the catches here do not throw. Errors are held in ex so the owned
		' connection is released before the throw below.
		If Not overTrans Then DBControl.ReleaseDBConnection(cn)

		If Not ex Is Nothing Then Throw ex

	End Sub
	
End Class
