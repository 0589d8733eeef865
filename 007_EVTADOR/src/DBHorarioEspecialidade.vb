' Reads and writes rows of HORARIOS_ESPECIALIDADES through BOHorarioEspecialidade objects. It
' loads one row or a filtered set, saves with INSERT or with an UPDATE guarded by an INT-cast
' TSTAMP, deletes one row or every row of a COD_HOSP_ESPECIALIDADE, and fills a Windows Forms
' ListView. Each public method works in one of two ways. Without Trans it opens its own connection
' through GetDBConnection and hands it back to ReleaseDBConnection before throwing any error. With
' Trans it runs on that transaction's connection and leaves commit, rollback and release to the
' caller. SqlSelect supplies the column list that Carrega and CarregaArray extend with WHERE text
' and that CarregaDR reads back by column name.
Option Explicit On

Imports System.Data.SqlClient
Imports EVTADOR.DBControl
Imports System.Text
Imports TeldeRex

Public Class DBHorarioEspecialidade
       Friend BOHorarioEspecialidade As Object
#Region "Carrega()"	
	''' <summary>
	''' Fills obj from the row whose COD_HORARIO_ESPEC equals CodHorarioEspec and returns True; when
	''' no row matches it returns False and leaves obj's fields as they were. Without Trans, the
	''' database is chosen by obj.CurrentDB, so obj must already exist.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOHorarioEspecialidade, CodHorarioEspec As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroAcesso As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim ret As Boolean = False
		
		If Trans Is Nothing
			Try
				con = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			' Trans is typed Object, so Connection is resolved late; it has to be a SqlTransaction
			' because of the DirectCast used when the command is built.
			con = Trans.Connection
		End If
		
		Try
			sql = New StringBuilder
			sql.Append(SqlSelect)
			' SqlSelect ends with the table alias and a trailing space, so the WHERE text can be
			' appended directly.
			sql.Append("WHERE  COD_HORARIO_ESPEC = @COD_HORARIO_ESPEC ")
			
			Using cmd As New SqlCommand(sql.ToString(), con)
				cmd.Parameters.AddWithValue("@COD_HORARIO_ESPEC", CodHorarioEspec)
				If Trans IsNot Nothing Then cmd.Transaction = DirectCast(Trans, SqlTransaction)
				dr = cmd.ExecuteReader()
				If dr.Read() Then
					ret = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			' Errors from the query or from CarregaDR are kept rather than thrown at once, so the
			' connection below is released before the exception leaves the method.
			FechaDataReader(dr)
			ErroAcesso = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
		End Try
		
		' Only a connection opened by this method is released; a caller's transaction connection
		' stays open for its later steps.
		If Trans Is Nothing Then
			ReleaseDBConnection(con)
		End If
		
		If ErroAcesso IsNot Nothing Then
			Throw ErroAcesso
		End If
		
		Return ret
	End Function

	''' <summary>
	''' Returns every row that passes Filtro, capped at nMaxReg when it is positive. A Filtro of
	''' Nothing loads the whole table, and no match gives an empty array rather than Nothing. The
	''' database comes from UseDB because there is no object to ask.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroHorarioEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing,  Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOHorarioEspecialidade()
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroAcesso As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim ret As New ArrayList
		Dim obj As BOHorarioEspecialidade
		
		If Trans Is Nothing Then
			Try
				con = GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			con = trans.Connection
		End If
		
		Try
			Using cmd As New SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect)
				
				If nMaxReg > 0 Then
					' Replace rewrites every "SELECT" in the builder, and at this point
					' SqlSelect's text holds only the leading one; for nMaxReg = 50 the query
					' starts "SELECT TOP 50 COD_HORARIO_ESPEC". It runs before MontaFiltros so
					' only the base text is touched.
					sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				
				' bWhere starts False because SqlSelect has no WHERE clause, so the first filter
				' MontaFiltros adds opens with WHERE.
				MontaFiltros(Filtro, sql, cmd, bWhere)
				
				cmd.CommandText = sql.ToString()
				cmd.Connection = con
				If Trans IsNot Nothing Then cmd.Transaction = DirectCast(Trans, SqlTransaction)
				dr = cmd.ExecuteReader()
				While dr.Read()
					obj = New BOHorarioEspecialidade
					CarregaDR(dr, obj)
					ret.Add(obj)
				End While
				
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			ErroAcesso = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
		End Try
		
		If Trans Is Nothing Then
			ReleaseDBConnection(con)
		End If
		
		If ErroAcesso IsNot Nothing Then
			Throw ErroAcesso
		End If
		
		' The untyped ArrayList is turned into a typed array; with no rows read this is a
		' zero-length array.
		Return DirectCast(ret.ToArray(GetType(BOHorarioEspecialidade)), BOHorarioEspecialidade())
	End Function
	
	Protected Shared Sub MontaFiltros(Filtro As FiltroHorarioEspecialidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then
			If Filtro.CodHorarioEspec IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HORARIO_ESPEC = @CodHorarioEspec ")
				oCmd.Parameters.AddWithValue("@CodHorarioEspec", Filtro.CodHorarioEspec)
			End If
			If Filtro.CodHorarioEspecI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HORARIO_ESPEC >= @CodHorarioEspecI ")
				oCmd.Parameters.AddWithValue("@CodHorarioEspecI", Filtro.CodHorarioEspecI)
			End If
			If Filtro.CodHorarioEspecF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HORARIO_ESPEC <= @CodHorarioEspecF ")
				oCmd.Parameters.AddWithValue("@CodHorarioEspecF", Filtro.CodHorarioEspecF)
			End If
			If Filtro.CodHospEspecialidade IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSP_ESPECIALIDADE = @CodHospEspecialidade ")
				oCmd.Parameters.AddWithValue("@CodHospEspecialidade", Filtro.CodHospEspecialidade)
			End If
			If Filtro.CodHospEspecialidadeI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSP_ESPECIALIDADE >= @CodHospEspecialidadeI ")
				oCmd.Parameters.AddWithValue("@CodHospEspecialidadeI", Filtro.CodHospEspecialidadeI)
			End If
			If Filtro.CodHospEspecialidadeF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_HOSP_ESPECIALIDADE <= @CodHospEspecialidadeF ")
				oCmd.Parameters.AddWithValue("@CodHospEspecialidadeF", Filtro.CodHospEspecialidadeF)
			End If
			If Filtro.DiaSemana IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DIA_SEMANA = @DiaSemana ")
				oCmd.Parameters.AddWithValue("@DiaSemana", Filtro.DiaSemana)
			End If
			If Filtro.DiaSemanaI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DIA_SEMANA >= @DiaSemanaI ")
				oCmd.Parameters.AddWithValue("@DiaSemanaI", Filtro.DiaSemanaI)
			End If
			If Filtro.DiaSemanaF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DIA_SEMANA <= @DiaSemanaF ")
				oCmd.Parameters.AddWithValue("@DiaSemanaF", Filtro.DiaSemanaF)
			End If
			If Filtro.HoraFim IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_FIM = @HoraFim ")
				oCmd.Parameters.AddWithValue("@HoraFim", Filtro.HoraFim)
			End If
			If Filtro.HoraFimI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_FIM >= @HoraFimI ")
				oCmd.Parameters.AddWithValue("@HoraFimI", Filtro.HoraFimI)
			End If
			If Filtro.HoraFimF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_FIM <= @HoraFimF ")
				oCmd.Parameters.AddWithValue("@HoraFimF", Filtro.HoraFimF)
			End If
			If Filtro.HoraInicio IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_INICIO = @HoraInicio ")
				oCmd.Parameters.AddWithValue("@HoraInicio", Filtro.HoraInicio)
			End If
			If Filtro.HoraInicioI IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_INICIO >= @HoraInicioI ")
				oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI)
			End If
			If Filtro.HoraInicioF IsNot Nothing Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HORA_INICIO <= @HoraInicioF ")
				oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF)
			End If
		End If
	End Sub
	
	''' <summary>
	''' The aliases here must match the names CarregaDR reads, and the table alias P is what
	''' MontaFiltros' conditions refer to.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sql As New StringBuilder
		sql.Append("SELECT	COD_HORARIO_ESPEC ")
		sql.Append("	,COD_HOSP_ESPECIALIDADE ")
		sql.Append("	,DIA_SEMANA ")
		sql.Append("	,HORA_FIM ")
		sql.Append("	,HORA_INICIO ")
		' The row version is cast to INT so it fits the Int32? _Tstamp field. Salva casts the
		' row's stamp the same way for its concurrency check, so both casts must stay in step.
		sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sql.Append("FROM	HORARIOS_ESPECIALIDADES P ")
		Return sql.ToString()
	End Function

	''' <summary>
	''' Copies each column into obj's backing fields, turning DBNull into Nothing. DirectCast to
	''' Int32? only succeeds when the column comes back as an int, and the HORA_ columns must come
	''' back as DateTime. _Tstamp is set as well, so a loaded object carries the stamp Salva needs
	''' for its UPDATE check.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOHorarioEspecialidade)
		If oDR("COD_HORARIO_ESPEC") IsNot DBNull.Value Then
			obj._CodHorarioEspec = DirectCast(oDR("COD_HORARIO_ESPEC"), Int32?)
		Else
			obj._CodHorarioEspec = Nothing
		End If
		If oDR("COD_HOSP_ESPECIALIDADE") IsNot DBNull.Value Then
			obj._CodHospEspecialidade = DirectCast(oDR("COD_HOSP_ESPECIALIDADE"), Int32?)
		Else
			obj._CodHospEspecialidade = Nothing
		End If
		If oDR("DIA_SEMANA") IsNot DBNull.Value Then
			obj._DiaSemana = DirectCast(oDR("DIA_SEMANA"), Int32?)
		Else
			obj._DiaSemana = Nothing
		End If
		If oDR("HORA_FIM") IsNot DBNull.Value Then
			obj._HoraFim = DirectCast(oDR("HORA_FIM"), DateTime?)
		Else
			obj._HoraFim = Nothing
		End If
		If oDR("HORA_INICIO") IsNot DBNull.Value Then
			obj._HoraInicio = DirectCast(oDR("HORA_INICIO"), DateTime?)
		Else
			obj._HoraInicio = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Int32?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	
