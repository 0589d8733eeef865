' Loads, lists, saves and deletes rows of CLASSIFICACOES_OCORRENCIAS for BOClassificacaoOcorrencia
' objects through parameterised SQL Server commands. Each public method either opens its own
' connection through DBControl or runs on the connection of a transaction the caller passes in,
' and it releases only connections it opened itself. Reads share SqlSelect for the column list,
' MontaFiltros for optional WHERE terms and CarregaDR for copying a row into an object. Salva and
' Remove begin a transaction of their own when none is passed, and Salva uses the TSTAMP column as
' an optimistic-concurrency check on updates.
Imports TeldeRex

Public Class DBClassificacaoOcorrencia
	''' <summary>
	''' Looks up one row by its key and fills obj through CarregaDR. It returns True when a row was
	''' found and False otherwise, and obj is left untouched when no row is found.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOClassificacaoOcorrencia, ByVal CodClassificacaoOcorrencia As Integer, Optional Trans As Object = Nothing) As Boolean
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim Ret As Boolean = False
		' Without a caller transaction, a new connection is taken and must be released below. A
		' connection failure is thrown at once because nothing has been acquired yet.
		If Trans Is Nothing Then
			Try
				Cnx = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End Try
		Else
			' With a transaction, its connection is reused and stays owned by the caller, so it is
			' not released at the end.
			Cnx = Trans.Connection
		End If
		Try
			sb = New System.Text.StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  P.COD_CLASSIFICACAO_OCORRENCIA = @COD_CLASSIFICACAO_OCORRENCIA ")
			Using oCmd As New SqlClient.SqlCommand(sb.ToString, Cnx)
				oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO_OCORRENCIA", CodClassificacaoOcorrencia)
				If Trans IsNot Nothing Then
						' SqlClient rejects a command on a connection with a pending local
						' transaction unless the command is enlisted in that transaction.
						oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				If dr.Read Then
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The error is held in oEx rather than thrown here, so the connection below is
			' released before the caller sees it. The reader is closed first because an open
			' reader keeps the connection busy.
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Cnx)
		End If
		If oEx IsNot Nothing Then
			Throw oEx
		End If
		Return Ret
	End Function
	''' <summary>
	''' Follows the same flow as Carrega but matches NOME exactly with "=", so no wildcards apply.
	''' When several rows share the name, only the first row read is copied into obj.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOClassificacaoOcorrencia, ByVal Nome As String, Optional Trans As Object = Nothing)
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim Ret As Boolean = False
		If Trans Is Nothing Then
			Try
				Cnx = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End Try
		Else
			Cnx = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  P.NOME = @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Nome)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = Cnx
				If Trans IsNot Nothing Then
						oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				If dr.Read Then
					Ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Cnx)
		End If
		If oEx IsNot Nothing Then
			Throw oEx
		End If
		Return Ret
	End Function
	''' <summary>
	''' Fills a late-bound list's Items with (NOME, code) pairs ordered by name, skipping every code
	''' held in oExceptionList. Both lists only need an Items collection, and UseDB selects the
	''' database when no transaction is given.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroClassificacaoOcorrencia, ByVal oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				Cnx = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End Try
		Else
			Cnx = Trans.Connection
		End If
		Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
				sb.Append("SELECT	")
				' For example, nMaxReg = 50 gives "SELECT TOP 50 COD_CLASSIFICACAO_OCORRENCIA,
				' NOME". Zero or a negative value leaves the row count unlimited.
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
                sb.Append("COD_CLASSIFICACAO_OCORRENCIA, NOME ")
                sb.Append("FROM	CLASSIFICACOES_OCORRENCIAS AS P ")
                ' MontaFiltros sets bWhere when it writes a WHERE. The exclusion clause below uses
                ' that flag to decide whether to open with WHERE or AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
				If oExceptionList IsNot Nothing Then
					' An empty exception list adds no NOT IN clause, since "NOT IN ( )" would not
					' be valid SQL.
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If

						sb.Append(" COD_CLASSIFICACAO_OCORRENCIA NOT IN ( ")
						Dim sbException As New System.Text.StringBuilder
						Dim nException As Integer = 0
						' Each excluded value gets its own numbered parameter. For example, three
						' items produce "NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", with each
						' item's Value bound to its parameter.
						For Each oItem As SyleNia.ListItem In oExceptionList.Items
							If sbException.Length > 0 Then
								sbException.Append(",")
							End If
							sbException.Append("@Excecao" & nException.ToString)
							oCmd.Parameters.AddWithValue("@Excecao" & nException.ToString, oItem.Value)
							nException += 1
						Next
						sb.Append(sbException.ToString)
						sb.Append(" ) ")
					End If
				End If

                ' Column 2 is NOME, so items come out in name order.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Cnx
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                ' Items are cleared only after the query has run, so a failure while building or
                ' executing it leaves the previous items in place.
                oList.Items.Clear()
                Do Until Not dr.Read
                    ' Display text comes from NOME (column 1) and the value from the code (column
                    ' 0).
                    oList.Items.Add(New SyleNia.ListItem(dr.Item(1), dr.Item(0)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Cnx)
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
	End Sub
	''' <summary>
	''' Returns each row matching Filtro as a new BOClassificacaoOcorrencia, in whatever order the
	''' database returns them since no ORDER BY is added. An empty list means nothing matched.
	''' </summary>
	Public Shared Function CarregaList(ByVal Filtro As FiltroClassificacaoOcorrencia, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOClassificacaoOcorrencia)
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oRet As New List(Of BOClassificacaoOcorrencia)
		Dim oBOClassificacaoOcorrencia As BOClassificacaoOcorrencia
		If Trans Is Nothing Then
			Try
				Cnx = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("Classficações: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Cnx = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					' SqlSelect begins with "SELECT", so nMaxReg = 20 turns it into "SELECT TOP 20
					' COD_CLASSIFICACAO_OCORRENCIA ...". Zero or less returns all rows.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = Cnx
				If Trans IsNot Nothing Then
						oCmd.Transaction = Trans
				End If
				dr = oCmd.ExecuteReader
				Do Until Not dr.Read
					oBOClassificacaoOcorrencia = New BOClassificacaoOcorrencia
					CarregaDR(dr, oBOClassificacaoOcorrencia)
					oRet.Add(oBOClassificacaoOcorrencia)
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException("Erro durante a carga do array de classificações. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Cnx)
		End If
		If oEx IsNot Nothing Then
			Throw oEx
		End If
		Return oRet
	End Function
	''' <summary>
	''' Appends one condition for each field of Filtro that is set, joining them with AND after the
	''' first WHERE, and binds each value as a parameter on oCmd. A Nothing filter adds nothing, so
	''' the query returns all rows.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroClassificacaoOcorrencia, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro Is Nothing Then
			Return
		End If
		If Filtro.CodClassificacaoOcorrencia.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_CLASSIFICACAO_OCORRENCIA = @CodClassificacaoOcorrencia ")
			oCmd.Parameters.AddWithValue("@CodClassificacaoOcorrencia", Filtro.CodClassificacaoOcorrencia.Value)
		End If
		' In Visual Basic a Nothing string compares equal to String.Empty, so either value skips
		' the name filter.
		If Filtro.Nome <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' LIKE is used with the value exactly as given and no wildcards are added, so the
			' caller supplies any % or _. For example, "Abc%" matches names starting with Abc,
			' while "Abc" matches only that exact name.
			sb.Append("	P.NOME LIKE @Nome ")
			oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
		End If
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

	End Sub
	''' <summary>
	''' Provides the column list shared by every read. TSTAMP is cast to INT so it fits the Integer?
	''' field and can be compared using the same cast in Salva's UPDATE.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append("SELECT	COD_CLASSIFICACAO_OCORRENCIA ")
		sb.Append("	,NOME ")
		sb.Append("	,ATIVO ")
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	CLASSIFICACOES_OCORRENCIAS P ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies the current row into obj's fields, and the reader must already be positioned on a
	''' row. Database NULLs become empty nullables, except NOME, which becomes String.Empty.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOClassificacaoOcorrencia)
		If oDR.Item("COD_CLASSIFICACAO_OCORRENCIA") IsNot DBNull.Value Then
			obj._CodClassificacaoOcorrencia = oDR.Item("COD_CLASSIFICACAO_OCORRENCIA")
		Else
			obj._CodClassificacaoOcorrencia = New Integer?
		End If
		If oDR.Item("NOME") IsNot DBNull.Value Then
			obj._Nome = oDR.Item("NOME")
		Else
			obj._Nome = String.Empty
		End If
		If oDR.Item("ATIVO") IsNot DBNull.Value Then
			obj._Ativo = oDR.Item("ATIVO")
		Else
			obj._Ativo = New Boolean?
		End If
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._TStamp = oDR.Item("TSTAMP")
		Else
			obj._TStamp = New Integer?
		End If
	End Sub
	''' <summary>
	''' Inserts obj when it has no code and updates it otherwise. Afterwards it refreshes obj's code
	''' and TSTAMP from the database so the instance matches the stored row.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOClassificacaoOcorrencia, Optional Trans As Object = Nothing)
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim InTrans As Boolean
		Dim bInsert As Boolean
		If Trans Is Nothing Then
			InTrans = False
			Try
				Cnx = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End Try
		Else
			InTrans = True
			Cnx = Trans.Connection
		End If
		Try
			' When the caller passed no transaction, one is begun here so the write and the
			' read-backs below commit or roll back together.
			If Not InTrans Then
					Trans = Cnx.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = Cnx
				oCmd.Transaction = Trans
				sb = New System.Text.StringBuilder
				With oCmd
					' A missing code marks a new record. The table generates the key, so the key
					' column is absent from the column list.
					If Not obj._CodClassificacaoOcorrencia.HasValue Then
						bInsert = True
						sb.Append("INSERT INTO CLASSIFICACOES_OCORRENCIAS( ")
						sb.Append("	NOME ")
						sb.Append("	,ATIVO ")
						sb.Append(") VALUES ( ")
						sb.Append("	@Nome ")
						sb.Append("	,@Ativo ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE CLASSIFICACOES_OCORRENCIAS SET ")
						sb.Append("	NOME = @Nome ")
						sb.Append("	,ATIVO = @Ativo ")
						sb.Append("WHERE	COD_CLASSIFICACAO_OCORRENCIA = @COD_CLASSIFICACAO_OCORRENCIA ")
						' This is the optimistic check: the update matches only while the row's
						' TSTAMP still equals the value obj was loaded with. If another save
						' changed it in between, zero rows are affected.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._TStamp)
					End If
					' Shared parameters are bound after the SQL is chosen. For an insert, no
					' @COD_CLASSIFICACAO_OCORRENCIA is added, and the INSERT does not use it.
					ParametrosSqlCommand(oCmd, obj)
					.CommandText = sb.ToString
					' Zero rows means the row changed or vanished since it was loaded. The error
					' is kept in oEx and an own transaction is rolled back; Exit Try then runs
					' Finally to release the connection, and the error is thrown at the end. A
					' caller's transaction is left for the caller to handle.
					If .ExecuteNonQuery = 0 Then
						oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")))
						If Not InTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				sb = New System.Text.StringBuilder
				If bInsert Then
					' The insert parameters are cleared before the command is reused. @@IDENTITY
					' returns the last identity value generated on this connection, which becomes
					' obj's code.
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodClassificacaoOcorrencia = CInt(oCmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CLASSIFICACOES_OCORRENCIAS WHERE COD_CLASSIFICACAO_OCORRENCIA = @COD_CLASSIFICACAO_OCORRENCIA"
				oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO_OCORRENCIA", obj._CodClassificacaoOcorrencia.Value)
				obj._TStamp = CInt(oCmd.ExecuteScalar)
			End Using
			If Not InTrans Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' Duplicate-key error numbers get a message about repeated names, and any other SQL
			' error gets the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmClassificacoesOcorrenciasColNome"))), ex)
			Else
						oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End If
			' A transaction's Connection becomes Nothing once the transaction is no longer usable,
			' so Rollback is attempted only while it still is.
			If Not InTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
			End If
			Throw oEx
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			If Not InTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
			End If
			Throw oEx
		Finally
			If Not InTrans Then
					DBControl.ReleaseDBConnection(Cnx)
			End If
		End Try
		' This is reached only from the Exit Try path, where oEx holds the concurrency error.
		If oEx IsNot Nothing Then
			Throw oEx
		End If
	End Sub
	''' <summary>
	''' Deletes obj's row by code, inside a transaction of its own when none is passed. A code with
	''' no matching row affects zero rows and raises no error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOClassificacaoOcorrencia, Optional Trans As Object = Nothing)
		Dim Cnx As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim InTrans As Boolean
		If Trans Is Nothing Then
			InTrans = False
			Try
				Cnx = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End Try
		Else
			InTrans = True
			Cnx = Trans.Connection
		End If
		Try
			If Not InTrans Then
					Trans = Cnx.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = Cnx
				oCmd.Transaction = Trans
				With oCmd
					sb = New System.Text.StringBuilder
					sb.Append("DELETE FROM CLASSIFICACOES_OCORRENCIAS ")
					sb.Append("WHERE	COD_CLASSIFICACAO_OCORRENCIA = @COD_CLASSIFICACAO_OCORRENCIA ")
					' Calling .Value on an empty code throws inside the Try. That error is
					' reported with the removal message, and an own transaction is rolled back.
					.Parameters.AddWithValue("@COD_CLASSIFICACAO_OCORRENCIA", obj._CodClassificacaoOcorrencia.Value)
						.CommandText = sb.ToString
						.ExecuteNonQuery()
				End With
			End Using
			If Not InTrans Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' The error number SQL_POSSUI_DEPENDENCIAS selects a separate message key, and any
			' other SQL error gets the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			Else
						oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			End If
			If Not InTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular")), ex)
			If Not InTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
			End If
		End Try
		' Unlike Salva, the release happens after the Try, so both catch paths reach it before oEx
		' is rethrown.
		If Not InTrans Then
				DBControl.ReleaseDBConnection(Cnx)
		End If
		If oEx IsNot Nothing Then
			Throw oEx
		End If
	End Sub
	''' <summary>
	''' Binds the parameters shared by INSERT and UPDATE. An empty name or unset Ativo is sent as an
	''' explicitly typed DBNull (VarChar for NOME, Bit for ATIVO), so an empty name is stored as
	''' NULL.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOClassificacaoOcorrencia)
		With oCmd
			If obj._CodClassificacaoOcorrencia.HasValue Then
				.Parameters.AddWithValue("@COD_CLASSIFICACAO_OCORRENCIA", obj._CodClassificacaoOcorrencia.Value)
			End If
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@Nome", obj._Nome)
			Else
				.Parameters.Add("@Nome", SqlDbType.VarChar)
				.Parameters("@Nome").Value = DBNull.Value
			End If
			If obj._Ativo.HasValue Then
				.Parameters.AddWithValue("@Ativo", obj._Ativo)
			Else
				.Parameters.Add("@Ativo", SqlDbType.Bit)
				.Parameters("@Ativo").Value = DBNull.Value
			End If
		End With
	End Sub
End Class
