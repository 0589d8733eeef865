Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Public Class DBEscalaAlocacao

    Friend BOEscalaAlocacao As Object

    ''' <summary>
    ''' Loads the allocations where CodPessoa is the person in training, across generated schedules
    ''' other than the latest one. BOEscalaGeracao.LatestEscala is both the month left out of the
    ''' search and the parent whose caches resolve each row's references, so its AnoMes must have a
    ''' value.
    ''' </summary>
    Public Shared Function CarregaTreinamentos(ByVal CodPessoa As Integer) As BOEscalaAlocacao()
        Dim oCn As SqlConnection = Nothing
        Dim oSB As StringBuilder
        Dim eApp As ApplicationException = Nothing
        Dim myDR As SqlClient.SqlDataReader = Nothing
        Dim arrReturn As New ArrayList
        Dim Filtro As New FiltroEscala
        Dim obj As BOEscalaAlocacao

        '  ---------
        ' | Conecta |
        '  ---------
        oCn = DBControl.GetDBConnection(eDatabases.Producao) 'ler sempre da campanha de 2x.

        ' The connection is opened outside this Try, so a connection failure reaches the caller
        ' unwrapped.
        Try
            '   -------
            '  | Monta |
            ' | Select  |
            '  ---------
            oSB = New StringBuilder
            oSB.Append(SqlSelect)

            ' The month filter compares YEAR*100+MONTH against LatestEscala.AnoMes written as four
            ' year digits followed by two month digits. Month 3 of year Y gives Y followed by
            ' "03", which equals Y*100+3, so only generations in exactly that month are excluded.
            ' Only generations with status 1 or 2 are searched, and SqlSelect's trailing space
            ' separates this WHERE from the FROM clause.
            oSB.Append("WHERE  COD_PESSOA_EM_TREINAMENTO= @COD_PESSOA_EM_TREINAMENTO AND COD_ESCALAS IN (SELECT COD_ESCALAS FROM ESCALAS WHERE COD_ESCALAS_GERACAO IN (SELECT COD_ESCALAS_GERACAO FROM ESCALAS_GERACAO WHERE (YEAR(ano_mes)*100+month(ano_mes))<>" & BOEscalaGeracao.LatestEscala.AnoMes.Value.Year.ToString("0000") & BOEscalaGeracao.LatestEscala.AnoMes.Value.Month.ToString("00") & " AND COD_STATUS_GERACAO in (1,2)))")
            '   --------------------------------------
            '  | Executa Query e carrega objetos      |
            ' | de acordo com o resultado do select    |
            '  --------------------------------------
            Using oCmd As New SqlCommand(oSB.ToString, oCn)
                oCmd.Parameters.AddWithValue("@COD_PESSOA_EM_TREINAMENTO", CodPessoa)
                myDR = oCmd.ExecuteReader
                While myDR.Read
                    ' Every object shares the same parent, so references are resolved from one set
                    ' of caches.
                    obj = New BOEscalaAlocacao(BOEscalaGeracao.LatestEscala)
                    CarregaDR(myDR, obj, BOEscalaGeracao.LatestEscala)
                    arrReturn.Add(obj)
                End While
                myDR.Close()
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(myDR)
            eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
        End Try

        '   ----------
        '  | Desconecta |
        ' | banco    |
        '  ----------
        DBControl.ReleaseDBConnection(oCn)

        ' The error is thrown only after the connection has been released, so a failed read still
        ' returns the connection.
        If Not eApp Is Nothing Then
            Throw eApp
        End If

        ' When no rows match, the result is a zero-length typed array, not Nothing.
        Return arrReturn.ToArray(GetType(BOEscalaAlocacao))
    End Function

	''' <summary>
	''' Loads the row with key CodEscalasAlocacao into the existing obj. It returns True only when a
	''' row was found; on False, obj is left unchanged. Without Trans, obj.CurrentDB picks the
	''' database, so obj must not be Nothing.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOEscalaAlocacao, ByRef theEscalaPAi As BOEscalaGeracao, ByVal CodEscalasAlocacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oCn As SqlConnection = Nothing
		Dim oSB As StringBuilder
		Dim eApp As ApplicationException = Nothing
		Dim myDR As SqlClient.SqlDataReader = Nothing
		Dim bReturn As Boolean = False

		If Trans Is Nothing Then
			'  ---------
			' | Conecta |
			'  ---------
			Try
				oCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			End Try
		Else
			' With a transaction, its connection is reused as it is, and this method neither opens
			' nor releases it.
			oCn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			'   -------
			'  | Monta |
			' | Select  |
			'  ---------
			oSB = New StringBuilder
			oSB.Append(SqlSelect)
			oSB.Append("WHERE  COD_ESCALAS_ALOCACAO = @COD_ESCALAS_ALOCACAO ")

			'   --------------------------------------
			'  | Executa Query e carrega objetos      |
			' | de acordo com o resultado do select    |
			'  --------------------------------------
			Using oCmd As New SqlCommand(oSB.ToString, oCn)
				oCmd.Parameters.AddWithValue("@COD_ESCALAS_ALOCACAO", CodEscalasAlocacao)
				If Not Trans Is Nothing Then
					' A command run on a connection that has a pending transaction must be
					' enlisted in it, or SqlClient refuses to execute it.
					oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				End If
				myDR = oCmd.ExecuteReader
				' The key is expected to be unique, so only the first row is read.
				If myDR.Read Then
					bReturn = True
					CarregaDR(myDR, obj, theEscalaPAi)
				End If
                myDR.Close()
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(myDR)
            eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
		End Try

		' Only a connection opened here is released; a borrowed one stays with the caller's
		' transaction.
		If Trans Is Nothing Then
			'   ----------
			'  | Desconecta |
			' | banco    |
			'  ----------
			DBControl.ReleaseDBConnection(oCn)
		End If

		If Not eApp Is Nothing Then
			Throw eApp
		End If

		Return bReturn
	End Function

	''' <summary>
	''' Returns every row matching Filtro, optionally capped at nMaxReg rows. Each object gets
	''' theEscalaPai as its parent and reference cache. A Filtro of Nothing adds no WHERE and
	''' returns the whole table, up to the cap.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaAlocacao, ByRef theEscalaPai As BOEscalaGeracao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaAlocacao()
		Dim oCn As SqlConnection = Nothing
		Dim oSB As StringBuilder
		Dim eApp As ApplicationException = Nothing
		Dim myDR As SqlClient.SqlDataReader = Nothing
		Dim arrReturn As New ArrayList
		Dim bWhere As Boolean = False


		Dim obj As BOEscalaAlocacao

		If Trans Is Nothing Then
			'  ---------
			' | Conecta |
			'  ---------
			Try
				' Without a transaction, this method always reads Producao, because there is no
				' object whose CurrentDB could choose the database.
				oCn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("EscalaAlocacao: Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			oCn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			Using oCmd As New SqlCommand
				'   -------
				'  | Monta |
				' | Select  |
				'  ---------
				oSB = New StringBuilder
				oSB.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Replace is run while the builder still holds only SqlSelect's single SELECT.
					' For nMaxReg = 50, the query starts with "SELECT TOP 50" followed by the
					' column list; zero or a negative value leaves the query uncapped.
					oSB.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' MontaFiltros adds the WHERE text and the parameters to the same command, so the
				' text and the parameters stay in step.
				MontaFiltros(Filtro, oSB, oCmd, bWhere)
				oCmd.CommandText = oSB.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then
					oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				End If
				myDR = oCmd.ExecuteReader
				While myDR.Read
					obj = New BOEscalaAlocacao(theEscalaPai)
					CarregaDR(myDR, obj, theEscalaPai)
					arrReturn.Add(obj)
				End While
                myDR.Close()
				' The reader is cleared after closing, so the Catch below gets Nothing if a later
				' step fails.
				myDR = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(myDR)
			eApp = New ApplicationException("Erro durante a carga do array de EscalaAlocacao. ", e)
		End Try

		If Trans Is Nothing Then
			'   ----------
			'  | Desconecta |
			' | banco    |
			'  ----------
			DBControl.ReleaseDBConnection(oCn)
		End If

		If Not eApp Is Nothing Then
			Throw eApp
		End If

		Return arrReturn.ToArray(GetType(BOEscalaAlocacao))
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaAlocacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then

			If Filtro.CodEscalas.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS = @CodEscalas ")
				oCmd.Parameters.AddWithValue("@CodEscalas", Filtro.CodEscalas.Value)
			End If
			If Filtro.CodEscalasI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS >= @CodEscalasI ")
				oCmd.Parameters.AddWithValue("@CodEscalasI", Filtro.CodEscalasI.Value)
			End If
			If Filtro.CodEscalasF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS <= @CodEscalasF ")
				oCmd.Parameters.AddWithValue("@CodEscalasF", Filtro.CodEscalasF.Value)
			End If

			If Filtro.CodEscalasAlocacao.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS_ALOCACAO = @CodEscalasAlocacao ")
				oCmd.Parameters.AddWithValue("@CodEscalasAlocacao", Filtro.CodEscalasAlocacao.Value)
			End If
			If Filtro.CodEscalasAlocacaoI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS_ALOCACAO >= @CodEscalasAlocacaoI ")
				oCmd.Parameters.AddWithValue("@CodEscalasAlocacaoI", Filtro.CodEscalasAlocacaoI.Value)
			End If
			If Filtro.CodEscalasAlocacaoF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_ESCALAS_ALOCACAO <= @CodEscalasAlocacaoF ")
				oCmd.Parameters.AddWithValue("@CodEscalasAlocacaoF", Filtro.CodEscalasAlocacaoF.Value)
			End If

			If Filtro.CodPessoa.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_PESSOA = @CodPessoa ")
				oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
			End If
			If Filtro.CodPessoaI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_PESSOA >= @CodPessoaI ")
				oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
			End If
			If Filtro.CodPessoaF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	COD_PESSOA <= @CodPessoaF ")
				oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
			End If
			' A VB string comparison treats Nothing as equal to String.Empty, so an unset
			' Descricao adds no condition.
			If Filtro.Descricao <> String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' LIKE receives the value unchanged, so any wildcards must already be in
				' Filtro.Descricao.
				sb.Append("	DESCRICAO LIKE @Descricao ")
				oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
			End If


		End If
	End Sub

	''' <summary>
	''' Builds the shared column list. Its last clause ends with a space, so callers can append
	''' WHERE or filter text directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT	COD_ESCALAS ")
		sb.Append("	,COD_ESCALAS_ALOCACAO ")
		sb.Append("	,COD_PESSOA ")
		sb.Append("	,DESCRICAO ")
        sb.Append("	,COD_PESSOA_EM_TREINAMENTO ")
        sb.Append("	,COD_EAB ")
		sb.Append("FROM	ESCALAS_ALOCACAO ")
		Return sb.ToString()
	End Function

	''' <summary>
	''' Copies one reader row into obj, mapping each DBNull to Nothing, or to String.Empty for
	''' DESCRICAO. The schedule and person references are looked up in theEscalaPai's caches only
	''' when their codes are present; for a null code, the reference is left untouched.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEscalaAlocacao, ByRef theEscalaPai As BOEscalaGeracao)
		If oDR.Item("COD_ESCALAS") IsNot System.DBNull.Value Then
			obj._CodEscalas = CType(oDR.Item("COD_ESCALAS"), Int32)
			obj._refCodEscalas = theEscalaPai.CacheEscala(obj._CodEscalas)
		Else
			obj._CodEscalas = Nothing
		End If
		If oDR.Item("COD_ESCALAS_ALOCACAO") IsNot System.DBNull.Value Then
			obj._CodEscalasAlocacao = CType(oDR.Item("COD_ESCALAS_ALOCACAO"), Int32)
		Else
			obj._CodEscalasAlocacao = Nothing
		End If
		If oDR.Item("COD_PESSOA") IsNot System.DBNull.Value Then
			obj._CodPessoa = CType(oDR.Item("COD_PESSOA"), Int32)
			obj._refCodPessoa = theEscalaPai.CachePessoas(obj._CodPessoa)
		Else
			obj._CodPessoa = Nothing
		End If
		If oDR.Item("DESCRICAO") IsNot System.DBNull.Value Then
			obj._Descricao = CType(oDR.Item("DESCRICAO"), String)
		Else
			' Loading a null description as String.Empty matches Salva and BulkSave, which write
			' String.Empty back as DBNull.
			obj._Descricao = String.Empty
		End If
		If oDR.Item("COD_PESSOA_EM_TREINAMENTO") IsNot System.DBNull.Value Then
			obj._CodPessoaEmTreinamento = CType(oDR.Item("COD_PESSOA_EM_TREINAMENTO"), Int32)
		Else
			obj._CodPessoaEmTreinamento = Nothing
		End If
		If oDR.Item("COD_EAB") IsNot System.DBNull.Value Then
			obj._CodEscalaAbreviatura = CType(oDR.Item("COD_EAB"), Int32)
		Else
			obj._CodEscalaAbreviatura = Nothing
		End If
	End Sub

	Public Shared Sub BulkSave(ByVal theEscalasAlocacaoToSave As BOEscalaAlocacao(), ByVal CodEscalaGeracao As Integer)
		Dim oCn As SqlConnection = Nothing
		Dim oSB As StringBuilder
		Dim eApp As ApplicationException = Nothing
		Dim oTrans As System.Data.SqlClient.SqlTransaction = Nothing

		Dim i As Integer

		Try
			oCn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch e As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
		End Try
		Try
			oTrans = oCn.BeginTransaction
			' A zero-length array gives UBound = -1, so the loop does not run and an empty
			' transaction is committed.
			For i = LBound(theEscalasAlocacaoToSave) To UBound(theEscalasAlocacaoToSave)
				Dim obj As BOEscalaAlocacao = theEscalasAlocacaoToSave(i)
				'Escala enviada vai ser inserida..
				Using oCmd As New SqlCommand
					oCmd.Connection = oCn
					oCmd.Transaction = oTrans
					oSB = New StringBuilder
					With oCmd
						oSB.Append("INSERT INTO ESCALAS_ALOCACAO( ")
						oSB.Append("	COD_ESCALAS ")
						oSB.Append("	,COD_PESSOA ")
						oSB.Append("	,DESCRICAO ")
						oSB.Append("	,COD_PESSOA_EM_TREINAMENTO ")
						oSB.Append("	,COD_EAB ")
						oSB.Append(") VALUES ( ")
						oSB.Append("	@COD_ESCALAS ")
						oSB.Append("	,@COD_PESSOA ")
						oSB.Append("	,@DESCRICAO ")
						oSB.Append("	,@COD_PESSOA_EM_TREINAMENTO ")
						oSB.Append("	,@COD_EAB ")
						oSB.Append(") ")
						.CommandText = oSB.ToString
						.Parameters.Add("@COD_ESCALAS", SqlDbType.Int)
						.Parameters.Add("@COD_PESSOA", SqlDbType.Int)
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters.Add("@COD_PESSOA_EM_TREINAMENTO", SqlDbType.Int)
						.Parameters.Add("@COD_EAB", SqlDbType.Int)
						' Each parameter starts as DBNull and is overwritten only when the object
						' holds a value, so missing values are stored as NULL.
						.Parameters("@COD_ESCALAS").Value = System.DBNull.Value
						.Parameters("@COD_PESSOA").Value = System.DBNull.Value
						.Parameters("@DESCRICAO").Value = System.DBNull.Value
						.Parameters("@COD_PESSOA_EM_TREINAMENTO").Value = System.DBNull.Value
						.Parameters("@COD_EAB").Value = System.DBNull.Value

						' The schedule code comes from obj.Escala rather than from
						' obj._CodEscalas, so Escala must be set on each object.
						If obj.Escala.CodEscalas IsNot Nothing Then
							.Parameters("@COD_ESCALAS").Value = obj.Escala.CodEscalas
						End If
						If obj._CodPessoa IsNot Nothing Then
							'---Filtro OK---
							.Parameters("@COD_PESSOA").Value = obj._CodPessoa
							If obj._CodPessoa = 14 Then
								'---SPANID OU RELIEF---
							Else
								'---PESSOA....
							End If
						End If
						If obj._Descricao <> String.Empty Then
							.Parameters("@DESCRICAO").Value = obj._Descricao
						End If
						If obj._CodPessoaEmTreinamento IsNot Nothing Then
							.Parameters("@COD_PESSOA_EM_TREINAMENTO").Value = obj._CodPessoaEmTreinamento
						End If
						If obj._CodEscalaAbreviatura IsNot Nothing Then
							.Parameters("@COD_EAB").Value = obj._CodEscalaAbreviatura
						End If
						If .ExecuteNonQuery = 0 Then
							eApp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_ALOCACAOSingular")))
							oTrans.Rollback()
							oTrans.Dispose()
							oTrans = Nothing
						End If

					End With
					oCmd.Parameters.Clear()
					' @@IDENTITY is read on the same connection straight after the insert, so it
					' returns the key just generated for this row.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodEscalasAlocacao = CType(oCmd.ExecuteScalar, Integer)
				End Using
			Next
			' Committing only after the loop means either every row is saved or, after an error,
			' none is.
			oTrans.Commit()
			oTrans.Dispose()
			oTrans = Nothing
		Catch sqle As SqlClient.SqlException
			' Duplicate-key errors get the already-registered message, and every other SQL error
			' gets the generic save message.
			If sqle.Number = SQL_CHAVE_DUPLICADA Or sqle.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				eApp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_ALOCACAOSingular"), String.Empty), sqle)
			Else
				eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), sqle)
			End If
			If oTrans IsNot Nothing Then
				' A transaction that is already finished reports Connection as Nothing, and this
				' check skips the rollback in that case.
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
			Throw eApp
		Catch e As Exception
			eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			If oTrans IsNot Nothing Then
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
			Throw eApp
		Finally
			'   ----------
			'  | Desconecta |
			' | banco    |
			'  ----------
			DBControl.ReleaseDBConnection(oCn)
		End Try
		If Not eApp Is Nothing Then
			Throw eApp
		End If
	End Sub

	''' <summary>
	''' Inserts obj when _CodEscalasAlocacao is Nothing and otherwise updates the row with that key.
	''' Without Trans, it opens a connection from obj.CurrentDB, runs inside its own transaction,
	''' and commits and releases both. With Trans, whose object must be a SqlTransaction, the caller
	''' keeps control of commit, rollback and the connection.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOEscalaAlocacao, Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlConnection = Nothing
		Dim oSB As StringBuilder
		Dim eApp As ApplicationException = Nothing
		Dim bTransImportada As Boolean
		Dim bInsert As Boolean

		If Trans Is Nothing Then
			bTransImportada = False
			'  ---------
			' | Conecta |
			'  ---------
			Try
				oCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			End Try
		Else
			' bTransImportada records whether Trans came from the caller; every later commit,
			' rollback and release depends on it.
			bTransImportada = True
			oCn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If Trans Is Nothing Then
				' An internal transaction is created, so the insert and the identity read form a
				' single unit.
				Trans = oCn.BeginTransaction
			End If

			'   ------------------
			'  | Monta Statement  |
			' | de Insert ou Update |
			'  -------------------
			Using oCmd As New SqlCommand
				oCmd.Connection = oCn
				oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				oSB = New StringBuilder
				With oCmd
					' A Nothing key marks a new object, and the same object becomes an update
					' target once the key is read back after the insert.
					If obj._CodEscalasAlocacao Is Nothing Then
						'   Insert
						bInsert = True
						oSB.Append("INSERT INTO ESCALAS_ALOCACAO( ")
						oSB.Append("	COD_ESCALAS ")
						oSB.Append("	,COD_PESSOA ")
						oSB.Append("	,DESCRICAO ")
						oSB.Append("	,COD_PESSOA_EM_TREINAMENTO ")
						oSB.Append("	,COD_EAB ")
						oSB.Append(") VALUES ( ")
						oSB.Append("	@COD_ESCALAS ")
						oSB.Append("	,@COD_PESSOA ")
						oSB.Append("	,@DESCRICAO ")
						oSB.Append("	,@COD_PESSOA_EM_TREINAMENTO ")
						oSB.Append("	,@COD_EAB ")
						oSB.Append(") ")
					Else
						'   Update
						oSB.Append("UPDATE ESCALAS_ALOCACAO SET ")
						oSB.Append("	COD_ESCALAS = @COD_ESCALAS ")
						oSB.Append("	,COD_PESSOA = @COD_PESSOA ")
						oSB.Append("	,DESCRICAO = @DESCRICAO ")
						oSB.Append("	,COD_PESSOA_EM_TREINAMENTO = @COD_PESSOA_EM_TREINAMENTO ")
						oSB.Append("	,COD_EAB = @COD_EAB ")
						oSB.Append("WHERE	COD_ESCALAS_ALOCACAO = @COD_ESCALAS_ALOCACAO ")
						' The key parameter is added only for the update, because the insert lets
						' the database generate the key.
						oCmd.Parameters.AddWithValue("@COD_ESCALAS_ALOCACAO", obj._CodEscalasAlocacao.Value)
					End If

					If obj._CodEscalas IsNot Nothing Then
						.Parameters.AddWithValue("@COD_ESCALAS", obj._CodEscalas.Value)
					Else
						.Parameters.Add("@COD_ESCALAS", SqlDbType.Int)
						.Parameters("@COD_ESCALAS").Value = DBNull.Value
					End If
					
					If obj._CodPessoa IsNot Nothing Then
						.Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
					Else
						.Parameters.Add("@COD_PESSOA", SqlDbType.Int)
						.Parameters("@COD_PESSOA").Value = DBNull.Value
					End If
					
					' An empty description is stored as NULL, which CarregaDR reads back as
					' String.Empty.
					If obj._Descricao <> String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If
					
					If obj._CodPessoaEmTreinamento IsNot Nothing Then
						.Parameters.AddWithValue("@COD_PESSOA_EM_TREINAMENTO", obj._CodPessoaEmTreinamento)
					Else
						.Parameters.Add("@COD_PESSOA_EM_TREINAMENTO", SqlDbType.Int)
						.Parameters("@COD_PESSOA_EM_TREINAMENTO").Value = DBNull.Value
					End If
					
					If obj._CodEscalaAbreviatura IsNot Nothing Then
						.Parameters.AddWithValue("@COD_EAB", obj._CodEscalaAbreviatura)
					Else
						.Parameters.Add("@COD_EAB", SqlDbType.Int)
						.Parameters("@COD_EAB").Value = DBNull.Value
					End If
					
					.CommandText = oSB.ToString
					' Zero affected rows on an update means no row had that key any more. The
					' error is recorded, an internal transaction is rolled back, and Exit Try
					' skips the identity read and the commit. Finally still runs, and the error is
					' thrown afterwards.
					If .ExecuteNonQuery = 0 Then
						eApp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_ALOCACAOSingular")))
						If bTransImportada = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' The key is read back only after an insert, so an update keeps its existing key.
				If bInsert Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodEscalasAlocacao = CType(oCmd.ExecuteScalar, Integer)
				End If
			End Using

			'Commita a transacao....
			If bTransImportada = False Then
				' Only an internal transaction is committed here; a borrowed one is committed by
				' the caller.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch sqle As SqlClient.SqlException
			If sqle.Number = SQL_CHAVE_DUPLICADA Or sqle.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				eApp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_ALOCACAOSingular"), String.Empty), sqle)
			Else
				eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), sqle)
			End If
			' A borrowed transaction is never rolled back here, so the caller decides what to do
			' after the error.
			If bTransImportada = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw eApp
		Catch e As Exception
			eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			If bTransImportada = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw eApp
		Finally
			' This runs on every exit path, including the throws above, and releases only a
			' connection this method opened.
			If bTransImportada = False Then
				'   ----------
				'  | Desconecta |
				' | banco    |
				'  ----------
				DBControl.ReleaseDBConnection(oCn)
			End If
		End Try
		If Not eApp Is Nothing Then
			Throw eApp
		End If
	End Sub

	''' <summary>
	''' Deletes the row whose key is obj._CodEscalasAlocacao, with the same rules for borrowed and
	''' internal transactions as Salva. Errors are recorded in the Catch blocks and thrown only
	''' after the connection has been released.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEscalaAlocacao, Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlConnection = Nothing
		Dim oSB As StringBuilder
		Dim eApp As ApplicationException = Nothing
		Dim bTransImportada As Boolean

		If Trans Is Nothing Then
			bTransImportada = False
			'  ---------
			' | Conecta |
			'  ---------
			Try
				oCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			End Try
		Else
			bTransImportada = True
			oCn = CType(Trans.Connection, SqlConnection)
		End If

		Try
			If Trans Is Nothing Then
				Trans = oCn.BeginTransaction
			End If

			'   ------------------
			'  | Monta Statement  |
			' | de DELETE          |
			'  -------------------
			Using oCmd As New SqlCommand
				oCmd.Connection = oCn
				oCmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				With oCmd
					oSB = New StringBuilder
					oSB.Append("DELETE FROM ESCALAS_ALOCACAO ")
					oSB.Append("WHERE	COD_ESCALAS_ALOCACAO = @COD_ESCALAS_ALOCACAO ")

					' A Nothing key makes .Value throw before the delete runs, and the general
					' Catch wraps that as a removal error.
					.Parameters.AddWithValue("@COD_ESCALAS_ALOCACAO", obj._CodEscalasAlocacao.Value)

					.CommandText = oSB.ToString
					' The affected-row count is not checked, so deleting a key that no longer
					' exists completes without error.
					.ExecuteNonQuery()
				End With
			End Using

			'Commita a transacao....
			If bTransImportada = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch sqle As SqlClient.SqlException
			' A SQL error for remaining dependent rows gets its own message, and other SQL errors
			' get the generic removal message.
			If sqle.Number = SQL_POSSUI_DEPENDENCIAS Then
                eApp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_ALOCACAOSingular")), sqle)
			Else
                eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), sqle)
			End If
			If bTransImportada = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch e As Exception
            eApp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_ALOCACAOSingular")), e)
			If bTransImportada = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' Releasing the connection after the Try means it is returned even when an error was
		' recorded above.
		If bTransImportada = False Then
			'   ----------
			'  | Desconecta |
			' | banco    |
			'  ----------
			DBControl.ReleaseDBConnection(oCn)
		End If
		' The recorded error reaches the caller only here, after any internal transaction has been
		' rolled back and the connection released.
		If Not eApp Is Nothing Then
			Throw eApp
		End If
	End Sub

End Class
