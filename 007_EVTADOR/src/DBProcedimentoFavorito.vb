' Reads and writes PROCEDIMENTOS_FAVORITOS rows for BOProcedimentoFavorito objects through Shared
' methods. Each public method takes an optional BOOpcoes, calls InicializaConnection first, and
' calls FinalizaConnection before any captured exception leaves. Queries start from the column
' list in SqlSelect, add optional conditions through MontaFiltros, and map each row with
' CarregaDR; the list loader selects a value/text pair instead. Salva and Remove run inside
' IniciaTransacao, and Salva compares the TSTAMP column for an optimistic concurrency check.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports SyleNia


Public Class DBProcedimentoFavorito

	Friend BOProcedimentoFavorito As Object

#Region "[ SELECT ]"

#Region "[ Overload de métodos de consulta ]"

	''' <summary>
	''' Looks up one row by primary key and copies it into obj, returning True. When no row matches,
	''' obj is left untouched and False is returned. Any error closes the reader and becomes the
	''' exception from ExceptionInConsulta.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOProcedimentoFavorito, CodProcedimentoFavorito As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim oExc As ApplicationException = Nothing
		Dim sSQL As StringBuilder
		Dim DR As SqlDataReader = Nothing
		Dim lRet As Boolean = False

		' A missing Opcoes is replaced by a fresh one from InicializaMAT, so the method can run
		' without a caller-supplied context.
		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Try
			sSQL = New StringBuilder
			sSQL.Append(SqlSelect)

			sSQL.Append("WHERE  COD_PROCEDIMENTO_FAVORITO = @COD_PROCEDIMENTO_FAVORITO ")

			Using oCmd As New SqlCommand

				oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_FAVORITO", CodProcedimentoFavorito)

				DR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				' Only the first row is read; any further rows are ignored.
				If DR.Read() Then
					lRet = True
					CarregaDR(DR, obj)
				End If

				DR.Close()
			End Using
		Catch ex As Exception
			' DR may still be Nothing here when the failure happened before ExecutaDataReader
			' returned.
			DBControl.FechaDataReader(DR)
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		' Reached on both success and failure, because the Catch stores the exception in oExc
		' instead of throwing it.
		Opcoes.FinalizaConnection(False)

		If oExc IsNot Nothing Then
			Throw oExc
		End If

		Return lRet
	End Function

	''' <summary>
	''' Looks up a row by the pair of protocol-procedure code and user code. Both arguments must
	''' have values, because reading .Value of an empty Integer? throws InvalidOperationException,
	''' which the Catch converts like any other query error.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOProcedimentoFavorito, CodProtocoloProcedimento As Integer?, CodUsuario As Integer?, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim oExc As ApplicationException = Nothing
		Dim sSQL As StringBuilder
		Dim DR As SqlDataReader = Nothing
		Dim lRet As Boolean = False

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Try
			Using oCmd As New SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				sSQL.Append("WHERE  COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", CodProtocoloProcedimento.Value)
				sSQL.Append("AND  COD_USUARIO = @COD_USUARIO ")
				oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)

				DR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				If DR.Read() Then
					lRet = True
					CarregaDR(DR, obj)
				End If

				DR.Close()
				DR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If oExc IsNot Nothing Then
			Throw oExc
		End If

		Return lRet
	End Function

#End Region

