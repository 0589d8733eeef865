' Reads and writes the SOLICITANTES_TIPOS_CLIENTES link table. Each row pairs a requester code
' with a client type code under its own key, COD_STC. Single-row loads build on SqlSelect and fill
' a BOSolicitantesTiposClientes through CarregaDR. List loads fill any object that exposes Items
' with name/code entries, narrowed by MontaFiltros, while Salva and Remove write one row. The two
' SalvaLista methods read the current links and apply the differences inside one transaction,
' passing it to the list loader and to BOSolicitantesTiposClientes calls. The loaders, Salva and
' Remove borrow a given transaction's connection and leave it open; otherwise they open and
' release their own.
Imports System.Text
Imports SyleNia
Imports System.Data.SqlClient
Imports TeldeRex
Imports System.Windows.Forms

Public Class DBSolicitantesTiposClientes
	''' <summary>
	''' Returns True only when a row with that COD_STC exists. In that case obj is filled by
	''' CarregaDR; otherwise obj is left unchanged. A query error is held in e2 and thrown only
	''' after an owned connection has been released.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOSolicitantesTiposClientes, CodSolicitanteTipoCl As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oCn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim Carregou As Boolean = False
		' With no transaction, the method opens a connection for obj.CurrentDB and owns it. With
		' one, it runs on the transaction's connection and must leave that connection open for the
		' caller.
		If Trans Is Nothing Then
			Try
				oCn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			sb = New StringBuilder
			sb.Append(SqlSelect)
			' SqlSelect ends with a space, so this clause can be appended directly after its FROM.
			sb.Append("WHERE  COD_STC = @COD_SOLICITANTE_TIPO_CL ")
			Using oCmd As New SqlCommand(sb.ToString, oCn)
				oCmd.Parameters.AddWithValue("@COD_SOLICITANTE_TIPO_CL", CodSolicitanteTipoCl)
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					Carregou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch e As Exception
			' The reader may still be open if ExecuteReader or Read failed midway, so it is handed
			' to FechaDataReader before the error is wrapped.
			FechaDataReader(oDR)
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSOLICITANTESSingular")), e)
		End Try

		If Trans Is Nothing Then
			ReleaseDBConnection(oCn)
		End If

		If Not e2 Is Nothing Then
			Throw e2
		End If
		Return Carregou
	End Function

	''' <summary>
	''' Looks up a link by requester plus client type and returns True when a row matched, filling
	''' obj through CarregaDR. It yields the COD_STC that Remove needs when only the two codes are
	''' known.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOSolicitantesTiposClientes, ByVal CodSolicitante As Nullable(Of System.Int32), ByVal CodTipoCL As Nullable(Of System.Int32), Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim Carregou As Boolean = False
		If Trans Is Nothing Then
			Try
				oCn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOS_PERFISSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			oCmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append(SqlSelect)
				sb.Append("WHERE  COD_SOLICITANTE = @COD_SOLICITANTE ")
				oCmd.Parameters.AddWithValue("@COD_SOLICITANTE", CodSolicitante)
				sb.Append("AND  COD_TIPO_CL = @COD_TIPO_CL ")
				' CodTipoCL.Value is read here, so a null client type throws before the query
				' runs, and that error is wrapped as a load error.
				oCmd.Parameters.AddWithValue("@COD_TIPO_CL", CodTipoCL.Value)
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If

				oDR = oCmd.ExecuteReader()
				If oDR.Read() Then
					Carregou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
				oDR = Nothing

			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch e As Exception
			FechaDataReader(oDR)
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDIREITOS_PERFISSingular")), e)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oCn)
		End If
		If Not e2 Is Nothing Then
			Throw e2
		End If
		Return (Carregou)
	End Function
	''' <summary>
	''' Fills oList with the requesters matching the filter, leaving out any whose code appears in
	''' oExceptionList, sorted by name. Both list arguments are late bound and need an Items
	''' collection. The items of oExceptionList are read as ListItem and their Value is the excluded
	''' code.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSolicitantesTiposClientes, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oCn = GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			oCmd = New SqlCommand
			Try
				sb = New StringBuilder
				' DISTINCT lists once a requester whose several links match the filters.
				sb.Append("SELECT DISTINCT")
				sb.Append(vbTab)
				' A positive nMaxReg caps the rows with TOP; zero or a negative value returns
				' every row.
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sb.Append("P.COD_SOLICITANTE, P.NOME ")
				sb.Append("FROM	SOLICITANTES AS P ")
				' The filters name the link table; the left join keeps requesters without links.
				sb.Append("LEFT JOIN SOLICITANTES_TIPOS_CLIENTES ON SOLICITANTES_TIPOS_CLIENTES.COD_SOLICITANTE = P.COD_SOLICITANTE ")
				' MontaFiltros may already have opened the WHERE clause. bWhere tells the
				' exclusion block below whether to start the clause or join with AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(" P.COD_SOLICITANTE NOT IN ( ")
					Dim sExceptions As StringBuilder
					sExceptions = New StringBuilder
					Dim nExc As Integer = 0
					' Each excluded code gets its own numbered parameter. With values 5 and 9, the
					' clause reads NOT IN ( @EXC0,@EXC1 ) and no value enters the SQL text.
					For Each oItem As ListItem In oExceptionList.Items
						If sExceptions.Length > 0 Then
							sExceptions.Append(",")
						End If
						sExceptions.Append("@EXC" & nExc.ToString)
						oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, oItem.Value)
						nExc += 1
					Next
					sb.Append(sExceptions.ToString)
					sb.Append(" ) ")
				End If
				' ORDER BY 2 sorts by P.NOME, the second selected column.
				sb.Append("ORDER BY 2 ")
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then
					oCmd.Transaction = Trans
				End If
				oDR = oCmd.ExecuteReader()
				' The list is cleared only after the query has run, so a failing query leaves the
				' previous items in place.
				oList.Items.Clear()
				While oDR.Read
					' Column 1 (the name) becomes the item text and column 0 (the code) its value.
					' The SalvaLista methods later parse that value as an Integer.
					oList.Items.Add(New ListItem(CType(oDR.Item(1), String), CType(oDR.Item(0), String)))
				End While
				oDR.Close()
				oDR = Nothing

			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch e As Exception
			FechaDataReader(oDR)
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSOLICITANTESPlural")), e)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oCn)
		End If
		If Not e2 Is Nothing Then
			Throw e2
		End If

	End Sub

	''' <summary>
	''' Lists client types as name/code items; with Dentro True, the link table is inner-joined in.
	''' With no Filtro, rows are limited to CodSolicitante and sorted by name. A Filtro replaces
	''' that condition with MontaFiltros' criteria and adds no ORDER BY.
	''' </summary>
	Public Shared Sub CarregaListaFKCodTipoClientes(ByVal oList As Object, ByVal CodSolicitante As Nullable(Of System.Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroSolicitantesTiposClientes, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oCn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOS_PERFISSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			oCmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append("select	")
				If nMaxReg > 0 Then
					sb.AppendFormat("top {0} ", nMaxReg.ToString)
				End If
				sb.Append("tipos_clientes.cod_tipo_cl ")
				sb.Append(",tipos_clientes.nome ")
				sb.Append("from	tipos_clientes  ")
				If Dentro Then
					sb.Append(" inner join solicitantes_tipos_clientes  ")
					sb.Append(" on tipos_clientes.cod_tipo_cl = solicitantes_tipos_clientes.cod_tipo_cl ")
				End If
				If Not Filtro Is Nothing Then
					MontaFiltros(Filtro, sb, oCmd, bWhere)
				Else
					' SalvaListaCodTipoCliente calls this branch with Dentro True to read the
					' types already stored for one requester.
					sb.Append(" where ")
					bWhere = True
					sb.Append("	solicitantes_tipos_clientes.cod_solicitante = @cod_solicitante ")
					oCmd.Parameters.AddWithValue("@cod_solicitante", CodSolicitante)
					sb.Append("order by 2 ")
				End If
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				oDR = oCmd.ExecuteReader()
				oList.Items.Clear()
				While oDR.Read
					oList.Items.Add(New ListItem(CType(oDR.Item(1), String), CType(oDR.Item(0), String)))
				End While
				oDR.Close()
				oDR = Nothing

			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch e As Exception
			FechaDataReader(oDR)
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDIREITOS_PERFISPlural")), e)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oCn)
		End If
		If Not e2 Is Nothing Then
			Throw e2
		End If
	End Sub
	''' <summary>
	''' Makes the stored client types of one requester equal the codes in oList. Codes that are
	''' stored but absent from oList are deleted, and codes in oList that are not stored are
	''' inserted, all inside one transaction owned here.
	''' </summary>
	Public Shared Sub SalvaListaCodTipoCliente(ByVal oList As Object, ByVal CodSolicitante As System.Nullable(Of System.Int32))
		Dim oCn As SqlConnection = Nothing
		Dim e2 As ApplicationException = Nothing
		Dim oList2 As New ListBox
		Dim oTrans As SqlTransaction = Nothing
		Dim ainList2 As ArrayList
		Dim oTmp As ListItem
		Try
			oCn = GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOS_PERFISSingular")), ex)
		End Try

		Try
			oTrans = oCn.BeginTransaction

			' The current types are read on the same transaction, so the comparison and the writes
			' see one state. oList2 only holds the returned items.
			CarregaListaFKCodTipoClientes(oList2, CodSolicitante, True, Nothing, 0, oTrans)
			ainList2 = New ArrayList
			For Each oTmp In oList2.Items
				ainList2.Add(CType(oTmp.Value, Integer))
			Next
			ainList2.Sort()
			Dim inList2() As Integer = ainList2.ToArray(GetType(Integer))
			ainList2 = New ArrayList
			For Each oTmp In oList.Items
				ainList2.Add(CType(oTmp.Value, Integer))
			Next
			ainList2.Sort()
			Dim inList() As Integer = ainList2.ToArray(GetType(Integer))

			Dim BDints As New List(Of Integer)
			Dim UIints As New List(Of Integer)
			BDints.AddRange(inList2)
			UIints.AddRange(inList)
			' Two set differences decide the work. With stored {2,4,7} and UI {4,5}, BDints
			' becomes {2,7} to remove and UIints becomes {5} to add, and 4 is left alone.
			' RemoveAll does not depend on the earlier sorts.
			BDints.RemoveAll(Function(r) inList.ToList().Contains(r))
			UIints.RemoveAll(Function(a) inList2.ToList().Contains(a))

			For Each item As Integer In BDints
				Dim obj As New BOSolicitantesTiposClientes
				' The row is first looked up by requester and type to get its key, and only a
				' found row is removed. A link that is already gone is skipped.
				If obj.CarregaAK1(CodSolicitante, item, oTrans) Then
					obj.Remove(oTrans)
				End If
			Next
			For Each item As Integer In UIints
				Dim obj As New BOSolicitantesTiposClientes
				obj.CodTipoCl = item
				obj.CodSolicitante = CodSolicitante
				' The new object carries only the two codes and has no COD_STC, and oTrans is
				' passed so the write joins this transaction.
				obj.Salva(oTrans)
			Next
			' The commit happens once, after every delete and insert, so any failure before it
			' rolls all of them back.
			oTrans.Commit()

		Catch ex As Exception
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabDIREITOS_PERFISPlural")), ex)
			If Not oTrans Is Nothing Then
				' A transaction already completed or rolled back by the server has no Connection,
				' and calling Rollback on it would throw and hide the original error.
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Finally
			' The connection is released on success and on failure; the wrapped error is thrown
			' afterwards.
			ReleaseDBConnection(oCn)
		End Try

		If Not e2 Is Nothing Then

			Throw e2

		End If

	End Sub

	''' <summary>
	''' Lists requesters as name/code items; with Dentro True, the link table is inner-joined in.
	''' With no Filtro, rows are limited to CodTipoCliente and sorted by name; a Filtro uses
	''' MontaFiltros' criteria and adds no ORDER BY.
	''' </summary>
	Public Shared Sub CarregaListaFKCodSolicitantes(ByVal oList As Object, ByVal CodTipoCliente As Nullable(Of System.Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroSolicitantesTiposClientes, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		If Trans Is Nothing Then
			Try
				oCn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOS_PERFISSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			oCmd = New SqlCommand
			Try
				sb = New StringBuilder
				sb.Append("SELECT	")
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sb.Append("SOLICITANTES.COD_SOLICITANTE ")
				sb.Append(",SOLICITANTES.NOME ")
				sb.Append("FROM	SOLICITANTES  ")
				If Dentro Then
					sb.Append(" INNER JOIN SOLICITANTES_TIPOS_CLIENTES  on SOLICITANTES.COD_SOLICITANTE = SOLICITANTES_TIPOS_CLIENTES.COD_SOLICITANTE ")
				End If
				If Not Filtro Is Nothing Then
					MontaFiltros(Filtro, sb, oCmd, bWhere)
				Else
					sb.Append(" WHERE ")
					bWhere = True
					sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_TIPO_CL = @COD_TIPO_CL ")
					oCmd.Parameters.AddWithValue("@COD_TIPO_CL", CodTipoCliente)
					sb.Append("ORDER BY 2 ")
				End If
				oCmd.CommandText = sb.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				oDR = oCmd.ExecuteReader()
				oList.Items.Clear()
				While oDR.Read
					oList.Items.Add(New ListItem(CType(oDR.Item(1), String), CType(oDR.Item(0), String)))
				End While
				oDR.Close()
				oDR = Nothing

			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
		Catch e As Exception
			FechaDataReader(oDR)
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDIREITOS_PERFISPlural")), e)
		End Try
		If Trans Is Nothing Then
			ReleaseDBConnection(oCn)
		End If
		If Not e2 Is Nothing Then
			Throw e2
		End If
	End Sub
	''' <summary>
	''' Makes the requesters linked to one client type equal the codes in oList, deleting and
	''' inserting inside one owned transaction. Instead of set differences, it walks both code lists
	''' together after sorting them ascending.
	''' </summary>
	Public Shared Sub SalvaListaCodSolicitante(ByVal oList As Object, ByVal CodTipoCliente As System.Nullable(Of System.Int32))
		Dim oCn As SqlConnection = Nothing
		Dim e2 As ApplicationException = Nothing
		Dim oList2 As New ListBox
		Dim oTrans As SqlTransaction = Nothing
		Dim ainList2 As ArrayList
		Dim oTmp As ListItem
		Dim inList2() As Integer
		Dim inList() As Integer
		Dim l1 As Integer = 0
		Dim l2 As Integer = 0
		Dim bNow As Boolean = False
		Dim obj As BOSolicitantesTiposClientes
		Try
			oCn = GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOS_PERFISSingular")), ex)
		End Try

		Try
			oTrans = oCn.BeginTransaction

			CarregaListaFKCodSolicitantes(oList2, CodTipoCliente, True, Nothing, 0, oTrans)
			ainList2 = New ArrayList
			For Each oTmp In oList2.Items
				ainList2.Add(CType(oTmp.Value, Integer))
			Next
			ainList2.Sort()
			inList2 = ainList2.ToArray(GetType(Integer))
			ainList2 = New ArrayList
			For Each oTmp In oList.Items
				ainList2.Add(CType(oTmp.Value, Integer))
			Next
			ainList2.Sort()
			inList = ainList2.ToArray(GetType(Integer))
			' l1 walks the UI codes and l2 the stored codes, and l2 never moves back, so both
			' arrays must be sorted. Example, UI {3,8} and stored {1,3,9}: 1 is below 3 and
			' removed, and 3 matches. Then 9 is above 8, which stops the inner loop, so 8 is
			' inserted; the tail loop removes 9.
			While l1 < inList.Length
				bNow = False
				While Not bNow And l2 < inList2.Length
					If inList(l1) < inList2(l2) Then
						' Exit While skips the l2 increment, so the larger stored code is compared
						' again against the next UI code.
						Exit While
					ElseIf inList(l1) = inList2(l2) Then
						bNow = True
					Else
						' A stored code smaller than the current UI code cannot appear later in
						' the sorted UI list, so its link row is deleted.
						obj = New BOSolicitantesTiposClientes
						If obj.CarregaAK1(inList2(l2), CodTipoCliente, oTrans) Then
							obj.Remove(oTrans)
						End If
					End If
					l2 += 1
				End While
				' No stored code matched this UI code, so a new link row is inserted. A code
				' repeated in oList matches a stored row only once, so the repeat also reaches
				' this insert.
				If Not bNow Then
					obj = New BOSolicitantesTiposClientes
					obj.CodSolicitante = inList(l1)
					obj.CodTipoCl = CodTipoCliente
					obj.Salva(oTrans)
				End If
				l1 += 1
			End While
			' Stored codes left after the UI list runs out are larger than every UI code, and each
			' of them is deleted.
			While l2 < inList2.Length
				obj = New BOSolicitantesTiposClientes
				If obj.CarregaAK1(inList2(l2), CodTipoCliente, oTrans) Then
					obj.Remove(oTrans)
				End If
				l2 += 1
			End While
			oTrans.Commit()

		Catch ex As Exception
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabDIREITOS_PERFISPlural")), ex)
			If Not oTrans Is Nothing Then
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Finally
			ReleaseDBConnection(oCn)
		End Try

		If Not e2 Is Nothing Then

			Throw e2

		End If

	End Sub

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSolicitantesTiposClientes, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		' A Nothing filter appends nothing and leaves bWhere as it was.
		If Not Filtro Is Nothing Then
			If Filtro.CodTS.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_STC = @CodTS ")
				oCmd.Parameters.AddWithValue("@CodTS", Filtro.CodTS.Value)
			End If
			If Filtro.CodTSI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_STC >= @CodTSI ")
				oCmd.Parameters.AddWithValue("@CodTSI", Filtro.CodTSI.Value)
			End If
			If Filtro.CodTSF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_STC <= @CodTSF ")
				oCmd.Parameters.AddWithValue("@CodTSF", Filtro.CodTSF.Value)
			End If
			If Filtro.CodSolicitante.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_SOLICITANTE = @CodSolicitante ")
				oCmd.Parameters.AddWithValue("@CodSolicitante", Filtro.CodSolicitante.Value)
			End If
			If Filtro.CodSolicitanteI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_SOLICITANTE >= @CodSolicitanteI ")
				oCmd.Parameters.AddWithValue("@CodSolicitanteI", Filtro.CodSolicitanteI.Value)
			End If
			If Filtro.CodSolicitanteF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_SOLICITANTE <= @CodSolicitanteF ")
				oCmd.Parameters.AddWithValue("@CodSolicitanteF", Filtro.CodSolicitanteF.Value)
			End If
			If Filtro.codTipoCL.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_TIPO_CL = @COD_TIPO_CL ")
				' The list loaders bind @COD_TIPO_CL themselves only when no filter is passed, so
				' this name never appears twice on one command.
				oCmd.Parameters.AddWithValue("@COD_TIPO_CL", Filtro.codTipoCL.Value)
			End If
			If Filtro.codTipoCLI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_TIPO_CL >= @COD_TIPO_CLI ")
				oCmd.Parameters.AddWithValue("@COD_TIPO_CLI", Filtro.codTipoCLI.Value)
			End If
			If Filtro.codTipoCLF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	SOLICITANTES_TIPOS_CLIENTES.COD_TIPO_CL <= @COD_TIPO_CLF ")
				oCmd.Parameters.AddWithValue("@COD_TIPO_CLF", Filtro.codTipoCLF.Value)
			End If
		End If
	End Sub
	''' <summary>
	''' Builds the base SELECT of the three link columns without a WHERE. The trailing space lets
	''' callers append their clause directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As StringBuilder = New StringBuilder

		sb.Append("SELECT cod_stc ")
		sb.Append("	,cod_solicitante ")
		sb.Append(", cod_tipo_cl ")
		sb.Append("FROM	solicitantes_tipos_clientes ")

		Return sb.ToString()
	End Function
	''' <summary>
	''' Copies one row into obj's backing fields, mapping DBNull to Nothing. Columns are read by
	''' name, so the reader must come from a query selecting COD_STC, COD_TIPO_CL and
	''' COD_SOLICITANTE.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSolicitantesTiposClientes)
		If oDR.Item("COD_STC") Is DBNull.Value Then
			obj._cod_stc = Nothing
		Else
			obj._cod_stc = CType(oDR.Item("COD_STC"), System.Nullable(Of System.Int32))
		End If
		If oDR.Item("COD_TIPO_CL") Is DBNull.Value Then
			obj._CodTipoCl = Nothing
		Else
			obj._CodTipoCl = CType(oDR.Item("COD_TIPO_CL"), System.Nullable(Of System.Int32))
		End If
		If oDR.Item("COD_SOLICITANTE") Is DBNull.Value Then
			obj._CodSolicitante = Nothing
		Else
			obj._CodSolicitante = CType(oDR.Item("COD_SOLICITANTE"), System.Nullable(Of System.Int32))
		End If
	End Sub

	''' <summary>
	''' Inserts the link when obj has no COD_STC and updates that row otherwise. Without Trans, it
	''' opens a connection for obj.CurrentDB and commits its own transaction. With Trans, it only
	''' executes and leaves commit or rollback to the caller. After an insert, the new key is stored
	''' in obj.CodStc.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOSolicitantesTiposClientes, Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim bNew As Boolean
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oCn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oCn = Trans.Connection
		End If
		Try
			If Not bTransExterna Then
				Trans = oCn.BeginTransaction
			End If
			oCmd = New SqlCommand
			Try
				oCmd.Connection = oCn
				oCmd.Transaction = Trans
				' When UtilizarLinkServer is set, SET XACT_ABORT ON makes any run-time error roll
				' back the whole transaction.
				If UtilizarLinkServer Then
					oCmd.CommandText = "SET XACT_ABORT ON"
					oCmd.ExecuteNonQuery()
				End If
				sb = New StringBuilder
				With oCmd
					' No COD_STC value means a new row; the database assigns the key.
					If Not obj._cod_stc.HasValue Then
						bNew = True
						sb.Append("INSERT INTO SOLICITANTES_TIPOS_CLIENTES( ")
						sb.Append("	 COD_SOLICITANTE ")
						sb.Append("	,COD_TIPO_CL ")
						sb.Append(") VALUES ( ")
						sb.Append("	@COD_SOLICITANTE ")
						sb.Append("	,@COD_TIPO_CL ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE SOLICITANTES_TIPOS_CLIENTES SET ")
						sb.Append("	COD_SOLICITANTE = @COD_SOLICITANTE ")
						sb.Append("	,COD_TIPO_CL = @COD_TIPO_CL ")
						sb.Append("WHERE COD_STC = @COD_STC ")
						.Parameters.AddWithValue("@COD_STC", obj._cod_stc.Value)
					End If

					If obj.CodSolicitante.HasValue Then
						.Parameters.AddWithValue("@COD_SOLICITANTE", obj.CodSolicitante.Value)
					Else
						' This first binds the SqlDbType enum value, which the next line replaces
						' with DBNull, so a missing code is written as NULL.
						.Parameters.AddWithValue("@COD_SOLICITANTE", SqlDbType.Int)
						.Parameters("@COD_SOLICITANTE").Value = DBNull.Value
					End If

					If obj.CodTipoCl.HasValue Then
						.Parameters.AddWithValue("@COD_TIPO_CL", obj.CodTipoCl.Value)
					Else
						.Parameters.AddWithValue("@COD_TIPO_CL", SqlDbType.Int)
						.Parameters("@COD_TIPO_CL").Value = DBNull.Value
					End If
					.CommandText = sb.ToString()
					' Zero affected rows means the UPDATE found no row with that COD_STC. This is
					' reported as a data-changed error, and the owned transaction is rolled back.
					If .ExecuteNonQuery() = 0 Then
						e2 = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSOLICITANTESSingular")))
						If Not bTransExterna Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Jumping to FIM leaves both Try blocks. The inner Finally disposes the
						' command, and the outer Finally resets CodStc and releases the
						' connection, before e2 is thrown.
						GoTo FIM
					End If
				End With
				sb = New StringBuilder
				If bNew Then
					oCmd.Parameters.Clear()
					' The parameters are cleared because this query takes none. It reads the
					' session's last identity value on the same connection and transaction, right
					' after the INSERT.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj.CodStc = CInt(oCmd.ExecuteScalar)
				End If
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' Duplicate-key errors, from a key or from a unique index, get the already-registered
			' message; other SQL errors get the generic save message.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				e2 = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSOLICITANTESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmSolicitantesColNOME"))), ex)
			Else
				e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End If
			' Only a transaction begun here is rolled back; a caller's transaction is left for the
			' caller to end.
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw e2
		Catch e As Exception
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSOLICITANTESSingular")), e)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw e2
		Finally
			' A failed insert clears the key put on obj, so a retry inserts again instead of
			' updating a row that never committed.
			If bNew AndAlso e2 IsNot Nothing Then obj.CodStc = Nothing
			If Not bTransExterna Then
				ReleaseDBConnection(oCn)
			End If
		End Try

FIM:
		If Not e2 Is Nothing Then
			Throw e2
		End If

	End Sub

	''' <summary>
	''' Deletes the link row whose COD_STC is held in obj, committing its own transaction when none
	''' is passed; without Trans, it opens eDatabases.Producao. A delete that matches no row is not
	''' reported as an error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOSolicitantesTiposClientes, Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlConnection = Nothing
		Dim oCmd As SqlCommand
		Dim sb As StringBuilder
		Dim e2 As ApplicationException = Nothing
		Dim bTransExterna As Boolean
		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oCn = GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oCn = Trans.Connection
		End If
		Try
			If Not bTransExterna Then
				Trans = oCn.BeginTransaction
			End If
			oCmd = New SqlCommand
			Try
				oCmd.Connection = oCn
				oCmd.Transaction = Trans
				With oCmd
					If UtilizarLinkServer Then
						oCmd.CommandText = "SET XACT_ABORT ON"
						oCmd.ExecuteNonQuery()
					End If
					sb = New StringBuilder
					sb.Append("DELETE FROM SOLICITANTES_TIPOS_CLIENTES ")
					sb.Append("WHERE cod_stc = @cod_stc ")
					' _cod_stc.Value throws when obj has no key, which surfaces as a removal
					' error. Callers load the row first, as the SalvaLista methods do through
					' CarregaAK1.
					.Parameters.AddWithValue("@cod_stc", obj._cod_stc.Value)
					.CommandText = sb.ToString()
					.ExecuteNonQuery()

				End With
			Finally
				If Not oCmd Is Nothing Then
					oCmd.Dispose()
				End If
			End Try
			If Not bTransExterna Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing

			End If

		Catch ex As SqlException
			' The SQL_POSSUI_DEPENDENCIAS error number gets the dependency message; any other SQL
			' error gets the generic removal message.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				e2 = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSOLICITANTESSingular")), ex)
			Else
				e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
			End If
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			e2 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSOLICITANTESSingular")), ex)
			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Errors here are not thrown from the Catch blocks but only after the owned connection is
		' released.
		If Not bTransExterna Then
			ReleaseDBConnection(oCn)
		End If
		If Not e2 Is Nothing Then
			Throw e2
		End If
	End Sub
End Class
