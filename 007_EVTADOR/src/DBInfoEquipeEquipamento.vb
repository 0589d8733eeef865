' Reads and writes INFO_EQUIPES_EQUIPAMENTOS rows. It loads single rows into
' BOInfoEquipeEquipamento objects, returns filtered lists as arrays, DataTables or list items,
' saves and deletes with a TSTAMP concurrency check, and fills TreeViews of equipment for a
' decision and team. The public methods share one pattern: with no Trans they get a connection
' from DBControl and release it at the end, and with a Trans they use Trans.Connection, enlist
' each command and leave the connection and commit to the caller. SqlSelect supplies the column
' list, MontaFiltros adds the WHERE predicates and CarregaDR copies a reader row into the object,
' so all three must agree on column names and on the alias P. Failures are wrapped in
' ApplicationException with the original kept as the inner exception.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports TeldeRex

#End Region

Public Class DBInfoEquipeEquipamento

	Friend BOInfoEquipeEquipamento As Object

#Region "Carrega"

	''' <summary>
	''' Loads the row whose COD_INFO_EQ_EQUIPO equals CodInfoEqEquipo into obj and returns True. If
	''' no row matches it returns False and leaves obj unchanged. obj must not be Nothing even for a
	''' plain lookup, because its CurrentDB picks the database when no Trans is given.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOInfoEquipeEquipamento, _
				  ByVal CodInfoEqEquipo As  Integer _
			, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		Dim _ret As Boolean = False

		' An own connection is obtained only when no transaction is passed. Otherwise the
		' transaction's connection is used, so the read sees that transaction's uncommitted
		' changes.
		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once because no connection was obtained and
				' nothing needs releasing.
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			sbSQL = New StringBuilder


			sbSQL.Append(SqlSelect)


			' SqlSelect ends with "P " followed by a space, so this clause joins it without a
			' separator.
			sbSQL.Append("WHERE  COD_INFO_EQ_EQUIPO = @COD_INFO_EQ_EQUIPO ")

			Using Cmd As New SqlCommand(sbSQL.ToString, _oConn)

				Cmd.Parameters.AddWithValue("@COD_INFO_EQ_EQUIPO", CodInfoEqEquipo)
				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				_dr = Cmd.ExecuteReader()

				' Only the first row is read. Any further rows with the same key would be ignored.
				If _dr.Read() Then

					_ret = True
					CarregaDR(_dr, obj)
				End If
				_dr.Close()
			End Using


		Catch ex As Exception
		
			' The error is kept rather than thrown so the release step below still runs. It is
			' thrown only after the connection has been given back.
			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
		
		End Try

		' Only a connection this method obtained is released. A caller's transaction connection
		' stays open for its later commands.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

		Return _ret

	End Function

#End Region

#Region "CarregaArray"

	''' <summary>
	''' Returns every row matching Filtro as an array, or an empty array when none match. A positive
	''' nMaxReg caps the row count, and UseDB picks the database only when no Trans is given. There
	''' is no ORDER BY, so the row order is whatever the server returns.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As  FiltroInfoEquipeEquipamento _
						 , Optional ByVal nMaxReg As Integer = 0 _
			, Optional ByVal Trans As Object = Nothing _
								  , Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoEquipeEquipamento()

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		Dim bWhere As Boolean = False

		Dim _ArrList As New ArrayList

		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder

				sbSQL.Append(SqlSelect)
				If nMaxReg > 0 Then
					sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				' bWhere starts False, so the first predicate MontaFiltros adds opens with WHERE.
				MontaFiltros(Filtro, sbSQL, Cmd, bWhere)

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				_dr = Cmd.ExecuteReader()

				While _dr.Read

					' A fresh object is created per row because the array holds references, and
					' reusing one instance would leave every entry pointing at the last row.
					Dim objInfo As New BOInfoEquipeEquipamento

					CarregaDR(_dr, objInfo)

					_ArrList.Add(objInfo)

				End While
				_dr.Close()
				_dr = Nothing

			End Using

		Catch ex As Exception
			
			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				   String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
		
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

		' ToArray with an element type builds a real BOInfoEquipeEquipamento() array, which lets
		' the DirectCast succeed.
		Return DirectCast(_ArrList.ToArray(GetType(BOInfoEquipeEquipamento)), BOInfoEquipeEquipamento())

	End Function