#End Region
#Region "Salva()"	
	''' <summary>
	''' A Nothing _CodHorarioEspec means a new row, so an INSERT runs and the generated key is read
	''' back; otherwise an UPDATE runs that only matches when the stored TSTAMP still equals
	''' obj._Tstamp. Without Trans, the write and the read-backs share one transaction that commits
	''' only after the new stamp is read. A zero-row result raises the "data changed" error.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOHorarioEspecialidade, Optional ByVal Trans As Object = Nothing)
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroGravacao As ApplicationException = Nothing
		Dim bNew As Boolean
		Dim ManterTrans As Boolean
		
		If Trans Is Nothing Then
			ManterTrans = False
			Try
				con = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			ManterTrans = True
			con = trans.Connection
		End If
		
		Try
			' The method's own transaction is started here, so the INSERT or UPDATE and the key
			' and stamp reads that follow commit or roll back together.
			If Not ManterTrans Then Trans = con.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = con
				' When ManterTrans is False, Trans now holds the transaction begun just above, so
				' every command in this method shares it.
				cmd.Transaction = DirectCast(Trans, SqlTransaction)
				sql = New StringBuilder

				With cmd

					If obj._CodHorarioEspec Is Nothing Then
						bNew = True
						sql.Append("INSERT INTO HORARIOS_ESPECIALIDADES( ")
						sql.Append("	COD_HOSP_ESPECIALIDADE ")
						sql.Append("	,DIA_SEMANA ")
						sql.Append("	,HORA_FIM ")
						sql.Append("	,HORA_INICIO ")
						sql.Append(") VALUES ( ")
						sql.Append("	@COD_HOSP_ESPECIALIDADE ")
						sql.Append("	,@DIA_SEMANA ")
						sql.Append("	,@HORA_FIM ")
						sql.Append("	,@HORA_INICIO ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE HORARIOS_ESPECIALIDADES SET ")
						sql.Append("	COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")
						sql.Append("	,DIA_SEMANA = @DIA_SEMANA ")
						sql.Append("	,HORA_FIM = @HORA_FIM ")
						sql.Append("	,HORA_INICIO = @HORA_INICIO ")
						sql.Append("WHERE	COD_HORARIO_ESPEC = @COD_HORARIO_ESPEC ")
						.Parameters.AddWithValue("@COD_HORARIO_ESPEC", obj._CodHorarioEspec)
						' TSTAMP was read as an INT, so the row's stamp is cast to INT to
						' compare. If the row changed or was deleted since it was loaded,
						' nothing matches and the UPDATE affects zero rows.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' Nothing values are sent as DBNull under a parameter declared with an
					' explicit SqlDbType, because there is no value from which a type could be
					' inferred.
					If obj._CodHospEspecialidade IsNot Nothing Then
						.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", obj._CodHospEspecialidade)
					Else
						.Parameters.Add("@COD_HOSP_ESPECIALIDADE", SqlDbType.Int)
						.Parameters("@COD_HOSP_ESPECIALIDADE").Value = DBNull.Value
					End If

					If obj._DiaSemana IsNot Nothing Then
						.Parameters.AddWithValue("@DIA_SEMANA", obj._DiaSemana)
					Else
						.Parameters.Add("@DIA_SEMANA", SqlDbType.Int)
						.Parameters("@DIA_SEMANA").Value = DBNull.Value
					End If

					If obj._HoraFim IsNot Nothing Then
						.Parameters.AddWithValue("@HORA_FIM", obj._HoraFim)
					Else
						.Parameters.Add("@HORA_FIM", SqlDbType.DateTime)
						.Parameters("@HORA_FIM").Value = DBNull.Value
					End If

					If obj._HoraInicio IsNot Nothing Then
						.Parameters.AddWithValue("@HORA_INICIO", obj._HoraInicio)
					Else
						.Parameters.Add("@HORA_INICIO", SqlDbType.DateTime)
						.Parameters("@HORA_INICIO").Value = DBNull.Value
					End If

					.CommandText = sql.ToString()
					
					' For an UPDATE, zero affected rows means the row was changed or removed since
					' it was loaded. Exit Try skips the commit and goes to Finally, then the check
					' at the end of the method throws. With a caller's transaction nothing is
					' rolled back here, and that decision stays with the caller.
					If .ExecuteNonQuery() = 0 Then
						ErroGravacao = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")))
						If Not ManterTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If

				End With
				
				If bNew Then
					cmd.Parameters.Clear()
					' The new identity is read on the same connection and transaction straight
					' after the INSERT, before any other statement runs.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodHorarioEspec = CInt(cmd.ExecuteScalar())
				End If
				
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM HORARIOS_ESPECIALIDADES WHERE COD_HORARIO_ESPEC = @COD_HORARIO_ESPEC"
				' .Value is safe here because both branches leave a key: an existing one for
				' UPDATE, or the one just read for INSERT.
				cmd.Parameters.AddWithValue("@COD_HORARIO_ESPEC", obj._CodHorarioEspec.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar())
			End Using

			If Not ManterTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch dbEx As SqlException
			' Duplicate-key errors get the "already registered" message; any other SQL error gets
			' the general save message.
			If dbEx.Number = SQL_CHAVE_DUPLICADA Or dbEx.Number = SQL_CHAVE_INDICE_DUPLICADA
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular"), String.Empty), dbEx)
			Else
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), dbEx)
			End If
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				' Connection is checked because a SqlTransaction that is already completed, or
				' whose connection is broken, no longer has one, and Rollback would fail.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing inside Catch still runs Finally first, so the key reset and connection
			' release below happen on this path too.
			Throw ErroGravacao
		Catch Ex As Exception
			ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), Ex)
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ErroGravacao
		Finally
			' On a failed INSERT, the key and stamp set during the attempt are cleared, so the
			' object still counts as new and a retry issues an INSERT. Both assignments belong to
			' the single-line If.
			If bNew AndAlso ErroGravacao IsNot Nothing Then obj._CodHorarioEspec = Nothing : obj._Tstamp = Nothing
			' Reaching the check below is only possible through the Exit Try path, because both
			' Catch blocks throw.
			If Not ManterTrans Then
				ReleaseDBConnection(con)
			End If
		End Try
		
		If ErroGravacao IsNot Nothing Then
			Throw ErroGravacao
		End If
	End Sub
#End Region
#Region "Remove()"	
	''' <summary>
	''' Deletes the row with obj's key. There is no TSTAMP check and no row-count check, so removing
	''' a row that is already gone completes without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOHorarioEspecialidade, Optional ByVal Trans As Object = Nothing)
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroGravacao As ApplicationException = Nothing
		Dim ManterTrans As Boolean

		If Trans Is Nothing Then
			ManterTrans = False
			Try
				con = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			ManterTrans = True
			con = trans.Connection
		End If

		Try
			If Not ManterTrans Then Trans = con.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = con
				cmd.Transaction = DirectCast(Trans, SqlTransaction)

				With cmd
					sql = New StringBuilder
					sql.Append("DELETE FROM HORARIOS_ESPECIALIDADES ")
					sql.Append("WHERE	COD_HORARIO_ESPEC = @COD_HORARIO_ESPEC ")
					.Parameters.AddWithValue("@COD_HORARIO_ESPEC", obj._CodHorarioEspec)
					.CommandText = sql.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If Not ManterTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch dbEx As SqlException
			' A dependency error gets its own message; every other failure is reported as a
			' general removal error.
			If dbEx.Number = SQL_POSSUI_DEPENDENCIAS
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), dbEx)
			Else
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), dbEx)
			End If
			' The Catch blocks only record the error, so the connection is released below before
			' it is thrown.
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch Ex As Exception
			ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), Ex)
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not ManterTrans Then
			ReleaseDBConnection(con)
		End If

		If ErroGravacao IsNot Nothing Then
			Throw ErroGravacao
		End If
	End Sub

	''' <summary>
	''' Deletes every row for one COD_HOSP_ESPECIALIDADE in a single statement; matching zero rows
	''' is not an error. Without Trans the connection always goes to the Producao database.
	''' </summary>
	Public Shared Sub RemoveTodos(CodHospitalEspecialidade As Integer, Optional ByVal Trans As Object = Nothing)
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroGravacao As ApplicationException = Nothing
		Dim ManterTrans As Boolean

		If Trans Is Nothing Then
			ManterTrans = False
			Try
				con = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			ManterTrans = True
			con = trans.Connection
		End If

		Try
			' Even a single DELETE runs in its own transaction here, so the failure paths below
			' can roll it back the same way as in Remove.
			If Not ManterTrans Then Trans = con.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = con
				cmd.Transaction = DirectCast(Trans, SqlTransaction)

				With cmd
					sql = New StringBuilder
					sql.Append("DELETE FROM HORARIOS_ESPECIALIDADES ")
					sql.Append("WHERE	COD_HOSP_ESPECIALIDADE = @Codigo ")
					.Parameters.AddWithValue("@Codigo", CodHospitalEspecialidade)
					.CommandText = sql.ToString()
					.ExecuteNonQuery()
				End With
			End Using

			If Not ManterTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch dbEx As SqlException
			If dbEx.Number = SQL_POSSUI_DEPENDENCIAS
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), dbEx)
			Else
				ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), dbEx)
			End If
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch Ex As Exception
			ErroGravacao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), Ex)
			If Not ManterTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not ManterTrans Then
			ReleaseDBConnection(con)
		End If

		If ErroGravacao IsNot Nothing Then
			Throw ErroGravacao
		End If
	End Sub
