' Reads and writes rows of the MATERIAIS_CHECKLIST_REMOCOES table: it loads one row by key, loads
' filtered sets as an object array or a DataTable, inserts, deletes by key and deletes by filter.
' Each public method accepts an optional BOOpcoes, creates a default one when none is passed, and
' lets it open the connection and run the command. A failure is captured, FinalizaConnection runs,
' and then the captured exception is thrown. Reads share SqlSelect for the column list and
' CarregaDR to copy a reader row into an object. Filtered reads and the bulk delete share
' MontaFiltros for their WHERE clauses. Writes commit or roll back only when bTExterna, read
' before IniciaTransacao, says the transaction is not the caller's.
Imports TeldeRex

Public Class DBMaterialChecklistRemocao
	Friend BOMaterialChecklistRemocao As Object
  ''' <summary>
  ''' Fills obj from the row whose COD_MATERIAL_CHECKLIST equals the key and returns True. When no
  ''' row matches it returns False and leaves obj as it was. Only the first row read is used.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOMaterialChecklistRemocao, _
																	 ByVal CodMaterialChecklist As Integer, _
																	 Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bAchou As Boolean = False

    ' Without caller options a default set is built, so the connection and any transaction belong
    ' to this call alone.
    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Try
			sSql = New System.Text.StringBuilder
      sSql.Append(SqlSelect)
      ' SqlSelect ends with "P " followed by a space, so WHERE can be appended directly.
      sSql.Append("WHERE " & _
									" COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST ")


      Using oCmd As New SqlClient.SqlCommand
				With oCmd.Parameters
          .AddWithValue("@COD_MATERIAL_CHECKLIST", CodMaterialChecklist)
        End With
				
				oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
        If oDR.Read Then
          bAchou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
			End Using

		Catch ex As Exception
      ' The exception is converted here but thrown only after FinalizaConnection, so the
      ' connection is finalized on both success and failure.
      DBControl.FechaDataReader(oDR)
      eAux = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

    Opcoes.FinalizaConnection(False)

		If eAux IsNot Nothing Then
      Throw eAux
    End If
    Return bAchou
	End Function

	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialChecklistRemocao()
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
		Dim aArrayList As New ArrayList

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Try
      Using oCmd As New System.Data.SqlClient.SqlCommand
        Dim oAux As BOMaterialChecklistRemocao
				sSql = New System.Text.StringBuilder
        sSql.Append(SqlSelect)
        ' Replace acts on every "SELECT" in the builder, and SqlSelect holds exactly one. MaxReg =
        ' 50 gives "SELECT TOP 50 COD_MATERIAL_CHECKLIST ...". Zero or a negative value returns
        ' all matching rows.
        If MaxReg > 0 Then
          sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
        ' bWhere starts False because SqlSelect has no WHERE, so the first active filter writes
        ' WHERE and any later ones write AND.
        MontaFiltros(Filtro, sSql, oCmd, bWhere)

				oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
        While oDR.Read
          oAux = New BOMaterialChecklistRemocao()
          CarregaDR(oDR, oAux)
          aArrayList.Add(oAux)
        End While
        oDR.Close()
        oDR = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      eAux = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    If eAux IsNot Nothing Then
      Throw eAux
    End If
    ' The untyped list becomes a typed array. No matching rows gives a zero-length array, not
    ' Nothing.
    Return CType(aArrayList.ToArray(GetType(BOMaterialChecklistRemocao)), BOMaterialChecklistRemocao())
  End Function

	''' <summary>
	''' Runs the same query and filters as CarregaArray but fills a DataTable through
	''' ExecutaDataAdapter, so there is no reader to close on failure.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim oDt As New DataTable

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Try
      Using oCmd As New System.Data.SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder
        sSql.Append(SqlSelect)
        If MaxReg > 0 Then
          sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
        MontaFiltros(Filtro, sSql, oCmd, bWhere)

				oDt = Opcoes.ExecutaDataAdapter(oCmd, sSql.ToString)
      End Using
    Catch ex As Exception
      eAux = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    If eAux IsNot Nothing Then
      Throw eAux
    End If
    Return oDt
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialChecklistRemocao, ByRef sb As Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
		' A Nothing filter, or one with no values, leaves the SQL unfiltered.
		If Filtro Is Nothing Then Exit Sub
		If Filtro.CodMaterialChecklist.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_MATERIAL_CHECKLIST = @CodMaterialChecklist ")

			oCmd.Parameters.AddWithValue("@CodMaterialChecklist", Filtro.CodMaterialChecklist.Value)
		End If
		If Filtro.CodMaterialChecklistI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_MATERIAL_CHECKLIST >= @CodMaterialChecklistI ")

			oCmd.Parameters.AddWithValue("@CodMaterialChecklistI", Filtro.CodMaterialChecklistI.Value)
		End If
		If Filtro.CodMaterialChecklistF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_MATERIAL_CHECKLIST <= @CodMaterialChecklistF ")

			oCmd.Parameters.AddWithValue("@CodMaterialChecklistF", Filtro.CodMaterialChecklistF.Value)
		End If
		If Filtro.Datahora.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA = @Datahora ")

			oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
		End If
		If Filtro.DatahoraI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA >= @DatahoraI ")

			oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
		End If
		If Filtro.DatahoraF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA <= @DatahoraF ")

			oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
		End If
	End Sub

	''' <summary>
	''' TSTAMP is cast to INT so CarregaDR can convert it to Integer?. The alias P is what the
	''' MontaFiltros conditions refer to.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sSql As New System.Text.StringBuilder
    sSql.Append("SELECT	" & _
									"COD_MATERIAL_CHECKLIST ")
		sSql.Append("	,DATAHORA ")
		sSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sSql.Append("FROM	MATERIAIS_CHECKLIST_REMOCOES P ")
		Return sSql.ToString
  End Function

  ''' <summary>
  ''' Each column maps DBNull to Nothing and any other value to the matching nullable field, writing
  ''' straight into the object's underscore fields.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialChecklistRemocao)
    If oDR.Item("COD_MATERIAL_CHECKLIST") IsNot DBNull.Value Then
      obj._CodMaterialChecklist = CType(oDR.Item("COD_MATERIAL_CHECKLIST"), Integer?)
    Else
      obj._CodMaterialChecklist = Nothing
    End If
    If oDR.Item("DATAHORA") IsNot DBNull.Value Then
      obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?)
    Else
      obj._Datahora = Nothing
    End If
    If oDR.Item("TSTAMP") IsNot DBNull.Value Then
      obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
    Else
      obj._Tstamp = Nothing
    End If
  End Sub

	''' <summary>
	''' Only inserts. DATAHORA is taken from the server's GETDATE(), so obj._Datahora is not
	''' written, and neither is TSTAMP. If obj._CodMaterialChecklist has no value, .Value throws,
	''' and the Catch converts that through ExceptionInSalva.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOMaterialChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Dim bTExtern As Boolean = Opcoes.bTExterna

    Try
      Opcoes.IniciaTransacao()

			Using oCmd As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder
        sSql.Append("INSERT INTO MATERIAIS_CHECKLIST_REMOCOES( ")
				sSql.Append("	COD_MATERIAL_CHECKLIST ")
				sSql.Append("	,DATAHORA ")

				sSql.Append(") VALUES ( ")
				sSql.Append("	@COD_MATERIAL_CHECKLIST ")
				sSql.Append("	,GETDATE() ")
				sSql.Append(") ")

				oCmd.Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", obj._CodMaterialChecklist.Value)


				' Zero affected rows counts as failure. An exception is built, an own transaction
				' is rolled back, and Exit Try skips the commit. Finally still finalizes the
				' connection, and the exception is then thrown below.
				If Opcoes.ExecutaNonQuery(oCmd, sSql.ToString) = 0 Then
          eAux = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
          If Not bTExtern Then Opcoes.RollbackTransacao(True)
          Exit Try
        End If
			End Using

			If Not bTExtern Then Opcoes.CommitTransacao(True)
		Catch ex As Exception
			' The error is converted with the column key for COD_MATERIAL_CHECKLIST and thrown at
			' once. Finally still runs before the exception leaves the method.
			eAux = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisChecklistRemocoesColCOD_MATERIAL_CHECKLIST")
      If Not bTExtern Then Opcoes.RollbackTransacao(True)
      Throw eAux
    Finally
      Opcoes.FinalizaConnection(True)
    End Try
    If eAux IsNot Nothing Then
      Throw eAux
    End If
	End Sub

	''' <summary>
	''' Deletes the row with obj's key. The affected-row count is not checked, so a key with no row
	''' completes without error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOMaterialChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Dim bTExtern As Boolean = Opcoes.bTExterna

    Try
      Opcoes.IniciaTransacao()

			Using oCmd As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder
				sSql.Append("DELETE FROM MATERIAIS_CHECKLIST_REMOCOES ")
        sSql.Append("WHERE	COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST ")

        oCmd.Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", obj._CodMaterialChecklist.Value)


        Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
      End Using

      If Not bTExtern Then Opcoes.CommitTransacao(True)
    Catch ex As Exception
      ' The exception is converted and kept, and the rollback happens only for an own transaction.
      ' It is thrown after Finally has finalized the connection.
      eAux = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExtern Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If eAux IsNot Nothing Then
			Throw eAux
		End If
	End Sub

	''' <summary>
	''' Deletes every row matched by the filter in one statement.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sSql As System.Text.StringBuilder
    Dim eAux As ApplicationException = Nothing

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
		End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistRemocoesSingular"), eGenero.Masculino)

    Dim bTExtern As Boolean = Opcoes.bTExterna

    Try
      Opcoes.IniciaTransacao()

			Using oCmd As New SqlClient.SqlCommand
				sSql = New System.Text.StringBuilder
        ' The alias P is required because the MontaFiltros conditions are written as P.column.
        sSql.Append("DELETE P FROM MATERIAIS_CHECKLIST_REMOCOES P ")

				' A literal False is passed for the ByRef bWhere, so the first active filter
				' writes WHERE. A Nothing or empty filter adds no condition and the DELETE removes
				' every row in the table.
				MontaFiltros(Filtro, sSql, oCmd, False)


				Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
			End Using

      If Not bTExtern Then Opcoes.CommitTransacao(True)
    Catch ex As Exception
      ' Errors are handled as in Remove: converted, rolled back only when the transaction is not
      ' external, and thrown after the connection is finalized.
      eAux = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTExtern Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If eAux IsNot Nothing Then
			Throw eAux
		End If
	End Sub
End Class
