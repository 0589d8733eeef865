' Reads and writes rows of the ESTOQUES_REMOCOES table: it loads one row by stock code, loads
' filtered rows as a typed array or a DataTable, inserts a row, and deletes rows by code or by
' filter. Each public method takes a BOOpcoes or creates one, opens its connection, and builds SQL
' in a StringBuilder with values bound as SqlCommand parameters. It then runs the command and
' finishes the connection before rethrowing any exception it captured. Reads share SqlSelect for
' the columns and MontaFiltros for the WHERE clause, and CarregaDR maps each reader row into the
' business object. Writes run in a transaction, which is committed or rolled back here only when
' bTExterna is False.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBEstoqueRemocao

    Friend BOEstoqueRemocao As Object

#Region "Carrega Um Registro"

    ''' <summary>
    ''' Returns True and fills obj when a row with CodEstoque exists. Returns False and leaves obj
    ''' unchanged otherwise. Any exception is converted by ExceptionInConsulta and thrown only after
    ''' FinalizaConnection, so the connection is finished on both paths.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEstoqueRemocao, ByVal CodEstoque As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim e As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim retorno As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)

        Try
            Dim sCampos As New StringBuilder()

            sCampos.Append(SqlSelect)
            ' SqlSelect ends with "P ", so the WHERE appended here stays separated from the table
            ' alias.
            sCampos.Append("WHERE  COD_ESTOQUE = @COD_ESTOQUE ")

            Using oCmd As New SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_ESTOQUE", CodEstoque)
                dr = Opcoes.ExecutaDataReader(oCmd, sCampos.ToString())
                ' Only the first row is read, because COD_ESTOQUE is the lookup key.
                If dr.Read Then
                    retorno = True
                    DBEstoqueRemocao.CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using


        Catch ex As Exception
            ' An error may leave the reader open, so it is closed before the exception is
            ' converted.
            DBControl.FechaDataReader(dr)
            e = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If e IsNot Nothing Then Throw e
        Return retorno
    End Function

#End Region

#Region "Consulta Filtro"

	''' <summary>
	''' Builds each row into a new object and collects the objects in an ArrayList, then converts
	''' the list to a BOEstoqueRemocao array. No matching rows gives a zero-length array, not
	''' Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOEstoqueRemocao()
		Dim retorno As New ArrayList
		Dim e As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim PrimiraCondicao As Boolean = False

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)

		Try
			Using oCmd As New SqlCommand()
				Dim sCampos As New StringBuilder()
				Dim obj As BOEstoqueRemocao
				sCampos.Append(SqlSelect)
				If MaxReg > 0 Then
					' MaxReg = 50 turns the single "SELECT" in SqlSelect into "SELECT TOP 50",
					' limiting the result to 50 rows. A MaxReg of zero or below leaves the query
					' unlimited.
					sCampos.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				' PrimiraCondicao starts False, so the first filter condition writes WHERE.
				DBEstoqueRemocao.MontaFiltros(Filtro, sCampos, oCmd, PrimiraCondicao)
				dr = Opcoes.ExecutaDataReader(oCmd, sCampos.ToString)
				Do While dr.Read
					obj = New BOEstoqueRemocao
					CarregaDR(dr, obj)
					retorno.Add(obj)
				Loop
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			e = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If e IsNot Nothing Then Throw e
		Return retorno.ToArray(GetType(BOEstoqueRemocao))
	End Function

	''' <summary>
	''' Runs the same query as CarregaArray but fills a DataTable through ExecutaDataAdapter, so
	''' there is no reader to close on error.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Dim e As ApplicationException = Nothing
		Dim PrimiraCondicao As Boolean = False
		Dim retorno As New DataTable

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)

		Try
			Using oCmd As New SqlCommand()
				Dim sCampos As New StringBuilder()
				sCampos.Append(SqlSelect)
				If MaxReg > 0 Then
					sCampos.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If
				DBEstoqueRemocao.MontaFiltros(Filtro, sCampos, oCmd, PrimiraCondicao)
				retorno = Opcoes.ExecutaDataAdapter(oCmd, sCampos.ToString)
			End Using
		Catch ex As Exception
			e = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try
		Opcoes.FinalizaConnection(False)
		If e IsNot Nothing Then Throw e
		Return retorno
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEstoqueRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro IsNot Nothing Then

			If Filtro.CodEstoque.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The conditions use the alias P, which both SqlSelect and RemoveAll declare.
				sb.Append("	P.COD_ESTOQUE = @CodEstoque ")
				oCmd.Parameters.AddWithValue("@CodEstoque", Filtro.CodEstoque.Value)
			End If

			If Filtro.CodEstoqueI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_ESTOQUE >= @CodEstoqueI ")
				oCmd.Parameters.AddWithValue("@CodEstoqueI", Filtro.CodEstoqueI.Value)
			End If

			If Filtro.CodEstoqueF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_ESTOQUE <= @CodEstoqueF ")
				oCmd.Parameters.AddWithValue("@CodEstoqueF", Filtro.CodEstoqueF.Value)
			End If

			' The exact DATAHORA match compares the full date and time value.
			If Filtro.Datahora.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA = @Datahora ")
				oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
			End If

			If Filtro.DatahoraI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA >= @DatahoraI ")
				oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
			End If

			If Filtro.DatahoraF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATAHORA <= @DatahoraF ")
				oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
			End If

		End If
	End Sub

	''' <summary>
	''' SqlSelect is the shared column list and FROM clause, with no trailing WHERE. MontaFiltros or
	''' Carrega append that.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sCampos As New StringBuilder()
		sCampos.Append("SELECT	COD_ESTOQUE ")
		sCampos.Append("	,DATAHORA ")
		' TSTAMP is cast to INT so CarregaDR can convert it to Int32?.
		sCampos.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sCampos.Append("FROM	ESTOQUES_REMOCOES P ")

		Return sCampos.ToString
	End Function
