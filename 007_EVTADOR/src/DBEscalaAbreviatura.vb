Imports SyleNia
Imports TeldeRex

''' <summary>
''' All members are Shared. Without Trans, each public method opens its own connection through
''' DBControl and releases it before returning or throwing. With Trans, it uses Trans.Connection
''' and leaves the connection and transaction to the caller.
''' </summary>
Public Class DBEscalaAbreviatura
	Friend BOEscalaAbreviatura As Object

	''' <summary>
	''' Carrega objeto a partir do banco de dados
	''' </summary>
	''' <param name="obj">Objeto a ser carregado</param>
	''' <param name="CodEab">Chave de acesso a tabela</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	Public Shared Function Carrega(ByRef obj As BOEscalaAbreviatura, _
						  ByVal CodEab As Int32, _
						  Optional ByVal Trans As Object = Nothing) As Boolean

		' obj must not be Nothing, because its CurrentDB picks the database before anything is
		' loaded. When no row has COD_EAB = CodEab the result is False and obj is left
		' unchanged.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim found As Boolean = False

		' Se nao existir transacao, abre conexao com o banco de dados
		' Caso contrario, recupera conexao da transacao
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			'Constroi o SQL
			sql = New Text.StringBuilder
			' SqlSelect ends with a space after the alias, so the WHERE below can follow it
			' directly.
			sql.Append(SqlSelect)

			'Cria o comando 
			sql.Append("WHERE  COD_EAB = @COD_EAB ")
			Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
				cmd.Parameters.AddWithValue("@COD_EAB", CodEab)

				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = cmd.ExecuteReader
				If dr.Read Then
					found = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
		End Try

		'se a trasação for local, libera a conexão.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		' Errors are held in ex until the local connection is released, so a failed read does
		' not leave it open.
		If Not ex Is Nothing Then
			Throw ex
		End If

		Return found

	End Function
	''' <summary>
	''' Carrega um vetor de objetos a partir do banco de dados
	''' </summary>
	''' <param name="Filtro">Filtro que determina quais objetos deverao ser carregados.
	''' Se o filtro for nulo, nenhum filtro sera aplicado</param>
	''' <param name="nMaxReg">Numero maximo de registros a serem carregados. Se o numero maximo de registros for zero ou negativo, 
	''' entao nao havera limite no numero de registros carregados</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaAbreviatura, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaAbreviatura()
		'monta contexto.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim ex As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim alItens As New ArrayList
		Dim obj As BOEscalaAbreviatura

		'se a transação não for passada por parametro, abre conexão com o BD.
		If Trans Is Nothing Then
			Try
				' This method always uses the production database, whatever CurrentDB a
				' BOEscalaAbreviatura carries.
				cn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch e As Exception
				Throw New ApplicationException("EscalaAbreviatura: " & "Erro durante a conexão com o banco de dados. ", e)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand
				'constroi o SQL
				sql = New Text.StringBuilder

				sql.Append(SqlSelect)

				'monta clausula top no select.
				If nMaxReg > 0 Then
					sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				'aplica o filtro a consulta.
				MontaFiltros(Filtro, sql, cmd, bWhere)

				'cria o comando 
				cmd.CommandText = sql.ToString
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				' There is no ORDER BY, so the server decides the order of rows and which rows
				' TOP keeps.
				dr = cmd.ExecuteReader
				'carrega o objeto.
				While dr.Read
					obj = New BOEscalaAbreviatura
					CarregaDR(dr, obj)
					alItens.Add(obj)
				End While

				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException("Erro durante a carga do array de EscalaAbreviatura. ", e)
		End Try

		'se a trasação for local, libera a conexão.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not ex Is Nothing Then
			Throw ex
		End If


		' An empty result gives an empty array, not Nothing.
		Return CType(alItens.ToArray(GetType(BOEscalaAbreviatura)), BOEscalaAbreviatura())
	End Function


	''' <summary>
	''' Carrega objeto a partir do banco de dados
	''' </summary>
	''' <param name="obj">Objeto a ser carregado</param>
	''' <param name="Abreviatura">String com Abreviatura</param>
	''' <param name="Nome">String com Nome</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	Public Shared Function CarregaAK1(ByRef obj As BOEscalaAbreviatura, _
								ByVal Abreviatura As String, _
								 ByVal Nome As String, _
								  Optional ByVal Trans As Object = Nothing)
		' Abreviatura and Nome must both match exactly, and only the first row read is loaded.
		' The function has no declared return type, so the Boolean is returned as Object.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim found As Boolean = False

		' Se nao existir transacao, abre conexao com o banco de dados
		' Caso contrario, recupera conexao da transacao
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			Using cmd As New SqlClient.SqlCommand

				'Constroi o SQL
				sql = New Text.StringBuilder
				sql.Append(SqlSelect)

				'Cria o comando 
				sql.Append("WHERE  ABREVIATURA = @ABREVIATURA ")
				cmd.Parameters.AddWithValue("@ABREVIATURA", Abreviatura)
				sql.Append("AND  NOME = @NOME ")
				cmd.Parameters.AddWithValue("@NOME", Nome)
				cmd.CommandText = sql.ToString
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = cmd.ExecuteReader
				If dr.Read Then
					found = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
		End Try

		'se a trasação for local, libera a conexão.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not ex Is Nothing Then
			Throw ex
		End If

		Return found

	End Function
	''' <summary>
	''' Carrega uma lista de itens
	''' </summary>
	''' <param name="oList">Objeto ESCALAS_ABREVIATURAS que receberao os itens carregados </param>
	''' <param name="Filtro">Filtro que determina quais itens deverao ser carregados.
	''' Se o filtro for nulo, nenhum filtro sera aplicado</param>
	''' <param name="oExceptionList">Objeto ESCALAS_ABREVIATURAS que contem as chaves a serem excluidas do resultado</param>
	''' <param name="nMaxReg">Numero maximo de registros a serem carregados. Se o numero maximo de registros for zero ou negativo, 
	''' entao nao havera limite no numero de registros carregados</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	''' <param name="UseDB">Indica qual banco de dados deve ser utilizado para realizar o acesso aos dados. Se não for informado 
	''' será utilizado o banco de produção. O valor informado só será considerado
	''' quando o parametro Trans não estiver preenchido.</param>
	''' <remarks>Utilize este metodo para carregar listas e combos.</remarks>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
								ByVal Filtro As FiltroEscalaAbreviatura, _
								ByVal oExceptionList As Object, _
								Optional ByVal nMaxReg As Int32 = 0, _
								Optional ByVal Trans As Object = Nothing, _
								Optional ByVal UseDB As eDatabases = eDatabases.Producao)

		'monta contexto.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim ex As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dbex As Exception

		'se a transação não for passada por parametro, abre conexão com o BD.
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(UseDB)
			Catch e As Exception
				dbex = e
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			End Try
		Else
			cn = Trans.Connection
		End If

		Try
			'cria o comando 
			Using cmd As New SqlClient.SqlCommand

				'constroi o SQL
				sql = New Text.StringBuilder
				' This query lists COD_EAB first, unlike SqlSelect, and has no TSTAMP. The
				' reads below and ORDER BY 2 depend on this column order. The alias P is
				' required because MontaFiltros prefixes its columns with P.
				sql.Append("SELECT	")

				'monta clausula top no select.
				If nMaxReg > 0 Then
					' TOP is written right after SELECT here, so no Replace is needed.
					sql.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If

				sql.Append("COD_EAB, ABREVIATURA, NOME, TURNO_PLANTAO ")
				sql.Append("FROM	ESCALAS_ABREVIATURAS AS P ")

				'aplica o filtro a consulta.
				MontaFiltros(Filtro, sql, cmd, bWhere)


				'exclui os codigos listados em oExceptionList do resultado
				If Not oExceptionList Is Nothing Then
					' An empty exception list adds no clause, since NOT IN with no values is
					' invalid SQL.
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sql.Append(" WHERE ")
							bWhere = True
						Else
							sql.Append(" AND ")
						End If
						sql.Append(" COD_EAB NOT IN ( ")
						Dim i As SyleNia.ListItem
						Dim sb As Text.StringBuilder = New Text.StringBuilder()
						Dim nExc As Int32 = 0
						For Each i In oExceptionList.Items
							If sb.Length > 0 Then
								sb.Append(",")
							End If
							' One parameter is made per excluded item, so three items give
							' "COD_EAB NOT IN ( @EXC0,@EXC1,@EXC2 )".
							sb.Append("@EXC" & nExc.ToString())
							cmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), i.Value)
							nExc += 1
						Next
						sql.Append(sb.ToString())
						sql.Append(" ) ")
					End If
				End If
				'ordem padrao.
				sql.Append("ORDER BY 2 ")

				' ORDER BY 2 sorts by ABREVIATURA, the second column of this SELECT.
				cmd.CommandText = sql.ToString
				cmd.Connection = cn

				If Not Trans Is Nothing Then
					cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = cmd.ExecuteReader

				' The list is cleared only after the query has run, so a failed query leaves
				' the earlier items in place. A failure while reading leaves a partial list.
				oList.Items.Clear()
				While dr.Read
					' The text is NOME (column 2) and the value is COD_EAB (column 0).
					oList.Items.Add(New ListItem(dr(2), dr(0)))
				End While

				dr.Close()
				dr = Nothing
			End Using
		Catch e As Exception
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabESCALAS_ABREVIATURASPlural")), e)
		End Try

		'se a trasação for local, libera a conexão.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not ex Is Nothing Then
			Throw ex
		End If

	End Sub

	''' <summary>
	''' Monta string de filtragem do SQL
	''' </summary>
	''' <param name="Filtro">Filtro que determina quais objetos deverao ser carregados</param>
	''' <param name="sb">Ponteiro para o StringBuilder que contem o SQL</param>
	''' <param name="oCmd">Ponteiro para o SqlCommand</param>
	''' <param name="bWhere">Diz se ja foi escrito o comando Where no SQL</param>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaAbreviatura, _
									  ByRef sb As Text.StringBuilder, _
									  ByRef oCmd As SqlClient.SqlCommand, _
									  ByRef bWhere As Boolean)

		'se o ponteiro estiver nulo, nao retorna nenhuma clausula de filtragem.
		If Filtro Is Nothing Then Return

		' In Visual Basic a Nothing string equals String.Empty, so both Nothing and "" skip
		' this filter. The value goes to LIKE unchanged, so wildcards such as % must come from
		' the caller. bWhere is ByRef so the caller knows whether to continue with AND. The
		' parameter names are fixed, so this can be applied only once per command.
		If Filtro.Abreviatura <> String.Empty Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.ABREVIATURA LIKE @Abreviatura ")
			oCmd.Parameters.AddWithValue("@Abreviatura", Filtro.Abreviatura)
		End If


		If Not Filtro.CodEab Is Nothing Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EAB = @CodEab ")
			oCmd.Parameters.AddWithValue("@CodEab", Filtro.CodEab.Value)
		End If


		If Not Filtro.CodEabI Is Nothing Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' CodEabI and CodEabF are inclusive bounds. If CodEab is also set, all three
			' conditions apply together.
			sb.Append("	P.COD_EAB >= @CodEabI ")
			oCmd.Parameters.AddWithValue("@CodEabI", Filtro.CodEabI.Value)
		End If


		If Not Filtro.CodEabF Is Nothing Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EAB <= @CodEabF ")
			oCmd.Parameters.AddWithValue("@CodEabF", Filtro.CodEabF.Value)
		End If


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


		If Not Filtro.TurnoPlantao Is Nothing Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TURNO_PLANTAO = @TurnoPlantao ")
			oCmd.Parameters.AddWithValue("@TurnoPlantao", Filtro.TurnoPlantao.Value)
		End If


	End Sub
	''' <summary>
	''' Retorna o select com os campos da tabela do objeto
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As Text.StringBuilder

		'cria instancia do string builder.
		sb = New Text.StringBuilder

		'define o sql.
		sb.Append("SELECT	ABREVIATURA ")
		sb.Append("	,COD_EAB ")
		sb.Append("	,NOME ")
		sb.Append("	,TURNO_PLANTAO ")
		' TSTAMP is returned as INT, and Salva compares that value with the column cast
		' to INT, so the two casts must stay in step.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")

		sb.Append("FROM	ESCALAS_ABREVIATURAS P ")

		Return sb.ToString

	End Function
	''' <summary>
	''' Carrega objeto de negocio com o data reader fornecido.
	''' </summary>
	''' <param name="oDR">Ponteiro para o SqlDataReader</param>
	''' <param name="obj">Objeto de negocio a ter os dados preenchidos</param>
	''' <remarks> A ordem dos campos no SqlDataReader deve ser identica a ordem do sql gerado pela função SqlSelect.</remarks>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, _
								   ByRef obj As BOEscalaAbreviatura)

		' Columns are read by name, so the reader must contain ABREVIATURA, COD_EAB, NOME,
		' TURNO_PLANTAO and TSTAMP. NULL text becomes String.Empty and other NULLs become
		' Nothing. Salva writes String.Empty back as NULL, so the two round-trip.
		With obj

			If Not oDR.Item("ABREVIATURA") Is DBNull.Value Then
				._Abreviatura = CType(oDR.Item("ABREVIATURA"), Global.System.String)
			Else
				._Abreviatura = String.Empty
			End If

			If Not oDR.Item("COD_EAB") Is DBNull.Value Then
				._CodEab = oDR.Item("COD_EAB")
			Else
				._CodEab = Nothing
			End If

			If Not oDR.Item("NOME") Is DBNull.Value Then
				._Nome = CType(oDR.Item("NOME"), Global.System.String)
			Else
				._Nome = String.Empty
			End If

			If Not oDR.Item("TURNO_PLANTAO") Is DBNull.Value Then
				._TurnoPlantao = oDR.Item("TURNO_PLANTAO")
			Else
				._TurnoPlantao = Nothing
			End If

			If Not oDR.Item("TSTAMP") Is DBNull.Value Then
				._Tstamp = oDR.Item("TSTAMP")
			Else
				._Tstamp = Nothing
			End If

		End With

	End Sub
	''' <summary>
	''' Salva o objeto no banco de dados
	''' </summary>
	''' <param name="obj">Objeto a ser criado ou atualizado</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	Public Shared Sub Salva(ByRef obj As BOEscalaAbreviatura, Optional ByVal Trans As Object = Nothing)

		'monta contexto.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		' bExternalTrans is True when the caller passed Trans. Only when it is False does this
		' method begin, commit or roll back its own transaction and release the connection.
		Dim bExternalTrans As Boolean
		Dim Insert As Boolean


		'Verifica se existe transacao valida
		If Trans Is Nothing Then
			bExternalTrans = False

			'Abre uma conexão com o banco de dados.
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try
			'se não for transação iniciada externamente, inicia localmente.
			If Not bExternalTrans Then Trans = cn.BeginTransaction

			'cria o comando 
			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				'constroi o SQL

				sql = New Text.StringBuilder
				'define se eh INSERT ou UPDATE
				With cmd
					' A Nothing _CodEab marks a new record, so it is inserted and the database
					' generates the code.
					If obj._CodEab Is Nothing Then
						Insert = True
						sql.Append("INSERT INTO ESCALAS_ABREVIATURAS( ")
						sql.Append("	ABREVIATURA ")
						sql.Append("	,NOME ")
						sql.Append("	,TURNO_PLANTAO ")
						sql.Append(") VALUES ( ")
						sql.Append("	@ABREVIATURA ")
						sql.Append("	,@NOME ")
						sql.Append("	,@TURNO_PLANTAO ")
						sql.Append(") ")
					Else
						sql.Append("UPDATE ESCALAS_ABREVIATURAS SET ")
						sql.Append("	ABREVIATURA = @ABREVIATURA ")
						sql.Append("	,NOME = @NOME ")
						sql.Append("	,TURNO_PLANTAO = @TURNO_PLANTAO ")
						sql.Append("WHERE	COD_EAB = @COD_EAB ")
						.Parameters.AddWithValue("@COD_EAB", obj._CodEab.Value)
						' If another save changed or removed the row after it was loaded, the
						' stamp no longer matches, no row is updated and ExecuteNonQuery
						' returns 0.
						sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If


					If obj._Abreviatura <> String.Empty Then
						.Parameters.AddWithValue("@ABREVIATURA", obj._Abreviatura)
					Else
						' Empty text is stored as NULL, typed VarChar because there is no
						' value to infer a type from.
						.Parameters.Add("@ABREVIATURA", SqlDbType.VarChar)
						.Parameters("@ABREVIATURA").Value = DBNull.Value
					End If


					If obj._Nome <> String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If


					If Not obj._TurnoPlantao Is Nothing Then
						.Parameters.AddWithValue("@TURNO_PLANTAO", obj._TurnoPlantao)
					Else
						.Parameters.Add("@TURNO_PLANTAO", SqlDbType.Bit)
						.Parameters("@TURNO_PLANTAO").Value = DBNull.Value
					End If


					'cria o comando 
					.CommandText = sql.ToString
					' Zero rows means the stamp check failed or nothing was inserted. The
					' change is rolled back and reported as altered by someone else.
					If .ExecuteNonQuery = 0 Then
						ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_ABREVIATURASSingular")))
						If Not bExternalTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						' Exit Try skips the commit. Finally still releases the connection,
						' and ex is thrown after the Try.
						Exit Try
					End If
				End With

				'recupera o código autonumerado
				If Insert = True Then
					'procura pelo ultimo codigo inserido

					cmd.Parameters.Clear()
					' This runs on the same connection and transaction, after the INSERT
					' parameters are cleared. @@IDENTITY is the last identity made in this
					' session, which includes identities made by triggers.
					cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodEab = CInt(cmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				cmd.Parameters.Clear()
				cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ESCALAS_ABREVIATURAS WHERE COD_EAB = @COD_EAB"
				cmd.Parameters.AddWithValue("@COD_EAB", obj._CodEab.Value)
				obj._Tstamp = CInt(cmd.ExecuteScalar)
			End Using

			If Not bExternalTrans Then
				' The commit comes only after the identity is read, so a failure there rolls
				' the insert back.
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If


			'se for por alguma restrição de integridade referencial.
		Catch s As SqlClient.SqlException
			'Constraint violation (FK ou PK)
			If s.Number = SQL_CHAVE_DUPLICADA Or s.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				' 2601 and 2627 are SQL Server duplicate-key errors on a unique index or
				' constraint. The message names ABREVIATURA and NOME as the pair that may not
				' repeat.
				ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_ABREVIATURASSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEscalasAbreviaturasColABREVIATURA"), ML.Valor("frmEscalasAbreviaturasColNOME"))), s)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), s)
			End If

			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing here still runs Finally, so the connection is released first.
			Throw ex
		Catch e As Exception
			'se não for transação iniciada externamente, realiza o rollback.
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw ex
		Finally
			'se a trasação for local, libera a conexão.
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(cn)
			End If
		End Try

		'lanca excessao
		If Not ex Is Nothing Then
			Throw ex
		End If

	End Sub
	''' <summary>
	''' Remove a Abreviatura do banco de dados
	''' </summary>
	''' <param name="obj">Objeto a ser removido</param>
	''' <param name="Trans">Transacao que deve ser utilizada para acessar o banco de dados</param>
	Public Shared Sub Remove(ByRef obj As BOEscalaAbreviatura, Optional ByVal Trans As Object = Nothing)


		'monta contexto.
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sql As Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

		'Verifica se existe transacao valida
		If Trans Is Nothing Then
			bExternalTrans = False
			'Abre uma conexão com o banco de dados.
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch e As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If

		Try
			'se não for transação iniciada externamente, inicia localmente.
			If Not bExternalTrans Then Trans = cn.BeginTransaction

			'cria o comando 
			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = cn
				cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				With cmd

					'constroi o SQL
					sql = New Text.StringBuilder
					sql.Append("DELETE FROM ESCALAS_ABREVIATURAS ")
					sql.Append("WHERE	COD_EAB = @COD_EAB ")
					' _CodEab must have a value. Nothing makes .Value throw, and that is
					' reported as a removal error.
					.Parameters.AddWithValue("@COD_EAB", obj._CodEab.Value)
					.CommandText = sql.ToString
					' The row count is not checked, so removing a code that no longer exists
					' raises no error.
					.ExecuteNonQuery()

				End With
			End Using

			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch s As SqlClient.SqlException
			'se for por alguma restrição de integridade referencial.
			If s.Number = SQL_POSSUI_DEPENDENCIAS Then
				' 547 is the SQL Server constraint conflict error, raised when other rows
				' still reference this abbreviation.
				ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), s)
			Else
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), s)
			End If
			'se não for transação iniciada externamente, realiza o rollback.
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch e As Exception
			'se não for transação iniciada externamente, realiza o rollback.
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_ABREVIATURASSingular")), e)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, the catches here do not throw. The connection is released first and ex
		' is thrown after.
		If Not bExternalTrans Then
			'libera a conexão.
			DBControl.ReleaseDBConnection(cn)
		End If

		'lanca excessao
		If Not ex Is Nothing Then
			Throw ex
		End If

	End Sub

End Class
