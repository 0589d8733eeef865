' Reads, inserts and deletes rows of the MATERIAIS_ESTOQUES_REMOCOES table. Single rows are loaded
' into BOMaterialEstoqueRemocao objects, and filtered sets come back as an array of them or as a
' DataTable. Each public method gets a BOOpcoes, opens its connection and runs the command through
' it. Any error is converted by the matching Opcoes exception helper, the connection is finalized,
' and the converted exception is thrown after that. Reads share SqlSelect and CarregaDR. Filtered
' reads and RemoveAll share MontaFiltros, which adds conditions and their parameters to the same
' command. Writes commit or roll back only when Opcoes.bTExterna is false.
Imports System.Data.SqlTypes
Imports System.Text

Public Class DBMaterialEstoqueRemocao

	Friend BOMaterialEstoqueRemocao As Object
	
    ''' <summary>
    ''' Carrega BOMaterialEstoqueRemocao da base de dados.
    ''' </summary>
    ''' <param name="obj"> Instancia da classe BOMaterialEstoqueRemocao.</param>
    ''' <returns> valor logico com a situacao de retorno.</returns>
    ''' <remarks>Nome da Sub     : Carrega
	''' Descrição        : Carrega BOMaterialEstoqueRemocao da base de dados
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Function Carrega(ByRef obj as BOMaterialEstoqueRemocao,byVal CodMaterialEstoque as Integer, Optional byval Opcoes as BOOpcoes = Nothing) as Boolean
		dim oE as ApplicationException = Nothing
		dim oDR as SqlClient.sqlDataReader = Nothing
		dim sb as StringBuilder
		dim bAchou as Boolean = False
		
		' With no options given, the default from BOOpcoes.InicializaMAT is used, as in every
		' public method.
		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		' This sits outside the Try, so an error while opening is neither converted nor followed
		' by FinalizaConnection.
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		Try
			sb = New	StringBuilder

			' SqlSelect ends with a space after the table alias, so the WHERE clause can be
			' appended directly.
			sb.Append(SqlSelect)
			sb.Append("WHERE  COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
			
			Using oCmd as new SqlClient.SqlCommand
				oCmd.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE",CodMaterialEstoque)
	
				
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				' Only the first row is read. If no row matches, obj is left untouched and False
				' is returned.
				If oDR.Read() Then
					bAchou = True
					CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using
		Catch ex As Exception
			' The error is stored and thrown only after FinalizaConnection below, so the
			' connection is finalized before the caller sees the exception.
			DBControl.FechaDataReader(oDR)
			oE = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If not oE is Nothing then
			throw oE
		End If
        Return (bAchou)
	End Function

    ''' <summary>
    ''' Carrega array de BOMaterialEstoqueRemocao da base de dados.
    ''' </summary>
    ''' <returns> array com os dados da classe BOMaterialEstoqueRemocao.</returns>
    ''' <remarks>Nome da Function: CarregaArray 
	''' Descrição        : Carrega array de BOMaterialEstoqueRemocao da base de dados
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialEstoqueRemocao, Optional byval Opcoes as BOOpcoes = Nothing, Optional byVal MaxReg as Integer = 0) as BOMaterialEstoqueRemocao()
		dim al as ArrayList = new ArrayList
		dim oE as ApplicationException = Nothing
		Dim oObj as BOMaterialEstoqueRemocao
		Dim oDR as SqlClient.sqlDataReader = Nothing
		dim sb as System.text.StringBuilder
		Dim bWhere as Boolean = False
		
		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		Try			
			Using oCmd as New SqlClient.SqlCommand
				sb = New	StringBuilder

				sb.Append(SqlSelect)
				' For example, MaxReg = 50 turns the query into "SELECT TOP 50
				' COD_MATERIAL_ESTOQUE ...". Replace hits every "SELECT" in the builder, and
				' SqlSelect has exactly one. Zero or a negative value returns all rows.
				If MaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString()))
				End If
				' bWhere starts False because the base query has no WHERE, so the first condition
				' added opens one.
				MontaFiltros(Filtro, sb, oCmd, bWhere)
				
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				While oDR.Read()
					oObj = new BOMaterialEstoqueRemocao
					CarregaDR(oDR, oObj)
					al.add(oObj)
				End While
				oDR.Close()
				' Clearing the reader after closing it keeps the Catch block from trying to close
				' it again.
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oE = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If not oE is Nothing then
			throw oE
		End If
        ' The untyped list is converted to a typed array. With no matching rows, the result is an
        ' empty array, not Nothing.
        Return CType(al.ToArray(Gettype(BOMaterialEstoqueRemocao)), BOMaterialEstoqueRemocao())
	End Function

    ''' <summary>
    ''' Carrega DT de BOMaterialEstoqueRemocao da base de dados.
    ''' </summary>
    ''' <returns> DT com os dados da classe BOMaterialEstoqueRemocao.</returns>
    ''' <remarks>Nome da Function: CarregaDT 
	''' Descrição        : Carrega DT de BOMaterialEstoqueRemocao da base de dados
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialEstoqueRemocao, Optional byval Opcoes as BOOpcoes = Nothing, Optional byVal MaxReg as Integer = 0) as DataTable
		Dim oE as ApplicationException = Nothing
		dim sb as System.text.StringBuilder
		Dim bWhere as Boolean = False
		' The empty table is replaced by the adapter result. On failure an exception is thrown
		' instead, so this empty table is never returned.
		Dim dt As DataTable = new DataTable()

		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		Try			
			Using oCmd as New SqlClient.SqlCommand
				sb = New	StringBuilder

				sb.Append(SqlSelect)
				If MaxReg > 0 Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString()))
				End If
				MontaFiltros(Filtro,sb, oCmd, bWhere)
				
				' No reader is kept open here, so the Catch only converts the exception.
				dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
			End Using
		Catch ex As Exception
			oE = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If not oE is Nothing then
			throw oE
		End If
        Return dt
	
	End Function

#Region "CARREGAS"
	
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialEstoqueRemocao, byref sb as StringBuilder, byref oCmd as SqlClient.SqlCommand, byref bWhere as Boolean)
		If not Filtro is Nothing then
			If Filtro.CodMaterialEstoque.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL_ESTOQUE = @CodMaterialEstoque ")
				oCmd.Parameters.AddWithValue("@CodMaterialEstoque",Filtro.CodMaterialEstoque.Value)
			End If
			If Filtro.CodMaterialEstoqueI.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL_ESTOQUE >= @CodMaterialEstoqueI ")
				oCmd.Parameters.AddWithValue("@CodMaterialEstoqueI",Filtro.CodMaterialEstoqueI.Value)
			End If
			If Filtro.CodMaterialEstoqueF.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_MATERIAL_ESTOQUE <= @CodMaterialEstoqueF ")
				oCmd.Parameters.AddWithValue("@CodMaterialEstoqueF",Filtro.CodMaterialEstoqueF.Value)
			End If

			' The exact match compares the full stored date and time, including the time part.
			If Filtro.Datahora.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora",Filtro.Datahora.Value)
			End If
			If Filtro.DatahoraI.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI",Filtro.DatahoraI.Value)
			End If
			If Filtro.DatahoraF.HasValue Then
				If bWhere = false Then
					sb.Append(" WHERE ")
					bWhere = True
				Else	
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF",Filtro.DatahoraF.Value)
			End If
		End If			
	End Sub

	''' <summary>
	''' A new string is built on every call, so callers can modify their own builders freely.
	''' </summary>
	Protected Shared Function SqlSelect() as String
		dim sb as new System.text.StringBuilder

		sb.Append("SELECT	COD_MATERIAL_ESTOQUE ")
		sb.Append("	,DATAHORA ")
		' TSTAMP is cast to INT in the query itself, so CarregaDR receives an integer rather than
		' the column's stored form.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM	MATERIAIS_ESTOQUES_REMOCOES P ")

        Return sb.ToString()
	End Function
	
	''' <summary>
	''' Fills the private fields of obj from the reader's current row, so the caller must have
	''' called Read first. Each DBNull becomes Nothing. The column names must match the aliases in
	''' SqlSelect.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR as SqlClient.SqlDataReader, ByRef obj as BOMaterialEstoqueRemocao)
		
        If oDR("COD_MATERIAL_ESTOQUE") IsNot DBNull.VAlue Then
			obj._CodMaterialEstoque = oDR("COD_MATERIAL_ESTOQUE")
		Else
			obj._CodMaterialEstoque = Nothing
		End If
        If oDR("DATAHORA") IsNot DBNull.VAlue Then
			obj._Datahora = oDR("DATAHORA")
		Else
			obj._Datahora = Nothing
		End If
        If oDR("TSTAMP") IsNot DBNull.VAlue Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If
    End Sub