#End Region

#Region "Carregadores"

    ''' <summary>
    ''' Each column is compared with DBNull before conversion, so NULL values become Nothing instead
    ''' of failing the CType cast.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEstoqueRemocao)
		If oDR("COD_ESTOQUE") IsNot DBNull.Value Then
			obj._CodEstoque = CType(oDR("COD_ESTOQUE"), Int32?)
		Else
			obj._CodEstoque = Nothing
		End If

		If oDR("DATAHORA") IsNot DBNull.Value Then
			obj._Datahora = CType(oDR("DATAHORA"), DateTime?)
		Else
			obj._Datahora = Nothing
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR("TSTAMP"), Int32?)
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

#End Region

#Region "Salva Um Registro"

    ''' <summary>
    ''' Inserts only COD_ESTOQUE. DATAHORA comes from the server's GETDATE(), and obj is not
    ''' refreshed afterwards. obj._CodEstoque must have a value, because reading .Value on an empty
    ''' nullable throws, and the Catch handles that.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim e As ApplicationException = Nothing
        Dim bExterna As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)
        ' bExterna is read before IniciaTransacao, so it reflects whether the caller already
        ' supplied a transaction.
        bExterna = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand()
                Dim SB As New StringBuilder
                With SB
					.Append("INSERT INTO ESTOQUES_REMOCOES( ")
                    .Append("	COD_ESTOQUE ")
                    .Append("	,DATAHORA ")
                    .Append(") VALUES ( ")
                    .Append("	@COD_ESTOQUE ")
                    .Append("	,GETDATE() ")
                    .Append(") ")
                End With
				oCmd.Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)

				' Zero affected rows counts as a failure. The code builds an exception, rolls back
				' when it owns the transaction, and uses Exit Try to skip the commit. Finally
				' still finishes the connection, and e is thrown after End Try.
				If Opcoes.ExecutaNonQuery(oCmd, SB.ToString) = 0 Then
					e = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
					If Not bExterna Then Opcoes.RollbackTransacao(True)
					Exit Try
				End If
            End Using
            If Not bExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            e = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmEstoqueRemocoesColNome")
            If Not bExterna Then Opcoes.RollbackTransacao(True)
            ' The converted exception is thrown here after the rollback. Finally still runs
            ' FinalizaConnection before it propagates.
            Throw e
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If e IsNot Nothing Then Throw e

    End Sub

#End Region

#Region "Exclusão"

    ''' <summary>
    ''' Deletes the row keyed by obj._CodEstoque. The affected-row count is not checked, so a
    ''' missing row does not raise an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim e As ApplicationException = Nothing
        Dim bExterna As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)

        bExterna = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand()
                Dim SB As New StringBuilder
                With SB
					.Append("DELETE FROM ESTOQUES_REMOCOES ")
					.Append("WHERE	COD_ESTOQUE = @COD_ESTOQUE ")
                End With
				oCmd.Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)

				Opcoes.ExecutaNonQuery(oCmd, SB.ToString)
			End Using

			' The commit runs only when this method opened the transaction. Otherwise the caller
			' decides.
			If Not bExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' Unlike Salva, the exception is kept in e and thrown only after Finally has finished
            ' the connection.
            e = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bExterna Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If e IsNot Nothing Then Throw e

    End Sub

#End Region

#Region "Exclusão pelo Filtro"

	''' <summary>
	''' Deletes every row that matches the same filters used by the queries. A Nothing or empty
	''' filter adds no WHERE, so every row in the table is deleted.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim e As ApplicationException = Nothing
		Dim bExterna As Boolean

		If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
		Opcoes.InicializaConnection(ML.Valor("TabEstoquesRemocoesSingular"), eGenero.Masculino)

		bExterna = Opcoes.bTExterna
		Try
			Opcoes.IniciaTransacao()

			Using oCmd As New SqlCommand()
				Dim sCampos As New StringBuilder()
				sCampos.Append("DELETE P FROM ESTOQUES_REMOCOES P ")
				' The literal False goes to a ByRef parameter, so VB passes a temporary copy and
				' discards the update.
				DBEstoqueRemocao.MontaFiltros(Filtro, sCampos, oCmd, False)
				Opcoes.ExecutaNonQuery(oCmd, sCampos.ToString)
			End Using

			If Not bExterna Then Opcoes.CommitTransacao(True)

		Catch ex As Exception
			e = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)

			If Not bExterna Then Opcoes.RollbackTransacao(True)
		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		' A failed delete surfaces here, after the rollback and FinalizaConnection have run.
		If e IsNot Nothing Then Throw e
	End Sub

#End Region

End Class
