' Maps rows of the HOSPITAIS_REGIOES table to BOHospitalRegiao objects and to list items. Each row
' pairs a hospital code with a region code and a reference flag. Carrega and CarregaAK1 fill one
' object through SqlSelect and CarregaDR, Salva inserts or updates with a TSTAMP check, Remove
' deletes, and the list loaders refill a list's Items with ListItem(text, value). Every public
' method except the SalvaLista pair takes an optional transaction: when one is given its
' connection is used and commit, rollback and release are left to the caller, otherwise a pooled
' connection is taken and released here. SalvaListaCodHospital and SalvaListaCodRegiao load the
' stored links, compare them with a list and apply inserts, updates and deletes through the
' business object, all in one transaction.
Imports System.Text
Imports System.Windows.Forms
Imports TeldeRex

Public Class DBHospitalRegiao

	Friend BOHospitalRegiao As Object

#Region "Carrega"
	' RET: True se encontrou o registro, False se não
	Public Shared Function Carrega(ByRef obj As BOHospitalRegiao, ByVal CodHosptailRegiao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' Loads the row whose COD_HOSPTAIL_REGIAO equals CodHosptailRegiao into obj through
		' CarregaDR. If no row matches, obj is left as it was and False is returned. Query errors
		' are kept in exVB so that the pooled connection is released before the exception is
		' rethrown.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim Achou As Boolean = False

		' obter conexão 
		If Trans Is Nothing Then
			' Sem transação
			Try
				' The database comes from obj.CurrentDB, as in CarregaAK1, while the list loads
				' always use eDatabases.Producao.
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exConnect As Exception
				' Nothing has been acquired yet, so this failure can be thrown straight away.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			' Trans is late bound, so it must expose a Connection that is a SqlConnection. That
			' connection stays owned by the caller.
			cn = Trans.Connection
		End If

		Try

			sb = New StringBuilder()
			' Montar comando SELECT
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_HOSPTAIL_REGIAO = @COD_HOSPTAIL_REGIAO ")

			' Montar command
			Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)
				cmd.Parameters.AddWithValue("@COD_HOSPTAIL_REGIAO", CodHosptailRegiao)
				If Trans IsNot Nothing Then
					' SqlClient refuses to run a command on a connection with a pending
					' transaction unless the command is enlisted in it, so this assignment is
					' required whenever Trans is given.
					cmd.Transaction = Trans
				End If

				' DataReader
				dr = cmd.ExecuteReader()

				' Ler o registro 
				If dr.Read() Then
					' Only the first row is read, because COD_HOSPTAIL_REGIAO identifies a single
					' row, as Salva's UPDATE also relies on.
					Achou = True
					CarregaDR(dr, obj)
				End If

				' Fechar o DataReader
				dr.Close()

			End Using

		Catch exDB As Exception
			' dr is still Nothing here when the failure happened before or inside ExecuteReader.
			DBControl.FechaDataReader(dr)
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
		End Try

		' Libera a conexão com o pool
		If Trans Is Nothing Then
			' Only a connection taken here is released. A transaction's connection must stay open
			' for the caller.
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If

		' Retornar
		Return Achou
	End Function
#End Region

#Region "CarregaAK1"
	' RET: True se encontrou o registro, False se não
	Public Shared Function CarregaAK1(ByRef obj As BOHospitalRegiao, ByVal CodHospital As Integer?, ByVal CodRegiao As Integer?, Optional ByVal Trans As Object = Nothing)
		' Loads by the COD_HOSPITAL and COD_REGIAO pair, which Salva's duplicate-key message
		' treats as unrepeatable. It follows the same flow as Carrega. Both nullable arguments
		' must have values: .Value on an empty Integer? throws InvalidOperationException, and that
		' surfaces wrapped as a load error.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim Achou As Boolean = False

		' obter conexão 
		If Trans Is Nothing Then
			' Sem transação
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand
				sb = New StringBuilder()
				' Montar comando SELECT
				sb.Append(SqlSelect())

				sb.Append("WHERE  COD_HOSPITAL = @COD_HOSPITAL ")
				' Parameters can be added before CommandText is set, because they are bound only
				' when the command runs.
				cmd.Parameters.AddWithValue("@COD_HOSPITAL", CodHospital.Value)
				sb.Append("AND  COD_REGIAO = @COD_REGIAO ")
				cmd.Parameters.AddWithValue("@COD_REGIAO", CodRegiao.Value)

				' Montar command
				cmd.CommandText = sb.ToString()
				cmd.Connection = cn
				If Trans IsNot Nothing Then
					cmd.Transaction = Trans
				End If

				' DataReader
				dr = cmd.ExecuteReader()

				' Ler o registro 
				If dr.Read() Then
					Achou = True
					CarregaDR(dr, obj)
				End If

				' Fechar o DataReader
				dr.Close()
				' The reader is cleared after closing, so a later failure hands FechaDataReader
				' Nothing instead of the already closed reader.
				dr = Nothing

			End Using
		Catch exDB As Exception
			DBControl.FechaDataReader(dr)
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
		End Try

		' Libera a conexão com o pool
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If

		' Retornar
		Return Achou
	End Function
