Imports SAPHPBO
Imports System.Text
Imports TeldeRex



''' <summary>
''' Control Class DBFatura.
''' </summary>
''' <remarks>
''' Tabela do Banco de Dados relacionada: FATURAS
''' </remarks>
Public Class DBFatura
	''' <summary>
	''' Carrega os dados de um(a) Business Object Fatura em um(a) BOFatura.
	''' </summary>
	''' <param name="obj">Business Object Fatura a ser carregado.</param>
	''' <param name="CodFatura">Código da Fatura.</param>
	''' <param name="Trans"></param>
	''' <returns>'True' caso o(a) Fatura tenha sido carregado(a) com sucesso, caso contrário, 'False'.</returns>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Public Shared Function Carrega(ByRef obj As BOFatura, ByVal CodFatura As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' Looks up one invoice by COD_FATURA and copies the row into obj through CarregaDR. It
		' returns True when a row was found; otherwise it returns False and leaves obj as it was.
		' With no Trans it opens its own connection and releases it before returning or throwing.
		' With a Trans it uses the caller's connection and leaves it open. A failure during the
		' query is held in oEx and thrown only after any owned connection has been released.
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim oDR As SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False
		' Trans is typed Object and used late-bound, so it only needs a Connection member here. It
		' is later assigned to SqlCommand.Transaction, so at run time it must be a SqlTransaction.
		' A connection failure is rethrown at once because nothing has been acquired yet.
		If Trans Is Nothing Then
			Try
				oCn = DBControl.GetDBConnection
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATURASSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			sbSQL = New StringBuilder
			sbSQL.Append(SqlSelect)
			' SqlSelect ends with "FROM FATURAS " and a trailing space, so the WHERE clause can be
			' appended directly. Only the first row the reader returns is copied into obj.
			sbSQL.Append("WHERE  COD_FATURA = @COD_FATURA ")
			Using oCmd As New SqlClient.SqlCommand(sbSQL.ToString, oCn)
				oCmd.Parameters.AddWithValue("@COD_FATURA", CodFatura)
				' A command run on a connection that has an open transaction must be enlisted in
				' that transaction, so the caller's transaction is attached before the command
				' executes.
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				oDR = oCmd.ExecuteReader
				If oDR.Read Then
					bRet = True
					CarregaDR(oDR, obj)
				End If
				' The reader is closed inside the Using so the connection is free for the caller's
				' next command. By default SqlClient allows only one open reader per connection.
				oDR.Close()
			End Using
		Catch ex As Exception
			' After a failure the reader may still be open, so FechaDataReader is called before
			' the connection is given back. The exception is kept in oEx rather than thrown, so
			' that the release below still runs.
			DBControl.FechaDataReader(oDR)
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabFATURASSingular")), ex)
		End Try
		' Only a connection obtained in this method is released. A connection taken from Trans
		' belongs to the caller.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return bRet
	End Function
	''' <summary>
	''' Carrega um DataTable com informações para montagem dos filtros
	''' </summary>
	''' <param name="Filtro">Objeto com as informações para montagem dos filtros</param>
	''' <param name="sb">StringBuilder já populado com o SQL Statement básico para realizar a Query</param>
	''' <param name="oCmd">SqlCommand a que está sendo carregado com o StringBuilder</param>
	''' <param name="bWhere">Boolean que define se o StringBuilder já possui cláusula WHERE</param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFatura,
	 ByRef sb As StringBuilder,
	 ByRef oCmd As SqlClient.SqlCommand,
	 ByRef bWhere As Boolean)
		' Appends one condition to sb for each populated field of Filtro and adds the matching
		' named parameter to oCmd, so the text and the parameters must go to the same command that
		' executes them. bWhere says whether sb already holds a WHERE. The first condition opens
		' one with " WHERE " and sets bWhere to True, and every later condition is joined with "
		' AND ", so all conditions are ANDed. A Nothing Filtro adds nothing. Example: with only
		' Cidade and StatusI set and no prior WHERE, the text gains " WHERE P.CIDADE LIKE @Cidade
		' AND P.STATUS >= @StatusI".
		If Not Filtro Is Nothing Then
			' A string filter counts as absent when it is empty. In VB, comparing Nothing with
			' String.Empty using = gives True, so a Nothing string is skipped as well. The value
			' goes to LIKE unchanged: without wildcards supplied by the caller it matches exactly,
			' and any "%" or "_" inside the value acts as a wildcard.
			If Not Filtro.Bairro = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Conditions refer to the table aliases P, C, T, PC and CL, so the caller's FROM
				' clause must define every alias that a populated filter uses. CarregaDT defines
				' P, CL and T. CarregaChamadoFaturarDT defines C, PC, T and FA.
				sb.Append("	P.BAIRRO LIKE @Bairro ")
				oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro)
			End If
			If Filtro.BaseIss.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.BASE_ISS = @BaseIss ")
				oCmd.Parameters.AddWithValue("@BaseIss", Filtro.BaseIss.Value)
			End If
			If Filtro.BaseIssI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.BASE_ISS >= @BaseIssI ")
				oCmd.Parameters.AddWithValue("@BaseIssI", Filtro.BaseIssI.Value)
			End If
			If Filtro.BaseIssF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.BASE_ISS <= @BaseIssF ")
				oCmd.Parameters.AddWithValue("@BaseIssF", Filtro.BaseIssF.Value)
			End If
			If Not Filtro.Cidade = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.CIDADE LIKE @Cidade ")
				oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
			End If
			If Not Filtro.CodCliente = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLIENTE LIKE @CodCliente ")
				oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
			End If
			If Filtro.CodFatura.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA = @CodFatura ")
				oCmd.Parameters.AddWithValue("@CodFatura", Filtro.CodFatura.Value)
			End If
			If Filtro.CodFaturaI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA >= @CodFaturaI ")
				oCmd.Parameters.AddWithValue("@CodFaturaI", Filtro.CodFaturaI.Value)
			End If
			If Filtro.CodFaturaF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_FATURA <= @CodFaturaF ")
				oCmd.Parameters.AddWithValue("@CodFaturaF", Filtro.CodFaturaF.Value)
			End If
			If Filtro.CodUsuario.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO = @CodUsuario ")
				oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
			End If
			If Filtro.CodUsuarioI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
				oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
			End If
			If Filtro.CodUsuarioF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
				oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
			End If
			If Not Filtro.Cpf = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.CPF LIKE @Cpf ")
				oCmd.Parameters.AddWithValue("@Cpf", Filtro.Cpf)
			End If
			' The date filters pass the whole DateTime value as the parameter. Whether rows later
			' in the day of an upper bound are kept therefore depends on the time part the caller
			' puts into the F value, since the comparison uses <=.
			If Filtro.Data.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA = @Data ")
				oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
			End If
			If Filtro.DataI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA >= @DataI ")
				oCmd.Parameters.AddWithValue("@DataI", Filtro.DataI.Value)
			End If
			If Filtro.DataF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA <= @DataF ")
				oCmd.Parameters.AddWithValue("@DataF", Filtro.DataF.Value)
			End If
			If Filtro.DataConfirma.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_CONFIRMA = @DataConfirma ")
				oCmd.Parameters.AddWithValue("@DataConfirma", Filtro.DataConfirma.Value)
			End If
			If Filtro.DataConfirmaI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_CONFIRMA >= @DataConfirmaI ")
				oCmd.Parameters.AddWithValue("@DataConfirmaI", Filtro.DataConfirmaI.Value)
			End If
			If Filtro.DataConfirmaF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DATA_CONFIRMA <= @DataConfirmaF ")
				oCmd.Parameters.AddWithValue("@DataConfirmaF", Filtro.DataConfirmaF.Value)
			End If
			If Not Filtro.Endereco = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ENDERECO LIKE @Endereco ")
				oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
			End If
			If Not Filtro.InscricaoEstadual = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.INSCRICAO_ESTADUAL LIKE @InscricaoEstadual ")
				oCmd.Parameters.AddWithValue("@InscricaoEstadual", Filtro.InscricaoEstadual)
			End If
			If Filtro.Iss.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ISS = @Iss ")
				oCmd.Parameters.AddWithValue("@Iss", Filtro.Iss.Value)
			End If
			If Filtro.IssI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ISS >= @IssI ")
				oCmd.Parameters.AddWithValue("@IssI", Filtro.IssI.Value)
			End If
			If Filtro.IssF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ISS <= @IssF ")
				oCmd.Parameters.AddWithValue("@IssF", Filtro.IssF.Value)
			End If
			If Not Filtro.Nf = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NF LIKE @Nf ")
				oCmd.Parameters.AddWithValue("@Nf", Filtro.Nf)
			End If
			If Not Filtro.Nome = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			If Not Filtro.Numeral = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NUMERAL LIKE @Numeral ")
				oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
			End If
			If Filtro.Status.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.STATUS = @Status ")
				oCmd.Parameters.AddWithValue("@Status", Filtro.Status.Value)
			End If
			If Filtro.StatusI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.STATUS >= @StatusI ")
				oCmd.Parameters.AddWithValue("@StatusI", Filtro.StatusI.Value)
			End If
			If Filtro.StatusF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.STATUS <= @StatusF ")
				oCmd.Parameters.AddWithValue("@StatusF", Filtro.StatusF.Value)
			End If
			If Not Filtro.Uf = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.UF LIKE @Uf ")
				oCmd.Parameters.AddWithValue("@Uf", Filtro.Uf)
			End If
			If Filtro.ValorIss.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_ISS = @ValorIss ")
				oCmd.Parameters.AddWithValue("@ValorIss", Filtro.ValorIss.Value)
			End If
			If Filtro.ValorIssI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_ISS >= @ValorIssI ")
				oCmd.Parameters.AddWithValue("@ValorIssI", Filtro.ValorIssI.Value)
			End If
			If Filtro.ValorIssF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_ISS <= @ValorIssF ")
				oCmd.Parameters.AddWithValue("@ValorIssF", Filtro.ValorIssF.Value)
			End If
			If Filtro.ValorTotal.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_TOTAL = @ValorTotal ")
				oCmd.Parameters.AddWithValue("@ValorTotal", Filtro.ValorTotal.Value)
			End If
			If Filtro.ValorTotalI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_TOTAL >= @ValorTotalI ")
				oCmd.Parameters.AddWithValue("@ValorTotalI", Filtro.ValorTotalI.Value)
			End If
			If Filtro.ValorTotalF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.VALOR_TOTAL <= @ValorTotalF ")
				oCmd.Parameters.AddWithValue("@ValorTotalF", Filtro.ValorTotalF.Value)
			End If
			' DataChamadoI/F and, further down, DataAberturaI/F both bound C.HORA_INICIO. Setting
			' both pairs adds four conditions on the same column, and the narrower bounds decide
			' the result.
			If Filtro.DataChamadoI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_INICIO >= @DataChamadoI ")
				oCmd.Parameters.AddWithValue("@DataChamadoI", Filtro.DataChamadoI.Value)
			End If
			If Filtro.DataChamadoF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_INICIO <= @DataChamadoF ")
				oCmd.Parameters.AddWithValue("@DataChamadoF", Filtro.DataChamadoF.Value)
			End If
			If Filtro.TipoCliente.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' TipoCliente is compared with T.COD_TIPO_CL. In CarregaDT, T and CL are reached
				' through LEFT OUTER JOINs, so setting TipoCliente or NomeCliente drops invoices
				' that have no client or no client type, because a comparison with NULL is never
				' true.
				sb.Append("	T.COD_TIPO_CL = @TipoCliente ")
				oCmd.Parameters.AddWithValue("@TipoCliente", Filtro.TipoCliente.Value)
			End If
			If Not Filtro.CodClienteChamado = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' CodClienteChamado and NomePaciente test the patient row PC, while CodCliente
				' tests the invoice's own P.COD_CLIENTE. These are separate filters even though
				' both hold a client code.
				sb.Append("	PC.COD_CLIENTE LIKE @CodClienteChamado ")
				oCmd.Parameters.AddWithValue("@CodClienteChamado", Filtro.CodClienteChamado)
			End If
			If Not Filtro.NomeCliente = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	CL.NOME LIKE @NomeCliente ")
				oCmd.Parameters.AddWithValue("@NomeCliente", Filtro.NomeCliente)
			End If
			If Not Filtro.NomePaciente = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	PC.NOME LIKE @NomePaciente ")
				oCmd.Parameters.AddWithValue("@NomePaciente", Filtro.NomePaciente)
			End If

			If Filtro.CodChamado.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.COD_CHAMADO = @CodChamado ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
			End If

			' Faturado adds no parameter. True keeps rows whose P.COD_FATURA is set, and False
			' keeps rows where it is NULL.
			If Filtro.Faturado.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				If Filtro.Faturado.Value Then
					sb.Append("	P.COD_FATURA IS NOT NULL ")
				Else
					sb.Append("	P.COD_FATURA IS NULL ")
				End If

			End If

			' Situacao compares C.SITUACAO through a parameter. CarregaChamadoFaturarDT already
			' fixes C.SITUACAO to the literal 5, so any other Situacao value there makes the two
			' conditions contradict and no rows are returned.
			If Filtro.Situacao.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.SITUACAO = @Situacao ")
				oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
			End If

			If Filtro.DataAberturaI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_INICIO >= @DataAberturaI ")
				oCmd.Parameters.AddWithValue("@DataAberturaI", Filtro.DataAberturaI.Value)
			End If
			If Filtro.DataAberturaF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_INICIO <= @DataAberturaF ")
				oCmd.Parameters.AddWithValue("@DataAberturaF", Filtro.DataAberturaF.Value)
			End If
			' DataAtendimentoI/F bound C.HORA_FIM, the end column, whereas the DataChamado and
			' DataAbertura pairs bound the start column C.HORA_INICIO.
			If Filtro.DataAtendimentoI.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_FIM >= @DataAtendimentoI ")
				oCmd.Parameters.AddWithValue("@DataAtendimentoI", Filtro.DataAtendimentoI.Value)
			End If
			If Filtro.DataAtendimentoF.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.HORA_FIM <= @DataAtendimentoF ")
				oCmd.Parameters.AddWithValue("@DataAtendimentoF", Filtro.DataAtendimentoF.Value)
			End If
			' MotivoChamado compares C.MOTIVO by equality. The same column chooses which branch of
			' the MOTIVO_ATENDIMENTO CASE in CarregaChamadoFaturarDT produces the description.
			If Filtro.MotivoChamado.HasValue Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	C.MOTIVO = @MotivoChamado ")
				oCmd.Parameters.AddWithValue("@MotivoChamado", Filtro.MotivoChamado.Value)
			End If
			If Not Filtro.NomeClienteEmPaciente = String.Empty Then
				If bWhere = False Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The subquery collects the COD_CLIENTE of every PACIENTES row whose NOME_CLIENTE
				' is LIKE the value, and PC must carry one of those codes. A single matching
				' patient row therefore brings in every patient row with the same client code.
				sb.Append("	PC.COD_CLIENTE IN (SELECT PA.COD_CLIENTE FROM PACIENTES PA WHERE PA.NOME_CLIENTE LIKE @NomeClienteEmPaciente) ")
				oCmd.Parameters.AddWithValue("@NomeClienteEmPaciente", Filtro.NomeClienteEmPaciente)
			End If
		End If
	End Sub
	''' <summary>
	''' Monta Select básico para carga de umA Fatura
	''' </summary>
	''' <returns>Uma String com o SELECT completo</returns>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Protected Shared Function SqlSelect() As String
		' Builds the column list that Carrega executes and CarregaDR reads. Every name CarregaDR
		' reads must appear here, because reading a missing column by name from a SqlDataReader
		' throws IndexOutOfRangeException. The text ends at "FROM FATURAS " with no WHERE, so
		' callers append their own.
		Dim sb As New StringBuilder

		sb.Append("SELECT	BAIRRO ")
		sb.Append("	,BASE_COFINS ")
		sb.Append("	,BASE_IR ")
		sb.Append("	,BASE_ISS ")
		sb.Append("	,BASE_PIS ")
		sb.Append("	,CIDADE ")
		sb.Append("	,COD_CLIENTE ")
		sb.Append("	,COD_FATURA ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,COFINS ")
		sb.Append("	,CPF ")
		sb.Append("	,DATA ")
		sb.Append("	,DATA_CONFIRMA ")
		sb.Append("	,ENDERECO ")
		sb.Append("	,INSCRICAO_ESTADUAL ")
		sb.Append("	,IR ")
		sb.Append("	,ISS ")
		sb.Append("	,NF ")
		sb.Append("	,NOME ")
		sb.Append("	,NUMERAL ")
		sb.Append("	,PIS ")
		sb.Append("	,STATUS ")
		' TSTAMP is cast to INT here, in Salva's UPDATE WHERE, and in Salva's read-back, so the
		' row version is handled as an Integer everywhere. Changing the cast in only one place
		' would make every UPDATE match zero rows and be reported as changed data.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("	,UF ")
		sb.Append("	,VALOR_COFINS ")
		sb.Append("	,VALOR_IR ")
		sb.Append("	,VALOR_ISS ")
		sb.Append("	,VALOR_PIS ")
		sb.Append("	,VALOR_TOTAL ")
		sb.Append("FROM	FATURAS ")

		Return sb.ToString
	End Function
	''' <summary>
	''' Carrega uma Fatura com dados de um DataReader.
	''' </summary>
	''' <param name="oDR">DataReader de onde os dados serão carregados.</param>
	''' <param name="obj">Business Object Fatura a ser carregado.</param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFatura)
		' Each column is checked for DBNull first. Text columns then become String.Empty, and
		' numeric and date columns become Nothing. Salva writes empty strings and Nothing back as
		' NULL, so a load followed by a save keeps NULLs as NULL. A column that stored an empty
		' string comes back as NULL after a save.
		If oDR("BAIRRO") IsNot DBNull.Value Then
			obj._Bairro = CStr(oDR("BAIRRO"))
		Else
			obj._Bairro = String.Empty
		End If
		If oDR("BASE_COFINS") IsNot DBNull.Value Then
			' Amount and rate columns are converted with CSng before they are stored in the
			' nullable Single fields of obj.
			obj._BaseCofins = CSng(oDR("BASE_COFINS"))
		Else
			obj._BaseCofins = Nothing
		End If
		If oDR("BASE_IR") IsNot DBNull.Value Then
			obj._BaseIr = CSng(oDR("BASE_IR"))
		Else
			obj._BaseIr = Nothing
		End If
		If oDR("BASE_ISS") IsNot DBNull.Value Then
			obj._BaseIss = CSng(oDR("BASE_ISS"))
		Else
			obj._BaseIss = Nothing
		End If
		If oDR("BASE_PIS") IsNot DBNull.Value Then
			obj._BasePis = CSng(oDR("BASE_PIS"))
		Else
			obj._BasePis = Nothing
		End If
		If oDR("CIDADE") IsNot DBNull.Value Then
			obj._Cidade = CStr(oDR("CIDADE"))
		Else
			obj._Cidade = String.Empty
		End If
		If oDR("COD_CLIENTE") IsNot DBNull.Value Then
			obj._CodCliente = CStr(oDR("COD_CLIENTE"))
		Else
			obj._CodCliente = String.Empty
		End If
		If oDR("COD_FATURA") IsNot DBNull.Value Then
			' DirectCast to Integer? unboxes the Int32 the reader returns, so the column must
			' really be an int. A bigint or smallint column would throw InvalidCastException here
			' instead of being converted.
			obj._CodFatura = DirectCast(oDR("COD_FATURA"), Integer?)
		Else
			obj._CodFatura = Nothing
		End If
		If oDR("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
		Else
			obj._CodUsuario = Nothing
		End If
		If oDR("COFINS") IsNot DBNull.Value Then
			obj._Cofins = CSng(oDR("COFINS"))
		Else
			obj._Cofins = Nothing
		End If
		If oDR("CPF") IsNot DBNull.Value Then
			obj._Cpf = CStr(oDR("CPF"))
		Else
			obj._Cpf = String.Empty
		End If
		If oDR("DATA") IsNot DBNull.Value Then
			' Dates are unboxed the same way, so DATA and DATA_CONFIRMA must arrive as DateTime
			' values.
			obj._Data = DirectCast(oDR("DATA"), Date?)
		Else
			obj._Data = Nothing
		End If
		If oDR("DATA_CONFIRMA") IsNot DBNull.Value Then
			obj._DataConfirma = DirectCast(oDR("DATA_CONFIRMA"), Date?)
		Else
			obj._DataConfirma = Nothing
		End If
		If oDR("ENDERECO") IsNot DBNull.Value Then
			obj._Endereco = CStr(oDR("ENDERECO"))
		Else
			obj._Endereco = String.Empty
		End If
		If oDR("INSCRICAO_ESTADUAL") IsNot DBNull.Value Then
			obj._InscricaoEstadual = CStr(oDR("INSCRICAO_ESTADUAL"))
		Else
			obj._InscricaoEstadual = String.Empty
		End If
		If oDR("IR") IsNot DBNull.Value Then
			obj._Ir = CSng(oDR("IR"))
		Else
			obj._Ir = Nothing
		End If
		If oDR("ISS") IsNot DBNull.Value Then
			obj._Iss = CSng(oDR("ISS"))
		Else
			obj._Iss = Nothing
		End If
		If oDR("NF") IsNot DBNull.Value Then
			obj._Nf = CStr(oDR("NF"))
		Else
			obj._Nf = String.Empty
		End If
		If oDR("NOME") IsNot DBNull.Value Then
			obj._Nome = CStr(oDR("NOME"))
		Else
			obj._Nome = String.Empty
		End If
		If oDR("NUMERAL") IsNot DBNull.Value Then
			obj._Numeral = CStr(oDR("NUMERAL"))
		Else
			obj._Numeral = String.Empty
		End If
		If oDR("PIS") IsNot DBNull.Value Then
			obj._Pis = CSng(oDR("PIS"))
		Else
			obj._Pis = Nothing
		End If
		If oDR("STATUS") IsNot DBNull.Value Then
			obj._Status = DirectCast(oDR("STATUS"), Integer?)
		Else
			obj._Status = Nothing
		End If
		If oDR("TSTAMP") IsNot DBNull.Value Then
			' TSTAMP arrives as int because of the cast in SqlSelect. This is the value Salva
			' later sends as @TSTAMP to detect concurrent changes.
			obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
		If oDR("UF") IsNot DBNull.Value Then
			obj._Uf = CStr(oDR("UF"))
		Else
			obj._Uf = String.Empty
		End If
		If oDR("VALOR_COFINS") IsNot DBNull.Value Then
			obj._ValorCofins = CSng(oDR("VALOR_COFINS"))
		Else
			obj._ValorCofins = Nothing
		End If
		If oDR("VALOR_IR") IsNot DBNull.Value Then
			obj._ValorIr = CSng(oDR("VALOR_IR"))
		Else
			obj._ValorIr = Nothing
		End If
		If oDR("VALOR_ISS") IsNot DBNull.Value Then
			obj._ValorIss = CSng(oDR("VALOR_ISS"))
		Else
			obj._ValorIss = Nothing
		End If
		If oDR("VALOR_PIS") IsNot DBNull.Value Then
			obj._ValorPis = CSng(oDR("VALOR_PIS"))
		Else
			obj._ValorPis = Nothing
		End If
		If oDR("VALOR_TOTAL") IsNot DBNull.Value Then
			obj._ValorTotal = CSng(oDR("VALOR_TOTAL"))
		Else
			obj._ValorTotal = Nothing
		End If
	End Sub
	''' <summary>
	''' Salva um(a) Fatura.
	''' </summary>
	''' <param name="obj">Business Object Fatura a ser salvo.</param>
	''' <param name="Trans"></param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Public Shared Sub Salva(ByRef obj As BOFatura, Optional ByVal Trans As Object = Nothing)
		' Inserts obj when _CodFatura has no value and updates it otherwise, then refreshes obj
		' with its new code (after an insert) and the stored TSTAMP. Without Trans it opens a
		' connection and its own transaction, commits on success, and on failure rolls back and
		' releases the connection. With Trans every command joins the caller's transaction, and
		' commit, rollback and the connection stay the caller's job. Errors are rethrown as
		' ApplicationException. After a failed insert, _CodFatura and _Tstamp on obj are reset to
		' Nothing.
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bCmdInsert As Boolean
		Dim bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oCn = DBControl.GetDBConnection
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATURASSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oCn = Trans.Connection
		End If
		Try
			If Not bExternalTrans Then
				' The local transaction covers the write and the follow-up SELECTs, so the
				' identity and TSTAMP that are read back belong to the same unit of work that the
				' commit makes permanent.
				Trans = oCn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oCn
				oCmd.Transaction = Trans
				sbSQL = New StringBuilder
				With oCmd
					' Whether a code is present decides the statement. Without _CodFatura the
					' INSERT leaves COD_FATURA out of the column list, and the value assigned by
					' the database is fetched afterwards through @@IDENTITY.
					If Not obj._CodFatura.HasValue Then
						bCmdInsert = True
						sbSQL.Append("INSERT INTO FATURAS( ")
						sbSQL.Append("	BAIRRO ")
						sbSQL.Append("	,BASE_COFINS ")
						sbSQL.Append("	,BASE_IR ")
						sbSQL.Append("	,BASE_ISS ")
						sbSQL.Append("	,BASE_PIS ")
						sbSQL.Append("	,CIDADE ")
						sbSQL.Append("	,COD_CLIENTE ")
						sbSQL.Append("	,COD_USUARIO ")
						sbSQL.Append("	,COFINS ")
						sbSQL.Append("	,CPF ")
						sbSQL.Append("	,DATA ")
						sbSQL.Append("	,DATA_CONFIRMA ")
						sbSQL.Append("	,ENDERECO ")
						sbSQL.Append("	,INSCRICAO_ESTADUAL ")
						sbSQL.Append("	,IR ")
						sbSQL.Append("	,ISS ")
						sbSQL.Append("	,NF ")
						sbSQL.Append("	,NOME ")
						sbSQL.Append("	,NUMERAL ")
						sbSQL.Append("	,PIS ")
						sbSQL.Append("	,STATUS ")
						sbSQL.Append("	,UF ")
						sbSQL.Append("	,VALOR_COFINS ")
						sbSQL.Append("	,VALOR_IR ")
						sbSQL.Append("	,VALOR_ISS ")
						sbSQL.Append("	,VALOR_PIS ")
						sbSQL.Append("	,VALOR_TOTAL ")
						sbSQL.Append(") VALUES ( ")
						sbSQL.Append("	@BAIRRO ")
						sbSQL.Append("	,@BASE_COFINS ")
						sbSQL.Append("	,@BASE_IR ")
						sbSQL.Append("	,@BASE_ISS ")
						sbSQL.Append("	,@BASE_PIS ")
						sbSQL.Append("	,@CIDADE ")
						sbSQL.Append("	,@COD_CLIENTE ")
						sbSQL.Append("	,@COD_USUARIO ")
						sbSQL.Append("	,@COFINS ")
						sbSQL.Append("	,@CPF ")
						sbSQL.Append("	,@DATA ")
						sbSQL.Append("	,@DATA_CONFIRMA ")
						sbSQL.Append("	,@ENDERECO ")
						sbSQL.Append("	,@INSCRICAO_ESTADUAL ")
						sbSQL.Append("	,@IR ")
						sbSQL.Append("	,@ISS ")
						sbSQL.Append("	,@NF ")
						sbSQL.Append("	,@NOME ")
						sbSQL.Append("	,@NUMERAL ")
						sbSQL.Append("	,@PIS ")
						sbSQL.Append("	,@STATUS ")
						sbSQL.Append("	,@UF ")
						sbSQL.Append("	,@VALOR_COFINS ")
						sbSQL.Append("	,@VALOR_IR ")
						sbSQL.Append("	,@VALOR_ISS ")
						sbSQL.Append("	,@VALOR_PIS ")
						sbSQL.Append("	,@VALOR_TOTAL ")
						sbSQL.Append(") ")
					Else
						sbSQL.Append("UPDATE FATURAS SET ")
						sbSQL.Append("	BAIRRO = @BAIRRO ")
						sbSQL.Append("	,BASE_COFINS = @BASE_COFINS ")
						sbSQL.Append("	,BASE_IR = @BASE_IR ")
						sbSQL.Append("	,BASE_ISS = @BASE_ISS ")
						sbSQL.Append("	,BASE_PIS = @BASE_PIS ")
						sbSQL.Append("	,CIDADE = @CIDADE ")
						sbSQL.Append("	,COD_CLIENTE = @COD_CLIENTE ")
						sbSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
						sbSQL.Append("	,COFINS = @COFINS ")
						sbSQL.Append("	,CPF = @CPF ")
						sbSQL.Append("	,DATA = @DATA ")
						sbSQL.Append("	,DATA_CONFIRMA = @DATA_CONFIRMA ")
						sbSQL.Append("	,ENDERECO = @ENDERECO ")
						sbSQL.Append("	,INSCRICAO_ESTADUAL = @INSCRICAO_ESTADUAL ")
						sbSQL.Append("	,IR = @IR ")
						sbSQL.Append("	,ISS = @ISS ")
						sbSQL.Append("	,NF = @NF ")
						sbSQL.Append("	,NOME = @NOME ")
						sbSQL.Append("	,NUMERAL = @NUMERAL ")
						sbSQL.Append("	,PIS = @PIS ")
						sbSQL.Append("	,STATUS = @STATUS ")
						sbSQL.Append("	,UF = @UF ")
						sbSQL.Append("	,VALOR_COFINS = @VALOR_COFINS ")
						sbSQL.Append("	,VALOR_IR = @VALOR_IR ")
						sbSQL.Append("	,VALOR_ISS = @VALOR_ISS ")
						sbSQL.Append("	,VALOR_PIS = @VALOR_PIS ")
						sbSQL.Append("	,VALOR_TOTAL = @VALOR_TOTAL ")
						' The UPDATE touches the row only when both the code and the row version
						' match. If another save changed the row after obj was loaded, CAST(TSTAMP
						' AS INT) differs, zero rows are affected, and the zero-row branch below
						' reports it.
						sbSQL.Append("WHERE	COD_FATURA = @COD_FATURA ")
						.Parameters.AddWithValue("@COD_FATURA", obj._CodFatura.Value)
						sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					' Every column parameter is added for both statements, because the INSERT and
					' UPDATE texts use the same names. An empty string or a missing value is sent
					' as a parameter typed VarChar, Money, Int or DateTime whose value is DBNull,
					' so an empty field is stored as NULL rather than as an empty string.
					If Not obj._Bairro = String.Empty Then
						.Parameters.AddWithValue("@BAIRRO", obj._Bairro)
					Else
						.Parameters.Add("@BAIRRO", SqlDbType.VarChar)
						.Parameters("@BAIRRO").Value = DBNull.Value
					End If
					If obj._BaseCofins.HasValue Then
						.Parameters.AddWithValue("@BASE_COFINS", obj._BaseCofins.Value)
					Else
						.Parameters.Add("@BASE_COFINS", SqlDbType.Money)
						.Parameters("@BASE_COFINS").Value = DBNull.Value
					End If
					If obj._BaseIr.HasValue Then
						.Parameters.AddWithValue("@BASE_IR", obj._BaseIr.Value)
					Else
						.Parameters.Add("@BASE_IR", SqlDbType.Money)
						.Parameters("@BASE_IR").Value = DBNull.Value
					End If
					If obj._BaseIss.HasValue Then
						.Parameters.AddWithValue("@BASE_ISS", obj._BaseIss.Value)
					Else
						.Parameters.Add("@BASE_ISS", SqlDbType.Money)
						.Parameters("@BASE_ISS").Value = DBNull.Value
					End If
					If obj._BasePis.HasValue Then
						.Parameters.AddWithValue("@BASE_PIS", obj._BasePis.Value)
					Else
						.Parameters.Add("@BASE_PIS", SqlDbType.Money)
						.Parameters("@BASE_PIS").Value = DBNull.Value
					End If
					If Not obj._Cidade = String.Empty Then
						.Parameters.AddWithValue("@CIDADE", obj._Cidade)
					Else
						.Parameters.Add("@CIDADE", SqlDbType.VarChar)
						.Parameters("@CIDADE").Value = DBNull.Value
					End If
					If Not obj._CodCliente = String.Empty Then
						.Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
					Else
						.Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
						.Parameters("@COD_CLIENTE").Value = DBNull.Value
					End If
					If obj._CodUsuario.HasValue Then
						.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
					Else
						.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
						.Parameters("@COD_USUARIO").Value = DBNull.Value
					End If
					If obj._Cofins.HasValue Then
						.Parameters.AddWithValue("@COFINS", obj._Cofins.Value)
					Else
						.Parameters.Add("@COFINS", SqlDbType.Money)
						.Parameters("@COFINS").Value = DBNull.Value
					End If
					If Not obj._Cpf = String.Empty Then
						.Parameters.AddWithValue("@CPF", obj._Cpf)
					Else
						.Parameters.Add("@CPF", SqlDbType.VarChar)
						.Parameters("@CPF").Value = DBNull.Value
					End If
					If obj._Data.HasValue Then
						.Parameters.AddWithValue("@DATA", obj._Data.Value)
					Else
						.Parameters.Add("@DATA", SqlDbType.DateTime)
						.Parameters("@DATA").Value = DBNull.Value
					End If
					If obj._DataConfirma.HasValue Then
						.Parameters.AddWithValue("@DATA_CONFIRMA", obj._DataConfirma.Value)
					Else
						.Parameters.Add("@DATA_CONFIRMA", SqlDbType.DateTime)
						.Parameters("@DATA_CONFIRMA").Value = DBNull.Value
					End If
					If Not obj._Endereco = String.Empty Then
						.Parameters.AddWithValue("@ENDERECO", obj._Endereco)
					Else
						.Parameters.Add("@ENDERECO", SqlDbType.VarChar)
						.Parameters("@ENDERECO").Value = DBNull.Value
					End If
					If Not obj._InscricaoEstadual = String.Empty Then
						.Parameters.AddWithValue("@INSCRICAO_ESTADUAL", obj._InscricaoEstadual)
					Else
						.Parameters.Add("@INSCRICAO_ESTADUAL", SqlDbType.VarChar)
						.Parameters("@INSCRICAO_ESTADUAL").Value = DBNull.Value
					End If
					If obj._Ir.HasValue Then
						.Parameters.AddWithValue("@IR", obj._Ir.Value)
					Else
						.Parameters.Add("@IR", SqlDbType.Money)
						.Parameters("@IR").Value = DBNull.Value
					End If
					If obj._Iss.HasValue Then
						.Parameters.AddWithValue("@ISS", obj._Iss.Value)
					Else
						.Parameters.Add("@ISS", SqlDbType.Money)
						.Parameters("@ISS").Value = DBNull.Value
					End If
					If Not obj._Nf = String.Empty Then
						.Parameters.AddWithValue("@NF", obj._Nf)
					Else
						.Parameters.Add("@NF", SqlDbType.VarChar)
						.Parameters("@NF").Value = DBNull.Value
					End If
					If Not obj._Nome = String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If
					If Not obj._Numeral = String.Empty Then
						.Parameters.AddWithValue("@NUMERAL", obj._Numeral)
					Else
						.Parameters.Add("@NUMERAL", SqlDbType.VarChar)
						.Parameters("@NUMERAL").Value = DBNull.Value
					End If
					If obj._Pis.HasValue Then
						.Parameters.AddWithValue("@PIS", obj._Pis.Value)
					Else
						.Parameters.Add("@PIS", SqlDbType.Money)
						.Parameters("@PIS").Value = DBNull.Value
					End If
					If obj._Status.HasValue Then
						.Parameters.AddWithValue("@STATUS", obj._Status.Value)
					Else
						.Parameters.Add("@STATUS", SqlDbType.Int)
						.Parameters("@STATUS").Value = DBNull.Value
					End If
					If Not obj._Uf = String.Empty Then
						.Parameters.AddWithValue("@UF", obj._Uf)
					Else
						.Parameters.Add("@UF", SqlDbType.VarChar)
						.Parameters("@UF").Value = DBNull.Value
					End If
					If obj._ValorCofins.HasValue Then
						.Parameters.AddWithValue("@VALOR_COFINS", obj._ValorCofins.Value)
					Else
						.Parameters.Add("@VALOR_COFINS", SqlDbType.Money)
						.Parameters("@VALOR_COFINS").Value = DBNull.Value
					End If
					If obj._ValorIr.HasValue Then
						.Parameters.AddWithValue("@VALOR_IR", obj._ValorIr.Value)
					Else
						.Parameters.Add("@VALOR_IR", SqlDbType.Money)
						.Parameters("@VALOR_IR").Value = DBNull.Value
					End If
					If obj._ValorIss.HasValue Then
						.Parameters.AddWithValue("@VALOR_ISS", obj._ValorIss.Value)
					Else
						.Parameters.Add("@VALOR_ISS", SqlDbType.Money)
						.Parameters("@VALOR_ISS").Value = DBNull.Value
					End If
					If obj._ValorPis.HasValue Then
						.Parameters.AddWithValue("@VALOR_PIS", obj._ValorPis.Value)
					Else
						.Parameters.Add("@VALOR_PIS", SqlDbType.Money)
						.Parameters("@VALOR_PIS").Value = DBNull.Value
					End If
					If obj._ValorTotal.HasValue Then
						.Parameters.AddWithValue("@VALOR_TOTAL", obj._ValorTotal.Value)
					Else
						.Parameters.Add("@VALOR_TOTAL", SqlDbType.Money)
						.Parameters("@VALOR_TOTAL").Value = DBNull.Value
					End If
					.CommandText = sbSQL.ToString
					' Zero affected rows means no row had both that code and that version, and the
					' WDadoAlteradoF message is prepared. Exit Try skips the identity and TSTAMP
					' reads and the commit. The Using disposes the command, Finally releases an
					' owned connection, and oEx is thrown after End Try. An own transaction is
					' rolled back and cleared first; a caller's transaction is left for the caller
					' to roll back.
					If .ExecuteNonQuery = 0 Then
						oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabFATURASSingular")))
						If Not bExternalTrans Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				' @@IDENTITY returns the last identity value produced on this connection in any
				' scope. It is read straight after the INSERT on the same connection and
				' transaction. The parameters are cleared because the follow-up queries use other
				' names.
				If bCmdInsert Then
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodFatura = CInt(oCmd.ExecuteScalar)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FATURAS WHERE COD_FATURA = @COD_FATURA"
				oCmd.Parameters.AddWithValue("@COD_FATURA", obj._CodFatura.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar())
			End Using
			' Only a transaction started here is committed. With an external transaction the
			' written row stays uncommitted until the caller commits, yet obj already holds the
			' new code and TSTAMP even if the caller later rolls back.
			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' Error numbers equal to SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA get the
			' WErroJaCadastradoF message, and any other SQL error number gets
			' WErroDuranteGravacaoDa. Both keep the SqlException as the inner exception.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabFATURASSingular"), String.Empty), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabFATURASSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				' SqlTransaction.Connection becomes Nothing once the transaction can no longer be
				' used, for example after the server has already rolled it back. Rollback is
				' therefore called only while a connection is still attached.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oEx
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabFATURASSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oEx
		Finally
			' Runs on every way out of the block, including the Throw statements in the Catch
			' blocks. After a failed insert, obj may hold a code from a write that did not
			' complete here, so its code and TSTAMP are cleared and the next Salva tries an INSERT
			' again. In this single-line If, both colon-separated assignments run only when the
			' condition holds.
			If bCmdInsert AndAlso oEx IsNot Nothing Then obj._CodFatura = Nothing : obj._Tstamp = Nothing
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(oCn)
			End If
		End Try
		' Reached only on the zero-rows path, where oEx was set and Exit Try left the block
		' without throwing.
		If Not oEx Is Nothing Then
			Throw oEx
		End If
	End Sub
	''' <summary>
	''' Remove uma Fatura.
	''' </summary>
	''' <param name="obj">Business Object Fatura a ser removido.</param>
	''' <param name="Trans"></param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Public Shared Sub Remove(ByRef obj As BOFatura, Optional ByVal Trans As Object = Nothing)
		' Deletes the FATURAS row whose code is obj._CodFatura, inside its own transaction when
		' Trans is Nothing and inside the caller's otherwise. The count of deleted rows is not
		' checked, so a code with no matching row completes without error, and obj itself is not
		' changed. An obj without a code fails at .Value inside the Try and surfaces as the
		' removal error. Failures are held in oEx, an owned transaction is rolled back, the
		' connection is released, and oEx is thrown last.
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				oCn = DBControl.GetDBConnection
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATURASSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oCn = Trans.Connection
		End If
		Try
			If Not bExternalTrans Then
				Trans = oCn.BeginTransaction
			End If
			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = oCn
				oCmd.Transaction = Trans
				With oCmd
					sbSQL = New StringBuilder
					sbSQL.Append("DELETE FROM FATURAS ")
					sbSQL.Append("WHERE	COD_FATURA = @COD_FATURA ")
					.Parameters.AddWithValue("@COD_FATURA", obj._CodFatura.Value)
					.CommandText = sbSQL.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlClient.SqlException
			' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaF message,
			' and any other SQL error gets WErroDuranteRemocaoDa. Unlike Salva, this Catch does
			' not throw, so the connection release below runs first.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabFATURASSingular")), ex)
			Else
				oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabFATURASSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabFATURASSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		If Not bExternalTrans Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
	End Sub
	''' <summary>
	''' Carrega um DataTable com informações para montagem de fatura de Chamados
	''' </summary>
	''' <param name="Filtro">Objeto com as informações para montagem dos filtros</param>
	''' <param name="nMaxReg">Número máximo de registros a serem carregados</param>
	''' <param name="Trans">Objeto de Transação de Banco de Dados. Passar 'Nothing' caso não seja utilizado Transaction</param>
	''' <param name="UseDB">Enumerador que define o banco de dados a ser utilizado</param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Public Shared Function CarregaChamadoFaturarDT(ByVal Filtro As FiltroFatura,
	 Optional ByVal nMaxReg As Integer = 0,
	 Optional ByVal Trans As Object = Nothing,
	 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		' Lists calls with their patients and billing details, one row for each patient of each
		' call. The connection follows UseDB. For DataWarehouse every table name is prefixed with
		' the value built below, and calls that already have invoice items are removed afterwards
		' by VerificaChamados, which reads production. Conditions from MontaFiltros are ANDed onto
		' a fixed WHERE. Query errors are wrapped and thrown after an owned connection is
		' released.
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dtFaturas As DataTable = New DataTable

		If Trans Is Nothing Then
			Try
				oCn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If

		Try
			Dim DBNomePro = String.Empty
			Dim linkServer = String.Empty
			Dim dataBase = String.Empty

			'Define o banco de dados que sera utilizado
			If UseDB = eDatabases.DataWarehouse Then
				Dim oCnPro = DBControl.GetDBConnection(eDatabases.Producao)
				DBNomePro = $"{oCnPro.Database}.dbo."
				DBControl.ReleaseDBConnection(oCnPro)
				' With UtilizarLinkServer the prefix names a linked server, a database and a
				' schema, so the tables get four-part names. Otherwise it names a database and
				' schema on the same server. For Producao the prefix stays empty, so names resolve
				' in the connection's own database.
				If DBControl.UtilizarLinkServer Then
					linkServer = $"SAPH_Historico.{DBControl.UserDW}.dbo."
				Else
					linkServer = $"{DBControl.UserDW}.dbo."
				End If
				dataBase = linkServer
			End If
			Using oCmd As New SqlClient.SqlCommand
				sbSQL = New StringBuilder
				sbSQL.Append("SELECT	")
				' An nMaxReg of 0 or less means no limit; 50 produces "SELECT TOP 50 ". TOP is
				' applied after ORDER BY 6, so the earliest start times are kept.
				If nMaxReg > 0 Then
					sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sbSQL.Append(" T.NOME AS TIPO_CLIENTE, ")
				sbSQL.Append(" PC.COD_CLIENTE, ")
				sbSQL.Append(" ISNULL(PC.NOME_CLIENTE, '') AS NOME_CLIENTE, ")
				sbSQL.Append(" PC.NOME AS PACIENTE, ")
				sbSQL.Append(" C.COD_CHAMADO, ")
				sbSQL.Append(" C.HORA_INICIO, ")
				' ORIGEM and DESTINO are scalar subqueries giving the hospital of the call's
				' origin or destination location, prefixed with "HOSPITAL ". They give '' when the
				' location has no hospital or does not exist, and they expect at most one row per
				' location.
				sbSQL.AppendFormat(" ISNULL((SELECT ISNULL('HOSPITAL ' + HO.NOME, '') FROM {0}HOSPITAIS HO WITH (NOLOCK) LEFT OUTER JOIN {0}LOCAIS LO WITH (NOLOCK) ON HO.COD_HOSPITAL = LO.COD_HOSPITAL WHERE LO.COD_LOCAL = C.COD_ORIGEM), '') AS ORIGEM, ", dataBase)
				sbSQL.AppendFormat(" ISNULL((SELECT ISNULL('HOSPITAL ' + HD.NOME, '') FROM {0}HOSPITAIS HD WITH (NOLOCK) LEFT OUTER JOIN {0}LOCAIS LD WITH (NOLOCK) ON HD.COD_HOSPITAL = LD.COD_HOSPITAL WHERE LD.COD_LOCAL = C.COD_DESTINO), '') AS DESTINO, ", dataBase)
				' TIPO_ATENDIMENTO takes the team type name from the patient's decision with
				' DECISAO = 1, through its team. Being scalar, it expects at most one such
				' decision per patient, and it gives '' when there is none.
				sbSQL.AppendFormat(" ISNULL((SELECT TE.NOME FROM {0}DECISOES D WITH (NOLOCK) INNER JOIN {0}EQUIPES E WITH (NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE INNER JOIN {0}TIPOS_EQUIPES TE WITH (NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE WHERE D.COD_PACIENTE = PC.COD_PACIENTE AND D.DECISAO = 1), '') AS TIPO_ATENDIMENTO, ", dataBase)
				sbSQL.Append(" CASE ")
				' MOTIVO_ATENDIMENTO depends on C.MOTIVO. For 0 or 1 it is taken from the
				' patient's latest decision with TIPO_DECISAO = 2, meaning the highest
				' COD_DECISAO. UsaCID chooses the CID10 description; otherwise it uses the
				' description of the parent TIPOS_SOCORRO row, which is NULL when the type has no
				' parent. For 2 it is the transport-reason name of the latest decision of any
				' type. Every other value gives ''.
				sbSQL.Append(" WHEN C.MOTIVO = 0 OR C.MOTIVO = 1 THEN ")
				If Filtro.UsaCID = True Then
					sbSQL.Append("  (SELECT CID.DESCRICAO ")
					sbSQL.AppendFormat("   FROM {0}DECISOES D WITH (NOLOCK) ", dataBase)
					sbSQL.AppendFormat("        INNER JOIN {0}CID10 CID WITH (NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ", dataBase)
					sbSQL.AppendFormat("   WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE AND X.TIPO_DECISAO = 2)) ", dataBase)
				Else
					sbSQL.Append("  (SELECT TSPAI.DESCRICAO ")
					sbSQL.AppendFormat("   FROM {0}DECISOES D WITH (NOLOCK) ", dataBase)
					sbSQL.AppendFormat("        INNER JOIN {0}TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS ", dataBase)
					sbSQL.AppendFormat("        LEFT OUTER JOIN {0}TIPOS_SOCORRO TSPAI WITH (NOLOCK) ON TSPAI.COD_TS = TS.COD_PAI ", dataBase)
					sbSQL.AppendFormat("   WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE AND X.TIPO_DECISAO = 2)) ", dataBase)
				End If
				sbSQL.Append(" WHEN C.MOTIVO = 2 THEN ")
				sbSQL.AppendFormat("  (ISNULL((SELECT ISNULL(MT.NOME , '') FROM {0}MOTIVOS_TRANSPORTE MT INNER JOIN {0}DECISOES D ON D.COD_MOTIVO_TRANSPORTE = MT.COD_MOTRAN WHERE D.COD_DECISAO = (SELECT MAX(X.COD_DECISAO) FROM {0}DECISOES X WITH (NOLOCK) WHERE X.COD_PACIENTE = PC.COD_PACIENTE)),'')) ", dataBase)
				sbSQL.Append(" ELSE '' ")
				sbSQL.Append(" END AS MOTIVO_ATENDIMENTO, ")
				' RETORNAR is copied from the origin location. The FA columns are NULL for calls
				' that have no FATURAMENTO row, because that join is an outer join.
				sbSQL.AppendFormat(" (SELECT L.RETORNAR FROM {0}LOCAIS L WHERE L.COD_LOCAL = C.COD_ORIGEM) AS RETORNAR, ", dataBase)
				sbSQL.Append(" FA.NR_SOLICITACAO, ")
				sbSQL.AppendFormat(" ISNULL((SELECT TP.NOME FROM {0}TIPOS_ORCAMENTO TP WHERE TP.COD_ORCAMENTO = FA.COD_ORCAMENTO), '') AS TIPO_ORCAMENTO, ", dataBase)
				sbSQL.AppendFormat(" ISNULL((SELECT FP.NOME FROM {0}FORMAS_PAGAMENTO FP WHERE FP.COD_FP = FA.COD_FP ), '') AS FORMA_PAGAMENTO, ", dataBase)
				sbSQL.Append(" FA.VALOR_ORCADO, ")
				sbSQL.Append(" FA.VALOR_PAGO_ATO, ")
				sbSQL.Append(" FA.NR_RECIBO ")
				' PACIENTES is inner-joined, so calls without patients are absent and calls with
				' several patients repeat. TIPOS_CLIENTES is inner-joined on the patient's client
				' type, so patients without a matching type are dropped. FATURAMENTO is
				' left-joined.
				sbSQL.AppendFormat(" FROM {0}CHAMADOS C WITH (NOLOCK) ", dataBase)
				sbSQL.AppendFormat("      INNER JOIN {0}PACIENTES PC WITH (NOLOCK) ON C.COD_CHAMADO = PC.COD_CHAMADO ", dataBase)
				sbSQL.AppendFormat(" 	   LEFT OUTER JOIN {0}FATURAMENTO FA (NOLOCK) ON FA.COD_CHAMADO = C.COD_CHAMADO ", dataBase)
				sbSQL.AppendFormat("      INNER JOIN {0}TIPOS_CLIENTES T WITH (NOLOCK) ON PC.TIPO_CLIENTE = T.COD_TIPO_CL ", dataBase)
				' The statement already holds a WHERE with the fixed situation code 5, which is
				' why bWhere is set to True before MontaFiltros: every filter is then joined with
				' AND.
				sbSQL.Append(" WHERE C.SITUACAO = 5 ")

				' In production, calls that already have invoice items are excluded in SQL with
				' NOT EXISTS. For DataWarehouse that exclusion is left to VerificaChamados after
				' the fill.
				If UseDB = eDatabases.Producao Then
					sbSQL.AppendFormat(" AND NOT EXISTS (SELECT 1 FROM {0}ITENS_FATURAS ITF WITH (NOLOCK) WHERE C.COD_CHAMADO = ITF.COD_CHAMADO) ", dataBase)
				End If

				bWhere = True
				MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
				' Column 6 of the select list is C.HORA_INICIO, after TIPO_CLIENTE, COD_CLIENTE,
				' NOME_CLIENTE, PACIENTE and COD_CHAMADO, so rows come ordered by call start.
				' Adding or moving a column before it changes the sort.
				sbSQL.Append("ORDER BY 6 ")

				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				dtFaturas = New DataTable
				Dim odpFaturas As New SqlClient.SqlDataAdapter(oCmd)
				odpFaturas.Fill(dtFaturas)
				odpFaturas.Dispose()

				' VerificaChamados is called only when there are rows, which also keeps its IN
				' list from being empty.
				If UseDB = eDatabases.DataWarehouse AndAlso dtFaturas.Rows.Count > 0 Then
					dtFaturas = VerificaChamados(dtFaturas)
				End If
			End Using
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return dtFaturas
	End Function

	''' <summary>
	''' Carrega um DataTable com informações para montagem dos filtros
	''' </summary>
	''' <param name="Filtro">Objeto com as informações para montagem dos filtros</param>
	''' <param name="nMaxReg">Número máximo de registros a serem carregados</param>
	''' <param name="Trans">Objeto de Transação de Banco de Dados. Passar 'Nothing' caso não seja utilizado Transaction</param>
	''' <param name="UseDB">Enumerador que define o banco de dados a ser utilizado</param>
	''' <remarks>
	''' Tabela do Banco de Dados relacionada: FATURAS</remarks>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroFatura,
	 Optional ByVal nMaxReg As Integer = 0,
	 Optional ByVal Trans As Object = Nothing,
	 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		' Lists invoices from FATURAS with their tax bases, rates and values, the person name for
		' COD_USUARIO, and the address fields. It always reads through the production connection.
		' Conditions come from MontaFiltros on the aliases P, CL and T, and rows are ordered by
		' P.DATA. Errors are wrapped and thrown after an owned connection is released.
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim bWhere As Boolean = False
		Dim dt As DataTable = New DataTable
		If Trans Is Nothing Then
			Try
				oCn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				sbSQL = New StringBuilder
				sbSQL.Append("SELECT	")
				' An nMaxReg of 0 or less gives no limit. Otherwise TOP keeps the first rows by
				' DATA.
				If nMaxReg > 0 Then
					sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				sbSQL.Append(" P.DATA, ")
				sbSQL.Append(" P.COD_FATURA, ")
				sbSQL.Append(" P.NF, ")
				sbSQL.Append(" P.COD_CLIENTE, ")
				sbSQL.Append(" P.NOME, ")
				sbSQL.Append(" P.CIDADE, ")
				sbSQL.Append(" P.UF, ")
				sbSQL.Append(" P.COFINS, ")
				sbSQL.Append(" P.BASE_COFINS, ")
				sbSQL.Append(" P.VALOR_COFINS, ")
				sbSQL.Append(" P.IR, ")
				sbSQL.Append(" P.BASE_IR, ")
				sbSQL.Append(" P.VALOR_IR, ")
				sbSQL.Append(" P.ISS, ")
				sbSQL.Append(" P.BASE_ISS, ")
				sbSQL.Append(" P.VALOR_ISS, ")
				sbSQL.Append(" P.PIS, ")
				sbSQL.Append(" P.BASE_PIS, ")
				sbSQL.Append(" P.VALOR_PIS, ")
				sbSQL.Append(" P.VALOR_TOTAL, ")

				' USUARIO is the PESSOAS name of the person linked to the invoice's USUARIOS row.
				' It is NULL when COD_USUARIO is NULL or has no match.
				sbSQL.Append(" (SELECT NOME FROM PESSOAS WHERE COD_PESSOA = (SELECT COD_PESSOA FROM USUARIOS WHERE COD_USUARIO=P.COD_USUARIO)) AS USUARIO, ")

				sbSQL.Append(" P.STATUS, ")
				sbSQL.Append(" P.ENDERECO, ")
				sbSQL.Append(" P.NUMERAL, ")
				sbSQL.Append(" P.CPF, ")
				sbSQL.Append(" P.INSCRICAO_ESTADUAL, ")
				sbSQL.Append(" P.DATA_CONFIRMA ")
				sbSQL.Append("FROM	FATURAS P ")
				' The LEFT joins keep invoices that have no client. CL and T are present so that
				' the NomeCliente and TipoCliente filters in MontaFiltros can refer to them.
				sbSQL.Append("     LEFT OUTER JOIN CLIENTES CL ON P.COD_CLIENTE = CL.COD_CLIENTE ")
				sbSQL.Append("     LEFT OUTER JOIN TIPOS_CLIENTES T ON CL.COD_TIPO_CL = T.COD_TIPO_CL ")

				' bWhere is still False because this SELECT has no WHERE, so the first populated
				' filter opens one. ORDER BY 1 sorts by P.DATA, which is the first column with or
				' without TOP.
				MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

				' Sempre da um order by
				sbSQL.Append("ORDER BY 1 ")


				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				dt = New DataTable
				Dim odpAcessos As New SqlClient.SqlDataAdapter(oCmd)
				odpAcessos.Fill(dt)
				odpAcessos.Dispose()
			End Using
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return dt
	End Function
	''' <summary>
	''' Builds one DataTable with two kinds of rows from invoices with STATUS 2, a positive amount,
	''' and a DATA from Filtro.DataI through the whole day of Filtro.DataF. 'RPPSS' rows carry
	''' totals per invoice CPF. 'BRPPSS' rows carry totals of invoice items per client whose
	''' CPF_CNPJ is not among those invoice CPFs. Both Filtro.DataI and Filtro.DataF must have
	''' values; otherwise .Value throws inside the Try and the error is rethrown as a load error.
	''' </summary>
	Public Shared Function CarregaDTDmed(ByVal Filtro As FiltroFatura,
	 Optional ByVal nMaxReg As Integer = 0,
	 Optional ByVal Trans As Object = Nothing,
	 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dtArquivo As DataTable = New DataTable
		If Trans Is Nothing Then
			Try
				oCn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlClient.SqlCommand
				''Inicia a montagem dos Totais por CPF
				sbSQL = New StringBuilder

				sbSQL.Append(" SELECT 'RPPSS' AS TIPO, ")
				sbSQL.Append(" F.CPF AS CPF, ")
				sbSQL.Append(" '' AS DATA_NASCIMENTO, ")
				' UPPER(MAX(F.NOME)) chooses one name per CPF when invoices under the same CPF
				' carry different names.
				sbSQL.Append(" UPPER(MAX(F.NOME)) AS NOME, ")
				sbSQL.Append(" SUM(F.VALOR_TOTAL) AS VALOR ")
				sbSQL.Append(" FROM FATURAS F ")
				sbSQL.Append(" WHERE(F.VALOR_TOTAL > 0 And F.STATUS = 2) ")
				' The bounds are written into the SQL text as year-month-day built from the parts
				' without zero padding, so month 3 and day 7 produce "-3-7" after the year.
				sbSQL.AppendFormat(" AND ( F.DATA >= '{0}-{1}-{2}'", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
				' DataF is moved forward one day and the bound uses <, so every time on the last
				' day is included. A DataF on day 30 becomes F.DATA < day 31 at midnight. The
				' advanced DataF stays in Filtro and is reused by the second query without another
				' day being added.
				Filtro.DataF = Filtro.DataF.Value.AddDays(1)
				sbSQL.AppendFormat("       AND F.DATA < '{0}-{1}-{2}' )", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
				sbSQL.Append(" GROUP BY F.CPF ")
				sbSQL.Append(" ORDER BY F.CPF ")

				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				dtArquivo = New DataTable
				Dim da As New SqlClient.SqlDataAdapter(oCmd)
				da.Fill(dtArquivo)
				da.Dispose()
			End Using
			''Fim da carga dos totais por CPF

			''Inicia a montagem dos totais por CPF e dos dependentes
			Using oCmd As New SqlClient.SqlCommand

				sbSQL = New StringBuilder
				' Second part: invoice-item totals per client, shown under the client's own data
				' and not under the invoice CPF.
				sbSQL.Append(" SELECT 'BRPPSS' AS TIPO, ")
				' FATURA_CPF is the CPF of the client's most recent invoice (highest COD_FATURA),
				' whatever that invoice's status or date.
				sbSQL.Append(" (SELECT TOP 1 FF.CPF FROM FATURAS FF WHERE FF.COD_CLIENTE = C.COD_CLIENTE ORDER BY FF.COD_FATURA DESC) AS FATURA_CPF, ")
				' The age is DATEDIFF in years, which counts calendar-year boundaries rather than
				' birthdays. The CPF is blanked below 19 and the birth date is blanked above 18.
				' Example: a value of 17 shows only the birth date, 18 shows both, and 19 shows
				' only CPF_CNPJ.
				sbSQL.Append(" CASE WHEN DATEDIFF(YEAR, C.DATA_NASC, GETDATE()) < 19 THEN '' ELSE ISNULL(C.CPF_CNPJ, '') END AS CPF, ")
				sbSQL.Append(" CASE WHEN DATEDIFF(YEAR, C.DATA_NASC, GETDATE()) > 18 THEN '' ELSE ISNULL(CONVERT(VARCHAR(10), C.DATA_NASC, 126), '') END AS DATA_NASCIMENTO,  ")
				sbSQL.Append(" UPPER(ISNULL(C.NOME, '')) AS NOME, ")
				sbSQL.Append(" X.VALOR, ")
				sbSQL.Append(" C.CPF_CNPJ AS CONFERE_CPF, ")
				sbSQL.Append(" CONVERT(VARCHAR(10), C.DATA_NASC, 126) AS CONFERE_DT_NASC, ")
				sbSQL.Append(" DATEDIFF(YEAR, C.DATA_NASC, GETDATE()) AS CONFERE_IDADE  ")
				sbSQL.Append(" FROM  ")
				' X sums the positive item values per invoice client, over invoices with STATUS 2
				' in the same date window.
				sbSQL.Append("         (SELECT  F.COD_CLIENTE, SUM(IT.VALOR) AS VALOR ")
				sbSQL.Append("          FROM ITENS_FATURAS IT  ")
				sbSQL.Append("          INNER JOIN FATURAS F ON F.COD_FATURA = IT.COD_FATURA  ")
				sbSQL.Append("          WHERE(IT.VALOR > 0 And F.STATUS = 2) ")
				sbSQL.AppendFormat("    AND ( F.DATA >= '{0}-{1}-{2}'", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
				sbSQL.AppendFormat("    AND F.DATA < '{0}-{1}-{2}' )", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
				sbSQL.Append("          GROUP BY F.COD_CLIENTE ) AS X ")
				sbSQL.Append(" LEFT OUTER JOIN CLIENTES C ON C.COD_CLIENTE = X.COD_CLIENTE  ")
				' Clients whose CPF_CNPJ matches any CPF of the first part are excluded. Because
				' the test is in the WHERE, rows without a client or with a NULL CPF_CNPJ also
				' fall out of the LEFT OUTER JOIN.
				sbSQL.Append(" WHERE C.CPF_CNPJ  NOT IN ( SELECT F.CPF FROM FATURAS F  WHERE (F.VALOR_TOTAL > 0  AND F.STATUS = 2) ")
				sbSQL.AppendFormat("                           AND ( F.DATA >= '{0}-{1}-{2}'", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
				sbSQL.AppendFormat("                           AND F.DATA < '{0}-{1}-{2}' ) )", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
				' ORDER BY 2 sorts this part by FATURA_CPF.
				sbSQL.Append(" ORDER BY 2 ")

				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				Dim da As New SqlClient.SqlDataAdapter(oCmd)
				' Filling the same table matches columns by name. TIPO, CPF, DATA_NASCIMENTO, NOME
				' and VALOR are shared, while FATURA_CPF and the CONFERE_ columns are added, with
				' DBNull in the RPPSS rows. These rows are appended after the first part's rows,
				' and each part keeps its own order.
				da.Fill(dtArquivo)
				da.Dispose()
			End Using
			''Fim da carga dos totais por CPF e dos dependentes
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return dtArquivo
	End Function
	''' <summary>
	''' Builds, in one UNION query, 'RPPSS' rows with invoice totals per CPF and responsible name,
	''' and 'BRPPSS' rows with totals per invoice CPF and client whose CPF_CNPJ differs from that
	''' CPF. Both use invoices with STATUS 2, a positive VALOR_TOTAL, and a DATA from Filtro.DataI
	''' through the whole day of Filtro.DataF, which must both have values. DataF is advanced one
	''' day, as in CarregaDTDmed, and the advanced value stays in Filtro.
	''' </summary>
	Public Shared Function CarregaDTDmed2(ByVal Filtro As FiltroFatura,
	 Optional ByVal nMaxReg As Integer = 0,
	 Optional ByVal Trans As Object = Nothing,
	 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sbSQL As StringBuilder
		Dim oEx As ApplicationException = Nothing
		Dim dtArquivo As DataTable = New DataTable
		If Trans Is Nothing Then
			Try
				oCn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		Try

			Using oCmd As New SqlClient.SqlCommand
				''Faz a carga da fatura com os totaisnão por CPF
				sbSQL = New StringBuilder

				sbSQL.Append(" SELECT 'RPPSS' AS TIPO, ")
				sbSQL.Append(" F.CPF AS CPF, ")
				sbSQL.Append(" UPPER(MAX(F.NOME)) AS RESPONSAVEL, ")
				sbSQL.Append(" '' AS ID_BENEFICIARIO, ")
				sbSQL.Append(" '' AS BENEFICIARIO, ")
				sbSQL.Append(" SUM(F.VALOR_TOTAL) AS VALOR ")
				sbSQL.Append(" FROM FATURAS F ")
				sbSQL.Append(" WHERE(F.VALOR_TOTAL > 0 AND F.STATUS = 2) ")
				sbSQL.AppendFormat(" AND ( F.DATA >= '{0}-{1}-{2}'", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
				Filtro.DataF = Filtro.DataF.Value.AddDays(1)
				sbSQL.AppendFormat("       AND F.DATA < '{0}-{1}-{2}' )", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
				sbSQL.Append(" GROUP BY F.CPF ")
				' The two SELECTs are matched by position: TIPO, CPF, RESPONSAVEL,
				' ID_BENEFICIARIO, BENEFICIARIO, VALOR. UNION, unlike UNION ALL, also removes
				' identical rows.
				sbSQL.Append(" UNION ")
				sbSQL.Append(" SELECT 'BRPPSS' AS TIPO, ")
				sbSQL.Append(" F.CPF AS CPF, ")
				sbSQL.Append(" '' AS RESPONSAVEL, ")
				' ID_BENEFICIARIO is the birth date as dd/mm/yyyy (style 103) when the DATEDIFF
				' year count is below 18, and CPF_CNPJ otherwise. A count of 17 gives the date; 18
				' gives CPF_CNPJ. The same expression is repeated in the GROUP BY, so both must
				' change together.
				sbSQL.Append(" CASE WHEN DATEDIFF(YEAR, C.DATA_NASC, GETDATE()) < 18 THEN CONVERT(VARCHAR(10), C.DATA_NASC, 103) ELSE C.CPF_CNPJ END AS ID_BENEFICIARIO, ")
				sbSQL.Append(" UPPER(C.NOME) as BENEFICIARIO,  ")
				sbSQL.Append(" SUM(F.VALOR_TOTAL) AS VALOR  ")
				sbSQL.Append(" FROM  FATURAS F ")
				sbSQL.Append(" INNER JOIN CLIENTES C ON C.COD_CLIENTE = F.COD_CLIENTE ")
				sbSQL.Append(" WHERE(F.VALOR_TOTAL > 0 And F.STATUS = 2) ")
				sbSQL.AppendFormat(" AND ( F.DATA >= '{0}-{1}-{2}'", Filtro.DataI.Value.Year, Filtro.DataI.Value.Month, Filtro.DataI.Value.Day)
				sbSQL.AppendFormat(" AND F.DATA < '{0}-{1}-{2}' )", Filtro.DataF.Value.Year, Filtro.DataF.Value.Month, Filtro.DataF.Value.Day)
				' A client whose CPF_CNPJ is NULL fails the <> test, so that client is not listed
				' as a beneficiary.
				sbSQL.Append(" AND C.CPF_CNPJ <> F.CPF  ")
				sbSQL.Append(" GROUP BY F.CPF , CASE WHEN DATEDIFF(YEAR, C.DATA_NASC, GETDATE()) < 18 THEN CONVERT(VARCHAR(10), C.DATA_NASC, 103) ELSE C.CPF_CNPJ END, C.NOME ")
				' Orders by CPF and then ID_BENEFICIARIO. The RPPSS row has '' as its ID, so
				' within a CPF it sorts ahead of beneficiary rows that carry a non-empty ID.
				sbSQL.Append(" ORDER BY 2, 4 ")

				oCmd.CommandText = sbSQL.ToString
				oCmd.Connection = oCn
				If Not Trans Is Nothing Then oCmd.Transaction = Trans
				dtArquivo = New DataTable
				Dim da As New SqlClient.SqlDataAdapter(oCmd)
				da.Fill(dtArquivo)
				da.Dispose()

			End Using
		Catch ex As Exception
			oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oCn)
		End If
		If Not oEx Is Nothing Then
			Throw oEx
		End If
		Return dtArquivo
	End Function

	''' <summary>
	''' Takes rows from CarregaChamadoFaturarDT and returns a copy holding only the rows whose
	''' COD_CHAMADO has no ITENS_FATURAS entry in production. It makes one query with all codes in
	''' an IN list, keeps the codes found in a HashSet, and then copies the remaining rows. The
	''' caller must pass at least one row, since an empty IN list is not valid SQL.
	''' </summary>
	Protected Shared Function VerificaChamados(ByVal oDT As DataTable) As DataTable

		Dim dataRo As DataRow
		Dim codsChamados = String.Empty
		Dim dataRead As SqlClient.SqlDataReader = Nothing
		' Clone copies the columns and constraints but no rows, so the result starts empty and has
		' the same schema.
		Dim dtRetorno As DataTable = oDT.Clone
		Dim chamadosFaturados As New HashSet(Of String)

		' Codes are joined with commas in row order. Calls 10, 11 and 12 give "10,11,12". A call
		' listed for several patients appears several times, which IN accepts.
		For Each dataRo In oDT.Rows
			If String.IsNullOrEmpty(codsChamados) Then
				codsChamados = dataRo.Item("COD_CHAMADO").ToString
			Else
				codsChamados = $"{codsChamados},{dataRo.Item("COD_CHAMADO").ToString}"
			End If
		Next

		' Always reads production, whatever database the rows came from. The connection and
		' command are disposed at End Using.
		Using oCn As SqlClient.SqlConnection = DBControl.GetDBConnection(eDatabases.Producao), oCmd As New SqlClient.SqlCommand
			Dim sbSql As New StringBuilder

			sbSql.Append("SELECT ITF.COD_CHAMADO ")
			sbSql.Append(" FROM ITENS_FATURAS ITF WITH (NOLOCK) ")
			sbSql.AppendFormat(" WHERE ITF.COD_CHAMADO IN ({0}) ", codsChamados)

			oCmd.CommandText = sbSql.ToString
			oCmd.Connection = oCn

			dataRead = oCmd.ExecuteReader()

			While dataRead.Read
				' Codes are stored as strings, and rows are compared below through ToString as
				' well, so both sides use the same text form.
				chamadosFaturados.Add(dataRead.Item("COD_CHAMADO").ToString)
			End While
		End Using

		' Keeps the calls that have no invoice items, as the production query does.
		For Each dataRo In oDT.Rows
			If Not chamadosFaturados.Contains(dataRo.Item("COD_CHAMADO").ToString) Then
				' ImportRow copies the values and row state into the cloned table. Every row of an
				' invoiced call is dropped, even when the call has several patients.
				dtRetorno.ImportRow(dataRo)
			End If
		Next

		' Rows come back in the order of the input, which keeps CarregaChamadoFaturarDT's
		' start-time sort.
		Return dtRetorno
	End Function

End Class
