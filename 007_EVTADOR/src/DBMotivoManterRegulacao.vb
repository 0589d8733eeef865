' Reads and writes rows of the MOTIVOS_MANTER_REGULACAO table for BOMotivoManterRegulacao objects
' through SqlClient. Each method either uses the connection of a supplied transaction or opens its
' own from DBControl. It builds SQL text in a StringBuilder, wraps failures in an
' ApplicationException with a localized message, and releases only a connection it opened. Reads
' share SqlSelect for the column list, MontaFiltros for the optional WHERE clause, and CarregaDR
' to copy a reader row into the object's private fields. Salva and Remove change the main table
' and then a same-named history table in one transaction, which is committed only after both
' statements succeed when the method owns it.
Imports SyleNia
Imports System.Text
Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex

Public Class DBMotivoManterRegulacao
	Friend BOMotivoManterRegulacao As Object
	''' <summary>
	''' Loads the row whose COD_MOTMREG equals CodMotMReg into obj and returns True. If no row
	''' matches, it returns False and leaves obj untouched. Without Trans the connection comes from
	''' obj.CurrentDB. With Trans the command joins that transaction, and the connection is left
	''' open for the caller.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOMotivoManterRegulacao, ByVal CodMotMReg As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			Try
				cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once, since nothing has been acquired yet that
				' would need releasing.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		' Errors are held here instead of being thrown from the Catch. This lets the connection
		' release below run before the exception leaves the method.
		Dim oApplicationException As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bEncontrado As Boolean = False
		Try
			sb = New StringBuilder
			' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
			' appended directly.
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_MOTMREG = @COD_MOTMREG ")
			Using cmd As New SqlCommand(sb.ToString, cnn)
				cmd.Parameters.AddWithValue("@COD_MOTMREG", CodMotMReg)
				' A command on a connection with a pending local transaction must have its
				' Transaction set, or SqlClient refuses to run it.
				If Not Trans Is Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader()
				' Only the first row is read; any further rows are ignored.
				If dr.Read Then
					bEncontrado = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' The reader may still be open if ExecuteReader or CarregaDR failed, so it is closed
			' before the connection is released.
			DBControl.FechaDataReader(dr)
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
		End Try
		' An owned connection is released on both success and failure. A caller's transaction
		' connection stays open.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)
		If Not oApplicationException Is Nothing Then Throw oApplicationException
		Return bEncontrado
	End Function
	''' <summary>
	''' Looks up by exact NOME and loads the first row only. Without Trans it reads obj.CurrentDB.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOMotivoManterRegulacao, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			Try
				cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Dim cmd As SqlCommand
		Dim dr As SqlDataReader = Nothing
		Dim bEncontrado As Boolean = False
		Try
			cmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append(SqlSelect)
				' NOME is compared with =, not with LIKE as in MontaFiltros, so wildcard
				' characters in Nome match only literally.
				sb.Append("WHERE  NOME = @NOME ")
				cmd.Parameters.AddWithValue("@NOME", Nome)
				cmd.CommandText = sb.ToString
				cmd.Connection = cnn
				If Not Trans Is Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader()
				If dr.Read Then
					bEncontrado = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				dr = Nothing
			Finally
				' The command is disposed in Finally, so it is also disposed on error, before the
				' outer Catch wraps the exception.
				If Not cmd Is Nothing Then cmd.Dispose()
			End Try
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)
		If Not oApplicationException Is Nothing Then Throw oApplicationException
		Return bEncontrado
	End Function
	''' <summary>
	''' Fills oList with names ordered by NOME, leaving out any code listed in oExceptionList. oList
	''' is late bound. An AutoCompleteStringCollection receives only the names. Any other object
	''' must expose Items, which is cleared and refilled with ListItem(NOME, COD_MOTMREG). UseDB
	''' selects the database only when Trans is not given.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, Optional ByVal Filtro As FiltroMotivoManterRegulacao = Nothing, Optional ByVal oExceptionList As Object = Nothing, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			Try
				cnn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Dim cmd As SqlCommand
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Try
			cmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append("SELECT" & vbTab)
				' nMaxReg of 0 or less means no limit. For example, 50 gives SELECT TOP 50
				' COD_MOTMREG, NOME.
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("COD_MOTMREG, NOME ")
				sb.Append("FROM" & vbTab & "MOTIVOS_MANTER_REGULACAO AS P ")
				' MontaFiltros sets bWhere once it writes WHERE, so the exclusion clause below
				' knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sb, cmd, bWhere)
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					' Each excluded value gets its own parameter. Three items produce NOT IN (
					' @EXC0,@EXC1,@EXC2 ), each bound to that item's ListItem.Value.
					sb.Append(" COD_MOTMREG NOT IN ( ")
					Dim strList As New System.Text.StringBuilder
					Dim nExc As Integer = 0
					For Each oListItem As ListItem In oExceptionList.Items
						If strList.Length > 0 Then strList.Append(",")
						strList.Append("@EXC" & nExc.ToString)
						cmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oListItem.Value)
						nExc += 1
					Next
					sb.Append(strList.ToString())
					sb.Append(" ) ")
				End If
				' Sorts by the second selected column, NOME. When TOP is present, the rows kept
				' are the first ones in name order.
				sb.Append("ORDER BY 2 ")
				cmd.CommandText = sb.ToString
				cmd.Connection = cnn
				If Not Trans Is Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader()
				' The target type is recognized by its name, since oList is typed as Object.
				If oList.GetType().Name = "AutoCompleteStringCollection" Then
					While dr.Read
						oList.Add(dr(1).ToString())
					End While
				Else
					' Only this branch clears the target. The autocomplete collection is appended
					' to and keeps any earlier entries.
					oList.Items.Clear()
					While dr.Read
						' The code becomes the ListItem value as a string, the same form
						' oExceptionList items supply as Value.
						oList.Items.Add(New ListItem(dr(1).ToString(), CStr(dr(0))))
					End While
				End If
				dr.Close()
				dr = Nothing
			Finally
				If Not cmd Is Nothing Then cmd.Dispose()
			End Try
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOPlural")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)
		If Not oApplicationException Is Nothing Then Throw oApplicationException
    End Sub
    ''' <summary>
    ''' Returns each row matching Filtro as a new BOMotivoManterRegulacao. The order is whatever the
    ''' server returns, since no ORDER BY is added. If nothing matches, the result is an empty
    ''' array.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMotivoManterRegulacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOMotivoManterRegulacao()
        Dim cnn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
            End Try
        Else
            cnn = CType(Trans.Connection, SqlConnection)
        End If
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oMotivoManterRegulacao As BOMotivoManterRegulacao
        Dim alMotivoManterRegulacao As New ArrayList
        Try
            cmd = New SqlCommand
            Try
                sb = New StringBuilder
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Replace rewrites every SELECT in the text, and SqlSelect contains one. For
                    ' example, nMaxReg 10 gives SELECT TOP 10 followed by the tab and the column
                    ' list.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, cmd, bWhere)
                cmd.CommandText = sb.ToString
                cmd.Connection = cnn
                If Not Trans Is Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader()
                While dr.Read
                    oMotivoManterRegulacao = New BOMotivoManterRegulacao
                    CarregaDR(dr, oMotivoManterRegulacao)
                    alMotivoManterRegulacao.Add(oMotivoManterRegulacao)
                End While
                dr.Close()
                dr = Nothing
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)
        If Not oApplicationException Is Nothing Then Throw oApplicationException
        ' ToArray with the element type produces a typed array instead of Object().
        Return CType(alMotivoManterRegulacao.ToArray(GetType(BOMotivoManterRegulacao)), BOMotivoManterRegulacao())
    End Function
    ''' <summary>
    ''' Writes into oDados the number of rows matching oFiltro and their highest TSTAMP cast to INT.
    ''' </summary>
    Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, Optional ByVal oFiltro As FiltroMotivoManterRegulacao = Nothing, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			Try
				cnn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Dim cmd As SqlCommand
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Try
			cmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append("SELECT" & vbTab)
				sb.Append("COUNT(*) CONTA,   ")
				sb.Append("CAST(MAX( P." & "[TSTAMP]) AS INT ) MAX_TS ")
				sb.Append("FROM" & vbTab & "MOTIVOS_MANTER_REGULACAO AS P ")
				' Filter conditions refer to the alias P, which is declared in the FROM text just
				' above.
				MontaFiltros(oFiltro, sb, cmd, bWhere)
				cmd.CommandText = sb.ToString
				cmd.Connection = cnn
				If Not Trans Is Nothing Then cmd.Transaction = Trans
				dr = cmd.ExecuteReader()
				' An aggregate query without GROUP BY always returns one row. With zero matches,
				' CONTA is 0 and MAX_TS is NULL, so nConta becomes 0 and nMaxTS becomes Nothing.
				If dr.Read Then
					If dr("CONTA") IsNot DBNull.Value Then
						oDados.nConta = CType(dr("CONTA"), Integer)
					End If
					If dr("MAX_TS") IsNot DBNull.Value Then
						oDados.nMaxTS = CType(dr("MAX_TS"), Integer?)
					Else
						oDados.nMaxTS = Nothing
					End If
				End If
				dr.Close()
				dr = Nothing
			Finally
				If Not cmd Is Nothing Then cmd.Dispose()
			End Try
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOPlural")), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnn)
		If Not oApplicationException Is Nothing Then Throw oApplicationException
	End Sub
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMotivoManterRegulacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			If Filtro.CodMotMReg.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MOTMREG = @CodMotMReg ")
				oCmd.Parameters.AddWithValue("@CodMotMReg", Filtro.CodMotMReg.Value)
            End If
            If Filtro.CodMotMRegI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_MOTMREG >= @CodMotMRegI ")
                oCmd.Parameters.AddWithValue("@CodMotMRegI", Filtro.CodMotMRegI.Value)
            End If
            If Filtro.CodMotMRegF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_MOTMREG <= @CodMotMRegF ")
                oCmd.Parameters.AddWithValue("@CodMotMRegF", Filtro.CodMotMRegF.Value)
            End If
            ' Nome is used as a LIKE pattern exactly as passed, so any % wildcards come from the
            ' caller. In VB a Nothing string equals String.Empty, so Nothing also skips this
            ' condition.
            If Filtro.Nome <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
		End If
	End Sub
	''' <summary>
	''' TSTAMP is cast to INT here, so CarregaDR reads it as an Integer and Salva compares it in the
	''' same form. Callers append WHERE right after the trailing space, and CarregaArray rewrites
	''' the leading SELECT to add TOP.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "COD_MOTMREG ")
		sb.Append(vbTab & ",NOME ")
		sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM" & vbTab & "MOTIVOS_MANTER_REGULACAO AS P ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies the current reader row into obj's private fields. A NULL code or stamp becomes
	''' Nothing, and a NULL NOME becomes String.Empty. Columns are read by name, so the reader must
	''' select the columns of SqlSelect.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMotivoManterRegulacao)
		If oDR("COD_MOTMREG") IsNot DBNull.Value Then
			obj._CodMotMReg = CType(oDR("COD_MOTMREG"), Integer?)
		Else
			obj._CodMotMReg = Nothing
		End If
		If oDR("NOME") IsNot DBNull.Value Then
			obj._Nome = CStr(oDR("NOME"))
		Else
			obj._Nome = String.Empty
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	''' <summary>
	''' Inserts obj when it has no code yet, otherwise updates it under the TSTAMP check. Either way
	''' the same change is applied to the history table, the new identity is stored on insert, and
	''' obj's stamp is refreshed. Without Trans the method begins, commits or rolls back its own
	''' transaction. With Trans it only runs commands and leaves commit and rollback to the caller.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOMotivoManterRegulacao, Optional ByVal Trans As Object = Nothing)
		Dim bTransParam As Boolean
		Dim bIns As Boolean
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			bTransParam = False
			Try
				cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			bTransParam = True
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Try
			' An owned transaction lets the main write, the history write and the stamp read
			' commit together.
			If Not bTransParam Then Trans = cnn.BeginTransaction
			Using cmd As SqlCommand = New SqlCommand
				cmd.Connection = cnn
				cmd.Transaction = Trans
				If DBControl.UtilizarLinkServer Then
					' SQL Server generally requires XACT_ABORT ON for data changes through a
					' linked server inside a transaction. It also makes any runtime error abort
					' the whole transaction.
					cmd.CommandText = "SET XACT_ABORT ON"
					cmd.ExecuteNonQuery()
				End If
				sb = New StringBuilder
				With cmd
					' A code without a value marks an object that has not been stored. bIns
					' records this for the history step and for clearing the code after a failure.
					If Not obj._CodMotMReg.HasValue Then
						bIns = True
						sb.Append("INSERT INTO MOTIVOS_MANTER_REGULACAO( ")
						sb.Append(vbTab & "NOME ")
						sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@NOME ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE MOTIVOS_MANTER_REGULACAO SET ")
						sb.Append(vbTab & "NOME = @NOME ")
						sb.Append("WHERE" & vbTab & "COD_MOTMREG = @COD_MOTMREG ")
						' Optimistic concurrency check. TSTAMP is read as INT by SqlSelect, so the
						' row's stamp is cast to INT before comparing. The update matches only if
						' the row is unchanged since it was loaded; otherwise zero rows are
						' affected.
						sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' @COD_MOTMREG is added only when the code has a value. The insert therefore
					' carries just @NOME, while the update carries @TSTAMP, @COD_MOTMREG and
					' @NOME.
					ParametrosSqlCommand(cmd, obj)
					.CommandText = sb.ToString
					' On update, zero rows means the stamp changed or the row was deleted. The
					' error is recorded and an owned transaction is rolled back. Exit Try then
					' skips the history and stamp steps, the Finally releases the connection, and
					' the last line of the method throws.
					If .ExecuteNonQuery = 0 Then
						oApplicationException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")))
						If Not bTransParam Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				Dim sTabHist As String
				If DBControl.UtilizarLinkServer Then
					' The history table has the same name in the database named by
					' DBControl.UserDW. It is reached through the SAPH_Historico linked server
					' when UtilizarLinkServer is set.
					sTabHist = String.Format("SAPH_Historico.{0}.dbo.MOTIVOS_MANTER_REGULACAO", DBControl.UserDW)
				Else
					sTabHist = String.Format("{0}.dbo.MOTIVOS_MANTER_REGULACAO", DBControl.UserDW)
				End If
				sb = New StringBuilder
				If bIns Then
					cmd.Parameters.Clear()
					' Read on the same connection right after the INSERT, @@IDENTITY gives the
					' last identity generated in this session. The parameters are cleared first
					' because this query takes none.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodMotMReg = CType(cmd.ExecuteScalar, Integer)

					' The history row is written with the same code as the main row, passed
					' explicitly.
					sb.Append(String.Format("INSERT INTO {0}(COD_MOTMREG, NOME ", sTabHist))
					sb.Append(") VALUES ( ")
					sb.Append(vbTab & "@COD_MOTMREG ")
					sb.Append(vbTab & ",@NOME ")
					sb.Append(") ")
				Else
					' The history update has no stamp condition; it matches on the code alone.
					cmd.Parameters.Clear()
					sb.Append(String.Format("UPDATE {0} SET ", sTabHist))
					sb.Append(vbTab & "NOME = @NOME ")
					sb.Append("WHERE" & vbTab & "COD_MOTMREG = @COD_MOTMREG ")
				End If
				ParametrosSqlCommand(cmd, obj)
				cmd.CommandText = sb.ToString
				' If the history row is missing, zero rows are affected here. The whole save is
				' then rolled back with the same changed-data message.
				If cmd.ExecuteNonQuery = 0 Then
					oApplicationException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")))
					If Not bTransParam Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MOTIVOS_MANTER_REGULACAO WHERE COD_MOTMREG = @COD_MOTMREG"
				cmd.Parameters.AddWithValue("@COD_MOTMREG", obj._CodMotMReg.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar())
			End Using
			' Commit happens only here, after both writes and the stamp read have succeeded.
			If Not bTransParam Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As System.Data.SqlClient.SqlException
			' The two error numbers compared here produce a message that names the NOME column as
			' not allowed to repeat. Any other SQL error gets the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmMotivosManterRegulacaoColNOME"))), ex)
			Else
				oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End If
			If Not bTransParam AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection is Nothing once the server has already ended the
				' transaction, for example through XACT_ABORT. Rollback is therefore called only
				' while the transaction is still live.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing from the Catch still runs the Finally first, so the code is cleared and the
			' connection released before the exception leaves.
			Throw oApplicationException
		Catch ex As Exception
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			If Not bTransParam AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oApplicationException
		Finally
			' After a failed insert, obj may already hold the identity read back. Clearing it
			' keeps obj marked as new, so a retry inserts again.
			If bIns AndAlso oApplicationException IsNot Nothing Then obj._CodMotMReg = Nothing
			If Not bTransParam Then DBControl.ReleaseDBConnection(cnn)
		End Try
		' Reached with an error only after the zero-row cases that use Exit Try, since both Catch
		' blocks throw directly.
		If Not oApplicationException Is Nothing Then Throw oApplicationException
	End Sub
	''' <summary>
	''' Deletes obj's row by code from the main table and then from the history table in one
	''' transaction. An empty code makes .Value throw inside the Try, so the call ends in the
	''' generic removal error. Zero deleted rows is not treated as an error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOMotivoManterRegulacao, Optional ByVal Trans As Object = Nothing)
		Dim bTransParam As Boolean
		Dim cnn As SqlConnection = Nothing
		If Trans Is Nothing Then
			bTransParam = False
			Try
				cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End Try
		Else
			bTransParam = True
			cnn = CType(Trans.Connection, SqlConnection)
		End If
		Dim sb As StringBuilder
		Dim oApplicationException As ApplicationException = Nothing
		Try
			If Not bTransParam Then Trans = cnn.BeginTransaction
			Dim cmd As SqlCommand = New SqlCommand
			Try
				cmd.Connection = cnn
				cmd.Transaction = Trans
				With cmd
					If DBControl.UtilizarLinkServer Then
						cmd.CommandText = "SET XACT_ABORT ON"
						cmd.ExecuteNonQuery()
					End If
					sb = New StringBuilder
					sb.Append("DELETE FROM MOTIVOS_MANTER_REGULACAO ")
					sb.Append("WHERE" & vbTab & "COD_MOTMREG = @COD_MOTMREG ")
					.Parameters.AddWithValue("@COD_MOTMREG", obj._CodMotMReg.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
					sb = New StringBuilder
					If DBControl.UtilizarLinkServer Then
						' {0} is the Integer code and {1} the history table. For example, code 7
						' gives DELETE FROM <history table> WHERE COD_MOTMREG = 7.
						sb.Append(String.Format("DELETE FROM {1} WHERE COD_MOTMREG = {0} ", obj._CodMotMReg.Value, String.Format("SAPH_Historico.{0}.dbo.MOTIVOS_MANTER_REGULACAO", DBControl.UserDW)))
					Else
						sb.Append(String.Format("DELETE FROM {1} WHERE COD_MOTMREG = {0} ", obj._CodMotMReg.Value, String.Format("{0}.dbo.MOTIVOS_MANTER_REGULACAO", DBControl.UserDW)))
					End If
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			Finally
				If Not cmd Is Nothing Then cmd.Dispose()
			End Try
			If Not bTransParam Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' The error number compared here produces a message saying the record has dependents.
			' Other SQL errors get the generic removal message, which is thrown after the Finally.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			Else
				oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			End If
			If Not bTransParam AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular")), ex)
			If Not bTransParam AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Finally
			' An owned connection is released whether the removal succeeded or failed.
			If Not bTransParam Then DBControl.ReleaseDBConnection(cnn)
		End Try
		If Not oApplicationException Is Nothing Then Throw oApplicationException
	End Sub
	''' <summary>
	''' An empty or Nothing name is sent as a VarChar NULL, so it is stored as NULL and not as an
	''' empty string. CarregaDR turns that NULL back into String.Empty.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOMotivoManterRegulacao)
		With oCmd
			If obj._CodMotMReg.HasValue Then .Parameters.AddWithValue("@COD_MOTMREG", obj._CodMotMReg.Value)
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
		End With
	End Sub
End Class