#End Region
	
	'Carrega ListView com as listagens
	public Shared Sub CarregaListView(ByRef lv As Object, CodHospitalEspecialidade As Integer, Optional ByVal Trans As Object = Nothing)

		' lv must be a ListView: Items.Clear is called late-bound and then lv is cast with
		' DirectCast. Each row for the given COD_HOSP_ESPECIALIDADE becomes one item, ordered by
		' day and then start time. The key is the item text, followed by the day as text, the
		' start time and the end time. Without Trans the connection goes to the Producao database.
		Dim con As SqlConnection = Nothing
		Dim sql As StringBuilder
		Dim ErroAcesso As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing

		If Trans Is Nothing Then
			Try
				con = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHORARIOS_ESPECIALIDADESSingular")), ex)
			End Try
		Else
			con = trans.Connection
		End If

		Try
			Using cmd As New SqlCommand
				sql = New StringBuilder
				sql.Append("SELECT	")
				sql.Append("COD_HORARIO_ESPEC, DIA_SEMANA, HORA_INICIO, HORA_FIM ")
				sql.Append("FROM	HORARIOS_ESPECIALIDADES AS P ")

				sql.Append("WHERE COD_HOSP_ESPECIALIDADE = @CodHospEspecialidade ")
				cmd.Parameters.AddWithValue("@CodHospEspecialidade", CodHospitalEspecialidade)

				sql.Append("ORDER BY DIA_SEMANA, HORA_INICIO ")
				cmd.CommandText = sql.ToString()
				cmd.Connection = con
				If Trans IsNot Nothing Then cmd.Transaction = DirectCast(Trans, SqlTransaction)
				dr = cmd.ExecuteReader()
				' The list is cleared only after the query has run, so a failing query leaves the
				' old items in place; a failure while reading can leave a partial list.
				lv.Items.Clear()
				While dr.Read()
					With DirectCast(lv, System.Windows.Forms.ListView)
						Dim oItem As System.Windows.Forms.ListViewItem = DirectCast(.Items.Add(dr("COD_HORARIO_ESPEC")), System.Windows.Forms.ListViewItem)
						' DIA_SEMANA is cast to eDiaDaSemana and turned into display text by
						' BODiaDaSemana.Valor2Texto.
						oItem.SubItems.Add(BODiaDaSemana.Valor2Texto(CType(dr("DIA_SEMANA"), eDiaDaSemana)))
						' CDate throws on a NULL time, which surfaces as the list-load error
						' below, so both HORA_ columns must hold values for every listed row.
						oItem.SubItems.Add(CDate(dr("HORA_INICIO")).ToShortTimeString)
						oItem.SubItems.Add(CDate(dr("HORA_FIM")).ToShortTimeString)

					End With
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			ErroAcesso = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabHORARIOS_ESPECIALIDADESPlural")), ex)
		End Try

		' As in the other readers, only a connection opened here is released, and that happens
		' before any recorded error is thrown.
		If Trans Is Nothing Then
			ReleaseDBConnection(con)
		End If

		If ErroAcesso IsNot Nothing Then
			Throw ErroAcesso
		End If
	End Sub

End Class