#Region "[ Overload de métodos de consulta de lista ]"

	''' <summary>
	''' Fills oList.Items with ListItem entries whose value is COD_PROCEDIMENTO_FAVORITO and whose
	''' text joins the protocol-procedure and user codes, skipping any key listed in oExceptionList.
	''' Both lists are typed Object, so Items is resolved at run time. A MaxReg above zero caps the
	''' row count.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoFavorito, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
		Dim oExc As ApplicationException = Nothing
		Dim sSQL As StringBuilder
		Dim DR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Try
			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append("SELECT	")
				If MaxReg > 0 Then
					' TOP is written while the text is built here, unlike CarregaArray and
					' CarregaDT; MaxReg 20 gives "SELECT TOP 20 COD_PROCEDIMENTO_FAVORITO, ...".
					sSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
				End If

				' VARCHAR(11) holds any INT including its sign; protocol 12 and user 7 give the
				' text "12 - 7".
				sSQL.Append("COD_PROCEDIMENTO_FAVORITO, CAST(COD_PROTOCOLO_PROCEDIMENTO AS VARCHAR(11)) + ' - ' + CAST(COD_USUARIO AS VARCHAR(11)) ")
				' The alias P is required because MontaFiltros qualifies every column with P.
				sSQL.Append("FROM	PROCEDIMENTOS_FAVORITOS AS P ")

				' bWhere comes back ByRef, so the exclusion clause below knows whether
				' MontaFiltros already opened a WHERE.
				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				' A missing or empty exception list adds no NOT IN clause, so no empty "NOT IN (
				' )" is emitted.
				If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then

					If Not bWhere Then
						sSQL.Append(" WHERE ")
						bWhere = True
					Else
						sSQL.Append(" AND ")
					End If

					sSQL.Append(" COD_PROCEDIMENTO_FAVORITO NOT IN ( ")

					Dim sListaExclusao As New StringBuilder
					Dim nExcecao As Integer = 0

					Dim oItem As ListItem
					For Each oItem In oExceptionList.Items
						If sListaExclusao.Length > 0 Then sListaExclusao.Append(",")
						' Each excluded value gets its own numbered parameter; items with values 4
						' and 9 produce "NOT IN ( @EXCECAO0,@EXCECAO1 )" bound to 4 and 9.
						sListaExclusao.Append("@EXCECAO" & nExcecao.ToString)
						oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, oItem.Value)
						nExcecao += 1
					Next
					sSQL.Append(sListaExclusao.ToString)
					sSQL.Append(" ) ")
				End If

				' ORDER BY 2 sorts by the joined text, so the order is by string and not by
				' number: "10 - 1" comes before "9 - 1".
				sSQL.Append("ORDER BY 2 ")

				DR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				' The list is cleared only after the query has run, so a failing query leaves the
				' previous items in place.
				oList.Items.Clear()
				While DR.Read()
					' ListItem takes the text first and the value second, so DR(1), the joined
					' codes, is shown and DR(0), the key, is the value.
					oList.Items.Add(New ListItem(DR(1), DR(0)))
				End While

				DR.Close()
				DR = Nothing
			End Using

		Catch ex As Exception
			' Errors here skip ExceptionInConsulta and are wrapped in a new ApplicationException
			' with a fixed message. A failure while closing the reader is swallowed, so the
			' original error is the one kept.
			Try
				If DR IsNot Nothing Then
					DR.Close()
					DR = Nothing
				End If
			Catch

			End Try
			oExc = New ApplicationException("Erro durante a carga do ProcedimentoFavorito. ", ex)
		End Try

		Opcoes.FinalizaConnection(False)

		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub

	''' <summary>
	''' Returns every row that matches Filtro as a BOProcedimentoFavorito array, each row mapped by
	''' CarregaDR. When nothing matches, the result is an empty array, not Nothing.
	''' </summary>
	Public Shared Function CarregaArray(Filtro As FiltroProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProcedimentoFavorito()
		Dim oExc As ApplicationException = Nothing
		Dim sSQL As StringBuilder
		Dim DR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim aRet As New ArrayList

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Try
			Dim oItem As BOProcedimentoFavorito

			Using oCmd As New SqlCommand

				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				If MaxReg > 0 Then
					' Replace scans the whole builder, which at this point holds only the
					' SqlSelect text with its single "SELECT"; MaxReg 5 gives "SELECT TOP 5
					' COD_PROCEDIMENTO_FAVORITO ...".
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				DR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

				While DR.Read()
					oItem = New BOProcedimentoFavorito
					CarregaDR(DR, oItem)
					aRet.Add(oItem)
				End While

				DR.Close()
				DR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If oExc IsNot Nothing Then
			Throw oExc
		End If

		' ToArray with the element type builds a typed array, which lets the CType to
		' BOProcedimentoFavorito() succeed.
		Return CType(aRet.ToArray(GetType(BOProcedimentoFavorito)), BOProcedimentoFavorito())
	End Function

	''' <summary>
	''' Builds the same filtered query as CarregaArray but returns the rows from ExecutaDataAdapter,
	''' with the SqlSelect columns including the INT-cast TSTAMP. The empty DataTable from the
	''' declaration is replaced by that result; on failure the method throws instead.
	''' </summary>
	Public Shared Function CarregaDT(Filtro As FiltroProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim oExc As ApplicationException = Nothing
		Dim sSQL As StringBuilder
		Dim bWhere As Boolean = False
		Dim dt As New DataTable

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Try

			Using oCmd As New SqlCommand
				sSQL = New StringBuilder
				sSQL.Append(SqlSelect)

				If MaxReg > 0 Then
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sSQL, oCmd, bWhere)

				dt = Opcoes.ExecutaDataAdapter(oCmd, sSQL.ToString)
			End Using
		Catch ex As Exception
			oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Opcoes.FinalizaConnection(False)

		If oExc IsNot Nothing Then
			Throw oExc
		End If

		Return dt
	End Function

#End Region

