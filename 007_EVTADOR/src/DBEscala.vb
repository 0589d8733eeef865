' Reads and writes rows of the ESCALAS table, and of its ESCALAS_ALOCACAO link table, for BOEscala
' objects through parameterized SqlClient commands. Carrega and CarregaArray build their query
' from SqlSelect, and the array variant adds WHERE clauses through MontaFiltros. Both hand each
' row to CarregaDR, which fills the object's underscore fields and then derives its duration from
' the related shift. Salva, Remove, BulkSave and the allocation methods write inside a
' transaction. The methods that take an optional Trans enlist in the caller's transaction and
' leave commit, rollback and connection release to the caller; otherwise they open, finish and
' release their own. Failures are wrapped in ApplicationException with message text taken from
' ML.Valor.
#Region "Option and Imports"
Option Explicit On
Imports System.Data.SqlClient
Imports TeldeRex
#End Region

Public Class DBEscala
	Friend BOEscala As Object

#Region "Carrega..."
	''' <summary>
	''' Loads the row whose COD_ESCALAS equals CodEscalas into obj and returns True. When no row
	''' matches, obj is left untouched and the result is False. Without Trans it opens a connection
	''' for obj.CurrentDB and releases it afterwards. With Trans it reuses Trans.Connection, enlists
	''' the command and leaves the connection open. Trans is typed Object, so its Connection is read
	''' late-bound, and it must also be castable to SqlTransaction.
	''' </summary>
	Public Shared Function Carrega( _
		ByRef obj As BOEscala, _
		ByVal CodEscalas As Integer, _
		Optional ByVal Trans As Object = Nothing) As Boolean

		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
        Dim oError As ApplicationException
        Dim DBReader As SqlDataReader = Nothing
		Dim Carregou As Boolean = False

		If Trans Is Nothing Then
			Try
				DBConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
			End Try
		Else
			DBConn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			sbSql = New System.Text.StringBuilder
			sbSql.Append(SqlSelect)
			' SqlSelect ends with a space after the table name, so the WHERE text can be appended
			' directly.
			sbSql.Append("WHERE  COD_ESCALAS = @COD_ESCALAS ")

			Using DBCmd As New SqlCommand(sbSql.ToString(), DBConn)
				DBCmd.Parameters.AddWithValue("@COD_ESCALAS", CodEscalas)
				If Trans IsNot Nothing Then
					DBCmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DBReader = DBCmd.ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If DBReader.Read Then
					Carregou = True
					CarregaDR(DBReader, obj)
				End If
				DBReader.Close()
			End Using

		Catch ex As Exception
			' The error is held rather than thrown, so the connection below is still released
			' before it propagates. FechaDataReader is handed the reader, which may still be open
			' when the exception hit.
			DBControl.FechaDataReader(DBReader)
			oError = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALASSingular")), ex)
		End Try

		' Runs after both success and failure, because the held error is only thrown afterwards.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(DBConn)
		End If

		If Not oError Is Nothing Then
			Throw oError
		End If

		Return Carregou
	End Function
#End Region

#Region "CarregaArray..."
	''' <summary>
	''' Returns every ESCALAS row matching Filtro, each wrapped in a new BOEscala built with
	''' theEscalaGeracao, in the order the server returns them. nMaxReg defaults to Nothing, which
	''' is 0 for an Integer, so no TOP limit applies unless a positive count is passed. An empty
	''' result gives a zero-length array, not Nothing. Unlike Carrega, it opens its connection
	''' without a database argument.
	''' </summary>
	Public Shared Function CarregaArray( _
		ByVal Filtro As FiltroEscala, _
		ByRef theEscalaGeracao As BOEscalaGeracao, _
		Optional ByVal nMaxReg As Integer = Nothing, _
		Optional ByVal Trans As Object = Nothing) As BOEscala()

		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
		Dim oError As ApplicationException
		Dim DBReader As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim alResult As New ArrayList
        Dim obj As BOEscala

		If Trans Is Nothing Then
			Try
				DBConn = DBControl.GetDBConnection()
			Catch ex As Exception
				Throw New ApplicationException("Escala: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			DBConn = CType(Trans.Connection, SqlConnection)
        End If

		Try
			Using DBCmd As New SqlCommand
				sbSql = New System.Text.StringBuilder
				sbSql.Append(SqlSelect)
				' Turns SELECT into SELECT TOP n; for example, nMaxReg 50 yields "SELECT TOP 50
				' CHAVE ,COD_ESCALAS ...". This must run before MontaFiltros appends anything,
				' because Replace changes every occurrence of SELECT in the builder.
				If nMaxReg > 0 Then sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				' Adds the WHERE/AND text and the matching parameters to both sbSql and DBCmd.
				' bWhere starts False, so the first condition gets WHERE.
				MontaFiltros(Filtro, sbSql, DBCmd, bWhere)
				DBCmd.CommandText = sbSql.ToString()
				DBCmd.Connection = DBConn

				If Trans IsNot Nothing Then
					DBCmd.Transaction = CType(Trans, SqlTransaction)
				End If
				DBReader = DBCmd.ExecuteReader
                While DBReader.Read
                    ' Each row gets its own BOEscala, and all of them share the same
                    ' theEscalaGeracao instance.
                    obj = New BOEscala(theEscalaGeracao)
                    CarregaDR(DBReader, obj)
                    alResult.Add(obj)
                End While
				DBReader.Close()
				' Cleared so that an exception raised later hands FechaDataReader Nothing rather
				' than the reader that was already closed.
				DBReader = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DBReader)
            oError = New ApplicationException("Erro durante a carga do array de Escala. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(DBConn)
		End If

		If Not oError Is Nothing Then
			Throw oError
		End If

        ' ToArray with the element type produces a typed array, which the CType can then cast to
        ' BOEscala().
        Return CType(alResult.ToArray(GetType(BOEscala)), BOEscala())
    End Function
#End Region

#Region "Funções Auxiliares..."
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscala, _
										ByRef sb As System.Text.StringBuilder, _
										ByRef oCmd As SqlCommand, _
										ByRef bWhere As Boolean)

		If Not Filtro Is Nothing Then
			' Chave is compared with LIKE and passed as given, so wildcards in the filter value
			' are honoured; an empty string means no key filter. For example, Chave "A%" with
			' CodTurnoI 3 produces " WHERE CHAVE LIKE @Chave AND COD_TURNO >= @CodTurnoI".
			If Filtro.Chave <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	CHAVE LIKE @Chave ")
				oCmd.Parameters.AddWithValue("@Chave", Filtro.Chave)
			End If
			If Filtro.CodEscalas.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS = @CodEscalas ")
				oCmd.Parameters.AddWithValue("@CodEscalas", Filtro.CodEscalas.Value)
			End If
			If Filtro.CodEscalasI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS >= @CodEscalasI ")
				oCmd.Parameters.AddWithValue("@CodEscalasI", Filtro.CodEscalasI.Value)
			End If
			If Filtro.CodEscalasF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS <= @CodEscalasF ")
				oCmd.Parameters.AddWithValue("@CodEscalasF", Filtro.CodEscalasF.Value)
			End If

            ' The filter property is called CodGeracao, but the column and parameter are
            ' COD_ESCALAS_GERACAO.
            If Filtro.CodGeracao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_ESCALAS_GERACAO = @CodEscalasGeracao")
                oCmd.Parameters.AddWithValue("@CodEscalasGeracao", Filtro.CodGeracao.Value)
            End If

			If Filtro.CodTurno.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_TURNO = @CodTurno ")
				oCmd.Parameters.AddWithValue("@CodTurno", Filtro.CodTurno.Value)
			End If
			If Filtro.CodTurnoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_TURNO >= @CodTurnoI ")
				oCmd.Parameters.AddWithValue("@CodTurnoI", Filtro.CodTurnoI.Value)
			End If
			If Filtro.CodTurnoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_TURNO <= @CodTurnoF ")
				oCmd.Parameters.AddWithValue("@CodTurnoF", Filtro.CodTurnoF.Value)
			End If
			' HorarioInicio is matched with equality, so a filter value must carry the same time
			' part as the stored value to match. Use HorarioInicioI and HorarioInicioF for a
			' range.
			If Filtro.HorarioInicio.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	HORARIO_INICIO = @HorarioInicio ")
				oCmd.Parameters.AddWithValue("@HorarioInicio", Filtro.HorarioInicio.Value)
			End If
			If Filtro.HorarioInicioI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	HORARIO_INICIO >= @HorarioInicioI ")
				oCmd.Parameters.AddWithValue("@HorarioInicioI", Filtro.HorarioInicioI.Value)
			End If
			If Filtro.HorarioInicioF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	HORARIO_INICIO <= @HorarioInicioF ")
				oCmd.Parameters.AddWithValue("@HorarioInicioF", Filtro.HorarioInicioF.Value)
			End If
			If Filtro.LotacaoCodBase.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_BASE = @LotacaoCodBase ")
				oCmd.Parameters.AddWithValue("@LotacaoCodBase", Filtro.LotacaoCodBase.Value)
			End If
			If Filtro.LotacaoCodBaseI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_BASE >= @LotacaoCodBaseI ")
				oCmd.Parameters.AddWithValue("@LotacaoCodBaseI", Filtro.LotacaoCodBaseI.Value)
			End If
			If Filtro.LotacaoCodBaseF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_BASE <= @LotacaoCodBaseF ")
				oCmd.Parameters.AddWithValue("@LotacaoCodBaseF", Filtro.LotacaoCodBaseF.Value)
			End If
			If Filtro.LotacaoCodCentral.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_CENTRAL = @LotacaoCodCentral ")
				oCmd.Parameters.AddWithValue("@LotacaoCodCentral", Filtro.LotacaoCodCentral.Value)
			End If
			If Filtro.LotacaoCodCentralI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_CENTRAL >= @LotacaoCodCentralI ")
				oCmd.Parameters.AddWithValue("@LotacaoCodCentralI", Filtro.LotacaoCodCentralI.Value)
			End If
			If Filtro.LotacaoCodCentralF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_CENTRAL <= @LotacaoCodCentralF ")
				oCmd.Parameters.AddWithValue("@LotacaoCodCentralF", Filtro.LotacaoCodCentralF.Value)
			End If
			If Filtro.LotacaoCodEquipe.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_EQUIPE = @LotacaoCodEquipe ")
				oCmd.Parameters.AddWithValue("@LotacaoCodEquipe", Filtro.LotacaoCodEquipe.Value)
			End If
			If Filtro.LotacaoCodEquipeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_EQUIPE >= @LotacaoCodEquipeI ")
				oCmd.Parameters.AddWithValue("@LotacaoCodEquipeI", Filtro.LotacaoCodEquipeI.Value)
			End If
			If Filtro.LotacaoCodEquipeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_EQUIPE <= @LotacaoCodEquipeF ")
				oCmd.Parameters.AddWithValue("@LotacaoCodEquipeF", Filtro.LotacaoCodEquipeF.Value)
			End If
			If Filtro.LotacaoCodHospital.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_HOSPITAL = @LotacaoCodHospital ")
				oCmd.Parameters.AddWithValue("@LotacaoCodHospital", Filtro.LotacaoCodHospital.Value)
			End If
			If Filtro.LotacaoCodHospitalI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_HOSPITAL >= @LotacaoCodHospitalI ")
				oCmd.Parameters.AddWithValue("@LotacaoCodHospitalI", Filtro.LotacaoCodHospitalI.Value)
			End If
			If Filtro.LotacaoCodHospitalF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	LOTACAO_COD_HOSPITAL <= @LotacaoCodHospitalF ")
				oCmd.Parameters.AddWithValue("@LotacaoCodHospitalF", Filtro.LotacaoCodHospitalF.Value)
			End If
			If Filtro.TipoLotacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	TIPO_LOTACAO = @TipoLotacao ")
				oCmd.Parameters.AddWithValue("@TipoLotacao", Filtro.TipoLotacao.Value)
			End If
			If Filtro.TipoLotacaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	TIPO_LOTACAO >= @TipoLotacaoI ")
				oCmd.Parameters.AddWithValue("@TipoLotacaoI", Filtro.TipoLotacaoI.Value)
			End If
			If Filtro.TipoLotacaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	TIPO_LOTACAO <= @TipoLotacaoF ")
				oCmd.Parameters.AddWithValue("@TipoLotacaoF", Filtro.TipoLotacaoF.Value)
			End If

		End If
	End Sub
	''' <summary>
	''' Column list shared by Carrega and CarregaArray. CarregaDR reads these columns by name, so
	''' their order does not matter. Every column CarregaDR reads must appear here, or the reader
	''' throws.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append("SELECT	CHAVE ")
		sb.Append("	,COD_ESCALAS ")
		sb.Append("	,COD_TURNO ")
		sb.Append("	,DURACAO ")
		sb.Append("	,HORARIO_INICIO ")
		sb.Append("	,LOTACAO_COD_BASE ")
		sb.Append("	,LOTACAO_COD_CENTRAL ")
		sb.Append("	,LOTACAO_COD_EQUIPE ")
		sb.Append("	,LOTACAO_COD_HOSPITAL ")
		sb.Append("	,TIPO_LOTACAO ")
		sb.Append("	,COD_ESCALAS_GERACAO ")
		' The trailing space lets callers append WHERE or filter text directly.
		sb.Append("FROM	ESCALAS ")
		Return sb.ToString()
	End Function
	''' <summary>
	''' Copies the current reader row into obj's underscore fields. DBNull becomes Nothing for the
	''' nullable fields, an empty string for CHAVE and 0 for COD_ESCALAS_GERACAO. The fields are
	''' written directly, and only afterwards does the method go through the obj.Turno and
	''' obj.Duracao members, so the final step works on a fully loaded object.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEscala)
		If oDR("CHAVE") IsNot DBNull.Value Then
			obj._Chave = CType(oDR("CHAVE"), String)
		Else
			obj._Chave = String.Empty
		End If
		If oDR("COD_ESCALAS") IsNot DBNull.Value Then
			obj._CodEscalas = CType(oDR("COD_ESCALAS"), Integer?)
		Else
			obj._CodEscalas = Nothing
		End If
		If oDR("COD_TURNO") IsNot DBNull.Value Then
			obj._CodTurno = CType(oDR("COD_TURNO"), Integer?)
		Else
			obj._CodTurno = Nothing
		End If
		If oDR("DURACAO") IsNot DBNull.Value Then
			' DURACAO is read as a TimeSpan; the block at the end of this method may replace it.
			obj._Duracao = CType(oDR("DURACAO"), TimeSpan?)
		Else
			obj._Duracao = Nothing
		End If
		If oDR("HORARIO_INICIO") IsNot DBNull.Value Then
			obj._HorarioInicio = CType(oDR("HORARIO_INICIO"), Date?)
		Else
			obj._HorarioInicio = Nothing
        End If
        If oDR("COD_ESCALAS_GERACAO") IsNot DBNull.Value Then
            ' The generation code is not nullable, so a NULL column becomes 0, and Salva later
            ' writes that 0 back rather than NULL.
            obj._CodGeracao = CInt(oDR("COD_ESCALAS_GERACAO"))
        Else
            obj._CodGeracao = 0
        End If
        If oDR("LOTACAO_COD_BASE") IsNot DBNull.Value Then
			obj._LotacaoCodBase = CType(oDR("LOTACAO_COD_BASE"), Integer?)
		Else
			obj._LotacaoCodBase = Nothing
		End If
		If oDR("LOTACAO_COD_CENTRAL") IsNot DBNull.Value Then
			obj._LotacaoCodCentral = CType(oDR("LOTACAO_COD_CENTRAL"), Integer?)
		Else
			obj._LotacaoCodCentral = Nothing
		End If
		If oDR("LOTACAO_COD_EQUIPE") IsNot DBNull.Value Then
			obj._LotacaoCodEquipe = CType(oDR("LOTACAO_COD_EQUIPE"), Integer?)
		Else
			obj._LotacaoCodEquipe = Nothing
		End If
		If oDR("LOTACAO_COD_HOSPITAL") IsNot DBNull.Value Then
			obj._LotacaoCodHospital = CType(oDR("LOTACAO_COD_HOSPITAL"), Integer?)
		Else
			obj._LotacaoCodHospital = Nothing
		End If
		If oDR("TIPO_LOTACAO") IsNot DBNull.Value Then
			obj._TipoLotacao = CType(oDR("TIPO_LOTACAO"), Integer?)
		Else
			obj._TipoLotacao = Nothing
		End If
		If oDR("COD_ESCALAS_GERACAO") IsNot DBNull.Value Then
			obj._CodGeracao = CInt(oDR("COD_ESCALAS_GERACAO"))
		Else
			obj._CodGeracao = 0
        End If

        Try
            ' Derives Duracao from the shift type. For hour-count shifts, DuracaoTurno is taken as
            ' hours, so 12 gives 12:00:00. For day-time shifts it is HorarioFinal minus
            ' HorarioInicio, so 07:00 to 19:00 gives 12:00:00. Any other type keeps the DURACAO
            ' value read above. TipoTurno is cast to a nullable Integer, so a Nothing type
            ' compares as Nothing and neither branch runs. Exceptions are rethrown, and the
            ' loading methods wrap them in their load error.
            If CType(obj.Turno.TipoTurno, Integer?) = BOTurno.enumTipoTurno.Turno_Horas_Corridos Then
                obj.Duracao = TimeSpan.FromHours(obj.Turno.DuracaoTurno)
            End If
            If CType(obj.Turno.TipoTurno, Integer?) = BOTurno.enumTipoTurno.Turno_Horario_Dia Then
                obj.Duracao = obj.Turno.TurnoHorario.HorarioFinal - obj.Turno.TurnoHorario.HorarioInicio
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Inserts every element of theEscalasToSave as a new ESCALAS row in one transaction and stores
    ''' each new identity in that element's _CodEscalas. Every row is stamped with CodEscalaGeracao
    ''' instead of the object's own _CodGeracao. On the first failure the whole batch is rolled back
    ''' and an ApplicationException is thrown; elements processed earlier keep the _CodEscalas
    ''' already assigned to them. An empty array runs no inserts and commits an empty transaction.
    ''' </summary>
    Public Shared Sub BulkSave(ByVal theEscalasToSave() As BOEscala, ByVal CodEscalaGeracao As Integer)
		' blnTransExterna is never assigned in this method, so it stays False and every rollback
		' branch runs; the transaction is always this method's own.
		Dim blnTransExterna As Boolean
		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
		Dim oError As ApplicationException
		Dim i As Integer
		Dim Trans As SqlTransaction
		Try
			DBConn = DBControl.GetDBConnection
			Trans = DBConn.BeginTransaction
		Catch ex As Exception
			' The connection may already have been obtained when BeginTransaction fails, so it is
			' released before the wrapped error is thrown.
			If DBConn IsNot Nothing Then DBControl.ReleaseDBConnection(DBConn)
			Throw New ApplicationException( _
				String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
		End Try

		Try
			' Walks the array in index order; a zero-length array has UBound -1, so the loop body
			' never runs.
			For i = LBound(theEscalasToSave) To UBound(theEscalasToSave)

				Dim theEscala As BOEscala = theEscalasToSave(i)
				Using DBCmd As New SqlCommand
					' Connection and Transaction
					DBCmd.Connection = DBConn
					DBCmd.Transaction = Trans
					sbSql = New System.Text.StringBuilder

					With DBCmd
						sbSql.Append("INSERT INTO ESCALAS( ")
						sbSql.Append("	CHAVE ")
						sbSql.Append("	,COD_TURNO ")
						sbSql.Append("	,HORARIO_INICIO ")
						sbSql.Append("	,LOTACAO_COD_BASE ")
						sbSql.Append("	,LOTACAO_COD_CENTRAL ")
						sbSql.Append("	,LOTACAO_COD_EQUIPE ")
						sbSql.Append("	,LOTACAO_COD_HOSPITAL ")
						sbSql.Append("	,TIPO_LOTACAO ")
						sbSql.Append("	,COD_ESCALAS_GERACAO ")
						sbSql.Append(") VALUES ( ")
						sbSql.Append("	@CHAVE ")
						sbSql.Append("	,@COD_TURNO ")
						sbSql.Append("	,@HORARIO_INICIO ")
						sbSql.Append("	,@LOTACAO_COD_BASE ")
						sbSql.Append("	,@LOTACAO_COD_CENTRAL ")
						sbSql.Append("	,@LOTACAO_COD_EQUIPE ")
						sbSql.Append("	,@LOTACAO_COD_HOSPITAL ")
						sbSql.Append("	,@TIPO_LOTACAO ")
						sbSql.Append("	,@COD_ESCALAS_GERACAO ")
						sbSql.Append(") ")
						.CommandText = sbSql.ToString()

						' The generation key comes from the argument and is the same for the whole
						' batch.
						.Parameters.Add("@COD_ESCALAS_GERACAO", SqlDbType.Int)
						.Parameters("@COD_ESCALAS_GERACAO").Value = CodEscalaGeracao

						.Parameters.Add("@CHAVE", SqlDbType.VarChar)
						.Parameters.Add("@COD_TURNO", SqlDbType.Int)
						.Parameters.Add("@HORARIO_INICIO", SqlDbType.DateTime)
						.Parameters.Add("@LOTACAO_COD_BASE", SqlDbType.Int)
						.Parameters.Add("@LOTACAO_COD_CENTRAL", SqlDbType.Int)
						.Parameters.Add("@LOTACAO_COD_EQUIPE", SqlDbType.Int)
						.Parameters.Add("@LOTACAO_COD_HOSPITAL", SqlDbType.Int)
						.Parameters.Add("@TIPO_LOTACAO", SqlDbType.Int)
						' Every optional parameter starts as DBNull and is overwritten only when
						' the object has a value, so unset fields are stored as NULL. An empty
						' _Chave is also stored as NULL.
						.Parameters("@CHAVE").Value = DBNull.Value
						.Parameters("@COD_TURNO").Value = DBNull.Value
						.Parameters("@HORARIO_INICIO").Value = DBNull.Value
						.Parameters("@LOTACAO_COD_BASE").Value = DBNull.Value
						.Parameters("@LOTACAO_COD_CENTRAL").Value = DBNull.Value
						.Parameters("@LOTACAO_COD_EQUIPE").Value = DBNull.Value
						.Parameters("@LOTACAO_COD_HOSPITAL").Value = DBNull.Value
						.Parameters("@TIPO_LOTACAO").Value = DBNull.Value
						If theEscala._Chave <> String.Empty Then
							.Parameters("@CHAVE").Value = theEscala._Chave
						End If

						If theEscala._CodTurno.HasValue Then
							.Parameters("@COD_TURNO").Value = theEscala._CodTurno
						End If

						If theEscala._HorarioInicio.HasValue Then
							.Parameters("@HORARIO_INICIO").Value = theEscala._HorarioInicio.Value
						End If


						If theEscala._LotacaoCodBase.HasValue Then
							.Parameters("@LOTACAO_COD_BASE").Value = theEscala._LotacaoCodBase.Value
						End If
						If theEscala._LotacaoCodCentral.HasValue Then
							.Parameters("@LOTACAO_COD_CENTRAL").Value = theEscala._LotacaoCodCentral.Value
						End If
						If theEscala._LotacaoCodEquipe.HasValue Then
							.Parameters("@LOTACAO_COD_EQUIPE").Value = theEscala._LotacaoCodEquipe.Value
						End If
						If theEscala._LotacaoCodHospital.HasValue Then
							.Parameters("@LOTACAO_COD_HOSPITAL").Value = theEscala._LotacaoCodHospital.Value
						End If
						If theEscala._TipoLotacao.HasValue Then
							.Parameters("@TIPO_LOTACAO").Value = theEscala._TipoLotacao.Value
						End If

						' An insert that reports no affected rows is treated as a failure. The
						' transaction is rolled back at once, and Exit Try leaves the loop, so no
						' later element is inserted. oError is thrown after the Finally block
						' releases the connection.
						If .ExecuteNonQuery = 0 Then
							oError = New ApplicationException( _
								String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALASSingular")))
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
							Exit Try
						End If

					End With
					' The same command, still on this connection and transaction, reads
					' @@IDENTITY, the last identity value generated in the session, which here
					' belongs to the row just inserted. The parameters are cleared because the
					' SELECT takes none.
					DBCmd.Parameters.Clear()
					DBCmd.CommandText = "SELECT @@IDENTITY"
					theEscala._CodEscalas = CType(DBCmd.ExecuteScalar, Integer)
				End Using
			Next

			Trans.Commit()
			Trans.Dispose()
			Trans = Nothing

		Catch ex As SqlException
			' Duplicate-key errors, recognised by the two SQL error-number constants, get the
			' already-registered message; any other SqlException gets the generic save message. In
			' both cases the transaction is rolled back and the wrapped error is thrown, with the
			' connection released by Finally.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALASSingular"), String.Empty), ex)
			Else
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALASSingular")), ex)
			End If
			If Not blnTransExterna Then
				' A SqlTransaction's Connection becomes Nothing once the transaction has been
				' committed or rolled back, so this test avoids a second rollback.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oError
		Catch ex As Exception
			oError = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALASSingular")), ex)
			If Not blnTransExterna Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
            End If
            Throw oError
        Finally
            DBControl.ReleaseDBConnection(DBConn)
        End Try

		' Reached only through the Exit Try path, where the zero-row insert left oError set.
		If Not oError Is Nothing Then
			Throw oError
		End If
	End Sub
#Region "Salva..."
	''' <summary>
	''' Inserts when _CodEscalas is Nothing and then stores the new key in it; otherwise updates the
	''' row with that key. blnTransExterna is True when the transaction came from the caller, and
	''' only then are commit, rollback and connection release left undone.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOEscala, Optional ByVal Trans As Object = Nothing)
		Dim blnTransExterna As Boolean
		Dim bInsert As Boolean
		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
		Dim oError As ApplicationException

		If Trans Is Nothing Then
			blnTransExterna = False
			Try
				DBConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
			End Try
		Else
			blnTransExterna = True
			DBConn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If Not blnTransExterna Then
				' Owning a transaction keeps the INSERT and the identity read that follows it on
				' one connection, and commits them together.
				Trans = DBConn.BeginTransaction
			End If

			Using DBCmd As New SqlCommand
				' Connection and Transaction
				DBCmd.Connection = DBConn
				DBCmd.Transaction = CType(Trans, SqlTransaction)
				sbSql = New System.Text.StringBuilder

				With DBCmd
					' A Nothing _CodEscalas is the only test for insert versus update, so an
					' object whose key was never assigned is inserted as a new row.
					If obj._CodEscalas Is Nothing Then
						bInsert = True
						sbSql.Append("INSERT INTO ESCALAS( ")
						sbSql.Append("	CHAVE ")
						sbSql.Append("	,COD_TURNO ")
						sbSql.Append("	,HORARIO_INICIO ")
						sbSql.Append("	,LOTACAO_COD_BASE ")
						sbSql.Append("	,LOTACAO_COD_CENTRAL ")
						sbSql.Append("	,LOTACAO_COD_EQUIPE ")
						sbSql.Append("	,LOTACAO_COD_HOSPITAL ")
						sbSql.Append("	,TIPO_LOTACAO ")
						sbSql.Append("	,COD_ESCALAS_GERACAO ")
						sbSql.Append(") VALUES ( ")
						sbSql.Append("	@CHAVE ")
						sbSql.Append("	,@COD_TURNO ")
						sbSql.Append("	,@HORARIO_INICIO ")
						sbSql.Append("	,@LOTACAO_COD_BASE ")
						sbSql.Append("	,@LOTACAO_COD_CENTRAL ")
						sbSql.Append("	,@LOTACAO_COD_EQUIPE ")
						sbSql.Append("	,@LOTACAO_COD_HOSPITAL ")
						sbSql.Append("	,@TIPO_LOTACAO ")
						sbSql.Append("	,@COD_ESCALAS_GERACAO ")
						sbSql.Append(") ")
					Else
						sbSql.Append("UPDATE ESCALAS SET ")
						sbSql.Append("	CHAVE = @CHAVE ")
						sbSql.Append("	,COD_TURNO = @COD_TURNO ")
						sbSql.Append("	,HORARIO_INICIO = @HORARIO_INICIO ")
						sbSql.Append("	,LOTACAO_COD_BASE = @LOTACAO_COD_BASE ")
						sbSql.Append("	,LOTACAO_COD_CENTRAL = @LOTACAO_COD_CENTRAL ")
						sbSql.Append("	,LOTACAO_COD_EQUIPE = @LOTACAO_COD_EQUIPE ")
						sbSql.Append("	,LOTACAO_COD_HOSPITAL = @LOTACAO_COD_HOSPITAL ")
						sbSql.Append("	,TIPO_LOTACAO = @TIPO_LOTACAO ")
						sbSql.Append("	,COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ")
						sbSql.Append("WHERE	COD_ESCALAS = @COD_ESCALAS ")
						' Only the update needs the key; on insert, the value comes back through
						' @@IDENTITY.
						.Parameters.AddWithValue("@COD_ESCALAS", obj._CodEscalas.Value)
					End If
					' AddWithValue infers the SQL type from the value. The DBNull branches give
					' the type explicitly because DBNull carries none. Each parameter name is
					' added exactly once, whichever branch runs.
					If obj._Chave <> String.Empty Then
						.Parameters.AddWithValue("@CHAVE", obj._Chave)
					Else
						.Parameters.Add("@CHAVE", SqlDbType.VarChar)
						.Parameters("@CHAVE").Value = DBNull.Value
					End If
					.Parameters.Add("@COD_ESCALAS_GERACAO", SqlDbType.Int)
					' _CodGeracao is always sent, so a 0 that was read from a NULL column is saved
					' as 0.
					.Parameters("@COD_ESCALAS_GERACAO").Value = obj._CodGeracao
					If obj._CodTurno.HasValue Then
						.Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
					Else
						.Parameters.Add("@COD_TURNO", SqlDbType.Int)
						.Parameters("@COD_TURNO").Value = DBNull.Value
					End If
					If obj._HorarioInicio.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_INICIO", obj._HorarioInicio.Value)
                    Else
						.Parameters.Add("@HORARIO_INICIO", SqlDbType.DateTime)
						.Parameters("@HORARIO_INICIO").Value = DBNull.Value
					End If
					If obj._LotacaoCodBase.HasValue Then
						.Parameters.AddWithValue("@LOTACAO_COD_BASE", obj._LotacaoCodBase.Value)
					Else
						.Parameters.Add("@LOTACAO_COD_BASE", SqlDbType.Int)
						.Parameters("@LOTACAO_COD_BASE").Value = DBNull.Value
					End If
					If obj._LotacaoCodCentral.HasValue Then
						.Parameters.AddWithValue("@LOTACAO_COD_CENTRAL", obj._LotacaoCodCentral.Value)
					Else
						.Parameters.Add("@LOTACAO_COD_CENTRAL", SqlDbType.Int)
						.Parameters("@LOTACAO_COD_CENTRAL").Value = DBNull.Value
					End If
					If obj._LotacaoCodEquipe.HasValue Then
						.Parameters.AddWithValue("@LOTACAO_COD_EQUIPE", obj._LotacaoCodEquipe.Value)
					Else
						.Parameters.Add("@LOTACAO_COD_EQUIPE", SqlDbType.Int)
						.Parameters("@LOTACAO_COD_EQUIPE").Value = DBNull.Value
					End If
					If obj._LotacaoCodHospital.HasValue Then
						.Parameters.AddWithValue("@LOTACAO_COD_HOSPITAL", obj._LotacaoCodHospital.Value)
					Else
						.Parameters.Add("@LOTACAO_COD_HOSPITAL", SqlDbType.Int)
						.Parameters("@LOTACAO_COD_HOSPITAL").Value = DBNull.Value
					End If
					If obj._TipoLotacao.HasValue Then
						.Parameters.AddWithValue("@TIPO_LOTACAO", obj._TipoLotacao.Value)
					Else
						.Parameters.Add("@TIPO_LOTACAO", SqlDbType.Int)
						.Parameters("@TIPO_LOTACAO").Value = DBNull.Value
					End If

					.CommandText = sbSql.ToString()
					' Zero affected rows means, for an update, that no row has this COD_ESCALAS.
					' The data-changed error is raised, an owned transaction is rolled back, and
					' Exit Try skips the identity read and the commit; the error is thrown after
					' Finally. With an external transaction nothing is rolled back here, so the
					' caller must roll back when it catches the exception.
					If .ExecuteNonQuery = 0 Then
						oError = New ApplicationException( _
							String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALASSingular")))
						If Not blnTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
                        Exit Try
                    End If

				End With
				If bInsert Then
					DBCmd.Parameters.Clear()
					DBCmd.CommandText = "SELECT @@IDENTITY"
					' Runs on the same command and transaction as the INSERT, so @@IDENTITY is
					' read in the same session.
					obj._CodEscalas = CType(DBCmd.ExecuteScalar, Integer)
				End If
			End Using
			If Not blnTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALASSingular"), String.Empty), ex)
			Else
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALASSingular")), ex)
			End If
			' Trans IsNot Nothing covers the case where BeginTransaction itself failed.
			If Not blnTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oError
		Catch ex As Exception
			oError = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALASSingular")), ex)
			If Not blnTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
            End If
            Throw oError
        Finally
            ' A connection that came with the caller's transaction stays open; only a connection
            ' this method fetched is released.
            If Not blnTransExterna Then
                DBControl.ReleaseDBConnection(DBConn)
            End If
        End Try

		If Not oError Is Nothing Then
			Throw oError
		End If
	End Sub
#End Region

#Region "Remove..."
	''' <summary>
	''' Deletes the ESCALAS row keyed by obj._CodEscalas, inside the caller's transaction when Trans
	''' is given and otherwise inside its own. _CodEscalas must be set, because reading .Value on an
	''' empty nullable throws, and that surfaces as the generic removal error. Deleting a key that
	''' has no row raises no error, since the affected-row count is not checked. A SqlException
	''' whose number equals SQL_POSSUI_DEPENDENCIAS gets the dependency message. Errors are held in
	''' oError and thrown only after the connection is released.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEscala, Optional ByVal Trans As Object = Nothing)
		Dim blnTransExterna As Boolean
		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
		Dim oError As ApplicationException

		If Trans Is Nothing Then
			blnTransExterna = False
			Try
				DBConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
					String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
			End Try
		Else
			blnTransExterna = True
			DBConn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If Not blnTransExterna Then
				Trans = DBConn.BeginTransaction
			End If

			Using DBCmd As New SqlCommand
				' Connection and Transaction
				DBCmd.Connection = DBConn
				DBCmd.Transaction = CType(Trans, SqlTransaction)

				With DBCmd
					sbSql = New System.Text.StringBuilder
					sbSql.Append("DELETE FROM ESCALAS ")
					sbSql.Append("WHERE	COD_ESCALAS = @COD_ESCALAS ")
					.Parameters.AddWithValue("@COD_ESCALAS", obj._CodEscalas.Value)
					.CommandText = sbSql.ToString()
					.ExecuteNonQuery()
				End With
			End Using
			If Not blnTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALASSingular")), ex)
			Else
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
			End If
			If Not blnTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oError = New ApplicationException( _
				String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
			If Not blnTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		If Not blnTransExterna Then
			DBControl.ReleaseDBConnection(DBConn)
		End If
		If Not oError Is Nothing Then
			Throw oError
		End If
	End Sub

	''' <summary>
	''' Inserts one ESCALAS_ALOCACAO row linking theEscala to thePessoa, in a transaction of its own
	''' on a connection for theEscala.CurrentDB. COD_EAB is read from theEscala.Alocacoes at
	''' thePessoa.CodPessoa, so the allocation held by the scale object supplies the abbreviation
	''' code. On failure the transaction is rolled back and the connection released, and then the
	''' wrapped error is thrown.
	''' </summary>
	Public Shared Sub AlocarPessoa(ByVal theEscala As BOEscala, ByVal thePessoa As BOPessoa)
		Dim DBConn As SqlConnection = Nothing
		Dim sbSql As System.Text.StringBuilder
		Dim oError As ApplicationException
		Dim Trans As SqlTransaction = Nothing

		Try
			DBConn = DBControl.GetDBConnection(theEscala.CurrentDB)
		Catch ex As Exception
			Throw New ApplicationException( _
				String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
		End Try

		Try
			Trans = DBConn.BeginTransaction

			Using DBCmd As New SqlCommand
				' Connection and Transaction
				DBCmd.Connection = DBConn
				DBCmd.Transaction = Trans

				With DBCmd
					sbSql = New System.Text.StringBuilder
					sbSql.Append("insert into ESCALAS_ALOCACAO(COD_ESCALAS,COD_PESSOA,COD_EAB) values (@COD_ESCALAS,@COD_PESSOA,@COD_EAB)")
					.Parameters.AddWithValue("@COD_ESCALAS", theEscala.CodEscalas)
					.Parameters.AddWithValue("@COD_PESSOA", thePessoa.CodPessoa)
					.Parameters.AddWithValue("@COD_EAB", theEscala.Alocacoes(thePessoa.CodPessoa).CodEscalaAbreviatura)
					.CommandText = sbSql.ToString()
					.ExecuteNonQuery()
				End With
			End Using
			Trans.Commit()
			Trans.Dispose()
		Catch ex As SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALASSingular")), ex)
			Else
				oError = New ApplicationException( _
					String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
			End If
			If Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
			If Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		DBControl.ReleaseDBConnection(DBConn)

		If Not oError Is Nothing Then
			Throw oError
		End If
	End Sub
    ''' <summary>
    ''' Deletes the ESCALAS_ALOCACAO rows that match both the scale key and the person key, in a
    ''' transaction of its own. Finding no matching rows is not an error, since the affected-row
    ''' count is ignored. Rollback, connection release and error handling follow the same order as
    ''' in AlocarPessoa.
    ''' </summary>
    Public Shared Sub DesalocarPessoa(ByVal theEscala As BOEscala, ByVal thePessoa As BOPessoa)
        Dim DBConn As SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder
        Dim oError As ApplicationException
        Dim Trans As SqlTransaction = Nothing

        Try
            DBConn = DBControl.GetDBConnection(theEscala.CurrentDB)
        Catch ex As Exception
            Throw New ApplicationException( _
                String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALASSingular")), ex)
        End Try

        Try
            Trans = DBConn.BeginTransaction

            Using DBCmd As New SqlCommand
                ' Connection and Transaction
                DBCmd.Connection = DBConn
                DBCmd.Transaction = Trans

                With DBCmd
                    sbSql = New System.Text.StringBuilder
                    sbSql.Append("delete from ESCALAS_ALOCACAO where COD_ESCALAS = @COD_ESCALAS and COD_PESSOA = @COD_PESSOA")
                    .Parameters.AddWithValue("@COD_ESCALAS", theEscala.CodEscalas)
                    .Parameters.AddWithValue("@COD_PESSOA", thePessoa.CodPessoa)
                    .CommandText = sbSql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            Trans.Commit()
            Trans.Dispose()
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oError = New ApplicationException( _
                    String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALASSingular")), ex)
            Else
                oError = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
            End If
            If Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALASSingular")), ex)
            If Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Released on both success and failure, before any held error is thrown.
        DBControl.ReleaseDBConnection(DBConn)

        If Not oError Is Nothing Then
            Throw oError
        End If
    End Sub
#End Region

End Class
