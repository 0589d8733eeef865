' Reads and writes rows of the MATERIAIS table for BOMaterial objects, and fills lists and data
' tables from the same table. Each public method either borrows the connection of a transaction
' passed in as Trans or takes its own from DBControl; only in the second case does it release that
' connection, and Salva and Remove then also begin and end their own transaction. The query
' methods share SqlSelect for the column list, MontaFiltros for the optional WHERE conditions and
' CarregaDR for copying a row into an object. Errors are wrapped in ApplicationException, and a
' connection the method took is released before the error propagates.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia

Public Class DBMaterial
	Friend BOMaterial As Object
	''' <summary>
	''' Loads the material with the given code into obj and returns True. When no row matches, obj
	''' is left unchanged and the result is False. Without Trans the connection comes from
	''' obj.CurrentDB.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOMaterial, ByVal CodMaterial As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oDRCont As SqlDataReader = Nothing
		Dim oConn As SqlConnection = Nothing
		Dim bExiste As Boolean = False
		Dim exApp As ApplicationException = Nothing
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection (obj.CurrentDB) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			' Trans is typed Object and used late bound. Its connection belongs to the caller, so
			' it is not released below.
			oConn = Trans.Connection
		End If
		Try
			Dim sb As New StringBuilder
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_MATERIAL = @COD_MATERIAL ")
			
			Using oCmd As New SqlCommand(sb.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_MATERIAL", CodMaterial)
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDRCont = oCmd.ExecuteReader
				' The match is by equality on COD_MATERIAL, and only the first row is read.
				If (oDRCont.Read) Then
					bExiste = True
					CarregaDR(oDRCont, obj)
				End If
				oDRCont.Close ()
			End Using
		Catch ex As Exception
			' Closes any reader left open by the failure. The error is kept in exApp rather than
			' thrown, so the connection is released first.
			DBControl.FechaDataReader(oDRCont)
			exApp = New ApplicationException("Erro durante a carga do Material. ", ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
		carrega = bExiste
	End Function
	''' <summary>
	''' Works like Carrega but matches DESCRICAO exactly. When several rows share a description,
	''' only the first one returned is loaded, and no ORDER BY fixes which one that is.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOMaterial, ByVal Descricao As String, Optional ByVal Trans As Object = Nothing)
		Dim oDRCont As SqlDataReader = Nothing
		Dim oConn As SqlConnection = Nothing
		Dim bExiste As Boolean = False
		Dim exApp As ApplicationException = Nothing
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection (obj.CurrentDB) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  DESCRICAO = @DESCRICAO ")
				
				oCmd.Parameters.AddWithValue("@DESCRICAO", Descricao)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDRCont = oCmd.ExecuteReader
				If (oDRCont.Read) Then
					bExiste = True
					CarregaDR(oDRCont, obj)
				End If
				oDRCont.Close ()
				oDRCont = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDRCont)
			exApp = New ApplicationException("Erro durante a carga do Material. ", ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
		carregaAK1 = bExiste
	End Function
	''' <summary>
	''' Fills oList with one ListItem per matching material and leaves out codes whose values appear
	''' in oExceptionList. When it opens its own connection, it queries DataWarehouse.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterial, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		Dim oDRCont As SqlDataReader = Nothing
		Dim oConn As SqlConnection = Nothing
		Dim bWhere As Boolean = False
		Dim exApp As ApplicationException = Nothing
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection (eDatabases.DataWarehouse) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append("SELECT	")
				' An nMaxReg of zero or less means no row limit; 50 gives "SELECT TOP 50
				' COD_MATERIAL, DESCRICAO ...".
				If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				sb.Append("COD_MATERIAL, DESCRICAO ")
				' The alias P must stay, because MontaFiltros writes its conditions as
				' P.COD_MATERIAL and P.DESCRICAO.
				sb.Append("FROM	MATERIAIS AS P ")
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				' MontaFiltros has already run, so bWhere tells whether the exclusion opens the
				' WHERE clause or joins it with AND.
				If Not (oExceptionList Is Nothing) Then
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
						sb.Append(" COD_MATERIAL NOT IN ( ")
						Dim s1 As New StringBuilder
						Dim nExc As Integer = 0
						' Each excluded item becomes its own parameter. Three items build "NOT IN
						' ( @EXC0,@EXC1,@EXC2 )", with their Value strings bound in that order.
						For Each lt As ListItem In oExceptionList.Items
							If s1.Length > 0 Then
								s1.Append(",")
							End If
							s1.Append("@EXC" & nExc.ToString)
							oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, lt.Value)
							nExc += 1
						Next
						sb.Append(s1.ToString)
						sb.Append(" ) ")
					End If
				End If
				' Sorts by the second selected column, DESCRICAO.
				sb.Append("ORDER BY 2 ")
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDRCont = oCmd.ExecuteReader
				' The list is cleared only after the query has run, so a query that fails leaves
				' the old items in place.
				oList.Items.Clear()
				Do While (oDRCont.Read)
					' Column 1 (DESCRICAO) becomes the item text and column 0 (COD_MATERIAL) its
					' value.
					oList.Items.Add(New ListItem(oDRCont(1), oDRCont(0)))
				Loop
				oDRCont.Close ()
				oDRCont = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDRCont)
			exApp = New ApplicationException("Erro durante a carga do Material. ", ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
	End Sub
	''' <summary>
	''' Returns each material matching Filtro as a new BOMaterial, or an empty array when none
	''' match. Unless Trans is given, it uses a DataWarehouse connection.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterial, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOMaterial()
		Dim oDRCont As SqlDataReader = Nothing
		Dim oConn As SqlConnection = Nothing
		Dim bWhere As Boolean = False
		Dim exApp As ApplicationException = Nothing
		Dim al As New ArrayList
		Dim obj As BOMaterial
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection (eDatabases.DataWarehouse) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Replace changes each "SELECT" in the text. SqlSelect holds only the leading
					' one, so nMaxReg = 50 yields "SELECT TOP 50 COD_MATERIAL ...".
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDRCont = oCmd.ExecuteReader
				
				Do While (oDRCont.Read)
					obj = New BOMaterial
					CarregaDR(oDRCont, obj)
					al.Add(obj)
				Loop
				oDRCont.Close ()
				oDRCont = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDRCont)
			exApp = New ApplicationException("Erro durante a carga do array de Material. ", ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
		' ToArray with the element type gives a typed BOMaterial() rather than Object().
		CarregaArray = CType(al.ToArray(GetType(BOMaterial)), BOMaterial())
	End Function
	''' <summary>
	''' Runs the same query as CarregaArray, but the rows go into a DataTable with columns
	''' COD_MATERIAL, DESCRICAO and TSTAMP instead of objects.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterial, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Dim oConn As SqlConnection = Nothing
		Dim exApp As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection (eDatabases.DataWarehouse) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlCommand
				Dim sb As New StringBuilder
				sb.Append(SqlSelect)
				If nMaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oConn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim oDa As New SqlDataAdapter(oCmd)
				' Fill executes the command and builds the columns from the result set. No reader
				' is kept, so the catch has none to close.
				oDa.Fill(dt)
				oDa.Dispose()
			End Using
		Catch ex As Exception
			exApp = New ApplicationException("Erro durante a carga do data table de Material. ", ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
		carregaDT = dt
	End Function
	''' <summary>
	''' For each filter field that is set, appends a condition and binds its parameter on oCmd; a
	''' Nothing Filtro adds nothing. bWhere is shared with the caller, so the first condition opens
	''' WHERE and the later ones use AND.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterial, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not (Filtro Is Nothing) Then
			If Filtro.CodMaterial.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL = @CodMaterial ")
				oCmd.Parameters.AddWithValue("@CodMaterial", Filtro.CodMaterial.Value)
			End If
			' With CodMaterialI = 10 and CodMaterialF = 20, the text becomes " WHERE
			' P.COD_MATERIAL >= @CodMaterialI AND P.COD_MATERIAL <= @CodMaterialF", an inclusive
			' range.
			If Filtro.CodMaterialI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL >= @CodMaterialI ")
				oCmd.Parameters.AddWithValue("@CodMaterialI", Filtro.CodMaterialI.Value)
			End If
			If Filtro.CodMaterialF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL <= @CodMaterialF ")
				oCmd.Parameters.AddWithValue("@CodMaterialF", Filtro.CodMaterialF.Value)
			End If
			' Descricao reaches LIKE unchanged, so any % wildcard must already be in the value.
			' Without one, the test behaves like equality.
			If Filtro.Descricao <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DESCRICAO LIKE @Descricao ")
				oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
			End If
		End If
	End Sub
	''' <summary>
	''' Builds the shared column list and FROM clause with no WHERE, and callers append their own
	''' conditions after it.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_MATERIAL ")
		sb.Append("	,DESCRICAO ")
		' The row version is returned as INT so it fits the Integer? _Tstamp. Salva casts the
		' column to INT the same way for the concurrency check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	MATERIAIS P ")
		sqlSelect = sb.ToString()
	End Function
	''' <summary>
	''' Columns are read by name, so their order does not matter, but all three must be in the
	''' result. That is why the two-column query in CarregaListaAK1Excecao builds ListItems itself.
	''' A NULL DESCRICAO becomes String.Empty, and a NULL code or TSTAMP becomes Nothing.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterial)
		If oDR("COD_MATERIAL") IsNot DBNull.Value Then
			obj._CodMaterial = CType(oDR("COD_MATERIAL"), Integer?)
		Else
			obj._CodMaterial = Nothing
		End If
		If oDR("DESCRICAO") IsNot DBNull.Value Then
			obj._Descricao = CType(oDR("DESCRICAO"), String)
		Else
			obj._Descricao = String.Empty
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	''' <summary>
	''' Inserts obj when it has no code and updates it otherwise, then refreshes _CodMaterial and
	''' _Tstamp from the table. Without Trans it begins, commits or rolls back its own transaction;
	''' with Trans it does none of these and leaves them to the caller.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOMaterial, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim InTrans As Boolean
		Dim exApp As ApplicationException = Nothing
		If Trans Is Nothing Then
			InTrans = False
			Try
				oConn = DBControl.GetDBConnection (obj.CurrentDB) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			InTrans = True
			oConn = Trans.Connection
		End If
		Try
			' From here every statement runs in one transaction, so the write, the identity read
			' and the TSTAMP read are committed together.
			If Not InTrans Then Trans = oConn.BeginTransaction
			Dim bIsInsert As Boolean
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				Dim sb As New StringBuilder
				With oCmd
					If Not obj._CodMaterial.HasValue Then
						bIsInsert = True
						sb.Append("INSERT INTO MATERIAIS( ")
						sb.Append("	DESCRICAO ")
						sb.Append(") VALUES ( ")
						sb.Append("	@DESCRICAO ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE MATERIAIS SET ")
						sb.Append("	DESCRICAO = @DESCRICAO ")
						sb.Append("WHERE	COD_MATERIAL = @COD_MATERIAL ")
						.Parameters.AddWithValue("@COD_MATERIAL", obj._CodMaterial.Value)
						' The update only matches while the stored row version still equals
						' the TSTAMP read at load time, the column cast to INT the same way for
						' the comparison. A change by someone else since the load leaves zero
						' rows affected.
						sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' An empty description is written as NULL, typed VarChar, rather than as an
					' empty string.
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If

					.CommandText = sb.ToString
					' Zero rows affected is reported as a change by another user. This covers an
					' update whose TSTAMP no longer matches, and also a code with no row. Exit Try
					' skips the remaining statements, Finally releases the connection, and exApp
					' is thrown at the end. A transaction owned by the caller is not rolled back
					' here.
					If .ExecuteNonQuery = 0 Then
						exApp = New ApplicationException("Este Material foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not InTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				If bIsInsert Then
					oCmd.Parameters.Clear()
					' @@IDENTITY returns the last identity value generated on this connection, and
					' that value becomes the new code.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodMaterial = CType(oCmd.ExecuteScalar(), Integer)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS WHERE COD_MATERIAL = @COD_MATERIAL"
				oCmd.Parameters.AddWithValue("@COD_MATERIAL", obj._CodMaterial.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using
			If Not InTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As System.Data.SqlClient.SqlException
			' Both duplicate-key error numbers lead to the one message about a repeated DESCRICAO.
			If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
				exApp = New ApplicationException("Este material já está cadastrado no sistema. Não pode haver repetição entre DESCRICAO  ", ex)
			Else
				exApp = New ApplicationException("Erro durante a gravação do material. ", ex)
			End If
			If Not InTrans AndAlso Trans IsNot Nothing Then
				' Rollback is skipped when the transaction no longer has a connection, because it
				' has then already ended.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exApp
		Catch ex As Exception
			exApp = New ApplicationException("Erro durante a gravação do material. ", ex)
			If Not InTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw exApp
		Finally
			' Runs on every way out, including Exit Try and the rethrows, and releases only a
			' connection this method took.
			If Not InTrans Then
				DBControl.ReleaseDBConnection (oConn) 
			End If
		End Try
		If Not (exApp Is Nothing) Then Throw exApp
	End Sub
	''' <summary>
	''' Deletes the row with obj's code. obj must have a code, since _CodMaterial.Value throws
	''' otherwise and that error is wrapped like any other. A code with no row deletes nothing and
	''' raises no error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOMaterial, Optional ByVal Trans As Object = Nothing)
		Dim oConn As SqlConnection = Nothing
		Dim InTrans As Boolean
		Dim exApp As ApplicationException = Nothing
		If Trans Is Nothing Then
			InTrans = False
			Try
				oConn = DBControl.GetDBConnection (obj.CurrentDB) 
			Catch ex As Exception
				Throw New ApplicationException("Material: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			InTrans = True
			oConn = Trans.Connection
		End If
		Try
			If Not InTrans Then Trans = oConn.BeginTransaction
			Using oCmd As New SqlCommand
				oCmd.Connection = oConn
				oCmd.Transaction = Trans
				With oCmd
					Dim sb As New StringBuilder
					sb.Append("DELETE FROM MATERIAIS ")
					sb.Append("WHERE	COD_MATERIAL = @COD_MATERIAL ")
					.Parameters.AddWithValue("@COD_MATERIAL", obj._CodMaterial.Value)

					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not InTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' The SQL_POSSUI_DEPENDENCIAS error number gets a message saying other objects depend
			' on this material. Unlike Salva, neither catch throws; the error is thrown after the
			' connection is released.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				exApp = New ApplicationException("Este material não pode ser removido porque outros objetos dependem dele.", ex)
			Else
				exApp = New ApplicationException("Erro durante a remoção do material. ", ex)
			End If
			If Not InTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			exApp = New ApplicationException("Erro durante a remoção do material. ", ex)
			If Not InTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		If Not InTrans Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
	End Sub
End Class
