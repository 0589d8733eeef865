Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBTipoEquipe
	Friend BOTipoEquipe As Object

	''' <summary>
	''' Loads the row with the given code into obj and returns True; when no row matches it returns
	''' False and leaves obj's fields unchanged.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOTipoEquipe, ByVal CodTipoEquipe As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		oDR As SqlDataReader = Nothing,
		bAchou As Boolean = False

		' Without a transaction, the connection comes from obj.CurrentDB and this method owns it.
		' With a transaction, the transaction's own connection is borrowed and is never released
		' here. A failure to connect is thrown at once, because there is nothing to release yet.
		If Trans Is Nothing Then
			Try
				oCon = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			oCon = Trans.Connection
		End If

		Try

			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)
			sSQL.Append("WHERE  COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")

			Using oCmd As New SqlCommand(sSQL.ToString, oCon)
				oCmd.Parameters.AddWithValue("@COD_TIPO_EQUIPE", CodTipoEquipe)
				If Not Trans Is Nothing Then
					' A command on a connection with a pending transaction must be enlisted in it,
					' or SqlClient refuses to execute it.
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				If oDR.Read Then
					bAchou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()

			End Using
		Catch ex As Exception
			' Query errors are not thrown here. They are kept in oException and thrown only after
			' the owned connection has been released.
			DBControl.FechaDataReader(oDR)
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCon)
		End If
		' Throwing comes after the release on purpose, so a failed load never leaves an owned
		' connection open.
		If Not oException Is Nothing Then
			Throw oException
		End If

		Return bAchou

	End Function


	''' <summary>
	''' Same as Carrega but by NOME, against obj.CurrentDB. Only the first row read is used.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOTipoEquipe, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
		' The Trans parameter follows the same ownership rule as in Carrega: a supplied
		' transaction's connection is used but never released here.
		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		oDR As SqlDataReader = Nothing,
		bAchou As Boolean = False

		If Trans Is Nothing Then
			Try
				oCon = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			oCon = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				sSQL.Append("WHERE  NOME = @NOME ")
				oCmd.Parameters.AddWithValue("@NOME", Nome)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oCon
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				If oDR.Read Then
					bAchou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				oDR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCon)
		End If
		If Not oException Is Nothing Then
			Throw oException
		End If

		Return bAchou

	End Function

	''' <summary>
	''' Refills oList with one entry per matching row, ordered by name. Rows whose code appears
	''' among oExceptionList's item values are left out. nMaxReg of 0 or less means no row limit.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		oDR As SqlDataReader = Nothing,
		bWhere As Boolean = False

		If Trans Is Nothing Then
			Try
				' Unlike Carrega, this always connects to the Producao database, because it has no
				' object to take CurrentDB from.
				oCon = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			oCon = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append("SELECT	")
				' For example, nMaxReg = 20 gives "SELECT TOP 20 COD_TIPO_EQUIPE, NOME". The alias
				' P set on the next lines lets the P.-qualified conditions from MontaFiltros
				' resolve.
				If nMaxReg > 0 Then sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sSQL.Append("COD_TIPO_EQUIPE, NOME ")
				sSQL.Append("FROM	TIPOS_EQUIPES AS P ")
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				' The exclusion clause is appended after MontaFiltros, so bWhere tells it whether
				' to open a WHERE or to continue with AND.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					sSQL.Append(" COD_TIPO_EQUIPE NOT IN ( ")

					Dim oEntity As SyleNia.ListItem,
					oSB As New StringBuilder,
					nExc As Integer = 0

					' Each excluded code gets its own parameter. For example, three items produce
					' "COD_TIPO_EQUIPE NOT IN ( @EXC0,@EXC1,@EXC2 )", with the items' Value
					' properties bound in order.
					For Each oEntity In oExceptionList.Items

						If oSB.Length > 0 Then oSB.Append(",")
						oSB.Append("@EXC" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oEntity.Value)
						nExc += 1

					Next

					sSQL.Append(oSB.ToString)
					sSQL.Append(" ) ")

				End If

				' Column 2 of this select list is NOME.
				sSQL.Append("ORDER BY 2 ")
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oCon
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
				' the previous items in place.
				oList.Items.Clear()
				Do While oDR.Read

					' NOME (column 1) is passed first and the code (column 0) second, both
					' converted to String.
					oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))

				Loop
				oDR.Close()
				oDR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_EQUIPESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCon)
		End If
		If Not oException Is Nothing Then
			Throw oException
		End If

	End Sub


	''' <summary>
	''' Returns a new BOTipoEquipe for every matching row, in the order the server returns them.
	''' When nothing matches, the result is an empty array rather than Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTipoEquipe()

		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		oDR As SqlDataReader = Nothing,
		bWhere As Boolean = False,
		colRetorno As New ArrayList, oObj As BOTipoEquipe

		If Trans Is Nothing Then
			Try
				oCon = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			oCon = Trans.Connection
		End If

		Try

			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)
				' Inserts the limit after the select keyword that opens SqlSelect. For example,
				' nMaxReg = 50 gives "SELECT TOP 50 AMBULATORIAL ...". This must run before
				' MontaFiltros appends anything.
				If nMaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oCon
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, SqlTransaction)
				End If

				oDR = oCmd.ExecuteReader
				Do While oDR.Read
					oObj = New BOTipoEquipe
					CarregaDR(oDR, oObj)
					colRetorno.Add(oObj)
				Loop
				oDR.Close()
				oDR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_EQUIPESPlural")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCon)
		End If
		If Not oException Is Nothing Then
			Throw oException
		End If

		Return CType(colRetorno.ToArray(GetType(BOTipoEquipe)), BOTipoEquipe())

	End Function


	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

		If Not Filtro Is Nothing Then

			If Filtro.Ambulatorial.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.AMBULATORIAL = @Ambulatorial ")
				oCmd.Parameters.AddWithValue("@Ambulatorial", Filtro.Ambulatorial.Value)
			End If

			If Filtro.Apoio.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.APOIO = @Apoio ")
				oCmd.Parameters.AddWithValue("@Apoio", Filtro.Apoio.Value)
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

			If Filtro.CodTipoEquipe.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
			End If


			If Filtro.CodTipoEquipeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' CodTipoEquipeI and CodTipoEquipeF together form an inclusive range. Either one
				' can be set alone to give an open-ended range.
				sb.Append("	P.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
			End If

			If Filtro.CodTipoEquipeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
			End If

			If Filtro.Medicalizada.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.MEDICALIZADA = @Medicalizada ")
				oCmd.Parameters.AddWithValue("@Medicalizada", Filtro.Medicalizada.Value)
			End If

			' In VB, a Nothing string compares equal to String.Empty, so both skip this filter.
			' LIKE only matches patterns if the caller puts wildcards into Nome.
			If Filtro.Nome <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If

			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Keeps rows whose INT-cast stamp is greater than the given value, compared the
				' same way SqlSelect reads TSTAMP.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If

		End If

	End Sub

	''' <summary>
	''' Column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads these columns by
	''' name, so a column removed here breaks CarregaDR.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sql As New StringBuilder

		sql.Append("SELECT	AMBULATORIAL ")
		sql.Append("	,APOIO ")
		sql.Append("	,ATIVO ")
		sql.Append("	,COD_TIPO_EQUIPE ")
		sql.Append("	,MEDICALIZADA ")
		sql.Append("	,NOME ")
		sql.Append(" , PCNES ")
		' Cast to INT so the value fits _Tstamp; Salva compares it as INT for the concurrency check.
		sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sql.Append("FROM	TIPOS_EQUIPES P ")

		Return sql.ToString

	End Function

	''' <summary>
	''' A NULL boolean, code or stamp column becomes Nothing. A NULL NOME or PCNES becomes
	''' String.Empty. ParametrosSqlCommand maps those values back to NULL, so an empty name or PCNES
	''' is stored as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoEquipe)
		If Not oDR("AMBULATORIAL") Is DBNull.Value Then
			obj._Ambulatorial = CType(oDR("AMBULATORIAL"), Nullable(Of Boolean))
		Else
			obj._Ambulatorial = Nothing
		End If
		If Not oDR("APOIO") Is DBNull.Value Then
			obj._Apoio = CType(oDR("APOIO"), Nullable(Of Boolean))
		Else
			obj._Apoio = Nothing
		End If
		If Not oDR("ATIVO") Is DBNull.Value Then
			obj._Ativo = CType(oDR("ATIVO"), Nullable(Of Boolean))
		Else
			obj._Ativo = Nothing
		End If
		If Not oDR("COD_TIPO_EQUIPE") Is DBNull.Value Then
			obj._CodTipoEquipe = CType(oDR("COD_TIPO_EQUIPE"), Nullable(Of Int32))
		Else
			obj._CodTipoEquipe = Nothing
		End If
		If Not oDR("MEDICALIZADA") Is DBNull.Value Then
			obj._Medicalizada = CType(oDR("MEDICALIZADA"), Nullable(Of Boolean))
		Else
			obj._Medicalizada = Nothing
		End If
		If Not oDR("NOME") Is DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If
		If Not oDR("PCNES") Is DBNull.Value Then
			obj._PCNES = CType(oDR("PCNES"), String)
		Else
			obj._PCNES = String.Empty
		End If
		If Not oDR("TSTAMP") Is DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Int32))
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts when obj has no code and updates otherwise. The history table receives the same
	''' change in the same transaction. On success, obj holds its code (after an insert) and the new
	''' stamp, ready for the next save.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOTipoEquipe, Optional ByVal Trans As Object = Nothing)

		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		bTransExterna As Boolean,
		bInsert As Boolean

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oCon = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			' bTransExterna is True when the caller supplied the transaction. In that case this
			' method never begins, commits, rolls back or releases anything; the caller owns all
			' of that.
			bTransExterna = True
			oCon = Trans.Connection
		End If

		Try

			If Not bTransExterna Then
				Trans = oCon.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = oCon
				oCmd.Transaction = CType(Trans, SqlTransaction)
				' With a linked server, SQL Server requires XACT_ABORT ON for data changes through
				' it inside a transaction. With it on, an error in either statement also aborts
				' the whole transaction.
				If DBControl.UtilizarLinkServer Then
					oCmd.CommandText = "SET XACT_ABORT ON"
					oCmd.ExecuteNonQuery()
				End If

				sSQL = New StringBuilder
				With oCmd
					If Not obj._CodTipoEquipe.HasValue Then
						bInsert = True
						sSQL.Append("INSERT INTO TIPOS_EQUIPES( ")
						sSQL.Append("	AMBULATORIAL ")
						sSQL.Append("	,APOIO ")
						sSQL.Append("	,ATIVO ")
						sSQL.Append("	,MEDICALIZADA ")
						sSQL.Append("	,NOME ")
						sSQL.Append(" , PCNES ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@AMBULATORIAL ")
						sSQL.Append("	,@APOIO ")
						sSQL.Append("	,@ATIVO ")
						sSQL.Append("	,@MEDICALIZADA ")
						sSQL.Append("	,@NOME ")
						sSQL.Append(" ,@PCNES ")
						sSQL.Append(") ")

					Else

						sSQL.Append("UPDATE TIPOS_EQUIPES SET ")
						sSQL.Append("	AMBULATORIAL = @AMBULATORIAL ")
						sSQL.Append("	,APOIO = @APOIO ")
						sSQL.Append("	,ATIVO = @ATIVO ")
						sSQL.Append("	,MEDICALIZADA = @MEDICALIZADA ")
						sSQL.Append("	,NOME = @NOME ")
						sSQL.Append(" , PCNES = @PCNES ")
						sSQL.Append("WHERE	COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
						' Optimistic concurrency check. The row is updated only if its TSTAMP
						' still equals the value read by SqlSelect, which was cast to INT there
						' as the column is here. If another save changed the row since it was
						' loaded, no row matches.
						sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

					End If
					DBTipoEquipe.ParametrosSqlCommand(oCmd, obj)
					.CommandText = sSQL.ToString
					' Zero rows affected means the stamp no longer matched or the row is gone. The
					' changed-data error is kept, and only a transaction owned here is rolled
					' back; a caller's transaction must be rolled back by the caller. Exit Try
					' runs the Finally block, and the error is thrown at the end of the method.
					If .ExecuteNonQuery = 0 Then
						oException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_EQUIPESSingular")))
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					' After an insert the code is still empty, so @@IDENTITY locates the new row.
					' After an update the bound code is used.
					.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_EQUIPES WHERE COD_TIPO_EQUIPE = " & If(obj._CodTipoEquipe.HasValue, "@COD_TIPO_EQUIPE", "@@IDENTITY")
					' Storing the new stamp lets a second Salva on the same object pass the
					' concurrency check instead of failing with the changed-data error.
					obj._Tstamp = CInt(.ExecuteScalar)

				End With

				Dim tabelaHist As String

				If DBControl.UtilizarLinkServer Then
					tabelaHist = String.Format("SAPH_Historico.{0}.dbo.TIPOS_EQUIPES", DBControl.UserDW)
				Else
					tabelaHist = String.Format("{0}.dbo.TIPOS_EQUIPES", DBControl.UserDW)
				End If

				sSQL = New StringBuilder

				If bInsert Then

					' Parameters are cleared before the history command is built, so
					' ParametrosSqlCommand does not add each name a second time.
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					' This assignment must come before ParametrosSqlCommand below, because that
					' method binds @COD_TIPO_EQUIPE only when the code has a value, and the
					' history insert needs it.
					obj._CodTipoEquipe = CInt(oCmd.ExecuteScalar)

					sSQL.Append(String.Format("INSERT INTO {0}(AMBULATORIAL, APOIO, ATIVO, COD_TIPO_EQUIPE, MEDICALIZADA, NOME, PCNES ", tabelaHist))
					sSQL.Append(") VALUES ( ")
					sSQL.Append("	@AMBULATORIAL ")
					sSQL.Append("	,@APOIO ")
					sSQL.Append("	,@ATIVO ")
					sSQL.Append("	,@COD_TIPO_EQUIPE ")
					sSQL.Append("	,@MEDICALIZADA ")
					sSQL.Append("	,@NOME ")
					sSQL.Append(" ,@PCNES ")
					sSQL.Append(") ")

				Else

					oCmd.Parameters.Clear()
					sSQL.Append(String.Format("UPDATE {0} SET ", tabelaHist))
					sSQL.Append("	AMBULATORIAL = @AMBULATORIAL ")
					sSQL.Append("	,APOIO = @APOIO ")
					sSQL.Append("	,ATIVO = @ATIVO ")
					sSQL.Append("	,MEDICALIZADA = @MEDICALIZADA ")
					sSQL.Append("	,NOME = @NOME ")
					sSQL.Append(" ,PCNES = @PCNES ")
					sSQL.Append("WHERE	COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")

				End If

				DBTipoEquipe.ParametrosSqlCommand(oCmd, obj)
				oCmd.CommandText = sSQL.ToString
				' If the history row is missing, an owned transaction is rolled back. That also
				' undoes the change to the main table, so the two tables stay in step.
				If oCmd.ExecuteNonQuery = 0 Then
					oException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_EQUIPESSingular")))
					If Not bTransExterna Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If
					Exit Try
				End If

			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' A unique-key violation is reported as a repeated NOME, using the NOME column caption
			' in the message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Violação de UNIQUE KEY em campo modificado
				oException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTIPOS_EQUIPESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposEquipesColNOME"))), ex)
			Else
				oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				' A SqlTransaction whose Connection is Nothing has already been committed or
				' rolled back, for example by the server after XACT_ABORT, and calling Rollback on
				' it would throw.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oException

		Catch ex As Exception
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oException

		Finally
			' A failed insert clears the code that may have been set from @@IDENTITY. Otherwise a
			' retry of Salva would take the UPDATE path for a row that was never committed.
			If bInsert AndAlso oException IsNot Nothing Then obj._CodTipoEquipe = Nothing

			' This runs on success, on Exit Try and on thrown exceptions alike, so an owned
			' connection is always released.
			If Not bTransExterna Then DBControl.ReleaseDBConnection(oCon)

		End Try

		' Reached with an error only through the two Exit Try paths, because both Catch blocks
		' throw on their own.
		If Not oException Is Nothing Then Throw oException

	End Sub


	''' <summary>
	''' Deletes the row from the main table and then from the history table in one transaction.
	''' Unlike Salva, it does not check row counts, so deleting a code that no longer exists is not
	''' an error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOTipoEquipe, Optional ByVal Trans As Object = Nothing)

		Dim oCon As SqlConnection = Nothing,
		sSQL As StringBuilder,
		oException As ApplicationException = Nothing,
		bTransExterna As Boolean

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oCon = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oCon = Trans.Connection
		End If

		Try

			If Not bTransExterna Then
				Trans = oCon.BeginTransaction
			End If

			Using oCmd As New SqlCommand
				oCmd.Connection = oCon
				oCmd.Transaction = CType(Trans, SqlTransaction)

				With oCmd
					If DBControl.UtilizarLinkServer Then
						oCmd.CommandText = "SET XACT_ABORT ON"
						oCmd.ExecuteNonQuery()
					End If

					sSQL = New StringBuilder
					' Deleta o registro atual
					sSQL.Append("DELETE FROM TIPOS_EQUIPES ")
					sSQL.Append("WHERE	COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
					' If obj has no code, .Value throws here, before any delete is sent. The
					' general Catch below wraps that as a removal error and rolls back an owned
					' transaction.
					.Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()

					sSQL = New StringBuilder
					If DBControl.UtilizarLinkServer Then
						' The history delete has the code written into its text, so the
						' @COD_TIPO_EQUIPE parameter already on the command goes unused by this
						' statement.
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TIPO_EQUIPE = {0} ", obj._CodTipoEquipe.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_EQUIPES", DBControl.UserDW)))
					Else
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TIPO_EQUIPE = {0} ", obj._CodTipoEquipe.Value, String.Format("{0}.dbo.TIPOS_EQUIPES", DBControl.UserDW)))
					End If
					.CommandText = sSQL.ToString
					.ExecuteNonQuery()

				End With

			End Using

			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'Violação ao deletar em outra tabela por causa de chave estrangeira
				oException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			Else
				oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_EQUIPESSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Unlike Salva, the Catch blocks here do not throw. The owned connection is released
		' first, and the kept error is thrown afterwards.
		If Not bTransExterna Then
			DBControl.ReleaseDBConnection(oCon)
		End If
		If Not oException Is Nothing Then
			Throw oException
		End If

	End Sub

	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTipoEquipe)

		With oCmd
			If obj._CodTipoEquipe.HasValue Then
				.Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
			End If
			If obj._Ambulatorial.HasValue Then
				.Parameters.AddWithValue("@AMBULATORIAL", obj._Ambulatorial.Value)
			Else
				.Parameters.Add("@AMBULATORIAL", SqlDbType.Bit)
				.Parameters("@AMBULATORIAL").Value = DBNull.Value
			End If
			If obj._Apoio.HasValue Then
				.Parameters.AddWithValue("@APOIO", obj._Apoio.Value)
			Else
				.Parameters.Add("@APOIO", SqlDbType.Bit)
				.Parameters("@APOIO").Value = DBNull.Value
			End If
			If obj._Ativo.HasValue Then
				.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
			Else
				.Parameters.Add("@ATIVO", SqlDbType.Bit)
				.Parameters("@ATIVO").Value = DBNull.Value
			End If
			If obj._Medicalizada.HasValue Then
				.Parameters.AddWithValue("@MEDICALIZADA", obj._Medicalizada.Value)
			Else
				.Parameters.Add("@MEDICALIZADA", SqlDbType.Bit)
				.Parameters("@MEDICALIZADA").Value = DBNull.Value
			End If
			If obj._Nome <> String.Empty Then
				.Parameters.AddWithValue("@NOME", obj._Nome)
			Else
				.Parameters.Add("@NOME", SqlDbType.VarChar)
				.Parameters("@NOME").Value = DBNull.Value
			End If
			If obj._PCNES <> String.Empty Then
				.Parameters.AddWithValue("@PCNES", obj._PCNES)
			Else
				.Parameters.Add("@PCNES", SqlDbType.VarChar)
				.Parameters("@PCNES").Value = DBNull.Value
			End If
		End With

	End Sub

End Class
