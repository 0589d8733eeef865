' Reads and writes rows of the AERONAVES table for BOAeronave objects: loading one row by code,
' filling a list of code/name items under optional filters and exclusions, saving with an
' optimistic timestamp check, and deleting by code. Every public method follows the same pattern.
' When no transaction is passed it opens a connection through DBControl and releases it itself;
' otherwise it borrows the transaction's connection and leaves that connection open. Failures are
' wrapped in an ApplicationException that keeps the original exception as its inner exception and
' is thrown only after the connection is released.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

Partial Public Class DBAeronave

	#Region "Membros"

	Friend BOAeronave As Object

	''' <summary>
	''' Fills obj from the row whose COD_NAVE equals CodNave and returns True, or returns False and
	''' leaves obj unchanged when no row matches. The query is SqlSelect plus a WHERE clause, and
	''' the row is mapped by CarregaDR.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOAeronave, ByVal CodNave As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim bLoaded As Boolean
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim oExcp As ApplicationException = Nothing


		bLoaded = False

		' With no transaction, the connection comes from the database named by obj.CurrentDB. With
		' a transaction, its connection is reused so the read sees that transaction's uncommitted
		' changes.
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection( obj.CurrentDB )
			Catch ex As Exception
				Throw New ApplicationException( String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAERONAVESSingular")), ex)
			End Try
		Else
			oConn = CType(Trans.Connection(), SqlConnection)
		End If

		Try
			sb = New StringBuilder

			sb.Append( SqlSelect )

			sb.Append("WHERE  COD_NAVE = @COD_NAVE ")

			Using oCmd As New SqlCommand(sb.ToString(), oConn )
				oCmd.Parameters.AddWithValue("@COD_NAVE", CodNave )

				' A command on a connection with an open transaction must be enlisted in it, or
				' SqlClient refuses to run it.
				If Not Trans Is Nothing Then _
					oCmd.Transaction = CType(Trans, SqlTransaction)
				oDR = oCmd.ExecuteReader()

				' Only the first row is read; COD_NAVE is expected to select at most one.
				If oDR.Read() Then
					bLoaded = True
					CarregaDR( oDR, obj )
				End If
				oDR.Close()
			End Using

		Catch ex As Exception

			' A failed read is not thrown here, so that the connection below is still released
			' before the wrapped exception is rethrown.
			DBControl.FechaDataReader( oDR )
			oExcp = New ApplicationException ( String.Format(ML.Valor("WErroDuranteCargaDo"),ML.Valor("TabAERONAVESSingular")), ex)
		End Try

		If Trans Is Nothing Then _
			DBControl.ReleaseDBConnection( oConn )

		If Not oExcp Is Nothing Then
			Throw oExcp
		Else
			Return bLoaded
		End If
	End Function

	''' <summary>
	''' Replaces the items of oList with one ListItem per aircraft, using the name as text and the
	''' code as value, sorted by that name. Codes present in oExceptionList are left out. When
	''' nMaxReg is positive, only that many rows are returned.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao (oList as Object,
                                              Filtro as FiltroAeronave,
                                              oExceptionList as Object,
                                              Optional ByVal nMaxReg As Integer = 0,
                                              Optional ByVal Trans As Object = Nothing,
                                              Optional UseDB as eDatabases = eDatabases.Producao
                                             )

		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oDR As SqlDataReader = Nothing
		Dim oExcp As ApplicationException = Nothing
		Dim bWhere as Boolean = false

        If Trans Is Nothing Then
            Try
                oconn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection(), SqlConnection)
        End If

		Try
			' A missing filter is replaced by a new one so that the CodTranspAereo check below can
			' read it.
			If Filtro is Nothing then _
				Filtro = new FiltroAeronave

			Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & Chr(9))

                ' A zero or negative nMaxReg adds no TOP clause, so every matching row is
                ' returned.
                If (nMaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' When one carrier is selected, the bare aircraft name is shown. Otherwise the
                ' carrier name is joined in as "carrier\aircraft" to tell aircraft of different
                ' carriers apart. Through the INNER JOIN, aircraft with no matching carrier row
                ' drop out of the list.
                If Filtro.CodTranspAereo.HasValue Then
                    sb.Append("P.COD_NAVE" &
                              ", P.NOME" &
                              ", P.COD_TRANSP_AEREO ")
                    sb.Append("FROM" & Chr(9) & "AERONAVES AS P ")
                Else
                    sb.Append("P.COD_NAVE" &
                              ", TA.NOME + '\' + P.NOME" &
                              ", P.COD_TRANSP_AEREO ")
                    sb.Append("FROM" & Chr(9) & "AERONAVES AS P ")
                    sb.Append(" INNER JOIN TRANSPORTES_AEREOS TA    ON P.COD_TRANSP_AEREO = TA.COD_TRANSP_AEREO ")
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)

				' bWhere comes back from MontaFiltros, so this clause starts the WHERE only if no
				' filter condition already did.
				If (Not oExceptionList is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If

					sb.Append(" P.COD_NAVE NOT IN ( ")
					Dim sbx  As new StringBuilder
					Dim nExc As Integer = 0

					' Each excluded value gets its own parameter. For example, values 5 and 9 give
					' "P.COD_NAVE NOT IN ( @Exc0,@Exc1 )" with @Exc0=5 and @Exc1=9.
					For Each x As ListItem In oExceptionList.Items
						If sbx.Length > 0 Then _
							sbx.Append(",")

						sbx.Append("@Exc" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, x.Value)
						nExc += 1
					Next

					sb.Append(sbx.ToString)
					sb.Append(" ) ")
				End If

				' Column 2 is the displayed name, in either of its two forms above.
				sb.Append("ORDER BY 2 ")
				oCmd.CommandText = sb.ToString()
				oCmd.Connection = oConn
					
				If Not Trans Is Nothing Then _
					oCmd.Transaction = CType(Trans, SqlTransaction)

				oDR = oCmd.ExecuteReader()

				' The list is cleared only after the query has run, so a failing query leaves the
				' old items in place.
				oList.Items.Clear

				While oDR.Read
					oList.Items.Add(New ListItem(CType(oDR.Item(1), String), CType(oDR.Item(0), String)))
				End While
				oDR.Close
				oDR = Nothing
			End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCIDADESPlural")), ex)
        End Try

		If Trans Is Nothing Then _
			DBControl.ReleaseDBConnection( oConn )

		If Not oExcp Is Nothing Then
			Throw oExcp
		End If
	End Sub

	''' <summary>
	''' Appends one parameterised condition per filter value that is set, joined by AND. bWhere is
	''' passed by reference: it tells this method whether a WHERE already exists and tells the
	''' caller whether one was written. Column names use the alias P, so the FROM clause must name
	''' AERONAVES AS P.
	''' </summary>
	Protected Shared Sub MontaFiltros(Filtro as FiltroAeronave, ByRef sb As StringBuilder, Byref oCmd As SqlCommand, ByRef bWhere as Boolean)
		If Not Filtro is Nothing Then
			If Filtro.Ativo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If
			If Filtro.CodNave.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_NAVE = @CodNave ")
				oCmd.Parameters.AddWithValue("@CodNave", Filtro.CodNave.Value)
			End If
			If Filtro.CodNaveI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_NAVE >= @CodNaveI ")
				oCmd.Parameters.AddWithValue("@CodNaveI", Filtro.CodNaveI.Value)
			End If
			If Filtro.CodNaveF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_NAVE <= @CodNaveF ")
				oCmd.Parameters.AddWithValue("@CodNaveF", Filtro.CodNaveF.Value)
			End If
			If Filtro.CodTranspAereo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_TRANSP_AEREO = @CodTranspAereo ")
				oCmd.Parameters.AddWithValue("@CodTranspAereo", Filtro.CodTranspAereo.Value)
			End If
			If Filtro.CodTranspAereoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_TRANSP_AEREO >= @CodTranspAereoI ")
				oCmd.Parameters.AddWithValue("@CodTranspAereoI", Filtro.CodTranspAereoI.Value)
			End If
			If Filtro.CodTranspAereoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.COD_TRANSP_AEREO <= @CodTranspAereoF ")
				oCmd.Parameters.AddWithValue("@CodTranspAereoF", Filtro.CodTranspAereoF.Value)
			End If
			' In VB, a Nothing string compares equal to String.Empty, so an unset name adds no
			' condition. The value goes to LIKE as given, so any wildcards must already be in
			' Filtro.Nome.
			If Filtro.Nome <> string.empty then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWHere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(Chr(9) & "P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
		End If

	End Sub

End Class

#End Region

#Region "Metodos auxiliares"


Partial Public Class DBAeronave

	''' <summary>
	''' Builds the column list that CarregaDR reads by name, with no WHERE clause. Callers append
	''' their own, and the trailing space keeps the two parts apart.
	''' </summary>
	Protected Shared Function SqlSelect () As String
		Dim sb As New StringBuilder

		sb.Append("SELECT" & Chr(9) & "ATIVO ")
		sb.Append(Chr(9) & ",COD_NAVE ")
		sb.Append(Chr(9) & ",COD_TRANSP_AEREO ")
		sb.Append(Chr(9) & ",NOME ")
		' The timestamp is read as an INT to fit _Tstamp. Salva compares it as INT for its concurrency
		' check.
		sb.Append(chr(9) & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM" & Chr(9) & "AERONAVES ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies one reader row into the fields of obj, turning DBNull into Nothing for the nullable
	''' fields.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, byRef obj As BOAeronave)
		If oDR("ATIVO") IsNot DBNull.Value Then
			obj._Ativo = CType(oDR("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If

		If oDR("COD_NAVE") IsNot DBNull.Value Then
			obj._CodNave = CType(oDR("COD_NAVE"), Integer?)
		Else
			obj._CodNave = Nothing
		End If

		If oDR("COD_TRANSP_AEREO") IsNot DBNull.Value Then
			obj._CodTranspAereo = CType(oDR("COD_TRANSP_AEREO"), Integer?)
		Else
			obj._CodTranspAereo = Nothing
		End If

		If oDR("NOME") IsNot DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			' A NULL name becomes String.Empty. Salva writes an empty name back as NULL, so the
			' value round-trips.
			obj._Nome = String.Empty
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

End Class

#End Region

#Region "Banco"

Partial Public Class DBAeronave
	''' <summary>
	''' Inserts obj when _CodNave has no value, and otherwise updates the row with that code.
	''' Afterwards, obj holds the row's code and current TSTAMP. When no transaction is given, the
	''' work runs in a transaction of its own that is committed on success and rolled back on any
	''' failure. A caller's transaction is never committed or rolled back here.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOAeronave, Optional ByVal Trans As Object = Nothing)

		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcp As ApplicationException = Nothing
		Dim bNovo As Boolean
		Dim bTransControl As Boolean

		If Trans Is Nothing Then
			bTransControl = false

			Try
				oConn = DBControl.GetDBConnection( obj.CurrentDB )
			Catch ex As Exception
				Throw New ApplicationException( String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAERONAVESSingular")), ex)
			End Try

		Else
			bTransControl = true
			oConn = CType(Trans.Connection(), SqlConnection)
		End If


		Try
			' The identity and timestamp read-backs below run in this same transaction, so they
			' see the row just written.
			If Not bTransControl Then _
				Trans = oConn.BeginTransaction()

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sb = New StringBuilder

				With oCmd
					If Not obj._CodNave.HasValue Then
						bNovo = True
						sb.Append("INSERT INTO AERONAVES( " & _
							chr(9) & "ATIVO " & _
							chr(9) & ",COD_TRANSP_AEREO " & _
							chr(9) & ",NOME " & _
							") VALUES ( " & _
							chr(9) & "@ATIVO " & _
							chr(9) & ",@COD_TRANSP_AEREO " & _
							chr(9) & ",@NOME " & _
							") ")
					Else
						sb.Append("UPDATE AERONAVES SET " & _
							chr(9) & "ATIVO = @ATIVO " & _
							chr(9) & ",COD_TRANSP_AEREO = @COD_TRANSP_AEREO " & _
							chr(9) & ",NOME = @NOME " & _
							"WHERE" & chr(9) & "COD_NAVE = @COD_NAVE ")
						.Parameters.AddWithValue("@COD_NAVE", obj._CodNave.Value)
						' The timestamp was read as an INT and is compared as INT here, so the update
						' matches only if the row is unchanged since it was loaded. Any other save
						' in between makes this affect zero rows.
						sb.Append("AND" & chr(9) & "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' Unset values are bound as typed NULL parameters, since no type can be
					' inferred from DBNull.
					If obj._Ativo.HasValue Then
						.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
					Else
						.Parameters.Add("@ATIVO", SqlDbType.Bit)
						.Parameters("@ATIVO").Value = DBNull.value
					End If

					If obj._CodTranspAereo.HasValue Then
						.Parameters.AddWithValue("@COD_TRANSP_AEREO", obj._CodTranspAereo.Value)
					Else
						.Parameters.Add("@COD_TRANSP_AEREO", SqlDbType.Int)
						.Parameters("@COD_TRANSP_AEREO").Value = DBNull.value
					End If

					If Not obj._Nome = String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.value
					End If

					.CommandText = sb.ToString()
					' Zero affected rows on an update means the timestamp no longer matched or the
					' row is gone, and this is reported as a data-changed error. The jump to FIM
					' passes through Finally, so the connection is released before the throw.
					If .ExecuteNonQuery() = 0 Then
						oExcp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAERONAVESSingular")))
						If Not bTransControl Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						GoTo FIM
					End If

				End With

				' @@IDENTITY is read on the same connection right after the insert to learn the
				' new COD_NAVE. The timestamp query below needs that code.
				If bNovo Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodNave = CInt(oCmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back in its INT form, so the next update of this
				' object compares against the current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AERONAVES WHERE COD_NAVE = @COD_NAVE"
				oCmd.Parameters.AddWithValue("@COD_NAVE", obj._CodNave.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			If Not bTransControl Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException

			' Both duplicate-key error numbers are reported as an already-registered error, and
			' any other SQL error as a save failure.
			If ex.number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oExcp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabAERONAVESSingular"),string.empty), ex)
			Else
				oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAERONAVESSingular")), ex)
			End If

			' A SqlTransaction whose Connection is Nothing has already been completed or rolled
			' back, so it is only disposed.
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oExcp

		Catch ex As Exception
			oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAERONAVESSingular")), ex)

			If Not bTransControl AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oExcp

		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bNovo AndAlso oExcp IsNot Nothing Then obj._CodNave = Nothing : obj._Tstamp = Nothing
			' The connection is released only when this method opened it. A borrowed one stays
			' open for the caller.
			If Not bTransControl Then _
				DBControl.ReleaseDBConnection( oConn )

		End Try

' Reached only through the GoTo for the zero-rows case. A successful save arrives here with oExcp
' still Nothing.
FIM:
		If Not oExcp Is Nothing Then _
			Throw oExcp

	End Sub

	''' <summary>
	''' Deletes the row whose COD_NAVE equals obj._CodNave. It uses the same own-or-borrowed
	''' transaction handling as Salva.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOAeronave, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcp As ApplicationException = Nothing
		Dim bTransControl As Boolean

		If Trans Is Nothing Then
			bTransControl = false
			Try
				oConn = DBControl.GetDBConnection( obj.CurrentDB )
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAERONAVESSingular")), ex)
			End Try
		Else
			bTransControl = true
			oConn = CType(Trans.Connection(), SqlConnection )
		End If


		Try
			If Not bTransControl Then _
				Trans = oConn.BeginTransaction()

			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				With oCmd
					sb = New StringBuilder
					sb.Append("DELETE FROM AERONAVES " & _
					"WHERE" & Chr(9) & "COD_NAVE = @COD_NAVE ")
					' A missing _CodNave makes .Value throw, and that is wrapped below as a
					' removal error.
					.Parameters.AddWithValue("@COD_NAVE", obj._CodNave.Value)

					.CommandText = sb.ToString()
					' The affected row count is not checked and there is no timestamp condition,
					' so deleting a code that no longer exists raises no error.
					.ExecuteNonQuery()
				End With
			End Using

			If Not bTransControl Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' This SQL error number is reported as a dependency error. Any other failure is
			' reported as a removal error.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oExcp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabAERONAVESSingular")), ex)
			Else
				oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAERONAVESSingular")), ex)
			End If
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				trans = nothing
			End If
		Catch ex As Exception
			oExcp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabAERONAVESSingular")), ex)
			If Not bTransControl AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				trans = nothing
			End If
		Finally
			If Not bTransControl Then _
				DBControl.ReleaseDBConnection( oConn )
		End Try

		' The wrapped exception is thrown only here, after Finally has released the connection.
		If Not oExcp Is Nothing Then
			Throw oExcp
		End If
	End Sub

End Class

#End Region
