Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Public Class DBAvaliacaoNova

	Friend BOAvaliacaoNova As Object

	''' <summary>
	''' Loads the row whose COD_AVALIACAO_NOVA equals CodAvaliacaoNova into obj and returns True.
	''' When no row matches, it returns False and leaves obj untouched. obj.CurrentDB picks the
	''' database only when Trans is Nothing; otherwise the command runs on Trans.Connection and is
	''' enlisted in Trans.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOAvaliacaoNova, ByVal CodAvaliacaoNova As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim success As Boolean = False
		
		' Without a transaction, a connection is borrowed here and must be released further down.
		' With one, the caller owns the connection and it is left open.
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once, because there is nothing to release yet.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			
			sql = New StringBuilder()
			' SqlSelect already ends with the FROM clause and a trailing space, so the WHERE text
			' can follow it directly.
			sql.Append(SqlSelect)
			sql.Append("WHERE  COD_AVALIACAO_NOVA = @COD_AVALIACAO_NOVA ")
			
			Using oCmd As SqlCommand = New SqlCommand(sql.ToString(), Conn)
				oCmd.Parameters.AddWithValue("@COD_AVALIACAO_NOVA", CodAvaliacaoNova)

				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()
				' Only the first row read is copied into obj; any further rows would be ignored.
				If dr.Read() Then
					success = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch ex As Exception
			' The error is stored instead of thrown, so the connection release below still runs
			' before the exception leaves the method.
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx

		Return success
	End Function

	
	''' <summary>
	''' Works the same way as Carrega but finds the row by COD_PACIENTE. If CodPaciente has no
	''' value, reading .Value throws inside the Try, and the caller gets the wrapped load error
	''' instead.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOAvaliacaoNova, ByVal CodPaciente As Global.System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)

		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim success As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using oCmd As SqlCommand = New SqlCommand()
				sql = New StringBuilder()
				sql.Append(SqlSelect)
				sql.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")
				oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)
				oCmd.CommandText = sql.ToString()
				oCmd.Connection = Conn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()
				If dr.Read() Then
					success = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
				' Once the reader is closed it is dropped, so the catch block is not handed an
				' already closed reader.
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx

		Return success
	End Function
	
	
	''' <summary>
	''' Fills oList with one SyleNia.ListItem per row, built from COD_PACIENTE and
	''' COD_AVALIACAO_NOVA and sorted by COD_PACIENTE. Rows whose code matches the Value of any item
	''' in oExceptionList are skipped. The database comes from UseDB because there is no object to
	''' read CurrentDB from, and nMaxReg above zero caps the row count.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAvaliacaoNova, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases=eDatabases.Producao)

		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim oLi As ListItem
		Dim bWhere As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using oCmd As SqlCommand = New SqlCommand()
				sql = New StringBuilder()
				sql.Append("SELECT	")
				' TOP must come right after SELECT, so it is appended before the column list; for
				' example, nMaxReg = 50 gives "SELECT TOP 50 COD_AVALIACAO_NOVA, COD_PACIENTE".
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ",nMaxReg.ToString())
				sql.Append("COD_AVALIACAO_NOVA, COD_PACIENTE ")
				sql.Append("FROM	AVALIACOES_NOVAS AS P ")
				' MontaFiltros sets bWhere to True when it writes WHERE, so the exclusion
				' clause below knows whether to start with WHERE or AND.
				MontaFiltros(Filtro, sql, oCmd, bWhere)
				' A missing or empty exception list adds no clause, because NOT IN with an empty
				' value list is not valid SQL.
				If Not oExceptionList Is Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sql.Append(" WHERE ")
							bWhere = True
						Else
							sql.Append(" AND ")
						End If
						sql.Append(" COD_AVALIACAO_NOVA NOT IN ( ")
						Dim exceptList As StringBuilder = New StringBuilder()
						Dim nExc As Integer = 0
						' Each excluded value gets its own numbered parameter instead of being
						' written into the SQL text; three items give "NOT IN ( @EXC0,@EXC1,@EXC2
						' )".
						For Each oLi In oExceptionList.Items
							If exceptList.Length > 0 Then exceptList.Append(",")
							exceptList.Append("@EXC" & nExc.ToString())
							oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), oLi.Value)
							nExc += 1
						Next
						sql.Append(exceptList.ToString())
						sql.Append(" ) ")
					End If
				End If
				
				' Column 2 of this select is COD_PACIENTE. The ORDER BY is appended last because
				' it must follow every WHERE and AND condition.
				sql.Append("ORDER BY 2 ")
				
				oCmd.CommandText = sql.ToString()
				oCmd.Connection = Conn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()
				' The list is cleared only after the query has run, so a failing query leaves the
				' previous items in place. A failure while reading rows leaves the list partly
				' filled.
				oList.Items.Clear()
				Do While dr.Read()
					' Column 1 (COD_PACIENTE) is passed first and column 0 (COD_AVALIACAO_NOVA)
					' second, matching the order in which the exception list's Value is compared
					' against COD_AVALIACAO_NOVA.
					oList.Items.Add( New SyleNia.ListItem(dr(1).ToString(), CStr(dr(0))))
				Loop

				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx
	End Sub
	
	
	''' <summary>
	''' Returns one new BOAvaliacaoNova for each row matching Filtro, or an empty array when nothing
	''' matches. Each object is tagged with UseDB, so a later Carrega, Salva or Remove on it without
	''' a transaction goes to the same database.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroAvaliacaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases=eDatabases.Producao) As BOAvaliacaoNova()

		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim obj As BOAvaliacaoNova
		Dim Lista As ArrayList = New ArrayList()
		Dim bWhere As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using oCmd As SqlCommand = New SqlCommand()
				sql = New StringBuilder()
				sql.Append(SqlSelect())
				' The text from SqlSelect contains the word SELECT only once, at its start, so
				' nMaxReg = 10 turns it into "SELECT TOP 10 COD_AVALIACAO_NOVA ...". This must
				' happen before MontaFiltros appends the conditions.
				If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				MontaFiltros(Filtro, sql, oCmd, bWhere)
				oCmd.CommandText = sql.ToString()
				oCmd.Connection = Conn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader()
				Do While dr.Read()
					obj = New BOAvaliacaoNova()
					' CurrentDB is set before the fields are loaded, so every returned object
					' carries the database it came from.
					obj.CurrentDB = UseDB
					CarregaDR(dr, obj)
					Lista.Add(obj)
				Loop

				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx

		' ToArray with the element type builds a typed array, which the cast then exposes as
		' BOAvaliacaoNova().
		Return CType(Lista.ToArray(GetType(BOAvaliacaoNova)), BOAvaliacaoNova())
	End Function
	
	
	''' <summary>
	''' Runs the same filtered query as CarregaArray but returns the rows as a DataTable, whose
	''' columns carry SqlSelect's names, with TSTAMP already cast to INT. It returns an empty table
	''' when nothing matches.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroAvaliacaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases=eDatabases.Producao) As DataTable

		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim da As SqlDataAdapter
		Dim oDT As DataTable = New DataTable()
		Dim bWhere As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			Conn = Trans.Connection
		End If

		Try
			Using oCmd As SqlCommand = New SqlCommand()
				sql = New StringBuilder()
				sql.Append(SqlSelect())
				If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				MontaFiltros(Filtro, sql, oCmd, bWhere)
				oCmd.CommandText = sql.ToString()
				oCmd.Connection = Conn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				da = New SqlDataAdapter(oCmd)
				da.Fill(oDT)
				da.Dispose()
			End Using
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx

		Return oDT
	End Function
	
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAvaliacaoNova, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then

			' .Value is read only after the Nothing check, so each parameter gets the plain value
			' and never a null.
			If Not Filtro.CodAvaliacaoNova Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AVALIACAO_NOVA = @CodAvaliacaoNova ")
				oCmd.Parameters.AddWithValue("@CodAvaliacaoNova", Filtro.CodAvaliacaoNova.Value)
			End If

			If Not Filtro.CodAvaliacaoNovaI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AVALIACAO_NOVA >= @CodAvaliacaoNovaI ")
				oCmd.Parameters.AddWithValue("@CodAvaliacaoNovaI", Filtro.CodAvaliacaoNovaI.Value)
			End If

			If Not Filtro.CodAvaliacaoNovaF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_AVALIACAO_NOVA <= @CodAvaliacaoNovaF ")
				oCmd.Parameters.AddWithValue("@CodAvaliacaoNovaF", Filtro.CodAvaliacaoNovaF.Value)
			End If

			If Not Filtro.CodChamado Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO = @CodChamado ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
			End If

			If Not Filtro.CodChamadoI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
				oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
			End If

			If Not Filtro.CodChamadoF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
				oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
			End If

			If Not Filtro.CodPaciente Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE = @CodPaciente ")
				oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
			End If

			If Not Filtro.CodPacienteI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
				oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
			End If

			If Not Filtro.CodPacienteF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
				oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
			End If

			If Not Filtro.Datahora Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If

			If Not Filtro.DatahoraI Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If

			If Not Filtro.DatahoraF Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If
			
			' Keeps only rows whose INT-cast TSTAMP is strictly greater than Filtro.Timestamp; for
			' example, Timestamp = 500 keeps a row stamped 501 but not one stamped 500.
			If Not Filtro.Timestamp Is Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
			
		End If
	End Sub 

	''' <summary>
	''' Builds the shared column list and FROM clause with the alias P, without any WHERE. The text
	''' ends in a space so callers can append conditions directly, and its single leading SELECT is
	''' what CarregaArray and CarregaDT replace to add TOP.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As StringBuilder = New StringBuilder()

		sb.Append("SELECT	COD_AVALIACAO_NOVA ")
		sb.Append("	,COD_CHAMADO ")
		sb.Append("	,COD_PACIENTE ")
		sb.Append("	,DATAHORA ")
		sb.Append("	,LIDO ")
		' TSTAMP is cast to INT so CarregaDR can read it as Integer. Salva then sends it back
		' and compares it as INT.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	AVALIACOES_NOVAS P ")

		Return sb.ToString()
	End Function

	''' <summary>
	''' Copies the current reader row into obj's backing fields by column name, turning DBNull into
	''' Nothing. It needs all six columns of SqlSelect to be present, which is why the two-column
	''' list query reads its values by index instead.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAvaliacaoNova)

		If oDR("COD_AVALIACAO_NOVA") IsNot DBNull.Value Then
			obj._CodAvaliacaoNova = CType(oDR("COD_AVALIACAO_NOVA"), Global.System.Nullable(Of Integer))
		Else
			obj._CodAvaliacaoNova = Nothing
		End If

		If oDR("COD_CHAMADO") IsNot DBNull.Value Then
			obj._CodChamado = CType(oDR("COD_CHAMADO"), Global.System.Nullable(Of Integer))
		Else
			obj._CodChamado = Nothing
		End If

		If oDR("COD_PACIENTE") IsNot DBNull.Value Then
			obj._CodPaciente = CType(oDR("COD_PACIENTE"), Global.System.Nullable(Of Integer))
		Else
			obj._CodPaciente = Nothing
		End If

		If oDR("DATAHORA") IsNot DBNull.Value Then
			obj._Datahora = CType(oDR("DATAHORA"), Global.System.Nullable(Of DateTime))
		Else
			obj._Datahora = Nothing
		End If

		If oDR("LIDO") IsNot DBNull.Value Then
			obj._Lido = CType(oDR("LIDO"), Global.System.Nullable(Of Boolean))
		Else
			obj._Lido = Nothing
		End If

		' Thanks to the cast in SqlSelect, TSTAMP arrives as an INT and fits Nullable(Of Integer).
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Global.System.Nullable(Of Integer))
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

	''' <summary>
	''' Inserts obj when it has no code yet; otherwise it updates the row with that code, but only
	''' if its stamp still equals obj._Tstamp. On success, obj receives its generated code (after an
	''' insert) and the current stamp. With no Trans, the method commits or rolls back its own
	''' transaction; with one, the caller decides.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOAvaliacaoNova, Optional ByVal Trans As Object = Nothing)
		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim bTransacaoExterna As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bTransacaoExterna = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			bTransacaoExterna = True
			Conn = Trans.Connection
		End If

		Try

			' A transaction of its own keeps the write and the follow-up reads of the code and
			' stamp together, committed or rolled back as one unit.
			If Not bTransacaoExterna Then Trans = Conn.BeginTransaction()

			Using oCmd As SqlCommand = New SqlCommand()
				oCmd.Connection = Conn
				oCmd.Transaction = Trans

				sql = New StringBuilder()

				With oCmd
					If obj._CodAvaliacaoNova Is Nothing Then
						bInsert = True
						sql.Append("INSERT INTO AVALIACOES_NOVAS( ")
						sql.Append("	COD_CHAMADO ")
						sql.Append("	,COD_PACIENTE ")
						sql.Append("	,DATAHORA ")
						sql.Append("	,LIDO ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_CHAMADO ")
						sql.Append("	,@COD_PACIENTE ")
						sql.Append("	,@DATAHORA ")
						sql.Append("	,@LIDO ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE AVALIACOES_NOVAS SET ")
						sql.Append("	COD_CHAMADO = @COD_CHAMADO ")
						sql.Append("	,COD_PACIENTE = @COD_PACIENTE ")
						sql.Append("	,DATAHORA = @DATAHORA ")
						sql.Append("	,LIDO = @LIDO ")
						sql.Append("WHERE	COD_AVALIACAO_NOVA = @COD_AVALIACAO_NOVA ")
						.Parameters.AddWithValue("@COD_AVALIACAO_NOVA", obj._CodAvaliacaoNova.Value)
						' If another save changed the row after obj was loaded, the stamps differ:
						' obj._Tstamp = 1200 against a stored 1250 matches no row and leads to the
						' zero-row branch below.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' A missing value is sent as DBNull with an explicit SqlDbType, so the
					' parameter goes to SQL Server as a typed NULL.
					If Not obj._CodChamado Is Nothing Then
						.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
					Else
						.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
						.Parameters("@COD_CHAMADO").Value = DBNull.Value
					End If

					If Not obj._CodPaciente Is Nothing Then
						.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
					Else
						.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
						.Parameters("@COD_PACIENTE").Value = DBNull.Value
					End If

					If Not obj._Datahora Is Nothing Then
						.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
					Else
						.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
						.Parameters("@DATAHORA").Value = DBNull.Value
					End If

					If Not obj._Lido Is Nothing Then
						.Parameters.AddWithValue("@LIDO", obj._Lido.Value)
					Else
						.Parameters.Add("@LIDO", SqlDbType.Bit)
						.Parameters("@LIDO").Value = DBNull.Value
					End If

					.CommandText = sql.ToString()

					' Zero affected rows means the update found no row with this code and stamp.
					' The localized error is stored, and a transaction opened here is rolled back;
					' a caller's transaction is left for the caller to handle.
					If .ExecuteNonQuery() = 0 Then
						oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabAVALIACOES_NOVASSingular")))
						If Not bTransacaoExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Leaving the Try skips reading the code and stamp back. Finally still
						' releases the connection, and the stored error is thrown after End Try.
						Exit Try
					End If
				End With

				If bInsert Then
					oCmd.Parameters.Clear()
					' @@IDENTITY is read on the same connection and transaction right after the
					' INSERT, which yields the identity just generated for the new row. The
					' parameters are cleared because this query takes none.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodAvaliacaoNova = CInt(oCmd.ExecuteScalar())
				End If
				' The stored TSTAMP is read back in its INT form, so the next update of this
				' object compares against the current value.
				oCmd.Parameters.Clear()
				' This read runs after both insert and update, using the code that is now certain
				' to be set.
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AVALIACOES_NOVAS WHERE COD_AVALIACAO_NOVA = @COD_AVALIACAO_NOVA"
				oCmd.Parameters.AddWithValue("@COD_AVALIACAO_NOVA", obj._CodAvaliacaoNova.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			If Not bTransacaoExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' Either of the two duplicate-key error numbers produces the message saying
			' COD_PACIENTE cannot be repeated; any other SQL error gets the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabAVALIACOES_NOVASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("COD_PACIENTE"))), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End If
			' A transaction's Connection becomes Nothing once it is no longer usable, so Rollback
			' is attempted only while it still has one. A caller's transaction is never rolled
			' back here.
			If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Finally runs before this exception leaves, so the insert cleanup and the connection
			' release still happen.
			Throw oEx
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oEx
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInsert AndAlso oEx IsNot Nothing Then obj._CodAvaliacaoNova = Nothing : obj._Tstamp = Nothing
			' Runs on success, on the zero-row exit and when a catch throws, releasing only a
			' connection borrowed by this method.
			If Not bTransacaoExterna Then
				DBControl.ReleaseDBConnection(Conn)
			End If
		End Try

		' Reached with an error only through the zero-row path, because both catch blocks throw by
		' themselves.
		If Not oEx Is Nothing Then Throw oEx

	End Sub

	''' <summary>
	''' Deletes the row with obj's code, without any stamp check, inside its own transaction when
	''' none is given. The affected row count is not examined, so deleting a row that no longer
	''' exists finishes quietly. obj keeps its code and stamp afterwards.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOAvaliacaoNova, Optional ByVal Trans As Object = Nothing)
		Dim sql As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim Conn As SqlConnection = Nothing
		Dim bTransacaoExterna As Boolean

		If Trans Is Nothing Then
			bTransacaoExterna = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End Try
		Else
			bTransacaoExterna = True
			Conn = Trans.Connection
		End If

		Try

			If Not bTransacaoExterna Then Trans = Conn.BeginTransaction
			Using oCmd As SqlCommand = New SqlCommand()
				oCmd.Connection = Conn
				oCmd.Transaction = Trans

				With oCmd
					sql = New StringBuilder()

					sql.Append("DELETE FROM AVALIACOES_NOVAS ")
					sql.Append("WHERE	COD_AVALIACAO_NOVA = @COD_AVALIACAO_NOVA ")
					' If obj has no code, .Value throws inside the Try, and that becomes a removal
					' error with the transaction rolled back.
					.Parameters.AddWithValue("@COD_AVALIACAO_NOVA", obj._CodAvaliacaoNova.Value)
					.CommandText = sql.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransacaoExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' The dependency error number gets its own message, telling the user that other data
			' still depends on this row.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			End If
			If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOES_NOVASSingular")), ex)
			If Not bTransacaoExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' The release happens before the throw, so a borrowed connection is returned even when the
		' removal failed.
		If Not bTransacaoExterna Then
			DBControl.ReleaseDBConnection(Conn)
		End If

		If Not oEx Is Nothing Then Throw oEx

	End Sub

End Class