#End Region

#Region "CarregaListaAK1Excecao"
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospitalRegiao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Fills oList with rows matching Filtro, leaving out every COD_HOSPTAIL_REGIAO value found
		' in oExceptionList. Each item's text is "hospital - region" built from the codes and its
		' value is COD_HOSPTAIL_REGIAO. It always uses the Producao database unless a transaction
		' is passed.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		' obter conexão 
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand
				sb = New StringBuilder()
				' Montar comando SELECT
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					' nMaxReg of zero or less means no limit. For example, 50 gives "SELECT TOP 50
					' ". Because it is an Integer, only digits reach the SQL text.
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' VARCHAR(11) holds any INT, sign included. Hospital 12 with region 7 gives "12 -
				' 7". Since ORDER BY 2 sorts this text, "10 - 1" comes before "2 - 1".
				sb.Append("COD_HOSPTAIL_REGIAO, CAST(COD_HOSPITAL AS VARCHAR(11)) + ' - ' + CAST(COD_REGIAO AS VARCHAR(11)) ")
				' The alias P is required because MontaFiltros qualifies every column with P.
				sb.Append("FROM	HOSPITAIS_REGIOES AS P ")

				' Adicionar Filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				' Each exception item gets its own parameter, so three items give "NOT IN (
				' @Exc0,@Exc1,@Exc2 )". An empty list adds no clause at all, which avoids the
				' invalid "NOT IN ( )".
				If oExceptionList IsNot Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
						sb.Append(" COD_HOSPTAIL_REGIAO NOT IN ( ")

						Dim b As New StringBuilder
						Dim nExc As Integer = 0
						' oExceptionList is late bound, and its items must be SyleNia.ListItem
						' objects whose Value is compared with COD_HOSPTAIL_REGIAO.
						For Each item As SyleNia.ListItem In oExceptionList.Items
							If b.Length > 0 Then
								b.Append(",")
							End If
							b.Append("@Exc" & nExc.ToString)
							cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, item.Value)
							nExc = nExc + 1
						Next
						sb.Append(b.ToString)

						sb.Append(" ) ")
					End If
				End If

				' *** ORDENAÇÃO PADRÃO ***
				sb.Append("ORDER BY 2 ")
				' ************************

				' Montar command
				cmd.CommandText = sb.ToString()
				cmd.Connection = cn
				If Trans IsNot Nothing Then
					cmd.Transaction = Trans
				End If

				' DataReader
				dr = cmd.ExecuteReader()

				' The list is cleared only after the query has run. A failure in ExecuteReader
				' keeps the old items, while a failure during reading leaves a partial list.
				oList.Items.Clear()

				' Ler o registro 
				Do While dr.Read()
					' Column 1 becomes the visible text and column 0 the value, the same order
					' every list loader here uses.
					oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
				Loop

				' Fechar o DataReader
				dr.Close()
				dr = Nothing

			End Using
		Catch exDB As Exception
			DBControl.FechaDataReader(dr)
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_REGIOESPlural")), exDB)
		End Try

		' Libera a conexão com o pool
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If

	End Sub