#Region "[ Rotinas auxiliares de consulta ]"

	Protected Shared Sub MontaFiltros(Filtro As FiltroProcedimentoFavorito, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		' Carrega os parâmetros do objeto Filtro na coleção de parâmetros do comando
		If Filtro IsNot Nothing Then

			If Filtro.CodProcedimentoFavorito IsNot Nothing Then
				' bWhere carries state both ways: it is read on entry and set here for the caller.
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROCEDIMENTO_FAVORITO = @CodProcedimentoFavorito ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoFavorito", Filtro.CodProcedimentoFavorito.Value)
			End If

			If Filtro.CodProcedimentoFavoritoI IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROCEDIMENTO_FAVORITO >= @CodProcedimentoFavoritoI ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoFavoritoI", Filtro.CodProcedimentoFavoritoI.Value)
			End If

			If Filtro.CodProcedimentoFavoritoF IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROCEDIMENTO_FAVORITO <= @CodProcedimentoFavoritoF ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoFavoritoF", Filtro.CodProcedimentoFavoritoF.Value)
			End If

			If Filtro.CodProtocoloProcedimento IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO = @CodProtocoloProcedimento ")
				oCmd.Parameters.AddWithValue("@CodProtocoloProcedimento", Filtro.CodProtocoloProcedimento.Value)
			End If

			If Filtro.CodProtocoloProcedimentoI IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO >= @CodProtocoloProcedimentoI ")
				oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoI", Filtro.CodProtocoloProcedimentoI.Value)
			End If

			If Filtro.CodProtocoloProcedimentoF IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO <= @CodProtocoloProcedimentoF ")
				oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoF", Filtro.CodProtocoloProcedimentoF.Value)
			End If

			If Filtro.CodUsuario IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If

			If Filtro.CodUsuarioI IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If

			If Filtro.CodUsuarioF IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If

			If Filtro.Favorito IsNot Nothing Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else : sb.Append(" AND ")
				End If
				sb.Append("	P.FAVORITO = @Favorito ")
				' Favorito is nullable, so False is a real filter value and only Nothing skips the
				' condition.
				oCmd.Parameters.AddWithValue("@Favorito", Filtro.Favorito.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the column list and FROM clause shared by Carrega, CarregaAK1, CarregaArray and
	''' CarregaDT, with no WHERE. CarregaDR reads these exact column names, so the two must change
	''' together.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		' Retorna a instrução SELECT padrão para consultas de ProcedimentoFavorito
		Dim sb As New StringBuilder

		sb.Append("SELECT	COD_PROCEDIMENTO_FAVORITO ")
		sb.Append("	,COD_PROTOCOLO_PROCEDIMENTO ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,FAVORITO ")
		' This TSTAMP value is what Salva later sends back and compares with CAST([TSTAMP] AS
		' INT).
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	PROCEDIMENTOS_FAVORITOS P ")

		Return sb.ToString

	End Function

	''' <summary>
	''' Each column is compared with DBNull.Value before the cast, because CType cannot convert
	''' DBNull to a nullable value type; SQL NULL becomes Nothing in the matching field.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProcedimentoFavorito)
		' Carrega o objeto com os dados obtidos no SqlDataReader
		' Trocado o critério de atribuição de nulos das variáveis numéricas 
		' de string vazia para DBNull.Value antes de atribuir ao objeto.

		If oDR("COD_PROCEDIMENTO_FAVORITO") IsNot DBNull.Value Then
			obj._CodProcedimentoFavorito = CType(oDR("COD_PROCEDIMENTO_FAVORITO"), Integer?)
		Else
			obj._CodProcedimentoFavorito = Nothing
		End If

		If oDR("COD_PROTOCOLO_PROCEDIMENTO") IsNot DBNull.Value Then
			obj._CodProtocoloProcedimento = CType(oDR("COD_PROTOCOLO_PROCEDIMENTO"), Integer?)
		Else
			obj._CodProtocoloProcedimento = Nothing
		End If

		If oDR("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = CType(oDR("COD_USUARIO"), Integer?)
		Else
			obj._CodUsuario = Nothing
		End If

		If oDR("FAVORITO") IsNot DBNull.Value Then
			obj._Favorito = CType(oDR("FAVORITO"), Boolean?)
		Else
			obj._Favorito = Nothing
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			' TSTAMP arrives already cast to INT by SqlSelect, which is why it fits an Integer?.
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

#End Region

#End Region

#Region "[ INSERT e UPDATE ]"

	''' <summary>
	''' Inserts when _CodProcedimentoFavorito is Nothing and otherwise updates the row with that
	''' key. It then reads the new key back (after an insert only) and the stored TSTAMP into obj,
	''' all inside the transaction from IniciaTransacao.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim bInsert As Boolean
		Dim sSQL As StringBuilder
		Dim oExc As ApplicationException = Nothing

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		' Captured before IniciaTransacao, so the commit and rollbacks below run only when
		' bTExterna was False on entry.
		Dim bTExternaAtual As Boolean = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand
				sSQL = New StringBuilder

				With oCmd

					If obj._CodProcedimentoFavorito Is Nothing Then
						bInsert = True
						sSQL.Append("INSERT INTO PROCEDIMENTOS_FAVORITOS( ")
						sSQL.Append("	COD_PROTOCOLO_PROCEDIMENTO ")
						sSQL.Append("	,COD_USUARIO ")
						sSQL.Append("	,FAVORITO ")
						sSQL.Append(") VALUES ( ")
						sSQL.Append("	@COD_PROTOCOLO_PROCEDIMENTO ")
						sSQL.Append("	,@COD_USUARIO ")
						sSQL.Append("	,@FAVORITO ")
						sSQL.Append(") ")
					Else
						sSQL.Append("UPDATE PROCEDIMENTOS_FAVORITOS SET ")
						sSQL.Append("	COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
						sSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
						sSQL.Append("	,FAVORITO = @FAVORITO ")
						sSQL.Append("WHERE	COD_PROCEDIMENTO_FAVORITO = @COD_PROCEDIMENTO_FAVORITO ")
						.Parameters.AddWithValue("@COD_PROCEDIMENTO_FAVORITO", obj._CodProcedimentoFavorito.Value)
						' The update matches only if TSTAMP still equals the value loaded into
						' obj. If obj holds 1000 but another save changed the stored stamp, zero
						' rows are affected and the error path below is taken.
						sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					If obj._CodProtocoloProcedimento IsNot Nothing Then
						.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
					Else
						' A parameter whose Value is null counts as not supplied, so an empty
						' field gets a typed Int parameter set to DBNull.Value and is written as
						' SQL NULL.
						.Parameters.Add("@COD_PROTOCOLO_PROCEDIMENTO", SqlDbType.Int)
						.Parameters("@COD_PROTOCOLO_PROCEDIMENTO").Value = DBNull.Value
					End If


					If obj._CodUsuario IsNot Nothing Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If


					If obj._Favorito IsNot Nothing Then
						.Parameters.AddWithValue("@FAVORITO", obj._Favorito.Value)
					Else
						.Parameters.Add("@FAVORITO", SqlDbType.Bit)
						.Parameters("@FAVORITO").Value = DBNull.Value
					End If

					' Zero affected rows means the key or TSTAMP did not match, or the INSERT
					' wrote nothing. The error is recorded, a local transaction is rolled back,
					' and Exit Try skips the read-back and the commit.
					If Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString) = 0 Then
						oExc = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						If bTExternaAtual = False Then Opcoes.RollbackTransacao(True)
						Exit Try
					End If

				End With

				If bInsert Then
					oCmd.Parameters.Clear()
					' Runs on the same command right after the INSERT; @@IDENTITY returns the last
					' identity value generated in the session, which becomes the new key.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodProcedimentoFavorito = CInt(oCmd.ExecuteScalar())
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PROCEDIMENTOS_FAVORITOS WHERE COD_PROCEDIMENTO_FAVORITO = @COD_PROCEDIMENTO_FAVORITO"
				oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_FAVORITO", obj._CodProcedimentoFavorito.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using

			If bTExternaAtual = False Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' The exception is rethrown here after the rollback, and Finally still runs before it
			' leaves. The Throw after the Try is reached only from the zero-rows path.
			oExc = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricaoColCodProcedimento", "frmPrescricaoColCodUsuario")
			If bTExternaAtual = False Then
				Opcoes.RollbackTransacao(True)
			End If
			Throw oExc
		Finally
			' A failed insert clears any key it received, so the object still counts as new and
			' the next Salva inserts again.
			If bInsert AndAlso oExc IsNot Nothing Then obj._CodProcedimentoFavorito = Nothing
			Opcoes.FinalizaConnection(True)
		End Try

		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub
#End Region

#Region "[ DELETE ]"

	''' <summary>
	''' Deletes the row whose key is in obj._CodProcedimentoFavorito, which must have a value, using
	''' the same transaction pattern as Salva. The affected-row count is not examined, so a key with
	''' no matching row returns normally, and obj keeps its field values.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sSQL As StringBuilder
		Dim oExc As ApplicationException = Nothing

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

		Opcoes.InicializaConnection(ML.Valor("TabProcedimentosFavoritosSingular"), eGenero.Masculino)

		Dim bTExternaAtual As Boolean = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand
				sSQL = New StringBuilder

				sSQL.Append("DELETE FROM PROCEDIMENTOS_FAVORITOS ")
				sSQL.Append("WHERE	COD_PROCEDIMENTO_FAVORITO = @COD_PROCEDIMENTO_FAVORITO ")

				oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_FAVORITO", obj._CodProcedimentoFavorito.Value)
				Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString)
			End Using

			If bTExternaAtual = False Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' The wrapped exception is thrown only after Finally has finalized the connection.
			oExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If bTExternaAtual = False Then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If oExc IsNot Nothing Then
			Throw oExc
		End If
	End Sub
#End Region

End Class