#End Region

    ''' <summary>
    ''' Salva os dados da classe BOMaterialEstoqueRemocao para a base de dados.
    ''' </summary>
    ''' <param name="obj"> Instancia da classe BOMaterialEstoqueRemocao.</param>
    ''' <remarks>Nome da Sub     : Salva
	''' Descrição        : Salva os dados da classe BOMaterialEstoqueRemocao para a base de dados
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Sub Salva(ByRef obj As BOMaterialEstoqueRemocao,Optional byVal Opcoes as BOOpcoes = Nothing)
		Dim oE as ApplicationException = Nothing
		dim sb as StringBuilder
        Dim bTEx As Boolean
		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		' The flag is read before IniciaTransacao, so it reflects the state the caller passed in,
		' not the transaction started here.
		bTEx = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()
			Using oCmd as New SqlClient.SqlCommand
				sb = New	StringBuilder

				sb.Append("INSERT INTO MATERIAIS_ESTOQUES_REMOCOES( ")
				sb.Append("	COD_MATERIAL_ESTOQUE ")
				sb.Append("	,DATAHORA ")
				sb.Append(") VALUES ( ")
				sb.Append("	@COD_MATERIAL_ESTOQUE ")
				' DATAHORA always comes from the server clock through GETDATE(), so any Datahora
				' on obj is ignored. This method only inserts and never updates.
				sb.Append("	,GETDATE() ")
				sb.Append(") ")
				' The code must have a value. Otherwise reading .Value throws inside the Try, and
				' that error is converted like any other.
				oCmd.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE",obj._CodMaterialEstoque.Value)
				
				' Zero affected rows counts as a failure. The exception is built and Goto skips
				' the commit. Finally still runs as control leaves the Try, and the exception is
				' thrown at termina.
				If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
					oE = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
					Goto termina
				End If
			End Using
	
			If not bTEx then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' This exception is thrown right away after the optional rollback, and Finally still
			' finalizes the connection.
			oE = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisEstoquesRemocoesColCOD_MATERIAL_ESTOQUE")
			If not bTEx then
				Opcoes.RollbackTransacao(True)
			End If
			Throw oE
		Finally
        	Opcoes.FinalizaConnection(True)
		End Try
		termina:
		If not oE is Nothing then
			throw oE
		End If
	End Sub


    ''' <summary>
    ''' Exclui os dados da classe BOMaterialEstoqueRemocao da base de dados.
    ''' </summary>
    ''' <param name="obj"> Instancia da classe BOMaterialEstoqueRemocao.</param>
    ''' <remarks>Nome da Sub     : Remove
	''' Descrição        : Exclui os dados da classe BOMaterialEstoqueRemocao da base de dados.
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Sub Remove(ByRef obj As BOMaterialEstoqueRemocao,Optional byVal Opcoes as BOOpcoes = Nothing)
		Dim oE as ApplicationException = Nothing
		dim sb as StringBuilder
        Dim bTEx As Boolean
		
		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		bTEx = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()
			Using oCmd as New SqlClient.SqlCommand
				sb = New	StringBuilder

				' Every row with this code is deleted. The affected row count is not checked, so
				' removing a missing row raises no error.
				sb.Append("DELETE FROM MATERIAIS_ESTOQUES_REMOCOES ")
				sb.Append("WHERE	COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
				oCmd.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE",obj._CodMaterialEstoque.Value)
				
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using

			' An external transaction is left open here, so its owner decides whether to commit.
			If not bTEx then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			oE = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If not bTEx then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If not oE is Nothing then
			throw oE
		End If
	End Sub
	
    ''' <summary>
    ''' Exclui os dados da classe BOMaterialEstoqueRemocao da base de dados.
    ''' </summary>
    ''' <remarks>Nome da Sub     : RemoveAll
	''' Descrição        : Exclui os dados da classe BOMaterialEstoqueRemocao da base de dados.
	''' Nome da Tabela   : MATERIAIS_ESTOQUES_REMOCOES
    ''' </remarks>	
	Public Shared Sub RemoveAll(byVal Filtro As FiltroMaterialEstoqueRemocao,Optional byVal Opcoes as BOOpcoes = Nothing)
		Dim oE as ApplicationException = Nothing
		dim sb as StringBuilder
        Dim bTEx As Boolean
		
		If Opcoes is Nothing Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMateriaisEstoquesRemocoesSingular"), eGenero.Masculino)
		bTEx = Opcoes.bTExterna
		Try
            Opcoes.IniciaTransacao()
			Using oCmd as New SqlClient.SqlCommand
				sb = New	StringBuilder

				' The alias P in DELETE P lets the alias-qualified conditions from MontaFiltros
				' apply. A Nothing or empty filter deletes the whole table.
				sb.Append("DELETE P FROM MATERIAIS_ESTOQUES_REMOCOES P ")
				' The literal False is passed to a ByRef parameter, so the flag MontaFiltros
				' updates is discarded.
				MontaFiltros(Filtro, sb, oCmd, False)
				
				Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using

			If not bTEx then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' Exclusion errors are converted and rolled back the same way as in Remove, then
			' thrown after the connection is finalized.
			oE = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If not bTEx then
				Opcoes.RollbackTransacao(True)
			End If
		Finally
			Opcoes.FinalizaConnection(True)
		End Try
		If not oE is Nothing then
			throw oE
		End If
	End Sub
	
End Class