#End Region

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroHospitalRegiao, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

		If Filtro IsNot Nothing Then
			If Filtro.CodHospital.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPITAL = @CodHospital ")
				oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
			End If
			If Filtro.CodHospitalI.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")
				oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
			End If
			If Filtro.CodHospitalF.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")
				oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
			End If
			If Filtro.CodHosptailRegiao.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPTAIL_REGIAO = @CodHosptailRegiao ")
				oCmd.Parameters.AddWithValue("@CodHosptailRegiao", Filtro.CodHosptailRegiao.Value)
			End If
			If Filtro.CodHosptailRegiaoI.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPTAIL_REGIAO >= @CodHosptailRegiaoI ")
				oCmd.Parameters.AddWithValue("@CodHosptailRegiaoI", Filtro.CodHosptailRegiaoI.Value)
			End If
			If Filtro.CodHosptailRegiaoF.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSPTAIL_REGIAO <= @CodHosptailRegiaoF ")
				oCmd.Parameters.AddWithValue("@CodHosptailRegiaoF", Filtro.CodHosptailRegiaoF.Value)
			End If
			If Filtro.CodRegiao.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_REGIAO = @CodRegiao ")
				oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
			End If
			If Filtro.CodRegiaoI.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_REGIAO >= @CodRegiaoI ")
				oCmd.Parameters.AddWithValue("@CodRegiaoI", Filtro.CodRegiaoI.Value)
			End If
			If Filtro.CodRegiaoF.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_REGIAO <= @CodRegiaoF ")
				oCmd.Parameters.AddWithValue("@CodRegiaoF", Filtro.CodRegiaoF.Value)
			End If
			If Filtro.Referencia.HasValue Then
				' Se não é o primeiro Where
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.REFERENCIA = @Referencia ")
				oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Column list shared by Carrega and CarregaAK1. It ends with the FROM clause and a trailing
	''' space so that the caller can append WHERE directly. CarregaDR reads these columns by name.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder()

		sb.Append("SELECT	COD_HOSPITAL ")
		sb.Append("	,COD_HOSPTAIL_REGIAO ")
		sb.Append("	,COD_REGIAO ")
		sb.Append("	,REFERENCIA ")
		' Cast to INT to fit the Integer _Tstamp. Salva compares it with the row's stamp cast
		' to INT for its concurrency check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		' Without the trailing space the appended "WHERE" would join the table name.
		sb.Append("FROM	HOSPITAIS_REGIOES ")
		Return sb.ToString()
	End Function

	''' <summary>
	''' Copies each column into obj's fields and turns DBNull into Nothing, so a nullable field then
	''' has no value. The reader must carry SqlSelect's columns, and TSTAMP can be read as Integer
	''' only because of the CAST there.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOHospitalRegiao)
		If oDR("COD_HOSPITAL") IsNot System.DBNull.Value Then
			obj._CodHospital = CType(oDR("COD_HOSPITAL"), Integer)
		Else
			obj._CodHospital = Nothing
		End If
		If oDR("COD_HOSPTAIL_REGIAO") IsNot System.DBNull.Value Then
			obj._CodHosptailRegiao = CType(oDR("COD_HOSPTAIL_REGIAO"), Integer)
		Else
			obj._CodHosptailRegiao = Nothing
		End If
		If oDR("COD_REGIAO") IsNot System.DBNull.Value Then
			obj._CodRegiao = CType(oDR("COD_REGIAO"), Integer)
		Else
			obj._CodRegiao = Nothing
		End If
		If oDR("REFERENCIA") IsNot System.DBNull.Value Then
			' REFERENCIA is bound as SqlDbType.Bit in Salva, so it comes back as Boolean.
			obj._Referencia = CType(oDR("REFERENCIA"), Boolean)
		Else
			obj._Referencia = Nothing
		End If
		If oDR("TSTAMP") IsNot System.DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

#Region "Salva"
	''' <summary>
	''' Inserts when obj._CodHosptailRegiao has no value. Otherwise it updates that row only if its
	''' TSTAMP still equals obj._Tstamp. On success obj holds the new identity and the re-read
	''' stamp. Without Trans it opens its own transaction, commits on success and rolls back on any
	''' failure. With an external Trans it neither commits nor rolls back. A failed insert resets
	''' the identity and stamp in Finally, so obj still counts as new.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOHospitalRegiao, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		Dim bNewRecord As Boolean

		' obter conexão 
		If Trans Is Nothing Then
			' Sem transação
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			' Transação externa, não commitar nem abortar por aqui
			bTransExterna = True
			cn = Trans.Connection
		End If

		Try
			If Not bTransExterna Then
				' The local transaction makes the write and the following reads of identity and
				' stamp succeed or fail together.
				Trans = cn.BeginTransaction()
			End If
			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans

				sb = New StringBuilder()

				With cmd
					' A missing key is the only sign of a new record, and it also decides the
					' cleanup in Finally.
					If Not obj._CodHosptailRegiao.HasValue Then
						bNewRecord = True
						sb.Append("INSERT INTO HOSPITAIS_REGIOES( ")
						sb.Append("	COD_HOSPITAL ")
						sb.Append("	,COD_REGIAO ")
						sb.Append("	,REFERENCIA ")

						sb.Append(") VALUES ( ")
						sb.Append("	@COD_HOSPITAL ")
						sb.Append("	,@COD_REGIAO ")
						sb.Append("	,@REFERENCIA ")

						sb.Append(") ")
					Else
						sb.Append("UPDATE HOSPITAIS_REGIOES SET ")
						sb.Append("	COD_HOSPITAL = @COD_HOSPITAL ")
						sb.Append("	,COD_REGIAO = @COD_REGIAO ")
						sb.Append("	,REFERENCIA = @REFERENCIA ")

						sb.Append("WHERE	COD_HOSPTAIL_REGIAO = @COD_HOSPTAIL_REGIAO ")
						.Parameters.AddWithValue("@COD_HOSPTAIL_REGIAO", obj._CodHosptailRegiao.Value)
						' TSTAMP was read cast to INT by SqlSelect and the row's stamp is cast so here. If
						' the row changed or was deleted since loading, no row matches and the
						' count below is zero.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' Empty nullable fields are sent with an explicit SqlDbType, so the parameter
					' keeps an INT or BIT type while its value is DBNull.
					If obj._CodHospital.HasValue Then
						.Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
					Else
						.Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
						.Parameters("@COD_HOSPITAL").Value = DBNull.Value
					End If
					If obj._CodRegiao.HasValue Then
						.Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
					Else
						.Parameters.Add("@COD_REGIAO", SqlDbType.Int)
						.Parameters("@COD_REGIAO").Value = DBNull.Value
					End If
					If obj._Referencia.HasValue Then
						.Parameters.AddWithValue("@REFERENCIA", obj._Referencia.Value)
					Else
						.Parameters.Add("@REFERENCIA", SqlDbType.Bit)
						.Parameters("@REFERENCIA").Value = DBNull.Value
					End If

					' Executar o comando
					.CommandText = sb.ToString()
					' Zero affected rows means, on the update path, that the stamp differs or the
					' row is gone. exVB is set and a local transaction is rolled back. Exit Try
					' leaves the Using, which disposes cmd, runs Finally, and then exVB is thrown
					' at the end. An external transaction is left for the caller to undo.
					If .ExecuteNonQuery() = 0 Then
						exVB = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabHOSPITAIS_REGIOESSingular")))
						' Não gravou 
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				' Se for insert e o campo ID estiver zerado, ler Identity que foi gerado
				If bNewRecord Then
					' @@IDENTITY returns the last identity value made in this connection's
					' session, in any scope, so it must run on the same connection right after the
					' INSERT.
					cmd.Parameters.Clear()
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodHosptailRegiao = New Integer?(CType(cmd.ExecuteScalar(), Integer))
				End If

				' Reler o TSTAMP gravado, no mesmo formato usado por SqlSelect
				cmd.Parameters.Clear()
				' The stamp is re-read so that a second Salva on the same object compares against
				' the current value. With the stale value, the update would match zero rows.
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM HOSPITAIS_REGIOES WHERE COD_HOSPTAIL_REGIAO = @COD_HOSPTAIL_REGIAO"
				cmd.Parameters.AddWithValue("@COD_HOSPTAIL_REGIAO", obj._CodHosptailRegiao.Value)
				obj._Tstamp = CType(cmd.ExecuteScalar(), Integer)

			End Using

			' Commit da Transação
			If Not bTransExterna Then
				' Only a transaction opened here is committed. An external one stays pending for
				' the caller.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch exDB As SqlClient.SqlException
			' SqlException numbers equal to SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA get
			' a message naming the hospital and region columns as the pair that cannot repeat.
			If exDB.Number = SQL_CHAVE_DUPLICADA Or exDB.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				exVB = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabHOSPITAIS_REGIOESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmHospitaisRegioesColCOD_HOSPITAL"), ML.Valor("frmHospitaisRegioesColCOD_REGIAO"))), exDB)
			Else
				exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection is Nothing once the transaction has already ended on
				' the server. This check skips a Rollback that would throw.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Finally still runs before this exception leaves the method, so the identity reset
			' and the connection release happen first.
			Throw exVB
		Catch exDB As Exception
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exVB
		Finally
			' On a single-line If, both statements after the colon are conditional. A failed
			' insert clears both the identity and the stamp, while a failed update keeps them.
			If bNewRecord AndAlso exVB IsNot Nothing Then obj._CodHosptailRegiao = Nothing : obj._Tstamp = Nothing
			' Libera a conexão com o pool
			If Not bTransExterna Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			' Only the zero-rows path reaches this point with exVB set, because both Catch blocks
			' throw on their own.
			Throw exVB
		End If
	End Sub
#End Region ' FIM: Salva 

#Region "Remove"
	''' <summary>
	''' Deletes the row with obj._CodHosptailRegiao, with no TSTAMP check, and zero affected rows is
	''' not treated as an error. An empty key makes .Value throw, which is reported as a removal
	''' error. Unlike Salva, the Catch blocks only store exVB, and it is thrown after the connection
	''' is released.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOHospitalRegiao, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		' obter conexão 
		If Trans Is Nothing Then
			' Sem transação
			bTransExterna = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			' Transação externa, não commitar nem abortar por aqui
			bTransExterna = True
			cn = Trans.Connection
		End If

		Try
			If Not bTransExterna Then
				Trans = cn.BeginTransaction()
			End If
			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = Trans
				With cmd
					sb = New StringBuilder()

					sb.Append("DELETE FROM HOSPITAIS_REGIOES ")
					sb.Append("WHERE	COD_HOSPTAIL_REGIAO = @COD_HOSPTAIL_REGIAO ")
					.Parameters.AddWithValue("@COD_HOSPTAIL_REGIAO", obj._CodHosptailRegiao.Value)

					' Executar o comando
					.CommandText = sb.ToString()
					.ExecuteNonQuery()
				End With
			End Using
			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exDB As SqlClient.SqlException When exDB.Number = SQL_POSSUI_DEPENDENCIAS
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch exDB As Exception
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exDB)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Libera a conexão com o pool
		If Not bTransExterna Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If
	End Sub