#End Region

#Region "CarregaDT"

	''' <summary>
	''' Returns the filtered rows as a DataTable with columns COD_DECISAO, COD_INFO_EQ_EQUIPO, NOME
	''' and TSTAMP, ordered by COD_INFO_EQ_EQUIPO. It builds its own column list so it can add
	''' DISTINCT and a NOLOCK table hint. The column names match SqlSelect, so MontaFiltros can be
	''' reused with this query.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As  FiltroInfoEquipeEquipamento _
						 , Optional ByVal nMaxReg As Integer = 0 _
			, Optional ByVal Trans As Object = Nothing _
					   , Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dt As New DataTable

		Dim bWhere As Boolean = False


		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFOEQUIPESEQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder


				sbSQL.Append("SELECT DISTINCT ")

				If nMaxReg > 0 Then
					' TOP must follow DISTINCT, giving for example "SELECT DISTINCT TOP 10
					' COD_DECISAO ...". That is why this uses an append here rather than the
					' Replace used in CarregaArray.
					sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If

				sbSQL.Append("  COD_DECISAO ")
				sbSQL.Append("	,COD_INFO_EQ_EQUIPO ")
				sbSQL.Append("	,NOME ")
				sbSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
				' The alias P is required because every predicate from MontaFiltros is qualified
				' with "P.".
				sbSQL.Append("FROM	INFO_EQUIPES_EQUIPAMENTOS P WITH(NOLOCK) ")

				MontaFiltros(Filtro, sbSQL, Cmd, bWhere)

				' ORDER BY 2 sorts on the second column, COD_INFO_EQ_EQUIPO. It is appended after
				' the filters so it follows any WHERE clause.
				sbSQL.Append("ORDER BY 2 ")

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				_dt = New DataTable

				Dim _da As New SqlDataAdapter(Cmd)

				_da.Fill(_dt)
				_da.Dispose()

			End Using

		Catch ex As Exception
			
			' No reader is opened here, so the catch only wraps the error. The adapter is not
			' disposed on this path.
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFOEQUIPESEQUIPAMENTOSPlural")), ex)
		
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

		Return _dt

	End Function

#End Region

#Region "CarregaAK1"

	''' <summary>
	''' Loads the row identified by the pair COD_DECISAO and NOME into obj. It returns a Boolean
	''' typed as Object: True when found, False otherwise. NOME is matched with "=", so unlike the
	''' LIKE in MontaFiltros it needs an exact value.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOInfoEquipeEquipamento, _
			ByVal CodDecisao As  Nullable(Of Integer) _
		  , ByVal Nome As  String _
			, Optional ByVal Trans As Object = Nothing) As Object

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		Dim _ret As Boolean = False


		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder


				sbSQL.Append(SqlSelect)


				sbSQL.Append("WHERE  COD_DECISAO = @COD_DECISAO ")
				' CodDecisao must hold a value. Reading .Value of an empty Nullable throws
				' InvalidOperationException, which the catch reports as a load error.
				Cmd.Parameters.AddWithValue("@COD_DECISAO", CodDecisao.Value)
				sbSQL.Append("AND  NOME = @NOME ")
				Cmd.Parameters.AddWithValue("@NOME", Nome)

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				_dr = Cmd.ExecuteReader()

				If _dr.Read() Then

					_ret = True
					CarregaDR(_dr, obj)
				End If
				_dr.Close()
				_dr = Nothing

			End Using

		Catch ex As Exception
		
			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

		Return _ret

	End Function

#End Region

#Region "CarregaListaAK1Excecao"

	''' <summary>
	''' Replaces the items of oList with one SyleNia.ListItem per matching row. Each item's text is
	''' COD_DECISAO joined to NOME and its value is COD_INFO_EQ_EQUIPO, leaving out every code
	''' listed in oExceptionList. Both lists are late-bound and must expose an Items collection.
	''' Without Trans this always reads the production database.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
						 , ByVal Filtro As  FiltroInfoEquipeEquipamento _
		, ByVal oExceptionList As Object _
						 , Optional ByVal nMaxReg As Integer = 0 _
			, Optional ByVal Trans As Object = Nothing)

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		Dim bWhere As Boolean = False


		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder
				sbSQL.Append("SELECT	")

				If nMaxReg > 0 Then
					sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If

				' The CAST turns the number into text so "+" concatenates instead of adding. For
				' example, 7 and "Bomba" give "7Bomba". If either column is NULL the result is
				' normally NULL, which Convert.ToString turns into an empty item text.
				sbSQL.Append("COD_INFO_EQ_EQUIPO, CAST(COD_DECISAO AS VARCHAR(12)) + NOME ")
				sbSQL.Append("FROM	INFO_EQUIPES_EQUIPAMENTOS AS P ")
				MontaFiltros(Filtro, sbSQL, Cmd, bWhere)

				' A Nothing or empty exception list adds no clause. Otherwise each value gets its
				' own parameter; three items give "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". bWhere
				' continues from MontaFiltros, so the clause starts with WHERE or AND as needed.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If bWhere = False Then
						sbSQL.Append(" WHERE ")
						bWhere = True
					Else
						sbSQL.Append(" AND ")
					End If

					sbSQL.Append(" COD_INFO_EQ_EQUIPO NOT IN ( ")

					Dim sbExcept As New StringBuilder()
					Dim nExcecao As Integer = 0

					Dim ItemLista As SyleNia.ListItem
					For Each ItemLista In oExceptionList.Items

						If sbExcept.Length > 0 Then
							sbExcept.Append(",")
						End If

						sbExcept.Append("@EXCECAO" & nExcecao.ToString)
						Cmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, ItemLista.Value)
						nExcecao += 1

					Next

					sbSQL.Append(sbExcept.ToString)
					sbSQL.Append(" ) ")

				End If

				' The sort is on the joined text, so it is textual rather than numeric. For
				' example, "10X" sorts before "7A".
				sbSQL.Append("ORDER BY 2 ")

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If

				_dr = Cmd.ExecuteReader()

				' The list is cleared only after the query has executed. A failing query therefore
				' leaves the old items, while a failure during reading leaves a partial list.
				oList.Items.Clear()
				While _dr.Read()

					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(_dr(1)), _dr(0)))

				End While
				_dr.Close()
				_dr = Nothing

			End Using

		Catch ex As Exception
		
			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSPlural")), ex)
		
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

	End Sub

