' Reads and writes rows of the CHECKLIST_TERMOS_ACEITOS table through ADO.NET and maps them onto
' BOChecklistTermoAceito objects. Each public method follows one pattern. It borrows a connection
' from DBControl unless a late-bound transaction object is passed; in that case it reuses that
' object's Connection and leaves ownership with the caller. It then runs a parameterised command,
' wraps any failure in an ApplicationException, and releases only a connection it opened itself.
' SqlSelect supplies the shared column list, MontaFiltros appends WHERE conditions from a filter,
' and CarregaDR copies a reader row into an object, so all three must agree on column names and on
' the alias P. Salva and Remove open and commit their own transaction when none is given, and
' Salva uses TSTAMP read as INT to detect concurrent changes.
Imports TeldeRex
Imports SyleNia

Namespace Checklist
	Public Class DBChecklistTermoAceito

#Region " Constructors "

		''' <summary>
		''' Loads the row whose COD_CHECKLIST_TERMO_ACEITO equals the given code into obj and
		''' returns True, or returns False and leaves obj untouched when no row matches. When Trans
		''' is supplied it must expose Connection and be castable to SqlTransaction, because both
		''' are used on it.
		''' </summary>
		Public Shared Function Carrega(ByRef obj As BOChecklistTermoAceito _
				, ByVal CodChecklistTermoAceito As Int32 _
				, Optional ByVal Trans As Object = Nothing) As Boolean

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing
			Dim dr As SqlClient.SqlDataReader = Nothing
			Dim bResultado As Boolean = False

			' Without a transaction the connection comes from DBControl; a failure here is
			' rethrown at once, since nothing has been opened that needs releasing.
			If Trans Is Nothing Then
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				cn = Trans.Connection
			End If

			Try
				sb = New System.Text.StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  COD_CHECKLIST_TERMO_ACEITO = @COD_CHECKLIST_TERMO_ACEITO ")

				Using cm As New System.Data.SqlClient.SqlCommand(sb.ToString, cn)
					cm.Parameters.AddWithValue("@COD_CHECKLIST_TERMO_ACEITO", CodChecklistTermoAceito)

					If Not Trans Is Nothing Then
						cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If

					dr = cm.ExecuteReader()
					' Only the first row is read; any further rows are ignored.
					If dr.Read Then
						bResultado = True
						CarregaDR(dr, obj)
					End If
					dr.Close()
				End Using

			Catch exp As Exception
				' The wrapped exception is kept in appEx rather than thrown here, so the
				' connection can still be released before it propagates.
				DBControl.FechaDataReader(dr)
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
			End Try

			' The connection is released only when this method obtained it; a caller's transaction
			' connection stays open for the caller's later commands.
			If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
			If Not appEx Is Nothing Then
				Throw appEx
			End If

			Return bResultado
		End Function

		''' <summary>
		''' Works like Carrega but finds the row by the pair COD_USUARIO and COD_CHECKLIST_TERMO,
		''' returning True when a row was found and copied into obj.
		''' </summary>
		Public Shared Function CarregaAK1(ByRef obj As BOChecklistTermoAceito _
				, ByVal CodUsuario As Int32 _
				, ByVal CodChecklistTermo As Int32 _
				, Optional ByVal Trans As Object = Nothing)

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing
			Dim cm As SqlClient.SqlCommand
			Dim dr As SqlClient.SqlDataReader = Nothing
			Dim bResultado As Boolean = False

			If Trans Is Nothing Then
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				cn = Trans.Connection
			End If

			Try
				cm = New System.Data.SqlClient.SqlCommand

				Try
					sb = New System.Text.StringBuilder
					sb.Append(SqlSelect)
					sb.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
					' Each parameter is added to cm while its placeholder is appended, so every
					' name in the text already has a value by the time CommandText is assigned.
					cm.Parameters.AddWithValue("@COD_USUARIO", CodUsuario)
					sb.Append("AND  COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO ")
					cm.Parameters.AddWithValue("@COD_CHECKLIST_TERMO", CodChecklistTermo)

					cm.CommandText = sb.ToString
					cm.Connection = cn
					If Not Trans Is Nothing Then
						cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If
					dr = cm.ExecuteReader()
					If dr.Read Then
						bResultado = True
						CarregaDR(dr, obj)
					End If
					dr.Close()
					' The reader is cleared after closing, so that if a later step fails the catch
					' block does not hand an already closed reader to FechaDataReader.
					dr = Nothing
				Finally
					' The command is disposed whether or not the query succeeded; any exception
					' still reaches the outer catch afterwards.
					If Not cm Is Nothing Then cm.Dispose()
				End Try

			Catch exp As Exception
				DBControl.FechaDataReader(dr)
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
			End Try

			If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
			If Not appEx Is Nothing Then
				Throw appEx
			End If

			Return bResultado
		End Function

		''' <summary>
		''' oList and oExceptionList are late-bound and must expose Items. Items in the exception
		''' list must be SyleNia.ListItem whose Value is a COD_CHECKLIST_TERMO_ACEITO. nMaxReg of 0
		''' or less means no row limit.
		''' </summary>
		Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
				, ByVal Filtro As FiltroChecklistTermoAceito _
				, ByVal oExceptionList As Object _
				, Optional ByVal nMaxReg As Int32 = 0 _
				, Optional ByVal Trans As Object = Nothing)

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing
			Dim cm As SqlClient.SqlCommand
			Dim dr As SqlClient.SqlDataReader = Nothing
			Dim bWhere As Boolean = False

			If Trans Is Nothing Then
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				cn = Trans.Connection
			End If

			Try
				cm = New System.Data.SqlClient.SqlCommand

				Try
					sb = New System.Text.StringBuilder
					sb.Append("SELECT	")
					' TOP is added only for a positive nMaxReg; for example, 50 gives "SELECT TOP
					' 50 COD_CHECKLIST_TERMO_ACEITO, COD_USUARIO".
					If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
					sb.Append("COD_CHECKLIST_TERMO_ACEITO, COD_USUARIO ")
					sb.Append("FROM	CHECKLIST_TERMOS_ACEITOS AS P ")
					' MontaFiltros reports through bWhere whether it has already opened a WHERE
					' clause, so the exception clause below knows whether to start with WHERE or
					' AND.
					MontaFiltros(Filtro, sb, cm, bWhere)

					'Processando a lista de exceções
					If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
						' An empty or Nothing exception list skips this block entirely, so the
						' query never contains an empty NOT IN list.
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
						sb.Append(" COD_CHECKLIST_TERMO_ACEITO NOT IN ( ")
						Dim sbValores As New System.Text.StringBuilder
						Dim nExcecao As Int32 = 0
						Dim i As SyleNia.ListItem
						' Each excluded value gets its own numbered parameter; three items, for
						' example, produce "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )".
						For Each i In oExceptionList.Items
							If sbValores.Length > 0 Then sbValores.Append(",")
							sbValores.AppendFormat("@EXCECAO{0}", nExcecao)
							cm.Parameters.AddWithValue(String.Format("@EXCECAO{0}", nExcecao), i.Value)
							nExcecao += 1
						Next
						sb.Append(sbValores.ToString)
						sb.Append(" ) ")
					End If

					' Sorts by the second selected column, COD_USUARIO.
					sb.Append("ORDER BY 2 ")

					cm.CommandText = sb.ToString
					cm.Connection = cn
					If Not Trans Is Nothing Then
						cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If
					dr = cm.ExecuteReader()
					' The list is cleared only after the query has run, so a failure while
					' building or executing it leaves oList's previous items in place.
					oList.Items.Clear()
					Do While dr.Read
						' Each ListItem gets COD_USUARIO (column 1) as its first argument and
						' COD_CHECKLIST_TERMO_ACEITO (column 0) as its second, both converted to
						' String.
						oList.Items.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
					Loop
					dr.Close()
					dr = Nothing
				Finally
					If Not cm Is Nothing Then cm.Dispose()
				End Try

			Catch exp As Exception
				DBControl.FechaDataReader(dr)
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
			End Try

			If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
			If Not appEx Is Nothing Then
				Throw appEx
			End If

		End Sub

		''' <summary>
		''' Returns every row matching Filter as an array, which is empty when nothing matches.
		''' There is no ORDER BY, so rows come in whatever order the server returns them.
		''' </summary>
		Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistTermoAceito, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistTermoAceito()

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing
			Dim cm As SqlClient.SqlCommand
			Dim dr As SqlClient.SqlDataReader = Nothing
			Dim bWhere As Boolean = False
			Dim alResultado As New System.Collections.ArrayList
			Dim obj As BOChecklistTermoAceito

			If Trans Is Nothing Then
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				cn = Trans.Connection
			End If

			Try
				cm = New System.Data.SqlClient.SqlCommand

				Try
					sb = New System.Text.StringBuilder
					sb.Append(SqlSelect)
					' The text from SqlSelect contains "SELECT" only once, at its start, so for
					' example nMaxReg 10 turns it into "SELECT TOP 10" followed by the column
					' list.
					If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
					MontaFiltros(Filtro, sb, cm, bWhere)

					cm.CommandText = sb.ToString
					cm.Connection = cn
					If Not Trans Is Nothing Then
						cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
					End If
					dr = cm.ExecuteReader()
					Do While dr.Read
						obj = New BOChecklistTermoAceito
						CarregaDR(dr, obj)
						alResultado.Add(obj)
					Loop
					dr.Close()
					dr = Nothing
				Finally
					If Not cm Is Nothing Then cm.Dispose()
				End Try

			Catch exp As Exception
				DBControl.FechaDataReader(dr)
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
			End Try

			If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
			If Not appEx Is Nothing Then Throw appEx

			' The untyped ArrayList is converted to a typed array of BOChecklistTermoAceito for
			' the caller.
			Return CType(alResultado.ToArray(GetType(BOChecklistTermoAceito)), BOChecklistTermoAceito())

		End Function

#End Region

#Region " Métodos Internal "

		Friend Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistTermoAceito, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
			If Filtro Is Nothing Then Exit Sub

			' The caller passes bWhere as False for a fresh query; the first condition written
			' opens WHERE and sets it to True, and every later condition is then prefixed with
			' AND.
			If Filtro.CodUsuario.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Filtro.CodUsuarioI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Filtro.CodUsuarioF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			If Filtro.CodChecklistTermo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO = @CodChecklistTermo ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermo", Filtro.CodChecklistTermo.Value)
			End If
			If Filtro.CodChecklistTermoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO >= @CodChecklistTermoI ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermoI", Filtro.CodChecklistTermoI.Value)
			End If
			If Filtro.CodChecklistTermoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO <= @CodChecklistTermoF ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermoF", Filtro.CodChecklistTermoF.Value)
			End If
			If Filtro.CodChecklistTermoAceito.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO_ACEITO = @CodChecklistTermoAceito ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermoAceito", Filtro.CodChecklistTermoAceito.Value)
			End If
			If Filtro.CodChecklistTermoAceitoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO_ACEITO >= @CodChecklistTermoAceitoI ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermoAceitoI", Filtro.CodChecklistTermoAceitoI.Value)
			End If
			If Filtro.CodChecklistTermoAceitoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHECKLIST_TERMO_ACEITO <= @CodChecklistTermoAceitoF ")
				oCmd.Parameters.AddWithValue("@CodChecklistTermoAceitoF", Filtro.CodChecklistTermoAceitoF.Value)
			End If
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
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If
			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Keeps only rows whose TSTAMP, cast to INT, is strictly greater than the given
				' value.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
		End Sub

		''' <summary>
		''' Builds the shared SELECT ... FROM text with alias P and no WHERE, so callers can append
		''' a key condition or filters. Its column names must match those CarregaDR reads by name.
		''' </summary>
		Friend Shared Function SqlSelect() As String
			Dim sb As New System.Text.StringBuilder

			sb.Append("SELECT	COD_USUARIO ")
			sb.Append("	,COD_CHECKLIST_TERMO ")
			sb.Append("	,COD_CHECKLIST_TERMO_ACEITO ")
			sb.Append("	,DATAHORA ")
			' TSTAMP is read as INT so CarregaDR can store it as Int32. Salva compares it as
			' INT for the concurrency check.
			sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
			sb.Append("FROM	CHECKLIST_TERMOS_ACEITOS P ")

			Return sb.ToString
		End Function

		''' <summary>
		''' Copies the current reader row into obj's fields by column name, turning each NULL column
		''' into Nothing. The reader must carry all five columns that SqlSelect selects.
		''' </summary>
		Friend Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistTermoAceito)
			If oDR("COD_USUARIO") IsNot DBNull.Value Then
				obj._CodUsuario = CType(oDR("COD_USUARIO"), Int32)
			Else
				obj._CodUsuario = Nothing
			End If
			If oDR("COD_CHECKLIST_TERMO") IsNot DBNull.Value Then
				obj._CodChecklistTermo = CType(oDR("COD_CHECKLIST_TERMO"), Int32)
			Else
				obj._CodChecklistTermo = Nothing
			End If
			If oDR("COD_CHECKLIST_TERMO_ACEITO") IsNot DBNull.Value Then
				obj._CodChecklistTermoAceito = CType(oDR("COD_CHECKLIST_TERMO_ACEITO"), Int32)
			Else
				obj._CodChecklistTermoAceito = Nothing
			End If
			If oDR("DATAHORA") IsNot DBNull.Value Then
				obj._Datahora = CType(oDR("DATAHORA"), DateTime)
			Else
				obj._Datahora = Nothing
			End If
			If oDR("TSTAMP") IsNot DBNull.Value Then
				obj._Tstamp = CType(oDR("TSTAMP"), Int32)
			Else
				obj._Tstamp = Nothing
			End If
		End Sub

#End Region

#Region " Methods "

		''' <summary>
		''' Inserts when obj has no code; otherwise it updates the row with that code, but only if
		''' that row's TSTAMP still equals obj's. With no Trans it opens, commits or rolls back its
		''' own transaction; with a Trans given, the caller decides the outcome.
		''' </summary>
		Public Shared Sub Salva(ByRef obj As BOChecklistTermoAceito, Optional ByVal Trans As Object = Nothing)

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing
			Dim bHouveTransacao As Boolean

			Dim bINCLUSAO As Boolean

			If Trans Is Nothing Then
				bHouveTransacao = False
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				bHouveTransacao = True
				cn = Trans.Connection
			End If

			Try
				If Not bHouveTransacao Then
					' From here on, Trans holds the local transaction, so the commit and rollback
					' calls below act on it through late binding.
					Trans = cn.BeginTransaction
				End If

				Dim cm As New System.Data.SqlClient.SqlCommand
				Try
					cm.Connection = cn
					cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

					sb = New System.Text.StringBuilder

					With cm
						' A Nothing code marks an object that has never been stored, which selects
						' the INSERT branch.
						If obj._CodChecklistTermoAceito Is Nothing Then
							bINCLUSAO = True

							sb.Append("INSERT INTO CHECKLIST_TERMOS_ACEITOS( ")
							sb.Append("	COD_USUARIO ")
							sb.Append("	,COD_CHECKLIST_TERMO ")
							sb.Append("	,DATAHORA ")
							sb.Append(") VALUES ( ")
							sb.Append("	@COD_USUARIO ")
							sb.Append("	,@COD_CHECKLIST_TERMO ")
							sb.Append("	,@DATAHORA ")
							sb.Append(") ")
						Else
							sb.Append("UPDATE CHECKLIST_TERMOS_ACEITOS SET ")
							sb.Append("	COD_USUARIO = @COD_USUARIO ")
							sb.Append("	,COD_CHECKLIST_TERMO = @COD_CHECKLIST_TERMO ")
							sb.Append("	,DATAHORA = @DATAHORA ")

							sb.Append("WHERE	COD_CHECKLIST_TERMO_ACEITO = @COD_CHECKLIST_TERMO_ACEITO ")
							' If another save changed the row after obj was loaded, its TSTAMP no
							' longer matches and the UPDATE affects zero rows.
							sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
							.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
						End If

						' The code parameter is added only when obj has a code, which is why the
						' INSERT text, used only when it has none, does not reference it.
						ParametrosSqlCommand(cm, obj)

						.CommandText = sb.ToString
						Dim iRetorno As Int32 = .ExecuteNonQuery

						' Zero affected rows means the row was deleted or changed since it was
						' read. The method's own transaction is rolled back, and the GoTo leaves
						' the Try blocks. Their Finally parts still run, disposing cm and
						' releasing the connection, before appEx is thrown at PontoSaida.
						If iRetorno = 0 Then
							appEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")))

							If Not bHouveTransacao Then
								Trans.Rollback()
								Trans.Dispose()
								Trans = Nothing
							End If

							GoTo PontoSaida
						End If
					End With

					' The new id and then the stored TSTAMP are written back to obj, so it can be
					' saved again without reloading.
					If bINCLUSAO Then
						cm.Parameters.Clear()
						cm.CommandText = "SELECT @@IDENTITY"
						obj._CodChecklistTermoAceito = CInt(cm.ExecuteScalar)
					End If
					' The stored TSTAMP is read back in its INT form, so the next update of this
					' object compares against the current value.
					cm.Parameters.Clear()
					cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_TERMOS_ACEITOS WHERE COD_CHECKLIST_TERMO_ACEITO = @COD_CHECKLIST_TERMO_ACEITO"
					cm.Parameters.AddWithValue("@COD_CHECKLIST_TERMO_ACEITO", obj._CodChecklistTermoAceito.Value)
					obj._Tstamp = CInt(cm.ExecuteScalar())

				Finally
					If Not cm Is Nothing Then cm.Dispose()
				End Try

				' Only a transaction begun here is committed; a caller's transaction is left open
				' for the caller to finish.
				If Not bHouveTransacao Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If

			Catch sqlExp As SqlClient.SqlException
				' The two duplicate-key error numbers get a message saying the record is already
				' registered; any other SQL error gets the generic save message.
				If sqlExp.Number = SQL_CHAVE_DUPLICADA Or sqlExp.Number = SQL_CHAVE_INDICE_DUPLICADA Then
					appEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesGruposColCOD_USUARIO"))), sqlExp)
				Else
					appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), sqlExp)
				End If

				' A transaction that has already been committed or rolled back has no Connection,
				' so Rollback is skipped in that case and the transaction is only disposed.
				If Not bHouveTransacao AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If

				' Throwing from the catch still runs the Finally below, so the connection is
				' released and a failed insert's code is reset first.
				Throw appEx

			Catch exp As Exception
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)

				If Not bHouveTransacao AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If

				Throw appEx
			Finally
				' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
				If bINCLUSAO AndAlso appEx IsNot Nothing Then obj._CodChecklistTermoAceito = Nothing : obj._Tstamp = Nothing
				If Not bHouveTransacao Then DBControl.ReleaseDBConnection(cn)
			End Try