#End Region ' FIM: Remove 

#Region "CarregaListaFKCodHospital"
	''' <summary>
	''' Fills oList with regions. When Dentro is True it lists the regions linked to CodHospital
	''' through HOSPITAIS_REGIOES. When Dentro is False it lists the regions not linked to it. Item
	''' values are COD_REGIAO. Linked items read "central\region", and for linked rows with
	''' REFERENCIA set, " " plus ML.Valor("WRef") is added to the text.
	''' </summary>
	Public Shared Sub CarregaListaFKCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		' obter conexão 
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand
				sb = New StringBuilder()
				' Montar comando SELECT
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				If Dentro Then
					' Central name "A" and region name "B" give the text "A\B". F.REFERENCIA is
					' the third column, read only in this mode.
					sb.Append("P.COD_REGIAO, C.NOME + '\' + P.NOME, F.REFERENCIA ")
				Else
					sb.Append("P.COD_REGIAO, P.NOME ")
				End If
				sb.Append("FROM	REGIOES P ")
				If Dentro Then
					sb.Append(" INNER JOIN CENTRAIS C ON P.COD_CENTRAL = C.COD_CENTRAL ")
					sb.Append(" INNER JOIN HOSPITAIS_REGIOES F    ON P.COD_REGIAO = F.COD_REGIAO ")
				Else
					' This branch already writes WHERE, so setting bWhere makes MontaFiltros and
					' later clauses start with AND.
					sb.Append(" WHERE   P.COD_REGIAO NOT IN ( ")
					sb.Append("     SELECT  COD_REGIAO ")
					sb.Append("     FROM    HOSPITAIS_REGIOES ")
					sb.Append("     WHERE   COD_HOSPITAL = @CodHospital ")
					sb.Append(" ) ")
					cmd.Parameters.AddWithValue("@CodHospital", CodHospital)
					bWhere = True
				End If

				' Adicionar Filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				' The hospital condition is appended after the filters, and bWhere decides whether
				' it opens the WHERE clause or extends it.
				If Dentro Then
					' Se não é o primeiro Where
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	F.COD_HOSPITAL = @CodHospital ")
					' Only one of the two Dentro branches adds @CodHospital, so the name is
					' defined once per command.
					cmd.Parameters.AddWithValue("@CodHospital", CodHospital)

				End If

				' *** ORDENAÇÃO PADRÃO ***
				sb.Append("ORDER BY 2 ")
				' ************************

				' Montar command
				cmd.CommandText = sb.ToString()
				cmd.Connection = cn
				If Trans IsNot Nothing Then
					cmd.Transaction = Trans
				End If

				' DataReader
				dr = cmd.ExecuteReader()

				oList.Items.Clear()

				' Ler o registro 
				Do While dr.Read()
					If Dentro Then
						' The suffix written here is what SalvaListaCodHospital checks with
						' EndsWith to read the reference flag back from a list. For example, "A\B"
						' becomes "A\B " followed by the WRef text.
						If CBool(dr(2)) Then
							oList.Items.Add(New SyleNia.ListItem(String.Format("{0} {1}", dr(1), ML.Valor("WRef")), dr(0)))
						Else
							oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
						End If
					Else
						oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
					End If
				Loop

				' Fechar o DataReader
				dr.Close()
				dr = Nothing

			End Using
		Catch exDB As Exception
			DBControl.FechaDataReader(dr)
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_REGIOESPlural")), exDB)
		End Try

		' Libera a conexão com o pool
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If

	End Sub
