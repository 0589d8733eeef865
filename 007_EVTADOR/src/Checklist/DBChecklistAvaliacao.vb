' Reads, lists, saves and deletes rows of the CHECKLIST_AVALIACOES table, moving them to and from
' BOChecklistAvaliacao objects. Every public method takes an optional Trans. When it is Nothing,
' the method opens its own connection from DBControl, and Salva and Remove also open their own
' transaction. Otherwise the method runs on the caller's transaction connection and leaves commit
' and release to the caller. Reads join SqlSelect or a custom column list with the WHERE text from
' MontaFiltros, and CarregaDR maps each row. Failures are wrapped in ApplicationException and
' thrown only after the method's own connection has been released.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia

Namespace Checklist
''' <summary>
''' Shared data-access methods only; no instance state is kept, so each call carries its own
''' connection, command and reader.
''' </summary>
Public Class DBChecklistAvaliacao

#Region " Carrega "

	''' <summary>
	''' Carrega um objeto ChecklistAvaliacao.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOChecklistAvaliacao, CodChecklistAvaliacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' _ex holds a wrapped failure until the connection is released, so the release at the end
		' still runs when the query fails.
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing

		' A failure to get a connection is thrown at once, because there is nothing to release
		' yet.
		If Trans Is Nothing Then
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			' With an outer transaction, its connection is reused; the command must also be
			' enlisted below, since a SqlCommand on a connection with a pending local transaction
			' is rejected unless its Transaction is set.
			_cn = Trans.Connection
		End If

		Dim _sql As StringBuilder

		Dim _dr As SqlDataReader = Nothing
		Dim _achei As Boolean = False
		Try
			_sql = New StringBuilder
			_sql.Append(SqlSelect())
			_sql.Append("WHERE  COD_CHECKLIST_AVALIACAO = @COD_CHECKLIST_AVALIACAO ")
			Using _cmd As New SqlCommand(_sql.ToString(), _cn)
				_cmd.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO", CodChecklistAvaliacao)
				If (Not Trans Is Nothing) Then
					_cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				_dr = _cmd.ExecuteReader

				' Only the first row is mapped. When no row matches, obj is left untouched and
				' False is returned.
				If _dr.Read Then
					_achei = True
					CarregaDR(_dr, obj)
				End If
				_dr.Close()
			End Using
		Catch ex As Exception
			' The reader may be Nothing or already closed here, depending on where the failure
			' happened; DBControl.FechaDataReader receives it either way.
			DBControl.FechaDataReader(_dr)
            _ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
		End Try

        ' Only a connection this method opened is released; a caller's transaction connection
        ' stays open.
        If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(_cn)
        If (Not _ex Is Nothing) Then Throw _ex

		Return _achei
    End Function

	''' <summary>
	''' Carrega de ChecklistAvaliacao por uma chave alternativa.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOChecklistAvaliacao, CodChecklistTipo As Integer, CodUsuario As Integer, Datahora As Date, Optional ByVal Trans As Object = Nothing)
		' Looks up one evaluation by the triple of type, user and exact date-time instead of by
		' its key, with the same connection and transaction handling as Carrega.
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing

		If (Trans Is Nothing) Then
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			_cn = CType(Trans.Connection, SqlConnection)
		End If

		Dim _sql As StringBuilder

		Dim _dr As SqlDataReader = Nothing
		Dim _achei As Boolean = False
		Try
			Using _cmd As New SqlCommand
				_sql = New StringBuilder
				_sql.Append(SqlSelect())

				' Each condition and its parameter are added together, so the SQL text and the
				' parameter set stay in step; the first condition opens the WHERE right after the
				' SqlSelect text.
				_sql.Append("WHERE  COD_USUARIO = @CodUsuario ")
				_cmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
				_sql.Append("AND  COD_CHECKLIST_TIPO = @CodChecklistTipo ")
				_cmd.Parameters.AddWithValue("@CodChecklistTipo", CodChecklistTipo)
				_sql.Append("AND  DATAHORA = @Datahora ")
				_cmd.Parameters.AddWithValue("@Datahora", Datahora)

				_cmd.CommandText = _sql.ToString()
				_cmd.Connection = _cn
				If (Not Trans Is Nothing) Then
					_cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				_dr = _cmd.ExecuteReader()

				' If several rows share the triple, only the first one read is mapped; the result
				' is True when any row was found.
				If _dr.Read() Then
					_achei = True
					CarregaDR(_dr, obj)
				End If
				_dr.Close()
				_dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(_dr)
			_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
		End Try

		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(_cn)
		If (Not _ex Is Nothing) Then Throw _ex

        Return _achei
    End Function

	''' <summary>
	''' Carrega uma lista de ChecklistAvaliacao a partir de chave alternativa.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistAvaliacao, oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		' Fills oList with code and label pairs for the rows that pass Filtro, leaving out any
		' code found in oExceptionList. Both lists are late-bound objects that must expose an
		' Items collection.
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing

		If Trans Is Nothing Then
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			_cn = Trans.Connection
		End If

		Dim _sql As StringBuilder

		Dim _dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Try
			Using _cmd As New SqlCommand()
				_sql = New StringBuilder()
                _sql.Append("SELECT" & vbTab)
				' nMaxReg of zero or less means no row limit; for example 50 gives "SELECT\tTOP 50
				' ".
				If nMaxReg > 0 Then _sql.AppendFormat("TOP {0} ", nMaxReg.ToString())

				' Column 1 is a label built from type, user and date-time, with CONVERT style 120
				' giving the 19-character yyyy-mm-dd hh:mi:ss form. Column 0 is the key.
				_sql.Append("COD_CHECKLIST_AVALIACAO, CAST(COD_CHECKLIST_TIPO AS VARCHAR(11)) + ' - ' + CAST(COD_USUARIO AS VARCHAR(11)) + ' - ' + CONVERT(VARCHAR(19), DATAHORA, 120) ")
				' The alias P is needed because MontaFiltros writes every condition as P.column.
				_sql.Append("FROM" & vbTab & "CHECKLIST_AVALIACOES AS P ")

				MontaFiltros(Filtro, _sql, _cmd, bWhere)
				' MontaFiltros has set bWhere if it opened a WHERE, so the exclusion is joined
				' with AND or opens the clause itself. An empty or missing exception list adds
				' nothing.
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If (Not bWhere) Then
						_sql.Append(" WHERE ")
						bWhere = True
					Else
						_sql.Append(" AND ")
					End If
					_sql.Append(" COD_CHECKLIST_AVALIACAO NOT IN ( ")
					Dim Codes As New StringBuilder()
					Dim _idx As Integer = 0
					' Each excluded code gets its own parameter. For three items the text becomes
					' NOT IN ( @Exc0,@Exc1,@Exc2 ), bound to the items' Value strings.
					For Each _cod As SyleNia.ListItem In oExceptionList.Items
						If Codes.Length > 0 Then Codes.Append(",")
						Codes.Append("@Exc" & _idx.ToString())
						_cmd.Parameters.AddWithValue("@Exc" & _idx.ToString(), _cod.Value)
						_idx += 1
					Next
					_sql.Append(Codes.ToString())
					_sql.Append(" ) ")
				End If
				_sql.Append("ORDER BY COD_CHECKLIST_AVALIACAO ")
				_cmd.CommandText = _sql.ToString()
				_cmd.Connection = _cn
				If (Not Trans Is Nothing) Then
					_cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				_dr = _cmd.ExecuteReader()

				' The list is cleared only after the query has run, so a failure while building or
				' executing the query leaves the old items in place.
				oList.Items.Clear()
				Do While _dr.Read()
					' The label (column 1) goes as the first ListItem argument and the key (column
					' 0) as the second, both as strings.
					oList.Items.Add(New SyleNia.ListItem(CStr(_dr(1)), CStr(_dr(0))))
				Loop
				_dr.Close()
				_dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(_dr)
			_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
		End Try

		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(_cn)
		If (_ex IsNot Nothing) Then Throw _ex
	End Sub

	''' <summary>
	''' Carrega array de ChecklistAvaliacao.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroChecklistAvaliacao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistAvaliacao()
		' Returns one new BOChecklistAvaliacao per matching row, in the order the server returns
		' them, since no ORDER BY is added. No match gives an empty array.
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing

		If (Trans Is Nothing) Then
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			_cn = Trans.Connection
		End If

		Dim _sql As StringBuilder

		Dim _dr As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim _a As New ArrayList
		Dim _obj As BOChecklistAvaliacao
		Try
			Using _cmd As New SqlCommand()
				_sql = New StringBuilder()
				_sql.Append(SqlSelect())

				' This runs before MontaFiltros appends anything, so the replace only scans the
				' SqlSelect text, where the word SELECT appears once.
				If nMaxReg > 0 Then
					_sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
				End If

				MontaFiltros(Filtro, _sql, _cmd, bWhere)

				_cmd.CommandText = _sql.ToString()
				_cmd.Connection = _cn
				If (Not Trans Is Nothing) Then
					_cmd.Transaction = CType(Trans, SqlTransaction)
				End If
				_dr = _cmd.ExecuteReader

				' A fresh object is built for every row, because CarregaDR writes into whatever
				' instance it is given.
				Do While _dr.Read()
					_obj = New BOChecklistAvaliacao
					CarregaDR(_dr, _obj)
					_a.Add(_obj)
				Loop
				_dr.Close()
				_dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(_dr)
			_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaArray"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
		End Try

		If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(_cn)
		If (_ex IsNot Nothing) Then Throw _ex

		' ToArray with the element type produces a typed BOChecklistAvaliacao array rather than an
		' Object array.
		Return CType(_a.ToArray(GetType(BOChecklistAvaliacao)), BOChecklistAvaliacao())
    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroChecklistAvaliacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If (Filtro IsNot Nothing) Then
			' Parameter names are fixed, so a caller that has already added a parameter with one
			' of these names to oCmd would clash.
			If Filtro.CodChecklistAvaliacao.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_CHECKLIST_AVALIACAO = @CodChecklistAvaliacao ")
				oCmd.Parameters.AddWithValue("@CodChecklistAvaliacao", Filtro.CodChecklistAvaliacao.Value)
			End If
			If Filtro.CodChecklistTipo.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_CHECKLIST_TIPO = @CodChecklistTipo ")
				oCmd.Parameters.AddWithValue("@CodChecklistTipo", Filtro.CodChecklistTipo.Value)
			End If
			If Filtro.CodEquipe.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_EQUIPE = @CodEquipe ")
				oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
			End If
            If Filtro.CodUsuario.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
			If Filtro.CodVeiculo.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_VEICULO = @CodVeiculo ")
				oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
			End If
			If Filtro.Datahora.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If
            ' DatahoraI and DatahoraF form a half-open range: the start is included and the end is
            ' excluded, so consecutive ranges do not overlap.
            If Filtro.DatahoraI.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATAHORA < @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If
            If Filtro.SemPendencias.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.SEM_PENDENCIAS = @SemPendencias ")
				oCmd.Parameters.AddWithValue("@SemPendencias", Filtro.SemPendencias.Value)
			End If
			' The stamp is compared after the same INT cast used in SqlSelect, so it matches the
			' Tstamp values loaded into objects, and only rows with a larger stamp pass.
			If Filtro.Timestamp.HasValue Then
				If (Not bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The value is written into the text rather than bound as a parameter; it comes
				' from a nullable field of the filter, and its ToString form is what reaches the
				' SQL.
				sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the shared column list and FROM clause, without a WHERE, for Carrega, CarregaAK1 and
	''' CarregaArray; the column names here are the ones CarregaDR reads by name.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSQL As New StringBuilder()
		sSQL.Append("SELECT" & vbTab & "P.COD_CHECKLIST_AVALIACAO ")
		sSQL.Append(vbTab & ",P.COD_CHECKLIST_TIPO ")
		sSQL.Append(vbTab & ",P.COD_EQUIPE ")
		sSQL.Append(vbTab & ",P.COD_USUARIO ")
		sSQL.Append(vbTab & ",P.COD_VEICULO ")
		sSQL.Append(vbTab & ",P.DATAHORA ")
		sSQL.Append(vbTab & ",P.SEM_PENDENCIAS ")
		' The alias keeps the column name TSTAMP after the cast, which CarregaDR relies on when it
		' reads oDR.Item("TSTAMP").
		sSQL.Append(vbTab & ",CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
		sSQL.Append("FROM" & vbTab & "CHECKLIST_AVALIACOES P ")

		Return sSQL.ToString()
	End Function

	''' <summary>
	''' Copies the current reader row into obj's fields, turning each DBNull into Nothing. It reads
	''' columns by name, so any reader that exposes these eight names can be used.
	''' </summary>
	Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOChecklistAvaliacao)

		If (Not oDR.Item("COD_CHECKLIST_AVALIACAO") Is DBNull.Value) Then
			obj._CodChecklistAvaliacao = CType(oDR.Item("COD_CHECKLIST_AVALIACAO"), Int32?)
		Else
			obj._CodChecklistAvaliacao = Nothing
		End If
        If (Not oDR.Item("COD_CHECKLIST_TIPO") Is DBNull.Value) Then
			obj._CodChecklistTipo = CType(oDR.Item("COD_CHECKLIST_TIPO"), Int32?)
		Else
			obj._CodChecklistTipo = Nothing
		End If
        If (Not oDR.Item("COD_EQUIPE") Is DBNull.Value) Then
			obj._CodEquipe = CType(oDR.Item("COD_EQUIPE"), Int32?)
		Else
			obj._CodEquipe = Nothing
		End If
        If (Not oDR.Item("COD_USUARIO") Is DBNull.Value) Then
			obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Int32?)
		Else
			obj._CodUsuario = Nothing
		End If
        If (Not oDR.Item("COD_VEICULO") Is DBNull.Value) Then
			obj._CodVeiculo = CType(oDR.Item("COD_VEICULO"), Int32?)
		Else
			obj._CodVeiculo = Nothing
		End If
        If (Not oDR.Item("DATAHORA") Is DBNull.Value) Then
			obj._Datahora = CType(oDR.Item("DATAHORA"), Date?)
		Else
			obj._Datahora = Nothing
		End If
        If (Not oDR.Item("SEM_PENDENCIAS") Is DBNull.Value) Then
			obj._SemPendencias = CType(oDR.Item("SEM_PENDENCIAS"), Boolean?)
		Else
			obj._SemPendencias = Nothing
		End If
		If (Not oDR.Item("TSTAMP") Is DBNull.Value) Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Int32?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub

#End Region

#Region " Altera "

	''' <summary>
	''' Salva um objeto ChecklistAvaliacao.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOChecklistAvaliacao, Optional ByVal Trans As Object = Nothing)
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing
		' bExternalTrans records whether the caller owns the transaction; it decides every commit,
		' rollback and connection release below.
		Dim bExternalTrans As Boolean
		Dim flgInsert As Boolean

		If (Trans Is Nothing) Then
			bExternalTrans = False
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			_cn = CType(Trans.Connection, SqlConnection)
		End If

        Try
			' Without a caller transaction, the insert or update and the read-backs that follow
			' are grouped in one local transaction.
			If (Not bExternalTrans) Then
				Trans = _cn.BeginTransaction
			End If

            Dim _sql As StringBuilder

            Using _cmd As New SqlCommand
				_cmd.Connection = _cn
				_cmd.Transaction = CType(Trans, SqlTransaction)
				_sql = New StringBuilder
				With _cmd
					' A Nothing key means a new row, so the key column is left out of the INSERT
					' and is read back from the identity afterwards.
					If (obj._CodChecklistAvaliacao Is Nothing) Then
						flgInsert = True
						_sql.Append("INSERT INTO CHECKLIST_AVALIACOES( ")
						_sql.Append(vbTab & "COD_CHECKLIST_TIPO ")
						_sql.Append(vbTab & ",COD_EQUIPE ")
						_sql.Append(vbTab & ",COD_USUARIO ")
						_sql.Append(vbTab & ",COD_VEICULO ")
						_sql.Append(vbTab & ",DATAHORA ")
						_sql.Append(vbTab & ",SEM_PENDENCIAS ")
						_sql.Append(") VALUES ( ")
						_sql.Append(vbTab & "@COD_CHECKLIST_TIPO ")
						_sql.Append(vbTab & ",@COD_EQUIPE ")
						_sql.Append(vbTab & ",@COD_USUARIO ")
						_sql.Append(vbTab & ",@COD_VEICULO ")
						_sql.Append(vbTab & ",@DATAHORA ")
						_sql.Append(vbTab & ",@SEM_PENDENCIAS ")
						_sql.Append(") ")

					Else
						' Every data column is overwritten with the object's values, Nothing
						' becoming NULL, so a partly filled object clears the columns it lacks.
						_sql.Append("UPDATE CHECKLIST_AVALIACOES SET ")
						_sql.Append(vbTab & "COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO ")
						_sql.Append(vbTab & ",COD_EQUIPE = @COD_EQUIPE ")
						_sql.Append(vbTab & ",COD_USUARIO = @COD_USUARIO ")
						_sql.Append(vbTab & ",COD_VEICULO = @COD_VEICULO ")
						_sql.Append(vbTab & ",DATAHORA = @DATAHORA ")
						_sql.Append(vbTab & ",SEM_PENDENCIAS = @SEM_PENDENCIAS ")
						_sql.Append("WHERE" & vbTab & "COD_CHECKLIST_AVALIACAO = @COD_CHECKLIST_AVALIACAO ")
						' The row is matched on both its code and the TSTAMP read by SqlSelect,
						' which is cast to INT there. Casting the column to INT the same way lets
						' the comparison work, so if anyone changed the row since it was loaded,
						' nothing is updated.
						_sql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' ParametrosSqlCommand adds @COD_CHECKLIST_AVALIACAO only when the key has a
					' value, which is exactly the UPDATE case that uses it.
					ParametrosSqlCommand(_cmd, obj)

					.CommandText = _sql.ToString()

					' Zero affected rows on UPDATE means the key or the stamp no longer matched.
					' The method reports the changed-data message, and rolls back only a
					' transaction it opened itself.
					If (.ExecuteNonQuery() = 0) Then
						_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")))
						If (Not bExternalTrans) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

                        ' Exit Try skips the read-backs and the commit; Finally still releases the
                        ' connection, and the throw after the block raises _ex.
                        Exit Try
					End If
				End With

				' The identity is read on the same connection and transaction, before anything
				' else runs on them.
				If (flgInsert) Then
					_cmd.Parameters.Clear()
					_cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodChecklistAvaliacao = CInt(_cmd.ExecuteScalar())
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				_cmd.Parameters.Clear()
				_cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_AVALIACOES WHERE COD_CHECKLIST_AVALIACAO = @COD_CHECKLIST_AVALIACAO"
				_cmd.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO", obj._CodChecklistAvaliacao.Value)
				obj._Tstamp = CInt(_cmd.ExecuteScalar)

			End Using

			If (Not bExternalTrans) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

        Catch ex As SqlException
			' Duplicate-key errors get a message about repetition between checklist type and
			' group; any other SQL error gets the generic save message.
			If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
				_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular"), String.Format("{0} {1} e {2}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("TabCHECKLIST_TIPOSSingular"), TeldeRex.ML.Valor("TabCHECKLIST_GRUPOSSingular"))), ex)
			Else
				_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End If
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				' A transaction whose Connection is already Nothing has been ended on the server,
				' and calling Rollback on it would throw and hide the original error.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			' Finally runs before this throw leaves the method, so the key reset and the
			' connection release still happen.
			Throw _ex
		Catch ex As Exception
			_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw _ex
		Finally
			' A new evaluation whose save failed does not keep the key and stamp read before the failure.
			If flgInsert AndAlso _ex IsNot Nothing Then
				obj._CodChecklistAvaliacao = Nothing
				obj._Tstamp = Nothing
			End If
			' Released here in Finally so that every path out of Salva, including both rethrows,
			' returns the connection it opened.
			If (Not bExternalTrans) Then
				DBControl.ReleaseDBConnection(_cn)
			End If
		End Try

        If Not _ex Is Nothing Then Throw _ex
    End Sub

#End Region

#Region " Remove "

	''' <summary>
	''' Remove um objeto ChecklistAvaliacao.
	''' </summary>

	Public Shared Sub Remove(ByRef obj As BOChecklistAvaliacao, Optional ByVal Trans As Object = Nothing)
		' Deletes the row whose key is in obj, using its own transaction when none is passed. The
		' object itself is not changed.
		Dim _cn As SqlConnection = Nothing
		Dim _ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		If (Trans Is Nothing) Then
			bExternalTrans = False
			Try
				_cn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			_cn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If (Not bExternalTrans) Then Trans = _cn.BeginTransaction

			Using _cmd As New SqlCommand
				_cmd.Connection = _cn
				_cmd.Transaction = CType(Trans, SqlTransaction)
				Dim _sql As New StringBuilder
				With _cmd
					_sql.Append("DELETE FROM CHECKLIST_AVALIACOES ")
					_sql.Append("WHERE" & vbTab & "COD_CHECKLIST_AVALIACAO = @COD_CHECKLIST_AVALIACAO ")
					' A Nothing key makes .Value throw; the general Catch turns that into the
					' removal error, after rolling back.
					.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO", obj._CodChecklistAvaliacao.Value)

					.CommandText = _sql.ToString()

					' A key matching no row deletes nothing and raises no error.
					.ExecuteNonQuery()
				End With
			End Using

			If (Not bExternalTrans) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' A delete blocked by dependent rows gets its own message; any other SQL error gets
			' the generic removal message.
			If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
				_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			Else
				_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			End If
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			_ex = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
			If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Neither Catch rethrows, so control always reaches this release before the stored error
		' is thrown.
		If (Not bExternalTrans) Then DBControl.ReleaseDBConnection(_cn)

        If Not _ex Is Nothing Then Throw _ex
    End Sub

#End Region

#Region " Auxiliar "

	''' <summary>
	''' Binds the data columns shared by the INSERT and UPDATE in Salva, plus the key when one is
	''' set; the names must match the placeholders built there.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOChecklistAvaliacao)
		With oCmd
			If obj._CodChecklistAvaliacao.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO", obj._CodChecklistAvaliacao.Value)

			End If
			If obj._CodChecklistTipo.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_TIPO", obj._CodChecklistTipo)
			Else
				' An empty field is bound as an explicitly typed parameter holding DBNull, because
				' a parameter whose Value is Nothing counts as not supplied and the command would
				' fail.
				.Parameters.Add("@COD_CHECKLIST_TIPO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_TIPO").Value = DBNull.Value
			End If
			If obj._CodEquipe.HasValue Then
				.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe)
			Else
				.Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
				.Parameters("@COD_EQUIPE").Value = DBNull.Value
			End If
            If obj._CodUsuario.HasValue Then
                .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario)
            Else
                .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                .Parameters("@COD_USUARIO").Value = DBNull.Value
            End If
            If obj._CodVeiculo.HasValue Then
				.Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo)
			Else
				.Parameters.Add("@COD_VEICULO", SqlDbType.Int)
				.Parameters("@COD_VEICULO").Value = DBNull.Value
			End If
            If obj._Datahora.HasValue Then
				.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
			Else
				' The typed NULL stands in for the value whose type AddWithValue would otherwise
				' infer from the object, here DateTime for the date column.
				.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
				.Parameters("@DATAHORA").Value = DBNull.Value
			End If
			If obj._SemPendencias.HasValue Then
				.Parameters.AddWithValue("@SEM_PENDENCIAS", obj._SemPendencias.Value)
			Else
				.Parameters.Add("@SEM_PENDENCIAS", SqlDbType.Bit)
				.Parameters("@SEM_PENDENCIAS").Value = DBNull.Value
			End If
		End With
	End Sub

#End Region

End Class
End Namespace