PontoSaida:
			' This point is reached either after a normal save, when appEx is Nothing, or through
			' the GoTo for a zero-row update.
			If Not appEx Is Nothing Then
				Throw appEx
			End If
		End Sub

		''' <summary>
		''' Deletes the row identified by obj's code inside its own transaction, or inside the
		''' caller's when Trans is given. obj must have a code, because reading .Value on an empty
		''' code throws and is reported as a removal error.
		''' </summary>
		Public Shared Sub Remove(ByRef obj As BOChecklistTermoAceito, Optional ByVal Trans As Object = Nothing)

			Dim cn As SqlClient.SqlConnection = Nothing
			Dim sb As System.Text.StringBuilder
			Dim appEx As ApplicationException = Nothing

			Dim bHouveTransacao As Boolean

			If Trans Is Nothing Then
				bHouveTransacao = False
				Try
					cn = DBControl.GetDBConnection(eDatabases.CHK)
				Catch exp As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)
				End Try
			Else
				bHouveTransacao = True
				cn = Trans.Connection
			End If

			Try
				If Not bHouveTransacao Then
					Trans = cn.BeginTransaction
				End If

				Dim cm As New System.Data.SqlClient.SqlCommand
				Try
					cm.Connection = cn
					cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

					With cm
						sb = New System.Text.StringBuilder
						sb.Append("DELETE FROM CHECKLIST_TERMOS_ACEITOS ")
						sb.Append("WHERE	COD_CHECKLIST_TERMO_ACEITO = @COD_CHECKLIST_TERMO_ACEITO ")
						.Parameters.AddWithValue("@COD_CHECKLIST_TERMO_ACEITO", obj._CodChecklistTermoAceito.Value)
						.CommandText = sb.ToString
						Dim iRetorno As Int32 = .ExecuteNonQuery
					End With
				Finally
					If Not cm Is Nothing Then cm.Dispose()
				End Try

				If Not bHouveTransacao Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If

			Catch sqlExp As SqlClient.SqlException
				' The dependency error number gets its own message. Unlike Salva, both catches
				' only store appEx, and the exception is thrown after the Finally has released the
				' connection.
				If sqlExp.Number = SQL_POSSUI_DEPENDENCIAS Then
					appEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), sqlExp)
				Else
					appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), sqlExp)
				End If

				If Not bHouveTransacao AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If

			Catch exp As Exception
				appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), exp)

				If Not bHouveTransacao AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
			Finally
				If Not bHouveTransacao Then DBControl.ReleaseDBConnection(cn)
			End Try
			If Not appEx Is Nothing Then
				Throw appEx
			End If

		End Sub

		''' <summary>
		''' Adds one parameter for each field of obj. Fields that are Nothing are sent as DBNull
		''' with an explicit SqlDbType, so each parameter has a declared type even without a value.
		''' </summary>
		Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistTermoAceito)
			With oCmd
				' The code is bound only when present: the UPDATE needs it in its WHERE clause,
				' and the INSERT never references it.
				If obj._CodChecklistTermoAceito IsNot Nothing Then
					.Parameters.AddWithValue("@COD_CHECKLIST_TERMO_ACEITO", obj._CodChecklistTermoAceito.Value)
				End If
				If obj._CodUsuario IsNot Nothing Then
					.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
				Else
					.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
					.Parameters("@COD_USUARIO").Value = DBNull.Value
				End If
				If obj._CodChecklistTermo IsNot Nothing Then
					.Parameters.AddWithValue("@COD_CHECKLIST_TERMO", obj._CodChecklistTermo.Value)
				Else
					.Parameters.Add("@COD_CHECKLIST_TERMO", SqlDbType.Int)
					.Parameters("@COD_CHECKLIST_TERMO").Value = DBNull.Value
				End If
				If obj._Datahora IsNot Nothing Then
					.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
				Else
					.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
					.Parameters("@DATAHORA").Value = DBNull.Value
				End If
			End With
		End Sub

#End Region

	End Class
End Namespace