#End Region

#Region "CarregaListaFKCodRegiao"
	''' <summary>
	''' Fills oList with hospitals, using COD_HOSPITAL as value and the hospital name as text. With
	''' Dentro True it lists those linked to CodRegiao, and with Dentro False those not linked to
	''' it. It adds no reference marker, unlike the hospital-side loader.
	''' </summary>
	Public Shared Sub CarregaListaFKCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroHospitalRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim exVB As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		' obter conexão 
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch exConnect As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand
				sb = New StringBuilder()
				' Montar comando SELECT
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sb.Append("P.COD_HOSPITAL, P.NOME ")
				sb.Append("FROM	HOSPITAIS P ")
				If Dentro Then
					sb.Append(" INNER JOIN HOSPITAIS_REGIOES F    ON P.COD_HOSPITAL = F.COD_HOSPITAL ")
				Else
					sb.Append(" WHERE   P.COD_HOSPITAL NOT IN ( ")
					sb.Append("     SELECT  COD_HOSPITAL ")
					sb.Append("     FROM    HOSPITAIS_REGIOES ")
					sb.Append("     WHERE   COD_REGIAO = @CodRegiao ")
					sb.Append(" ) ")
					cmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
					' The NOT IN subquery already opened WHERE, so the filters that follow must
					' join with AND.
					bWhere = True
				End If

				' Adicionar Filtros
				MontaFiltros(Filtro, sb, cmd, bWhere)

				If Dentro Then
					' Se não é o primeiro Where
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append("	F.COD_REGIAO = @CodRegiao ")
					' As in the hospital-side loader, @CodRegiao is added by exactly one of the
					' two exclusive branches.
					cmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
				End If

				' *** ORDENAÇÃO PADRÃO ***
				sb.Append("ORDER BY 2 ")
				' ************************

				' Montar command
				cmd.CommandText = sb.ToString()
				cmd.Connection = cn
				If Trans IsNot Nothing Then
					cmd.Transaction = Trans
				End If

				' DataReader
				dr = cmd.ExecuteReader()

				oList.Items.Clear()

				' Ler o registro 
				Do While dr.Read()
					oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
				Loop

				' Fechar o DataReader
				dr.Close()
				dr = Nothing

			End Using
		Catch exDB As Exception
			DBControl.FechaDataReader(dr)
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_REGIOESPlural")), exDB)
		End Try

		' Libera a conexão com o pool
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Se deu erro, jogar a exceção
		If (exVB IsNot Nothing) Then
			Throw exVB
		End If

	End Sub
#End Region

#Region "SalvaLista"
	''' <summary>
	''' Makes the stored links of hospital CodHospital match oList. It loads the linked regions in
	''' its own transaction, sorts both code lists and walks them in merge order. Codes found only
	''' in the old list are removed, codes only in the new list are inserted, and codes in both get
	''' REFERENCIA flipped when their WRef suffixes differ. Everything commits at the end, and any
	''' failure rolls back every change.
	''' </summary>
	Public Shared Sub SalvaListaCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim exVB As ApplicationException = Nothing

		Dim ListAntigo As New SyleNia.TListBox
		Dim Trans As SqlClient.SqlTransaction = Nothing
		Dim sl As ArrayList
		Dim it1, it2 As SyleNia.ListItem
		Dim iAntigo() As Integer
		Dim iNovo() As Integer
		Dim iAntigoIndex As Integer = 0
		Dim iNovoIndex As Integer = 0
		Dim bAchou As Boolean = False

		Try
			cn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch exConnect As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
		End Try

		Try

			Trans = cn.BeginTransaction()
			' Passing Trans makes the loader use this connection and leaves the release to the
			' Finally below.
			CarregaListaFKCodHospital(ListAntigo, CodHospital, True, Nothing, 0, Trans)

			' Ordenando array de itens antigos
			sl = New ArrayList
			For Each it1 In ListAntigo.Items
				sl.Add(CType(it1.Value, Integer))
			Next
			' Both arrays must be sorted ascending, because the merge walk below relies on it.
			sl.Sort()
			iAntigo = CType(sl.ToArray(GetType(Integer)), Integer())

			sl = New ArrayList
			For Each it1 In oList.Items
				sl.Add(CType(it1.Value, Integer))
			Next
			sl.Sort()
			iNovo = CType(sl.ToArray(GetType(Integer)), Integer())

			' Comparando valores
			For iNovoIndex = 0 To iNovo.Length - 1
				bAchou = False
				' Verificar se o item foi apagado
				While Not bAchou And iAntigoIndex < iAntigo.Length
					' Item antigo é menor que item novo... Item apagado!
					If iNovo(iNovoIndex) < iAntigo(iAntigoIndex) Then
						' A new code smaller than the current old code cannot appear further on in
						' the sorted old list, so the walk stops without advancing and the code is
						' inserted below. A repeated new code also ends up here with no old code
						' left to match it.
						Exit While
					End If

					' Item está na lista
					If iNovo(iNovoIndex) = iAntigo(iAntigoIndex) Then
						bAchou = True
						it1 = ListAntigo.ListFindByValue(iAntigo(iAntigoIndex))
						it2 = oList.ListFindByValue(iNovo(iNovoIndex))
						' Both texts come from the same kind of list, so comparing suffixes tells
						' whether the reference flag changed for this region.
						If it1.Text.EndsWith(String.Format(" {0}", ML.Valor("WRef"))) <> it2.Text.EndsWith(String.Format(" {0}", ML.Valor("WRef"))) Then
							Dim obj As New BOHospitalRegiao
							' The argument order is hospital then region, matching CarregaAK1's
							' key pair.
							If obj.CarregaAK1(CodHospital, iAntigo(iAntigoIndex), Trans) Then
								obj.Referencia = Not obj.Referencia
								obj.Salva(Trans)
							End If
						End If
					Else
						' Item apagado
						Dim obj As New BOHospitalRegiao
						If obj.CarregaAK1(CodHospital, iAntigo(iAntigoIndex), Trans) Then
							obj.Remove(Trans)
						End If
					End If
					iAntigoIndex = iAntigoIndex + 1
				End While

				' Item não achado na lista antiga, adicionando...
				If Not bAchou Then
					Dim obj As New BOHospitalRegiao
					obj.CodHospital = CodHospital
					obj.CodRegiao = iNovo(iNovoIndex)
					' The reference flag of a new link is read from the suffix of its item's text
					' in oList.
					obj.Referencia = oList.ListFindByValue(iNovo(iNovoIndex)).Text.EndsWith(String.Format(" {0}", ML.Valor("WRef")))
					obj.Salva(Trans)
				End If
			Next
			' Verificando se ficou itens para apagar
			Do While iAntigoIndex < iAntigo.Length
				' Item apagado
				Dim obj As New BOHospitalRegiao
				If obj.CarregaAK1(CodHospital, iAntigo(iAntigoIndex), Trans) Then
					obj.Remove(Trans)
				End If
				iAntigoIndex = iAntigoIndex + 1
			Loop
			' Committed only after every insert, update and delete has succeeded inside the same
			' transaction.
			Trans.Commit()
		Catch ex As Exception
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabHOSPITAIS_REGIOESPlural")), ex)
			If Trans IsNot Nothing Then
				' A transaction already ended on the server has no Connection, so Rollback is
				' skipped in that case.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Finally
			' Libera a conexão com o pool
			DBControl.ReleaseDBConnection(cn)
		End Try

		If (exVB IsNot Nothing) Then
			Throw exVB
		End If
	End Sub
	''' <summary>
	''' Same merge walk as SalvaListaCodHospital, seen from the region side: the codes are hospital
	''' codes linked to CodRegiao. Matching codes are left untouched, because the reference flag is
	''' not compared here, and new links are saved with Referencia False.
	''' </summary>
	Public Shared Sub SalvaListaCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?)
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim exVB As ApplicationException = Nothing

		' A Windows Forms ListBox also exposes Items, which the loader fills late bound with
		' SyleNia.ListItem objects.
		Dim ListAntigo As New ListBox
		Dim Trans As SqlClient.SqlTransaction = Nothing
		Dim sl As ArrayList
		Dim it1 As SyleNia.ListItem
		Dim iAntigo() As Integer
		Dim iNovo() As Integer
		Dim iAntigoIndex As Integer = 0
		Dim iNovoIndex As Integer = 0
		Dim bAchou As Boolean = False

		Try
			cn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch exConnect As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_REGIOESSingular")), exConnect)
		End Try

		Try

			Trans = cn.BeginTransaction()
			CarregaListaFKCodRegiao(ListAntigo, CodRegiao, True, Nothing, 0, Trans)

			' Ordenando array de itens antigos
			sl = New ArrayList
			For Each it1 In ListAntigo.Items
				sl.Add(CType(it1.Value, Integer))
			Next
			sl.Sort()
			iAntigo = CType(sl.ToArray(GetType(Integer)), Integer())

			sl = New ArrayList
			For Each it1 In oList.Items
				sl.Add(CType(it1.Value, Integer))
			Next
			sl.Sort()
			iNovo = CType(sl.ToArray(GetType(Integer)), Integer())

			' Comparando valores
			For iNovoIndex = 0 To iNovo.Length - 1
				bAchou = False
				' Verificar se o item foi apagado
				While Not bAchou And iAntigoIndex < iAntigo.Length
					' Item antigo é menor que item novo... Item apagado!
					If iNovo(iNovoIndex) < iAntigo(iAntigoIndex) Then
						Exit While
					End If

					' Item está na lista
					If iNovo(iNovoIndex) = iAntigo(iAntigoIndex) Then
						bAchou = True
					Else
						' Item apagado
						Dim obj As New BOHospitalRegiao
						' The hospital code is the first argument here, because CarregaAK1 always
						' takes hospital before region.
						If obj.CarregaAK1(iAntigo(iAntigoIndex), CodRegiao, Trans) Then
							obj.Remove(Trans)
						End If
					End If
					iAntigoIndex = iAntigoIndex + 1
				End While

				' Item não achado na lista antiga, adicionando...
				If Not bAchou Then
					Dim obj As New BOHospitalRegiao
					obj.CodRegiao = CodRegiao
					obj.CodHospital = iNovo(iNovoIndex)
					' The hospital-side list marks references through the WRef suffix, but the
					' region-side list carries no such marker, so new links start with the flag
					' off.
					obj.Referencia = False
					obj.Salva(Trans)
				End If
			Next
			' Verificando se ficou itens para apagar
			Do While iAntigoIndex < iAntigo.Length
				' Item apagado
				Dim obj As New BOHospitalRegiao
				If obj.CarregaAK1(iAntigo(iAntigoIndex), CodRegiao, Trans) Then
					obj.Remove(Trans)
				End If
				iAntigoIndex = iAntigoIndex + 1
			Loop
			Trans.Commit()
		Catch ex As Exception
			exVB = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabHOSPITAIS_REGIOESPlural")), ex)
			If Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Finally
			' Libera a conexão com o pool
			DBControl.ReleaseDBConnection(cn)
		End Try

		If (exVB IsNot Nothing) Then
			Throw exVB
		End If
	End Sub
#End Region


End Class