#End Region

#Region "Monta filtros"

	Protected Shared Sub MontaFiltros(ByVal Filtro As  FiltroInfoEquipeEquipamento _
	   , ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

		If Not Filtro Is Nothing Then

			'NUMEROS
			If Filtro.CodDecisao.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_DECISAO = @CodDecisao ")
				oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)

			End If

			If Filtro.CodDecisaoI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
				oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)

			End If

			If Filtro.CodDecisaoF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
				oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)

			End If

			If Filtro.CodInfoEqEquipo.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_INFO_EQ_EQUIPO = @CodInfoEqEquipo ")
				oCmd.Parameters.AddWithValue("@CodInfoEqEquipo", Filtro.CodInfoEqEquipo.Value)

			End If

			If Filtro.CodInfoEqEquipoI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_INFO_EQ_EQUIPO >= @CodInfoEqEquipoI ")
				oCmd.Parameters.AddWithValue("@CodInfoEqEquipoI", Filtro.CodInfoEqEquipoI.Value)

			End If

			If Filtro.CodInfoEqEquipoF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.COD_INFO_EQ_EQUIPO <= @CodInfoEqEquipoF ")
				oCmd.Parameters.AddWithValue("@CodInfoEqEquipoF", Filtro.CodInfoEqEquipoF.Value)

			End If

			'STRING
			If Filtro.Nome <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)

			End If


			If Filtro.CodChamado.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If

				' Keeps rows whose decision belongs to a LOCAIS row of the given COD_CHAMADO,
				' going from LOCAIS to DECISOES through two nested subqueries.
				sb.Append("	P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WITH(NOLOCK) WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WHERE COD_CHAMADO = @CodChamado)) ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)

			End If


		End If

	End Sub

#End Region

#Region "SQLs"

	''' <summary>
	''' Gives the shared SELECT and FROM with alias P and no WHERE, so callers append MontaFiltros
	''' or their own WHERE. The column names must match the ones CarregaDR reads.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sbSQL As New StringBuilder

		sbSQL.Append("SELECT	COD_DECISAO ")
		sbSQL.Append("	,COD_INFO_EQ_EQUIPO ")
		sbSQL.Append("	,NOME ")
		' TSTAMP is returned as INT to fit the object's integer field. Salva compares it in its
		' concurrency check.
		sbSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sbSQL.Append("FROM	INFO_EQUIPES_EQUIPAMENTOS P ")

		Return sbSQL.ToString

	End Function

	''' <summary>
	''' Copies the four columns into obj's private fields. A NULL integer becomes Nothing and a NULL
	''' NOME becomes String.Empty. Salva writes an empty name back as NULL, so the name round-trips.
	''' DirectCast to Nullable(Of Integer) needs an int column, which the CAST in the SQL ensures
	''' for TSTAMP.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOInfoEquipeEquipamento)

		If oDR.Item("COD_DECISAO") IsNot DBNull.Value Then
			obj._CodDecisao = DirectCast(oDR("COD_DECISAO"), Nullable(Of Integer))
		Else
			obj._CodDecisao = Nothing
		End If

		If oDR.Item("COD_INFO_EQ_EQUIPO") IsNot DBNull.Value Then
			obj._CodInfoEqEquipo = DirectCast(oDR("COD_INFO_EQ_EQUIPO"), Nullable(Of Integer))
		Else
			obj._CodInfoEqEquipo = Nothing
		End If

		If oDR.Item("NOME") IsNot DBNull.Value Then
			obj._Nome = CType(oDR("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If

		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Nullable(Of Integer))
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

#End Region

#Region "Salva"

	''' <summary>
	''' Inserts or updates obj inside a transaction and afterwards refreshes its key and TSTAMP.
	''' Without Trans it opens, commits or rolls back its own transaction. With Trans it only
	''' enlists its commands and leaves commit or rollback to the caller. The outcome follows three
	''' cases: no key gives an identity insert; SaveAs with a key gives an insert with that key; any
	''' other case gives an update checked against TSTAMP.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOInfoEquipeEquipamento, Optional ByVal Trans As Object = Nothing)

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _InTrans As Boolean
		Dim _Insert As Boolean

		If Trans Is Nothing Then
			_InTrans = False

			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_InTrans = True

			_oConn = Trans.Connection
		End If

		Try

			If _InTrans = False Then
				Trans = _oConn.BeginTransaction
			End If

			Using Cmd As New SqlCommand

				Cmd.Connection = _oConn
				Cmd.Transaction = Trans
				sbSQL = New StringBuilder

				With Cmd

					' Or evaluates both sides, which is harmless here because neither side has
					' side effects. A SaveAs object without a key takes the plain identity-insert
					' path.
					If obj._CodInfoEqEquipo Is Nothing _
					Or (obj.SaveAs = True And obj._CodInfoEqEquipo IsNot Nothing) Then

						_Insert = True

						sbSQL.Append("INSERT INTO INFO_EQUIPES_EQUIPAMENTOS( ")
						sbSQL.Append("	COD_DECISAO ")
						sbSQL.Append("	,NOME ")
						sbSQL.Append(") VALUES ( ")
						sbSQL.Append("	@COD_DECISAO ")
						sbSQL.Append("	,@NOME ")
						sbSQL.Append(") ")

						'Grava  CodInfoEqEquipo para gravar chave
						' Only a SaveAs with a key splices it in; with no key it stays a plain insert.
						If obj.SaveAs = True AndAlso obj._CodInfoEqEquipo IsNot Nothing Then
							' _Insert is set False so the identity read below is skipped, because
							' the key is supplied rather than generated.
							_Insert = False
							' ",NOME" does not occur inside ",@NOME", so each Replace changes only
							' its own list. The result is "( COD_DECISAO ,NOME ,COD_INFO_EQ_EQUIPO
							' ) VALUES ( @COD_DECISAO ,@NOME ,@COD_INFO_EQ_EQUIPO )".
							sbSQL.Replace(",NOME", ",NOME ,COD_INFO_EQ_EQUIPO ")
							sbSQL.Replace(",@NOME", ",@NOME ,@COD_INFO_EQ_EQUIPO ")
						End If

					Else

						sbSQL.Append("UPDATE INFO_EQUIPES_EQUIPAMENTOS SET ")
						sbSQL.Append("	COD_DECISAO = @COD_DECISAO ")
						sbSQL.Append("	,NOME = @NOME ")
						sbSQL.Append("WHERE	COD_INFO_EQ_EQUIPO = @COD_INFO_EQ_EQUIPO ")
						.Parameters.AddWithValue("@COD_INFO_EQ_EQUIPO", obj._CodInfoEqEquipo.Value)

						' Optimistic concurrency: the row is updated only if its TSTAMP still
						' equals the value read by CarregaDR. That value was read as INT and the row's
						' stamp is cast to INT here. A changed or deleted row matches nothing and is caught
						' by the zero-row check below.
						sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)


					End If

					' This runs only on the SaveAs insert path. The update branch is reached only
					' when this condition is false, so @COD_INFO_EQ_EQUIPO is never added twice.
					If obj.SaveAs = True AndAlso obj._CodInfoEqEquipo IsNot Nothing Then
						.Parameters.AddWithValue("@COD_INFO_EQ_EQUIPO", obj._CodInfoEqEquipo.Value)
					End If

					If Not obj._CodDecisao Is Nothing Then
						.Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
					Else
						' A Nothing decision code is sent as a NULL with an explicit Int type.
						.Parameters.Add("@COD_DECISAO", SqlDbType.Int)
						.Parameters("@COD_DECISAO").Value = DBNull.Value
					End If

					' Both Nothing and empty names are stored as NULL, because Visual Basic treats
					' Nothing as equal to String.Empty.
					If obj._Nome <> String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If

					.CommandText = sbSQL.ToString

					' Zero affected rows on an update means TSTAMP no longer matched or the row
					' was deleted. An own transaction is rolled back. Exit Try passes through
					' Finally, and the stored error is thrown at the end. A caller's transaction
					' is left for the caller to roll back.
					If .ExecuteNonQuery() = 0 Then
						_Excp = New ApplicationException( _
						  String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")))

						If _InTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						Exit Try
					End If
				End With

				If _Insert = True Then

					With Cmd
						.Parameters.Clear()

						' @@IDENTITY is read on the same connection and transaction straight after
						' the INSERT, so it returns the key that statement generated.
						.CommandText = "SELECT @@IDENTITY"
						obj._CodInfoEqEquipo = CType(.ExecuteScalar, Integer)
					End With

				End If

				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value. A SaveAs copy keeps its source's stamp.
				If Not obj.SaveAs Then
					Cmd.Parameters.Clear()
					Cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INFO_EQUIPES_EQUIPAMENTOS WHERE COD_INFO_EQ_EQUIPO = @COD_INFO_EQ_EQUIPO"
					Cmd.Parameters.AddWithValue("@COD_INFO_EQ_EQUIPO", obj._CodInfoEqEquipo.Value)
					obj._Tstamp = CInt(Cmd.ExecuteScalar())
				End If
			End Using

			' The commit runs only when every command has succeeded, so an own transaction never
			' keeps a partial save.
			If _InTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException

			' A duplicate-key error is reported as a repetition of the COD_DECISAO and NOME pair,
			' the same pair that CarregaAK1 looks up.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				_Excp = New ApplicationException( _
				   String.Format(ML.Valor("WErroJaCadastradoM"), _
							  ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular"), _
							  String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmInfosEquipesEquipamentosColCOD_DECISAO"), ML.Valor("frmInfosEquipesEquipamentosColNOME"))), ex)
			Else
				_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End If

			If _InTrans = False AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection is Nothing once the transaction has already ended on
				' the server. The check avoids calling Rollback on a finished transaction.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			' Throwing from the catch still runs Finally, so the connection is released and the
			' key reset applies.
			Throw _Excp

		Catch ex As Exception

			_Excp = New ApplicationException( _
			  String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)

			If _InTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw _Excp

		Finally
			' After a failed plain insert, the key and stamp are cleared so obj again looks new
			' and a retry inserts. This matters when the identity was read but the commit then
			' failed, because otherwise obj would keep the key of a rolled-back row.
			If _Insert AndAlso Not obj.SaveAs AndAlso _Excp IsNot Nothing Then obj._CodInfoEqEquipo = Nothing : obj._Tstamp = Nothing
			If _InTrans = False Then
				DBControl.ReleaseDBConnection(_oConn)
			End If
		End Try

		' Only the zero-rows path reaches this point with an error, because both catches throw
		' directly.
		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

	End Sub

#End Region

#Region "Remove"

	''' <summary>
	''' Deletes the row with obj's key. The key must be set; a Nothing key throws on .Value and is
	''' reported as a removal error. Unlike Salva, there is no TSTAMP check or row-count check, so
	''' removing a row that no longer exists completes without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOInfoEquipeEquipamento, Optional ByVal Trans As Object = Nothing)
	   
		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _InTrans As Boolean


		If Trans Is Nothing Then
			_InTrans = False

			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_InTrans = True
			_oConn = Trans.Connection
		End If

		Try

			If _InTrans = False Then
				Trans = _oConn.BeginTransaction
			End If


			Using Cmd As New SqlCommand

				Cmd.Connection = _oConn
				Cmd.Transaction = Trans

				With Cmd
					sbSQL = New StringBuilder

					sbSQL.Append("DELETE FROM INFO_EQUIPES_EQUIPAMENTOS ")
					sbSQL.Append("WHERE	COD_INFO_EQ_EQUIPO = @COD_INFO_EQ_EQUIPO ")
					.Parameters.AddWithValue("@COD_INFO_EQ_EQUIPO", obj._CodInfoEqEquipo.Value)

					.CommandText = sbSQL.ToString
					.ExecuteNonQuery()
				End With

			End Using

			If _InTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException

			' SQL_POSSUI_DEPENDENCIAS is mapped to a dependency message. Every other SQL error
			' becomes a general removal error.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			Else
				_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End If

			If _InTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception

			_Excp = New ApplicationException( _
			  String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)

			If _InTrans = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		' Unlike Salva, errors here are held in _Excp and thrown only after the connection has
		' been released.
		If _InTrans = False Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

	End Sub


#End Region

	''' <summary>
	''' Clears tv and adds a single root node, even when no rows come back. Under it goes one child
	''' per team equipment that already has an INFO row for the decision. The INFO row and the
	''' equipment are matched by NOME, not by a code, so renaming either side breaks the match.
	''' </summary>
	Public Shared Sub CarregaTreeDentro(ByVal tv As TreeView, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, _
					Optional ByVal Trans As SqlTransaction = Nothing)

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder

				sbSQL.Append("SELECT	")

				sbSQL.Append("E.COD_EQ_EQ, P.NOME ")
				sbSQL.Append("FROM	INFO_EQUIPES_EQUIPAMENTOS AS P ")
				sbSQL.Append(" INNER JOIN EQUIPAMENTOS_EQUIPES E   ON P.NOME = E.NOME ")
				sbSQL.Append("WHERE    P.COD_DECISAO = @CodDecisao ")
				sbSQL.Append("AND      E.COD_EQUIPE = @CodEquipe ")

				sbSQL.Append("ORDER BY 2 ")

				Cmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
				Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If


				_dr = Cmd.ExecuteReader()


				tv.Nodes.Clear()
				Dim tn As New TreeNode(ML.Valor("WEquipamentos"))
				tv.Nodes.Add(tn)

				Dim tnf As TreeNode

				While _dr.Read 
					tnf = New TreeNode(_dr(1))
					' The node's Name holds COD_EQ_EQ as text, so code working with the tree can
					' recover the equipment code from a node.
					tnf.Name = _dr(0) 
					tn.Nodes.Add(tnf)

				End While


				_dr.Close()

				_dr = Nothing

			End Using

		Catch ex As Exception
			
			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSPlural")), ex)
		
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

	End Sub

	''' <summary>
	''' Fills tv with the equipment that has no INFO row for the decision yet: equipment of the
	''' given team, equipment with no team, and equipment not marked fixed. Rows without a team go
	''' under a no-team root. Each team gets its own top-level node whose Tag is the team code.
	''' </summary>
	Public Shared Sub CarregaTreeFora(ByVal tv As TreeView, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, _
					Optional ByVal Trans As SqlTransaction = Nothing)

		Dim _oConn As SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim _Excp As ApplicationException = Nothing
		Dim _dr As SqlDataReader = Nothing

		Dim tnf As TreeNode
		Dim tne As TreeNode = Nothing
		Dim tn As TreeNode
		' The team name of the last team node created, compared with each row to decide when a new
		' team node is needed.
		Dim xEquipe As String = String.Empty

		If Trans Is Nothing Then

			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException( _
				   String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular")), ex)
			End Try
		Else
			_oConn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand

				sbSQL = New StringBuilder

				sbSQL.Append("SELECT	")
				'...Carrega Equipamentos que não estão na tabela Info..
				'...Equipamentos Fixos da Equipe que não estão na tabela Info...
				'...Equipamentos Não vinculados a nenhuma equipe que não estejam na tabela de Info...

				sbSQL.Append(" E.COD_EQ_EQ, E.NOME, E.COD_EQUIPE, EQ.NOME ")
				sbSQL.Append("FROM EQUIPAMENTOS_EQUIPES E ")
				sbSQL.Append(" LEFT OUTER JOIN EQUIPES EQ  ON E.COD_EQUIPE = EQ.COD_EQUIPE ")
				' The parentheses keep the OR alternatives together, so the NOT IN condition
				' applies to all of them.
				sbSQL.Append("WHERE    ( E.COD_EQUIPE = @CodEquipe ")
				sbSQL.Append("OR       E.COD_EQUIPE IS NULL ")
				sbSQL.Append("OR       E.FIXO IS NULL ")
				sbSQL.Append("OR       E.FIXO = 0 ) ")
				' NULL names are left out of the subquery: a single NULL would make NOT IN yield no rows.
				sbSQL.Append("AND      E.NOME NOT IN ( ")
				sbSQL.Append("         SELECT  I.NOME ")
				sbSQL.Append("         FROM    INFO_EQUIPES_EQUIPAMENTOS I ")
				sbSQL.Append("         WHERE   I.COD_DECISAO = @CodDecisao AND I.NOME IS NOT NULL ) ")
				' Sorting by team name and then equipment name keeps each team's rows together,
				' which the grouping below relies on. SQL Server sorts NULL team names first.
				sbSQL.Append("ORDER BY 4,2 ")

				Cmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
				Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)

				Cmd.CommandText = sbSQL.ToString
				Cmd.Connection = _oConn

				'Define a transação
				If Not Trans Is Nothing Then
					Cmd.Transaction = Trans
				End If


				_dr = Cmd.ExecuteReader()


				tv.Nodes.Clear()
				tn = New TreeNode(ML.Valor("WSemEquipe"))
				tv.Nodes.Add(tn)
				 

				While _dr.Read
					tnf = New TreeNode(_dr(1))
					tnf.Name = _dr(0)

					' A NULL COD_EQUIPE means the equipment has no team, so it goes under the
					' no-team root.
					If _dr(2) Is DBNull.Value Then
						tn.Nodes.Add(tnf) 
					Else 
						' A new team node is started whenever the team name changes from the
						' previous row. Because of the sort, each team's rows arrive together. Two
						' teams with the same name share the first node.
						If xEquipe <> _dr(3) Then
							tne = New TreeNode(String.Format("{0} {1}", ML.Valor("WEquipe"), _dr(3)))
							tne.Tag = CInt(_dr(2))
							tv.Nodes.Add(tne)
							xEquipe = _dr(3)
						End If
						tne.Nodes.Add(tnf)

					End If

				End While


				_dr.Close()

				_dr = Nothing

			End Using

		Catch ex As Exception

			DBControl.FechaDataReader(_dr)
			_Excp = New ApplicationException( _
				  String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSPlural")), ex)

		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(_oConn)
		End If

		If Not _Excp Is Nothing Then
			Throw _Excp
		End If

	End Sub

End Class
