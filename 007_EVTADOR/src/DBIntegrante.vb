' Reads and writes rows of the INTEGRANTES table, where each row links a team code, a person code
' and a configuration string. It returns them as BOIntegrante objects, list items, a DataTable,
' code arrays and per-team counts. Most methods use a transaction the caller passes in, along with
' its connection. When none is given they open a connection and release it at the end. They build
' SQL in a StringBuilder with named parameters and wrap any failure in an ApplicationException
' whose text is built with ML.Valor. SqlSelect supplies the columns CarregaDR reads, MontaFiltros
' appends WHERE/AND conditions from a FiltroIntegrante, and Salva compares the TSTAMP that
' CarregaDR stored to detect concurrent changes.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Partial Public Class DBIntegrante
	'Implementação do acesso a dados para o objeto de negócios Integrante

	'Status: 5 - Depurado a fundo? (0-Não,5-Sim): 3
	' Esse valor é mantido pelo fonte gerador como distintivo para evitar
	' a regeração de arquivos fonte que tenham sido aprovados em teste.
	' Ao alterar manualmente este arquivo, lembre-se de ajustar esta informação!
	' Remova o campo de status para que o gerador não force mais o arquivo.

	Friend BOIntegrante As Object

	''' <summary>
	''' Carrega um objeto Integrante.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOIntegrante, ByVal CodIntegrante As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		' Looks up one row by COD_INTEGRANTE and fills obj in place through CarregaDR, returning
		' True when it is found. When no row matches, obj is left untouched and False comes back.
		' obj must not be Nothing, because its CurrentDB picks the database when no transaction is
		' given. A query failure is held in appException so the reader is closed and an owned
		' connection released before it is rethrown.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bEncontrou As Boolean = False

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' Connection failures are rethrown at once, before any query runs, wrapped in the
				' WErroDeConexaoBD message with the original as inner exception.
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			' Trans is typed Object, so Connection here and Transaction below are bound late at
			' runtime. The caller keeps ownership of that connection, which is why it is released
			' only when Trans was not given.
			Cnn = Trans.Connection
		End If

		Try
			SQL = New StringBuilder
			SQL.Append(SqlSelect)
			SQL.Append("WHERE  P.COD_INTEGRANTE = @COD_INTEGRANTE ")

			Using Cmd As New SqlCommand(SQL.ToString, Cnn)
				Cmd.Parameters.AddWithValue("@COD_INTEGRANTE", CodIntegrante)
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação
				DR = Cmd.ExecuteReader

				' Only the first row is read, so the result is True as soon as one row matches the
				' code.
				If DR.Read Then
					bEncontrou = True
					CarregaDR(DR, obj)
				End If
				DR.Close()
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
		End Try

		' Release happens before the rethrow below, so a failed query does not leave an owned
		' connection held.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return bEncontrou

	End Function


	''' <summary>
	''' Overload que carrega um objeto Integrante baseado em seus campos chaves alternativos.
	''' </summary>
	Public Overloads Shared Function CarregaAK1(ByRef obj As BOIntegrante, ByVal CodEquipe As Nullable(Of Integer), ByVal CodPessoa As Nullable(Of Integer), ByVal Configuracao As String, Optional ByVal Trans As Object = Nothing)

		' Same flow as Carrega, but the row is located by team, person and configuration together.
		' CodEquipe and CodPessoa are read through .Value, so passing either without a value
		' raises inside the Try and surfaces as the WErroDuranteCargaDo load error. The result is
		' True when a row was found and loaded into obj.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bEncontrou As Boolean = False

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.Append(SqlSelect)
				SQL.Append("WHERE  P.COD_EQUIPE = @COD_EQUIPE ")
				Cmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
				SQL.Append("AND  P.COD_PESSOA = @COD_PESSOA ")
				Cmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa.Value)
				SQL.Append("AND  P.CONFIGURACAO = @CONFIGURACAO ")
				Cmd.Parameters.AddWithValue("@CONFIGURACAO", Configuracao)

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação
				DR = Cmd.ExecuteReader

				If DR.Read Then
					bEncontrou = True
					CarregaDR(DR, obj)
				End If
				DR.Close()
				' DR is set to Nothing once closed, so an exception after this point hands Nothing
				' to FechaDataReader rather than the closed reader.
				DR = Nothing

			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return bEncontrou

	End Function


	''' <summary>
	''' Fills oList with one item per INTEGRANTES row matching Filtro, built from a 'team - person'
	''' label and COD_INTEGRANTE, and leaves out every code given as a Value in oExceptionList. Both
	''' lists are late bound and need an Items collection. oList is cleared only after the query has
	''' run, so a failing query leaves its old items in place.
	''' </summary>
	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIntegrante, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				' List loads always use the Producao database, unlike Carrega, Salva and Remove,
				' which take the database from obj.CurrentDB.
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.Append("SELECT")
				SQL.Append(vbTab)

				' An nMaxReg of 0 or less adds no TOP clause, so all matching rows come back; 50
				' gives 'SELECT\tTOP 50 COD_INTEGRANTE, ...'.
				If nMaxReg > 0 Then SQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' The label casts both codes to text, so team 12 and person 345 show as '12 -
				' 345'. ORDER BY 2 then sorts these strings as text, placing '10 - 1' before '9 -
				' 1'.
				SQL.Append("COD_INTEGRANTE, CAST(COD_EQUIPE AS VARCHAR(11)) + ' - ' + CAST(COD_PESSOA AS VARCHAR(11)) ")
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("INTEGRANTES AS P ")

				' MontaFiltros may or may not write the WHERE. bWhere comes back True when it did,
				' so the exclusion clause below knows whether to open with WHERE or AND.
				MontaFiltros(Filtro, SQL, Cmd, bWhere)
				If oExceptionList IsNot Nothing Then
					If oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							SQL.Append(" WHERE ")
							bWhere = True
						Else
							SQL.Append(" AND ")
						End If
						' Each excluded code gets its own parameter, so three items produce
						' 'COD_INTEGRANTE NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )'. An empty
						' Items collection adds no clause at all, because an empty NOT IN list
						' would not parse.
						SQL.Append(" COD_INTEGRANTE NOT IN ( ")
						Dim oExceptionCodes As New Text.StringBuilder
						Dim itemException As SyleNia.ListItem
						Dim nException As Integer = 0
						For Each itemException In oExceptionList.Items
							If oExceptionCodes.Length > 0 Then oExceptionCodes.Append(",")
							oExceptionCodes.Append("@EXCECAO" & nException.ToString)
							Cmd.Parameters.AddWithValue("@EXCECAO" & nException.ToString, itemException.Value)
							nException += 1
						Next
						SQL.Append(oExceptionCodes.ToString)
						SQL.Append(" ) ")
					End If
				End If
				SQL.Append("ORDER BY 2 ")

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader

				oList.Items.Clear()
				While DR.Read
					oList.Items.Add(New SyleNia.ListItem(DR(1), DR(0)))
				End While

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

	End Sub

	''' <summary>
	''' Rotina de carga de objetos pela chave estrangeira da tabela EQUIPES
	''' </summary>
	''' <param name="oList">Lista onde serão carregados os objetos</param>
	''' <param name="CodEquipe">Chave estrangeira usada para filtro de carga</param>
	''' <param name="Dentro">Indica se carrega dentro ou fora do filtro</param>
	''' <param name="Filtro">Objeto de filtro para carga de listas</param>
	''' <param name="nMaxReg">Número máximo de registros a carregar</param>
	''' <remarks>Método automático</remarks>
	Public Shared Sub CarregaListaFKCodEquipe(ByVal oList As Object, ByVal CodEquipe As Nullable(Of Integer), ByVal Configuracao As String, ByVal Dentro As Boolean, ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		' Fills oList with people for a team and configuration. With Dentro True it lists people
		' that have an INTEGRANTES row for that pair. With Dentro False it lists active people
		' whose FUNCOES_PROFISSIONAIS row has INTEGRANTE = 1 and who have no such row yet. Alias P
		' is PESSOAS here, so any condition MontaFiltros adds is checked against PESSOAS columns.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder

				' DISTINCT keeps each person once even when the join yields several INTEGRANTES
				' rows for them.
				SQL.Append("SELECT DISTINCT ")
				If nMaxReg > 0 Then SQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				'The database SELECT part.
				SQL.Append(" P.COD_PESSOA, P.NOME, P.COD_FP as FUNCAO, FP.NOME_CURTO as NOMEFUNCAO ")

				'The database FROM part.
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("PESSOAS P ")
				SQL.Append("INNER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = P.COD_FP ")

				' The inner join limits the result to people present in INTEGRANTES. The team and
				' configuration conditions for this branch are added only after MontaFiltros.
				If Dentro Then
					SQL.Append(" INNER JOIN INTEGRANTES F    ON P.COD_PESSOA = F.COD_PESSOA ")
				Else
					' The outside branch writes its own WHERE and sets bWhere, so MontaFiltros
					' continues with AND.
					SQL.Append(" WHERE P.ATIVO = 1 ")
					SQL.Append(" AND P.COD_PESSOA NOT IN ( ")
					SQL.Append("     SELECT  COD_PESSOA ")
					SQL.Append("     FROM    INTEGRANTES ")
					SQL.Append("     WHERE   COD_EQUIPE = @CodEquipe ")
					SQL.Append("	    AND     CONFIGURACAO = @Configuracao ")
					SQL.Append(" ) ")
					SQL.Append("AND  FP.INTEGRANTE = 1 ")
					Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
					Cmd.Parameters.AddWithValue("@Configuracao", Configuracao)
					bWhere = True
				End If

				MontaFiltros(Filtro, SQL, Cmd, bWhere)

				' These conditions come after MontaFiltros, so they open the WHERE only when the
				' filter added none.
				If Dentro Then
					If Not bWhere Then
						SQL.Append(" WHERE ")
						bWhere = True
					Else
						SQL.Append(" AND ")
					End If
					SQL.Append("	F.COD_EQUIPE = @CodEquipe ")
					Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
					SQL.Append("	AND F.CONFIGURACAO = @Configuracao ")
					Cmd.Parameters.AddWithValue("@Configuracao", Configuracao)
				End If

				SQL.Append("ORDER BY 2 ")

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader

				oList.Items.Clear()
				While DR.Read
					' Each item's label is 'NOME - NOMEFUNCAO' and its value is COD_PESSOA, taken
					' by column position 1, 3 and 0 of the SELECT above.
					oList.Items.Add(New SyleNia.ListItem(String.Format("{0} - {1}", DR(1), DR(3)), DR(0)))
				End While

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

	End Sub

	''' <summary>
	''' Rotina de carga de objetos pela chave estrangeira da tabela PESSOAS
	''' </summary>
	''' <param name="oList">Lista onde serão carregados os objetos</param>
	''' <param name="CodPessoa">Chave estrangeira usada para filtro de carga</param>
	''' <param name="Dentro">Indica se carrega dentro ou fora do filtro</param>
	''' <param name="Filtro">Objeto de filtro para carga de listas</param>
	''' <param name="nMaxReg">Número máximo de registros a carregar</param>
	''' <remarks>Método automático</remarks>
	Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object, ByVal CodPessoa As Nullable(Of Integer), ByVal Configuracao As String, ByVal Dentro As Boolean, ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Mirrors CarregaListaFKCodEquipe from the person's side, listing teams from EQUIPES.
		' Dentro True gives the teams where the person has a row under the configuration. Dentro
		' False gives every team where they have none; unlike the person list, this branch has no
		' active-flag condition. Items show team NOME and carry COD_EQUIPE, and MontaFiltros
		' conditions apply to EQUIPES as alias P.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder

				SQL.Append("SELECT DISTINCT ")
				If nMaxReg > 0 Then SQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				'The database SELECT part.
				SQL.Append(" P.COD_EQUIPE, P.NOME ")

				'The database FROM part.
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("EQUIPES P ")

				If Dentro Then
					SQL.Append(" INNER JOIN INTEGRANTES F    ON P.COD_EQUIPE = F.COD_EQUIPE ")
				Else
					SQL.Append(" WHERE   P.COD_EQUIPE NOT IN ( ")
					SQL.Append("     SELECT  COD_EQUIPE ")
					SQL.Append("     FROM    INTEGRANTES ")
					SQL.Append("     WHERE   COD_PESSOA = @CodPessoa ")
					SQL.Append("	    AND     CONFIGURACAO = @Configuracao ")
					SQL.Append(" ) ")
					Cmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
					Cmd.Parameters.AddWithValue("@Configuracao", Configuracao)
					bWhere = True
				End If

				MontaFiltros(Filtro, SQL, Cmd, bWhere)

				If Dentro Then
					If Not bWhere Then
						SQL.Append(" WHERE ")
						bWhere = True
					Else
						SQL.Append(" AND ")
					End If
					SQL.Append("	F.COD_PESSOA = @CodPessoa ")
					Cmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
					SQL.Append("	AND F.CONFIGURACAO = @Configuracao ")
					Cmd.Parameters.AddWithValue("@Configuracao", Configuracao)
				End If

				SQL.Append("ORDER BY 2 ")

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader

				oList.Items.Clear()
				While DR.Read
					' Convert.ToString turns a NULL NOME into an empty label instead of failing.
					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(DR(1)), DR(0)))
				End While

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException
	End Sub

	''' <summary>
	''' Carrega um array com os objetos da tabela Integrante
	''' </summary>
	''' <param name="Filtro">Objeto de filtro usado para refinar a carga.</param>
	''' <param name="nMaxReg">Numero máximo de objetos a ser carregado.</param>
	''' <param name="Trans">Transação de banco de dados.</param>
	''' <returns>Array carregado.</returns>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOIntegrante()

		' Returns one BOIntegrante per row matching Filtro, each filled by CarregaDR, as a typed
		' array. No match gives an empty array. No ORDER BY is added, so rows come in whatever
		' order the database returns them.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim oArray As New ArrayList
		Dim oIntegrante As BOIntegrante


		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.Append(SqlSelect)

				' Replace works on the SqlSelect text, whose only 'SELECT' is its first word;
				' nMaxReg 20 turns it into 'SELECT TOP 20\tCOD_EQUIPE ...'.
				If nMaxReg > 0 Then SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

				MontaFiltros(Filtro, SQL, Cmd, bWhere)

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader

				Do While DR.Read

					oIntegrante = New BOIntegrante
					CarregaDR(DR, oIntegrante)
					oArray.Add(oIntegrante)

				Loop

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		' Passing the element type makes ToArray return a BOIntegrante() rather than Object().
		Return oArray.ToArray(GetType(BOIntegrante))

	End Function

	''' <summary>
	''' Monta dinamicamente a cláusula WHERE da instrução SQL que vai consultar as pessoas/equipe filtrando um filtro de um formulário de pesquisa.
	''' </summary>
	''' <param name="Filtro">Objeto de filtro para carga de listas</param>
	''' <param name="sb">String que está sendo usada na SQL</param>
	''' <param name="oCmd">Objeto comando para que possa ter os parâmetros adicionados</param>
	''' <param name="bWhere">Indica se já foi colocado o WHERE no texto</param>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroIntegrante, ByRef sb As Text.StringBuilder, _
		ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		' Appends one condition per filled field of Filtro and adds a matching named parameter to
		' oCmd. The first condition opens with WHERE only if bWhere is False; the rest join with
		' AND. Equality, lower bound (suffix I) and upper bound (suffix F) combine, so CodEquipeI
		' 10 and CodEquipeF 20 give ' WHERE \tP.COD_EQUIPE >= @CodEquipeI  AND \tP.COD_EQUIPE <=
		' @CodEquipeF '. Every condition names alias P, and a Nothing Filtro leaves both text and
		' bWhere unchanged.
		If Filtro Is Nothing Then Exit Sub

		If Filtro.CodEquipe IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE = @CodEquipe ")
			oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
		End If

		If Filtro.CodEquipeI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
			oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
		End If

		If Filtro.CodEquipeF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
			oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
		End If

		If Filtro.CodIntegrante IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_INTEGRANTE = @CodIntegrante ")
			oCmd.Parameters.AddWithValue("@CodIntegrante", Filtro.CodIntegrante.Value)
		End If

		If Filtro.CodIntegranteI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_INTEGRANTE >= @CodIntegranteI ")
			oCmd.Parameters.AddWithValue("@CodIntegranteI", Filtro.CodIntegranteI.Value)
		End If

		If Filtro.CodIntegranteF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_INTEGRANTE <= @CodIntegranteF ")
			oCmd.Parameters.AddWithValue("@CodIntegranteF", Filtro.CodIntegranteF.Value)
		End If

		If Filtro.CodPessoa IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA = @CodPessoa ")
			oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
		End If

		If Filtro.CodPessoaI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
			oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
		End If

		If Filtro.CodPessoaF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
			oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
		End If

		If Filtro.CodUsuario IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO = @CodUsuario ")
			oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
		End If

		If Filtro.CodUsuarioI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
			oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
		End If

		If Filtro.CodUsuarioF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
			oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
		End If

		If Filtro.DataHora IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA = @DataHora ")
			oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
		End If

		If Filtro.DataHoraI IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA >= @DataHoraI ")
			oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
		End If

		If Filtro.DataHoraF IsNot Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA <= @DataHoraF ")
			oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
		End If

		' Configuracao is a string, so the empty string means no filter. In Visual Basic a Nothing
		' value also compares equal to String.Empty and adds nothing.
		If Filtro.Configuracao <> String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.CONFIGURACAO = @Configuracao ")
			oCmd.Parameters.AddWithValue("@Configuracao", Filtro.Configuracao)
		End If

	End Sub

	''' <summary>
	''' Cria a SQL de seleção da tabela com as colunas da tabela de BO principal
	''' </summary>
	''' <returns>String com instrução SQL</returns>
	Protected Shared Function SqlSelect() As String

		' Builds the shared query for single-row and array loads: every column CarregaDR reads,
		' from INTEGRANTES as alias P. It has no WHERE or ORDER BY, so callers and MontaFiltros
		' append directly after the trailing space of 'INTEGRANTES P '.
		Dim SQL As New StringBuilder

		'The database SELECT part.
		SQL.Append("SELECT")
		SQL.Append(vbTab)
		SQL.Append("COD_EQUIPE ")
		SQL.Append(vbTab)
		SQL.Append(",COD_INTEGRANTE ")
		SQL.Append(vbTab)
		SQL.Append(",COD_PESSOA ")
		SQL.Append(vbTab)
		SQL.Append(",CONFIGURACAO ")
		SQL.Append(vbTab)
		' TSTAMP is cast to INT so CarregaDR can read it as an Integer; Salva compares it with the
		' row's stamp cast to INT.
		SQL.Append(",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		SQL.Append(vbTab)
		SQL.Append(",DATAHORA ")
		SQL.Append(vbTab)
		SQL.Append(",COD_USUARIO ")

		'The database FROM part.
		SQL.Append("FROM")
		SQL.Append(vbTab)
		SQL.Append("INTEGRANTES P ")

		Return SQL.ToString

	End Function

	''' <summary>
	''' Carrega o objeto passado com as informações contidas no DataReader
	''' </summary>
	''' <param name="oDR">DataReader contendo as informações</param>
	''' <param name="obj">Objeto de Integrantes a carregar</param>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOIntegrante)

		' Copies the current reader row into obj's backing fields by column name, so the reader
		' must carry every column that SqlSelect lists. A DBNull becomes Nothing for numeric and
		' date fields and String.Empty for CONFIGURACAO, the value Salva turns back into NULL.
		' DirectCast works because a boxed Integer or DateTime unboxes directly into its Nullable
		' form.
		With obj
			If oDR("COD_EQUIPE") IsNot DBNull.Value Then
				._CodEquipe = DirectCast(oDR("COD_EQUIPE"), Nullable(Of Integer))
			Else
				._CodEquipe = Nothing
			End If

			If oDR("COD_INTEGRANTE") IsNot DBNull.Value Then
				._CodIntegrante = DirectCast(oDR("COD_INTEGRANTE"), Nullable(Of Integer))
			Else
				._CodIntegrante = Nothing
			End If

			If oDR("COD_PESSOA") IsNot DBNull.Value Then
				._CodPessoa = DirectCast(oDR("COD_PESSOA"), Nullable(Of Integer))
			Else
				._CodPessoa = Nothing
			End If

			If oDR("CONFIGURACAO") IsNot DBNull.Value Then
				._Configuracao = CStr(oDR("CONFIGURACAO"))
			Else
				._Configuracao = String.Empty
			End If

			If oDR("DATAHORA") IsNot DBNull.Value Then
				._Datahora = DirectCast(oDR("DATAHORA"), Nullable(Of DateTime))
			Else
				._Datahora = Nothing
			End If

			If oDR("TSTAMP") IsNot DBNull.Value Then
				._Tstamp = DirectCast(oDR("TSTAMP"), Nullable(Of Integer))
			Else
				._Tstamp = Nothing
			End If

			If oDR("COD_USUARIO") IsNot DBNull.Value Then
				._CodUsuario = DirectCast(oDR("COD_USUARIO"), Nullable(Of Integer))
			Else
				._CodUsuario = Nothing
			End If
		End With

	End Sub


	''' <summary>
	''' Salva o Integrante na base de dados
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOIntegrante, Optional ByVal Trans As Object = Nothing)

		' Inserts obj when _CodIntegrante has no value, otherwise updates the row with that code.
		' Both run inside one transaction: the caller's when Trans is given, or one begun and
		' committed here. After an insert the new identity is read into _CodIntegrante, and in
		' both cases the stored TSTAMP is reread into _Tstamp. A supplied transaction is never
		' committed or rolled back by Salva.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim bInserindo As Boolean
		Dim bInTrans As Boolean

		'===== verifica se foi fornecida uma transação =====
		If Trans Is Nothing Then
			bInTrans = False
			Try
				Cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			bInTrans = True
			Cnn = Trans.Connection
		End If

		Try
			' A locally begun transaction keeps the write and the follow-up reads of identity and
			' TSTAMP together on one connection.
			If Not bInTrans Then Trans = Cnn.BeginTransaction

			Using Cmd As New SqlCommand
				Cmd.Connection = Cnn
				'----- verifica se foi fornecida uma transação -----
				Cmd.Transaction = Trans

				SQL = New StringBuilder
				With Cmd
					If Not obj._CodIntegrante.HasValue Then
						bInserindo = True
						SQL.Append("INSERT INTO INTEGRANTES( ")
						SQL.Append(vbTab)
						SQL.Append("COD_EQUIPE ")
						SQL.Append(vbTab)
						SQL.Append(",COD_PESSOA ")
						SQL.Append(vbTab)
						SQL.Append(",CONFIGURACAO ")
						SQL.Append(vbTab)
						SQL.Append(",COD_USUARIO ")
						SQL.Append(vbTab)
						SQL.Append(",DATAHORA ")
						SQL.Append(") VALUES ( ")
						SQL.Append(vbTab)
						SQL.Append("@COD_EQUIPE ")
						SQL.Append(vbTab)
						SQL.Append(",@COD_PESSOA ")
						SQL.Append(vbTab)
						SQL.Append(",@CONFIGURACAO ")
						SQL.Append(vbTab)
						SQL.Append(",@COD_USUARIO ")
						SQL.Append(vbTab)
						SQL.Append(",@DATAHORA ")
						SQL.Append(") ")
					Else
						SQL.Append("UPDATE INTEGRANTES SET ")
						SQL.Append(vbTab)
						SQL.Append("COD_EQUIPE = @COD_EQUIPE ")
						SQL.Append(vbTab)
						SQL.Append(",COD_PESSOA = @COD_PESSOA ")
						SQL.Append(vbTab)
						SQL.Append(",COD_USUARIO = @COD_USUARIO ")
						SQL.Append(vbTab)
						SQL.Append(",CONFIGURACAO = @CONFIGURACAO ")
						SQL.Append(vbTab)
						SQL.Append(",DATAHORA = @DATAHORA ")
						SQL.Append("WHERE")
						SQL.Append(vbTab)
						SQL.Append("COD_INTEGRANTE = @COD_INTEGRANTE ")
						.Parameters.AddWithValue("@COD_INTEGRANTE", obj._CodIntegrante.Value)
						SQL.Append("AND")
						SQL.Append(vbTab)
						' TSTAMP gives optimistic concurrency. The update matches only while
						' the row's rowversion still equals the value CarregaDR read, which
						' SqlSelect cast to INT, so the row's is cast to INT here for the
						' comparison.
						SQL.Append("@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If


					' Null fields are added with an explicit SqlDbType and DBNull.Value so the
					' parameter still has a type. Filled fields let AddWithValue infer the type
					' from the value.
					If obj._CodEquipe IsNot Nothing Then
						.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
					Else
						.Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
						.Parameters("@COD_EQUIPE").Value = DBNull.Value
					End If


					If obj._CodPessoa IsNot Nothing Then
						.Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
					Else
						.Parameters.Add("@COD_PESSOA", SqlDbType.Int)
						.Parameters("@COD_PESSOA").Value = DBNull.Value
					End If


					If obj._CodUsuario IsNot Nothing Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If


					' An empty CONFIGURACAO is stored as NULL, which CarregaDR reads back as
					' String.Empty.
					If obj._Configuracao <> String.Empty Then
						.Parameters.AddWithValue("@CONFIGURACAO", obj._Configuracao)
					Else
						.Parameters.Add("@CONFIGURACAO", SqlDbType.VarChar)
						.Parameters("@CONFIGURACAO").Value = DBNull.Value
					End If


					If obj._Datahora IsNot Nothing Then
						.Parameters.AddWithValue("@DATAHORA", obj._Datahora)
					Else
						.Parameters.Add("@DATAHORA", SqlDbType.Date)
						.Parameters("@DATAHORA").Value = DBNull.Value
					End If

					.CommandText = SQL.ToString

					' Zero affected rows on an update means no row still had this COD_INTEGRANTE
					' with the same TSTAMP, so it was changed or deleted since loading. The
					' WDadoAlteradoM error is kept and a local transaction is rolled back. Exit
					' Try then leads through Finally to the final Throw.
					If .ExecuteNonQuery = 0 Then
						appException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINTEGRANTESSingular")))
						If Not bInTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With

				If bInserindo Then
					Cmd.Parameters.Clear()
					' @@IDENTITY is read on the same connection and transaction right after the
					' INSERT, giving the generated COD_INTEGRANTE.
					Cmd.CommandText = "SELECT @@IDENTITY"
					obj._CodIntegrante = CInt(Cmd.ExecuteScalar)
				End If

				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				Cmd.Parameters.Clear()
				Cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INTEGRANTES WHERE COD_INTEGRANTE = @COD_INTEGRANTE"
				Cmd.Parameters.AddWithValue("@COD_INTEGRANTE", obj._CodIntegrante.Value)
				obj._Tstamp = CInt(Cmd.ExecuteScalar())
			End Using
			'===== se não foi fornecida uma transação, confirma a transação local =====
			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			' Both duplicate-key error numbers become one message naming the three columns whose
			' combination may not repeat: team, person and configuration.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				appException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINTEGRANTESSingular"), _
					String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmIntegrantesColCOD_EQUIPE"), ML.Valor("frmIntegrantesColCOD_PESSOA"), ML.Valor("frmIntegrantesColCONFIGURACAO"))), ex)
			Else
				appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End If
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				' A finished SqlTransaction has its Connection set to Nothing, so rollback is
				' tried only while it is still pending, and Dispose runs either way.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appException
		Catch ex As Exception
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw appException
		Finally
			' On a failed insert the new code and stamp are cleared, so obj still counts as new
			' and a retry inserts again. Without this, a retry would update a row that may have
			' been rolled back.
			If bInserindo AndAlso appException IsNot Nothing Then obj._CodIntegrante = Nothing : obj._Tstamp = Nothing
			If Not bInTrans Then DBControl.ReleaseDBConnection(Cnn)

		End Try

		' This is reached with an error only from the zero-rows path, because both catch blocks
		' throw themselves.
		If appException IsNot Nothing Then Throw appException

	End Sub

	''' <summary>
	''' Remove informações do Integrante na base de dados
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOIntegrante, Optional ByVal Trans As Object = Nothing)

		' Deletes the row with obj's COD_INTEGRANTE, in the caller's transaction or in one begun
		' and committed here. The affected-row count is not checked, so a code with no row
		' completes without error. A SqlException numbered SQL_POSSUI_DEPENDENCIAS becomes the
		' WErroDependenciaM message, and any other failure the general removal message.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim bInTrans As Boolean

		'===== verifica se foi fornecida uma transação =====
		If Trans Is Nothing Then
			bInTrans = False
			Try
				Cnn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			bInTrans = True
			Cnn = Trans.Connection
		End If
		Try
			If Not bInTrans Then Trans = Cnn.BeginTransaction

			Using Cmd As New SqlCommand
				Cmd.Connection = Cnn
				'----- verifica se foi fornecida uma transação -----
				Cmd.Transaction = Trans

				With Cmd
					SQL = New StringBuilder
					SQL.Append("DELETE FROM INTEGRANTES ")
					SQL.Append("WHERE")
					SQL.Append(vbTab)
					SQL.Append("COD_INTEGRANTE = @COD_INTEGRANTE ")
					' An obj without a code makes .Value throw here, inside the Try, so it is
					' reported as a removal error after the local transaction is rolled back.
					.Parameters.AddWithValue("@COD_INTEGRANTE", obj._CodIntegrante.Value)

					.CommandText = SQL.ToString
					.ExecuteNonQuery()
				End With
			End Using
			'===== se não foi fornecida uma transação, confirma a transação local =====
			If Not bInTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINTEGRANTESSingular")), ex)
			Else
				appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End If

			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As Exception
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
			If Not bInTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		' Unlike Salva, errors are held rather than thrown in the catch blocks, so the connection
		' is released before the rethrow below.
		If Not bInTrans Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException
	End Sub

	''' <summary>
	''' Carrega uma lista com os integrantes da equipe.
	''' </summary>
	''' <param name="CodEquipe">Código da equipe.</param>
	''' <param name="Trans">Transação.</param>
	Public Shared Function CarregaDTCodEquipe(ByVal CodEquipe As Integer, ByVal Configuracao As String, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

		' Returns a DataTable of the people in a team under one configuration, ordered by NOME.
		' Each row carries ORGAO_EMISSOR, NUM_REGISTRO, the function code and short name, and the
		' COD_USUARIO of the person's INTEGRANTES row. With no match the table comes back empty
		' rather than Nothing.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DT As New DataTable

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.Append("SELECT")
				SQL.Append(vbTab)

				If nMaxReg > 0 Then SQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				SQL.Append("P.COD_PESSOA, P.NOME, P.ORGAO_EMISSOR, P.NUM_REGISTRO, P.COD_FP as FUNCAO, FP.NOME_CURTO as NOMEFUNCAO, F.COD_USUARIO ")

				'The database FROM part.
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("PESSOAS P ")
				SQL.Append(" INNER JOIN INTEGRANTES F    ON P.COD_PESSOA = F.COD_PESSOA ")
				SQL.Append(" INNER JOIN FUNCOES_PROFISSIONAIS FP  ON FP.COD_FP = P.COD_FP ")
				SQL.Append(" WHERE ")
				SQL.Append("	F.COD_EQUIPE = @CodEquipe ")
				SQL.Append(" AND F.CONFIGURACAO = @Configuracao ")
				Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
				Cmd.Parameters.AddWithValue("@Configuracao", Configuracao)
				SQL.Append("ORDER BY 2 ")

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DT = New DataTable
				Dim dad As New SqlDataAdapter(Cmd)
				dad.Fill(DT)
				dad.Dispose()

			End Using
		Catch ex As Exception
			' No reader is involved, so the catch only wraps the error; the connection is still
			' released below before the throw.
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return DT

	End Function

	''' <summary>
	''' Fills oList with each distinct CONFIGURACAO used by the team, sorted, using the same string
	''' as both text and value. A NULL configuration becomes an empty string through
	''' Convert.ToString.
	''' </summary>
	Public Shared Sub CarregaListaConfiguracoes(ByVal oList As Object, ByVal CodEquipe As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.Append("SELECT DISTINCT CONFIGURACAO ")
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("INTEGRANTES ")
				SQL.Append("WHERE   COD_EQUIPE = @CodEquipe ")
				Cmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
				SQL.Append("ORDER BY 1 ")
				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader

				oList.Items.Clear()
				While DR.Read
					oList.Items.Add(New SyleNia.ListItem(Convert.ToString(DR(0)), Convert.ToString(DR(0))))
				End While

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException
	End Sub

	''' <summary>
	''' Carrega um array com os Código das equipes aos quais a pessoa participa.
	''' </summary>
	''' <param name="CodPessoa">Código da pessoa.</param>
	''' <returns>Array de códigos de equipe onde um cada posição representa um código de equipe.</returns>
	Public Shared Function CarregaArrayEquipesDaPessoa(ByVal CodPessoa As Integer, Optional ByVal Trans As Object = Nothing) As Integer()
		' Returns the distinct team codes the person has rows for, one entry per team however many
		' configurations exist. No rows gives an empty Integer array. CInt fails on a NULL
		' COD_EQUIPE, which surfaces as the list-load error.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim oArray As New ArrayList

		'----- verifica se foi fornecida uma transação -----
		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				SQL = New StringBuilder
				SQL.Append("SELECT DISTINCT COD_EQUIPE ")
				SQL.Append("FROM")
				SQL.Append(vbTab)
				SQL.Append("INTEGRANTES ")
				SQL.Append("WHERE   COD_PESSOA = @CodPessoa ")
				Cmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação
				DR = Cmd.ExecuteReader

				While DR.Read
					oArray.Add(CInt(DR(0)))
				End While
				DR.Close()
				DR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return oArray.ToArray(GetType(Integer))
	End Function

	''' <summary>
	''' Verifica se o registro de integrante de um nome e função existe na equipe
	''' </summary>
	Public Shared Function VerificaFuncaoNaEquipe(ByVal CodEquipe As Integer, ByVal NomePessoa As String, ByVal Funcao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
		' Answers whether the team has at least one member row whose DATAHORA falls inside the
		' HorasPlantaoMovel window. The search is narrowed by exact person NOME when given, and by
		' the person's COD_FP when Funcao is set and not 0. The window is in hours: minutes from
		' DATEDIFF divided by 60.0. A row stamped 150 minutes ago counts as 2.5 hours and matches
		' when the limit is 3.
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bEncontrou As Boolean = False

		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try
			SQL = New StringBuilder
			SQL.Append("SELECT ")
			SQL.Append("	P.COD_EQUIPE ")
			SQL.Append("FROM")
			SQL.Append(vbTab)
			SQL.Append("INTEGRANTES P ")
			SQL.Append("     INNER JOIN PESSOAS PE ON PE.COD_PESSOA = P.COD_PESSOA ")
			SQL.Append("WHERE  P.COD_EQUIPE = @COD_EQUIPE ")
			' The name and function conditions are added here and their parameters below under the
			' same tests, so both places must change together.
			If NomePessoa <> String.Empty Then SQL.Append("AND     PE.NOME = @NOME_PESSOA ")
			If Funcao.HasValue AndAlso Funcao.Value <> 0 Then SQL.Append("AND      PE.COD_FP = @FUNCAO ")
			SQL.Append("AND DATEDIFF(mi, P.DATAHORA, getdate())/60.0 < @HORASPLANTAOMOVEL ")
			Using Cmd As New SqlCommand(SQL.ToString, Cnn)
				Cmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)
				If NomePessoa <> String.Empty Then Cmd.Parameters.AddWithValue("@NOME_PESSOA", NomePessoa)
				If Funcao.HasValue AndAlso Funcao.Value <> 0 Then Cmd.Parameters.AddWithValue("@FUNCAO", Funcao.Value)
				' The hour limit is loaded through BOParametro and stays 0 when missing or without
				' an integer value. A limit of 0 makes '< 0' match only DATAHORA values in the
				' future, and a NULL DATAHORA never matches.
				Dim oParam As New BOParametro
				Dim nHorasPlantaoMovel As Integer = 0
				If oParam.CarregaAK1(eParametros.HorasPlantaoMovel, Nothing, Nothing) Then
					If oParam.ValorInt.HasValue Then nHorasPlantaoMovel = oParam.ValorInt.Value
				End If
				Cmd.Parameters.AddWithValue("@HORASPLANTAOMOVEL", nHorasPlantaoMovel)
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader
				If DR.Read Then
					bEncontrou = True
				End If
				DR.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return bEncontrou
	End Function

	''' <summary>
	''' Returns the names of the teams the person belongs to, skipping rows with a NULL code or
	''' empty name. There is no DISTINCT, so a team the person joined under two configurations
	''' appears twice. With no membership the list comes back empty.
	''' </summary>
	Public Shared Function CheckPessoaIntegrantes(ByVal CodPessoa As Integer, Optional ByVal Trans As Object = Nothing) As List(Of String)
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing

		Dim itensequipes As New List(Of String)

		If Trans Is Nothing Then
			Try
				Cnn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
			End Try
		Else
			Cnn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				SQL = New StringBuilder
				SQL.Append(" SELECT ")
				SQL.Append(" EQUIPES.COD_EQUIPE ")
				SQL.Append(",EQUIPES.NOME  ")
				SQL.Append(" FROM EQUIPES ")
				SQL.Append(" JOIN INTEGRANTES")
				SQL.Append("   ON EQUIPES.COD_EQUIPE = INTEGRANTES.COD_EQUIPE ")
				SQL.Append("WHERE  INTEGRANTES.COD_PESSOA = @COD_PESSOA ")

				Cmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa)

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn
				If Trans IsNot Nothing Then Cmd.Transaction = Trans '--- verifica se foi fornecida uma transação

				DR = Cmd.ExecuteReader
				While DR.Read
					If DR("COD_EQUIPE") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(Convert.ToString(DR("NOME"))) Then
						itensequipes.Add(DR("NOME"))
					End If
				End While
				DR.Close()
				DR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINTEGRANTESSingular")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return itensequipes
	End Function

	''' <summary>
	''' Produces one ContadorDeIntegrantes per team, counting only INTEGRANTES rows whose
	''' CONFIGURACAO is '*', for all teams or for one. It always opens its own Producao connection
	''' and takes no transaction.
	''' </summary>
	Public Shared Function ContagemIntegrantes(Optional ByVal CodEquipe As Nullable(Of Integer) = Nothing) As List(Of BOIntegrante.ContadorDeIntegrantes)
		Dim Cnn As SqlConnection = Nothing
		Dim SQL As StringBuilder
		Dim appException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim oLista As New List(Of BOIntegrante.ContadorDeIntegrantes)

		Try
			Cnn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), ex)
		End Try
		Try

			Dim oParam As New BOParametro
			Dim nHorasPlantaoMovel As Integer = 0
			If oParam.CarregaAK1(eParametros.HorasPlantaoMovel, Nothing, Nothing) Then
				If oParam.ValorInt.HasValue Then nHorasPlantaoMovel = oParam.ValorInt.Value
			End If

			Using Cmd As New SqlCommand

				SQL = New StringBuilder
				SQL.AppendLine("SELECT	I.COD_EQUIPE, ")
				' With a limit H, a row is expired when older than H hours or without DATAHORA. It
				' counts in MEDICOS when its person's COD_FP is 1 and it is younger than H. With H
				' = 12, a 13-hour-old row is expired, a 5-hour-old one counts, and one exactly 12
				' hours old is in neither. Without a limit nothing is expired, every COD_FP 1 row
				' counts, and both dates come back NULL.
				If nHorasPlantaoMovel > 0 Then
					SQL.AppendLine("		SUM(CASE WHEN DATEDIFF(MI, I.DATAHORA, GETDATE())/60.0 > @HORASPLANTAO OR I.DATAHORA IS NULL THEN 1 ELSE 0 END) AS EXPIRADOS, ")
					SQL.AppendLine("		SUM(CASE WHEN P.COD_FP = 1 AND DATEDIFF(MI, I.DATAHORA, GETDATE())/60.0 < @HORASPLANTAO AND I.DATAHORA IS NOT NULL THEN 1 ELSE 0 END) AS MEDICOS, ")
					SQL.AppendLine("		MAX(I.DATAHORA) AS MAISRECENTE, ")
					SQL.AppendLine("		MAX(CASE WHEN P.COD_FP = 1 THEN I.DATAHORA END) AS MEDICOMAISRECENTE, ")
					Cmd.Parameters.AddWithValue("@HORASPLANTAO", nHorasPlantaoMovel)
				Else
					SQL.AppendLine("		SUM(0) AS EXPIRADOS, ")
					SQL.AppendLine("		SUM(CASE WHEN P.COD_FP = 1 THEN 1 ELSE 0 END) AS MEDICOS, ")
					SQL.AppendLine("		CAST(NULL AS DATETIME) AS MAISRECENTE, ")
					SQL.AppendLine("		CAST(NULL AS DATETIME) AS MEDICOMAISRECENTE, ")
				End If
				SQL.AppendLine("		COUNT(*) AS NUMINTEGRANTES ")
				SQL.AppendLine("FROM	INTEGRANTES I ")
				SQL.AppendLine("		INNER JOIN PESSOAS P	ON P.COD_PESSOA = I.COD_PESSOA ")
				SQL.AppendLine("WHERE	CONFIGURACAO = '*' ")
				If CodEquipe IsNot Nothing Then
					' Append rather than AppendLine still works here, because the trailing space
					' keeps GROUP BY separate.
					SQL.Append("AND I.COD_EQUIPE = @COD_EQUIPE ")
					Cmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)
				End If
				SQL.AppendLine("GROUP BY I.COD_EQUIPE")

				Cmd.CommandText = SQL.ToString
				Cmd.Connection = Cnn

				DR = Cmd.ExecuteReader

				While DR.Read
					Dim oItem As New BOIntegrante.ContadorDeIntegrantes
					oItem.CodEquipe = CInt(DR("COD_EQUIPE"))
					oItem.Expirados = CInt(DR("EXPIRADOS"))
					oItem.Medicos = CInt(DR("MEDICOS"))
					' MAISRECENTE and MEDICOMAISRECENTE are left unset when NULL, which is the
					' case for both whenever no hour limit is configured.
					If DR("MAISRECENTE") IsNot DBNull.Value Then oItem.MaisRecente = DirectCast(DR("MAISRECENTE"), Nullable(Of DateTime))
					If DR("MEDICOMAISRECENTE") IsNot DBNull.Value Then oItem.MedicoMaisRecente = DirectCast(DR("MEDICOMAISRECENTE"), Nullable(Of DateTime))
					oItem.NumIntegrantes = CInt(DR("NUMINTEGRANTES"))
					oLista.Add(oItem)
				End While

				DR.Close()
				DR = Nothing

			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DR)
			appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
		End Try

		' Released before the rethrow, so a failed query does not keep the connection open.
		DBControl.ReleaseDBConnection(Cnn)

		If appException IsNot Nothing Then Throw appException

		Return oLista
	End Function

End Class
