' Reads and writes rows of the PARAMETROS_ESTACOES table for BOParametroEstacao objects through
' SQL Server commands. Every loader follows one path. It takes a connection from DBControl, or the
' connection of the caller's transaction. It then builds SQL in a StringBuilder, adds WHERE
' conditions through MontaFiltros and copies each row into an object with CarregaDR, which reads
' the columns that SqlSelect names. Failures are wrapped in an ApplicationException with text from
' ML.Valor, and the connection is released, when this code opened it, before the exception is
' thrown. Salva inserts or updates depending on whether the code is set and guards updates with
' TSTAMP. Salva and Remove start and commit their own transaction unless the caller passes one,
' which the caller then commits.
Option Explicit On

Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

Public Class DBParametroEstacao
	
	Friend BOParametroEstacao As Object
	
	''' <summary>
	''' Loads the row whose COD_PE equals CodPe into obj and returns True. When no row matches it
	''' returns False and leaves obj's fields as they were. obj.CurrentDB chooses the database only
	''' when no transaction is given.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOParametroEstacao, ByVal CodPe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Connection As SqlConnection = Nothing
		Dim SelectBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim DataReader As SqlDataReader = Nothing
		Dim Existe As Boolean = False
		
		' With no transaction, a connection is borrowed from DBControl and must be released at the
		' end. A failure to get one is thrown at once, since there is nothing to release yet.
		If Trans Is Nothing Then
			Try
				Connection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			' A passed transaction supplies its own connection. This method never releases that
			' connection, so the caller keeps ownership of both.
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		' From here on, any failure is stored in AppException instead of being thrown, so the
		' release step below runs before the exception leaves the method.
		Try 
			SelectBuilder = New Text.StringBuilder
			SelectBuilder.Append(SqlSelect)
			SelectBuilder.Append("WHERE  COD_PE = @COD_PE ")
			
			
			Using Command As New SqlCommand(SelectBuilder.ToString, Connection)
				Command.Parameters.AddWithValue("@COD_PE", CodPe)
				' A command on a connection with a pending transaction must be enlisted in it, so
				' the transaction is attached whenever one is given.
				If Not Trans Is Nothing Then
					Command.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				
				DataReader = Command.ExecuteReader
				
				' Only the first row is read, since COD_PE is expected to identify a single row.
				If DataReader.Read Then
					Existe = True
					CarregaDR(DataReader, obj)
				End If
				
				DataReader.Close()
			End Using
		Catch ex As Exception
			' FechaDataReader can receive Nothing here, because ExecuteReader may have failed
			' before assigning the reader.
			DBControl.FechaDataReader(DataReader)
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)
		
		If Not AppException Is Nothing Then
			Throw AppException
		End If
		
		Return Existe
	End Function
	
	''' <summary>
	''' Same flow as Carrega, but finds the row by station and parameter type, the pair that Salva's
	''' duplicate-key message treats as unique. TipoParametro.Value is read inside the Try, so a
	''' Nothing TipoParametro ends as the load error rather than as a query.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOParametroEstacao, ByVal TipoParametro As Integer?, ByVal Estacao As String, Optional ByVal Trans As Object = Nothing)
		Dim Connection As SqlConnection = Nothing
		Dim SelectBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim DataReader As SqlDataReader = Nothing
		Dim Existe As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Connection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try
			Using Command As New SqlCommand
				
				SelectBuilder = New Text.StringBuilder
				SelectBuilder.Append(SqlSelect)
				' ESTACAO is compared with = here, unlike the LIKE in MontaFiltros, so % or _ in
				' Estacao are matched literally.
				SelectBuilder.Append("WHERE  ESTACAO = @ESTACAO ")
				Command.Parameters.AddWithValue("@ESTACAO", Estacao)
				SelectBuilder.Append("AND  TIPO_PARAMETRO = @TIPO_PARAMETRO ")
				Command.Parameters.AddWithValue("@TIPO_PARAMETRO", TipoParametro.Value)
				
				Command.CommandText = SelectBuilder.ToString
				Command.Connection = Connection
				
				If Not Trans Is Nothing Then
					Command.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				
				DataReader = Command.ExecuteReader
				
				If DataReader.Read Then
					Existe = True
					CarregaDR(DataReader, obj)
				End If
				
				DataReader.Close()
				' Setting the variable to Nothing after Close leaves FechaDataReader in the Catch
				' with no open reader to close.
				DataReader = Nothing
				
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DataReader)
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)

		If Not AppException Is Nothing Then
			Throw AppException
		End If
		
		Return Existe
	End Function
	
	''' <summary>
	''' Fills oList, a late-bound object whose Items hold ListItem entries, with one entry per
	''' matching row. The text is the station followed by the parameter type, and the value is
	''' COD_PE as text. Rows whose COD_PE is among oExceptionList's item values are left out, and
	''' nMaxReg above zero caps the count.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroParametroEstacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		Dim Connection As SqlConnection = Nothing
		Dim SelectBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim DataReader As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		
		If Trans Is Nothing Then
			Try
				Connection = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try
			Using Command As New SqlCommand
			With Command
				
				SelectBuilder = New Text.StringBuilder
				SelectBuilder.Append("SELECT	")
				If nMaxReg > 0 Then
				    SelectBuilder.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				' The second column joins ESTACAO with TIPO_PARAMETRO as text; for example,
				' station "A1" and type 7 give "A17". VARCHAR(11) is wide enough for any INT
				' including its minus sign.
				SelectBuilder.Append("COD_PE, ESTACAO + CAST(TIPO_PARAMETRO AS VARCHAR(11)) ")
				SelectBuilder.Append("FROM	PARAMETROS_ESTACOES AS P ")
				' If MontaFiltros wrote a WHERE, bWhere comes back True, so the exclusion clause
				' below joins with AND instead of opening a second WHERE.
				MontaFiltros(Filtro, SelectBuilder, Command, bWhere)
				
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						SelectBuilder.Append(" WHERE ")
						bWhere = True
					Else
						SelectBuilder.Append(" AND ")
					End If
					' Each excluded code gets its own numbered parameter; three items build
					' "COD_PE NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )" with the ListItem values
					' bound in order. An empty or Nothing list adds no clause, which also keeps an
					' empty "NOT IN ()" out of the SQL.
					SelectBuilder.Append(" COD_PE NOT IN ( ")
					Dim sbAppend As New System.Text.StringBuilder
					Dim nExcecao As Integer = 0
					For Each li As ListItem In oExceptionList.Items
						If sbAppend.Length > 0 Then sbAppend.Append(",")
						sbAppend.Append("@EXCECAO" & nExcecao.ToString)
						.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, li.Value)
						nExcecao += 1
					Next
					SelectBuilder.Append(sbAppend.ToString)
					SelectBuilder.Append(" ) ")
				End If
				
				' Rows are sorted by the joined text column, so order follows string comparison;
				' for example, "A110" comes before "A17".
				SelectBuilder.Append( "ORDER BY 2 ")
				.CommandText = SelectBuilder.ToString
				.Connection = Connection
				
				If Not Trans Is Nothing Then
					.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				
				DataReader = .ExecuteReader
				
				' The list is cleared only after the query has run, so a failure while building or
				' executing the command leaves the previous items in place.
				oList.Items.Clear
				
				While DataReader.Read
					' When column 1 comes back NULL, DataReader(1) is DBNull and its ToString
					' gives an empty string, so such a row shows empty text.
					oList.Items.Add(New ListItem(DataReader(1).ToString(), CStr(DataReader(0))))
				End While
				
				DataReader.Close()
				DataReader = Nothing
				
			End With
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DataReader)
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROS_ESTACOESPlural")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)
		
		If Not AppException Is Nothing Then
			Throw AppException
		End If
	End Sub
	
	''' <summary>
	''' Returns the distinct ESTACAO values of rows matching Filtro, leaving out rows whose COD_PE
	''' is in oExceptionList, sorted ascending. A NULL station becomes a Nothing element, and with
	''' no match the result is an empty array rather than Nothing.
	''' </summary>
	Public Shared Function CarregaArrayEstacoes(ByVal Filtro As FiltroParametroEstacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As String()
		Dim Connection As SqlConnection = Nothing
		Dim SelectBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim DataReader As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim Lista As New ArrayList
		
		If Trans Is Nothing Then
			Try
				Connection = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try
			Using Command As New SqlCommand
			With Command
				
				SelectBuilder = New Text.StringBuilder
				' With DISTINCT, the TOP count limits distinct station values rather than table
				' rows, so TOP 5 returns at most five different stations.
				SelectBuilder.Append("SELECT	DISTINCT ")
				If nMaxReg > 0 Then
				    SelectBuilder.AppendFormat("TOP {0} ", nMaxReg.ToString())
				End If
				SelectBuilder.Append(" ESTACAO ")
				SelectBuilder.Append("FROM	PARAMETROS_ESTACOES AS P ")
				MontaFiltros(Filtro, SelectBuilder, Command, bWhere)
				
				' The exclusion acts on rows before DISTINCT: a station stays in the result while
				' any of its non-excluded rows still matches.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						SelectBuilder.Append(" WHERE ")
						bWhere = True
					Else
						SelectBuilder.Append(" AND ")
					End If
					SelectBuilder.Append(" COD_PE NOT IN ( ")
					Dim sbAppend As New System.Text.StringBuilder
					Dim nExcecao As Integer = 0
					For Each li As ListItem In oExceptionList.Items
						If sbAppend.Length > 0 Then sbAppend.Append(",")
						sbAppend.Append("@EXCECAO" & nExcecao.ToString)
						.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, li.Value)
						nExcecao += 1
					Next
					SelectBuilder.Append(sbAppend.ToString)
					SelectBuilder.Append(" ) ")
				End If
				
				SelectBuilder.Append( "ORDER BY 1 ")
				.CommandText = SelectBuilder.ToString
				.Connection = Connection
				
				If Not Trans Is Nothing Then
					.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				
				DataReader = .ExecuteReader
				
				While DataReader.Read
					Lista.Add(If(DataReader.IsDBNull(0), Nothing, CStr(DataReader(0))))
				End While
				
				DataReader.Close()
				DataReader = Nothing
				
			End With
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DataReader)
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROS_ESTACOESPlural")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)
		
		If Not AppException Is Nothing Then
			Throw AppException
		End If
		
		' ToArray with GetType(String) builds a typed String() from the ArrayList, which is what
		' lets the CType to String() succeed.
		Return CType(Lista.ToArray(GetType(String)), String())
	End Function
	
	''' <summary>
	''' Returns one fully loaded BOParametroEstacao per matching row. Rows are ordered by
	''' VALOR_STRING, or by name and then station, as Filtro asks. Filtro's ordering flag is read
	''' after MontaFiltros, so Filtro must not be Nothing here, even though MontaFiltros accepts
	''' Nothing.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroEstacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEstacao()
		Dim Connection As SqlConnection = Nothing
		Dim SelectBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim DataReader As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim Lista As New ArrayList
		Dim obj As BOParametroEstacao
		
		
		If Trans Is Nothing Then
			Try
				Connection = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Pacientes: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try
			Using Command As New SqlCommand
			With Command
				
				
				SelectBuilder = New Text.StringBuilder
				
				SelectBuilder.Append(SqlSelect)
				If nMaxReg > 0 Then
					SelectBuilder.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				
				MontaFiltros(Filtro, SelectBuilder, Command, bWhere)

				If Filtro.OrdernarPorValorString Then
					SelectBuilder.Append(" ORDER BY P.VALOR_STRING ")
				Else
					SelectBuilder.Append(" ORDER BY P.NOME, P.ESTACAO ")
				End If
				.CommandText = SelectBuilder.ToString
				.Connection = Connection
				
				If Not Trans Is Nothing Then
					.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If
				
				DataReader = .ExecuteReader
				
				While DataReader.Read
					' A fresh object is created per row, because CarregaDR overwrites every field
					' of the object it is given, and reusing one would leave the array holding the
					' same object many times.
					obj = New BOParametroEstacao
					CarregaDR(DataReader, obj)
					Lista.Add(obj)
				End While
				
				DataReader.Close()
				DataReader = Nothing
				
			End With
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(DataReader)
			AppException = New ApplicationException("Erro durante a carga do array de parâmetros da estação. ", ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)

		If Not AppException Is Nothing Then
			Throw AppException
		End If
		
		Return CType(Lista.ToArray(GetType(BOParametroEstacao)), BOParametroEstacao())
	End Function
	
	''' <summary>
	''' Appends one condition to sb for each Filtro member that is set, and binds its value on oCmd.
	''' The first condition opens with WHERE and each later one with AND. bWhere carries that state
	''' in and out, so callers can keep adding conditions. A Nothing Filtro adds nothing and leaves
	''' bWhere as it was.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroParametroEstacao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Filtro Is Nothing Then Exit Sub
		
		If Filtro.CodPe.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			' Conditions use the alias P; every caller's FROM names the table as P, SqlSelect
			' included.
			sb.Append("	P.COD_PE = @CodPe ")
			oCmd.Parameters.AddWithValue("@CodPe", Filtro.CodPe.Value)
		End If
		
		If Filtro.CodPeI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PE >= @CodPeI ")
			oCmd.Parameters.AddWithValue("@CodPeI", Filtro.CodPeI.Value)
		End If
		
		If Filtro.CodPeF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PE <= @CodPeF ")
			oCmd.Parameters.AddWithValue("@CodPeF", Filtro.CodPeF.Value)
		End If
		
		' Text members are skipped when empty, and VB's = treats Nothing as equal to String.Empty,
		' so Nothing is skipped too. Their values go to LIKE unchanged, so the caller supplies %
		' or _ wildcards; "abc" without them matches only "abc".
		If Not Filtro.Descricao = String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DESCRICAO LIKE @Descricao ")
			oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
		End If
		
		' Estacao, unlike the other text members, is tested only for Nothing. An empty string
		' still adds a condition, which then matches only empty stations.
		If Not Filtro.Estacao Is Nothing Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.ESTACAO LIKE @Estacao ")
			oCmd.Parameters.AddWithValue("@Estacao", Filtro.Estacao)
		End If
		
		If Not Filtro.Nome = String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.NOME LIKE @Nome ")
			oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
		End If
		
		' Numeric, date and flag members apply whenever HasValue is True, so a value of 0 or False
		' is still a real condition.
		If Filtro.TipoParametro.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO = @TipoParametro ")
			oCmd.Parameters.AddWithValue("@TipoParametro", Filtro.TipoParametro.Value)
		End If
		
		If Filtro.TipoParametroI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO >= @TipoParametroI ")
			oCmd.Parameters.AddWithValue("@TipoParametroI", Filtro.TipoParametroI.Value)
		End If
		
		If Filtro.TipoParametroF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_PARAMETRO <= @TipoParametroF ")
			oCmd.Parameters.AddWithValue("@TipoParametroF", Filtro.TipoParametroF.Value)
		End If
		
		If Filtro.TipoValor.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR = @TipoValor ")
			oCmd.Parameters.AddWithValue("@TipoValor", Filtro.TipoValor.Value)
		End If
		
		If Filtro.TipoValorI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR >= @TipoValorI ")
			oCmd.Parameters.AddWithValue("@TipoValorI", Filtro.TipoValorI.Value)
		End If
		
		If Filtro.TipoValorF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.TIPO_VALOR <= @TipoValorF ")
			oCmd.Parameters.AddWithValue("@TipoValorF", Filtro.TipoValorF.Value)
		End If
		
		If Filtro.Unico.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.UNICO = @Unico ")
			oCmd.Parameters.AddWithValue("@Unico", Filtro.Unico.Value)
		End If
		
		If Filtro.ValorBit.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_BIT = @ValorBit ")
			oCmd.Parameters.AddWithValue("@ValorBit", Filtro.ValorBit.Value)
		End If
		
		If Filtro.ValorDate.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE = @ValorDate ")
			oCmd.Parameters.AddWithValue("@ValorDate", Filtro.ValorDate.Value)
		End If
		
		If Filtro.ValorDateI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE >= @ValorDateI ")
			oCmd.Parameters.AddWithValue("@ValorDateI", Filtro.ValorDateI.Value)
		End If
		
		If Filtro.ValorDateF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_DATE <= @ValorDateF ")
			oCmd.Parameters.AddWithValue("@ValorDateF", Filtro.ValorDateF.Value)
		End If
		
		If Filtro.ValorInt.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT = @ValorInt ")
			oCmd.Parameters.AddWithValue("@ValorInt", Filtro.ValorInt.Value)
		End If
		
		If Filtro.ValorIntI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT >= @ValorIntI ")
			oCmd.Parameters.AddWithValue("@ValorIntI", Filtro.ValorIntI.Value)
		End If
		
		If Filtro.ValorIntF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_INT <= @ValorIntF ")
			oCmd.Parameters.AddWithValue("@ValorIntF", Filtro.ValorIntF.Value)
		End If
		
		If Not Filtro.ValorString = String.Empty Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.VALOR_STRING LIKE @ValorString ")
			oCmd.Parameters.AddWithValue("@ValorString", Filtro.ValorString)
		End If
		
	End Sub
	
	''' <summary>
	''' Builds the shared column list with no WHERE, ending in "FROM PARAMETROS_ESTACOES P" so
	''' callers can append conditions and the P-prefixed columns from MontaFiltros resolve.
	''' CarregaDR reads columns by these names, so a column added here needs a matching read there.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim SelectBuilder As New Text.StringBuilder
		
		SelectBuilder.Append("SELECT	COD_PE ")
		SelectBuilder.Append("	,DESCRICAO ")
		SelectBuilder.Append("	,ESTACAO ")
		SelectBuilder.Append("	,NOME ")
		SelectBuilder.Append("	,TIPO_PARAMETRO ")
		SelectBuilder.Append("	,TIPO_VALOR ")
		SelectBuilder.Append("	,UNICO ")
		SelectBuilder.Append("	,VALOR_BIT ")
		SelectBuilder.Append("	,VALOR_DATE ")
		SelectBuilder.Append("	,VALOR_INT ")
		SelectBuilder.Append("	,VALOR_STRING ")
		' TSTAMP is cast to INT to fit the Integer? field. Salva compares the same cast expression
		' in its UPDATE, so both places must use exactly this form.
		SelectBuilder.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		SelectBuilder.Append("FROM	PARAMETROS_ESTACOES P ")
		Return SelectBuilder.ToString
	End Function
	
	''' <summary>
	''' Copies every SqlSelect column into obj's fields by name. NULL text becomes String.Empty, and
	''' NULL numbers, dates and flags become Nothing, so the four text fields never hold Nothing
	''' after a load.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOParametroEstacao)
		If oDR.Item("COD_PE") IsNot DBNull.Value Then
			obj._CodPe = CType(oDR.Item("COD_PE"), Integer?)
		Else
			obj._CodPe = Nothing
		End If
		If oDR.Item("DESCRICAO") IsNot DBNull.Value Then
			obj._Descricao = CType(oDR.Item("DESCRICAO"), String)
		Else
			obj._Descricao = String.Empty
		End If
		If oDR.Item("ESTACAO") IsNot DBNull.Value Then
			obj._Estacao = CType(oDR.Item("ESTACAO"), String)
		Else
			obj._Estacao = String.Empty
		End If
		If oDR.Item("NOME") IsNot DBNull.Value Then
			obj._Nome = CType(oDR.Item("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If
		If oDR.Item("TIPO_PARAMETRO") IsNot DBNull.Value Then
			obj._TipoParametro = CType(oDR.Item("TIPO_PARAMETRO"), Integer?)
		Else
			obj._TipoParametro = Nothing
		End If
		If oDR.Item("TIPO_VALOR") IsNot DBNull.Value Then
			obj._TipoValor = CType(oDR.Item("TIPO_VALOR"), Integer?)
		Else
			obj._TipoValor = Nothing
		End If
		If oDR.Item("UNICO") IsNot DBNull.Value Then
			obj._Unico = CType(oDR.Item("UNICO"), Boolean?)
		Else
			obj._Unico = Nothing
		End If
		If oDR.Item("VALOR_BIT") IsNot DBNull.Value Then
			obj._ValorBit = CType(oDR.Item("VALOR_BIT"), Boolean?)
		Else
			obj._ValorBit = Nothing
		End If
		If oDR.Item("VALOR_DATE") IsNot DBNull.Value Then
			obj._ValorDate = CType(oDR.Item("VALOR_DATE"), Date?)
		Else
			obj._ValorDate = Nothing
		End If
		If oDR.Item("VALOR_INT") IsNot DBNull.Value Then
			obj._ValorInt = CType(oDR.Item("VALOR_INT"), Integer?)
		Else
			obj._ValorInt = Nothing
		End If
		If oDR.Item("VALOR_STRING") IsNot DBNull.Value Then
			obj._ValorString = CType(oDR.Item("VALOR_STRING"), String)
		Else
			obj._ValorString = String.Empty
		End If
		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If
	End Sub
	
	''' <summary>
	''' Inserts obj when _CodPe is Nothing, and otherwise updates the row with that code. On
	''' success, obj._CodPe after an insert and obj._Tstamp always hold the database values. If an
	''' insert fails, the new code is cleared again.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOParametroEstacao, Optional ByVal Trans As Object = Nothing)
		Dim SQLTrans As Boolean
		Dim Connection As SqlConnection = Nothing
		Dim SQLBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		Dim IsInsert As Boolean
		
		If Trans Is Nothing Then
			SQLTrans = False
			Try
				Connection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception 
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			SQLTrans = True
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try 
			' Without a caller transaction, one is started here so the write and the follow-up
			' reads commit or roll back together. With a caller transaction, nothing is committed
			' in this method.
			If Not SQLTrans Then Trans = Connection.BeginTransaction
			
			Using Command As New SqlCommand
				Command.Connection = Connection
				Command.Transaction = CType(Trans, SqlClient.SqlTransaction)
				
				SQLBuilder = New Text.StringBuilder
				With Command
					If obj._CodPe Is Nothing Then
						IsInsert = True
						
						SQLBuilder.Append("INSERT INTO PARAMETROS_ESTACOES( ")
						SQLBuilder.Append("	DESCRICAO ")
						SQLBuilder.Append("	,ESTACAO ")
						SQLBuilder.Append("	,NOME ")
						SQLBuilder.Append("	,TIPO_PARAMETRO ")
						SQLBuilder.Append("	,TIPO_VALOR ")
						SQLBuilder.Append("	,UNICO ")
						SQLBuilder.Append("	,VALOR_BIT ")
						SQLBuilder.Append("	,VALOR_DATE ")
						SQLBuilder.Append("	,VALOR_INT ")
						SQLBuilder.Append("	,VALOR_STRING ")
						SQLBuilder.Append(") VALUES ( ")
						SQLBuilder.Append("	@DESCRICAO ")
						SQLBuilder.Append("	,@ESTACAO ")
						SQLBuilder.Append("	,@NOME ")
						SQLBuilder.Append("	,@TIPO_PARAMETRO ")
						SQLBuilder.Append("	,@TIPO_VALOR ")
						SQLBuilder.Append("	,@UNICO ")
						SQLBuilder.Append("	,@VALOR_BIT ")
						SQLBuilder.Append("	,@VALOR_DATE ")
						SQLBuilder.Append("	,@VALOR_INT ")
						SQLBuilder.Append("	,@VALOR_STRING ")
						SQLBuilder.Append(") ")
					Else
						SQLBuilder.Append("UPDATE PARAMETROS_ESTACOES SET ")
						SQLBuilder.Append("	DESCRICAO = @DESCRICAO ")
						SQLBuilder.Append("	,ESTACAO = @ESTACAO ")
						SQLBuilder.Append("	,NOME = @NOME ")
						SQLBuilder.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
						SQLBuilder.Append("	,TIPO_VALOR = @TIPO_VALOR ")
						SQLBuilder.Append("	,UNICO = @UNICO ")
						SQLBuilder.Append("	,VALOR_BIT = @VALOR_BIT ")
						SQLBuilder.Append("	,VALOR_DATE = @VALOR_DATE ")
						SQLBuilder.Append("	,VALOR_INT = @VALOR_INT ")
						SQLBuilder.Append("	,VALOR_STRING = @VALOR_STRING ")
						SQLBuilder.Append("WHERE	COD_PE = @COD_PE ")
						.Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
						' Optimistic concurrency check: the row is updated only if its TSTAMP
						' still equals the INT value CarregaDR read. If another
						' edit changed the row, or the row is gone, no row matches and the
						' zero-row branch below raises WDadoAlteradoM.
						SQLBuilder.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If
					
					' An empty Descricao, Nome or ValorString is stored as NULL, matching
					' CarregaDR, which turns NULL back into String.Empty on load.
					If Not obj._Descricao = String.Empty Then
						.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
					Else
						' The type is given explicitly because a DBNull value carries no type for
						' AddWithValue to infer.
						.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
						.Parameters("@DESCRICAO").Value = DBNull.Value
					End If
					
					' Estacao is checked only for Nothing, so an empty station is written as an
					' empty string, not NULL. A loaded object whose ESTACAO was NULL therefore
					' saves back "".
					If Not obj._Estacao Is Nothing Then
						.Parameters.AddWithValue("@ESTACAO", obj._Estacao)
					Else
						.Parameters.Add("@ESTACAO", SqlDbType.VarChar)
						.Parameters("@ESTACAO").Value = DBNull.Value
					End If
					
					If Not obj._Nome = String.Empty Then
						.Parameters.AddWithValue("@NOME", obj._Nome)
					Else
						.Parameters.Add("@NOME", SqlDbType.VarChar)
						.Parameters("@NOME").Value = DBNull.Value
					End If
					
					If Not obj._TipoParametro Is Nothing Then 
						.Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
					Else
						.Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
						.Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
					End If
					
					If Not obj._TipoValor Is Nothing Then 
						.Parameters.AddWithValue("@TIPO_VALOR", obj._TipoValor.Value)
					Else
						.Parameters.Add("@TIPO_VALOR", SqlDbType.Int)
						.Parameters("@TIPO_VALOR").Value = DBNull.Value
					End If
					
					If Not obj._Unico Is Nothing Then 
						.Parameters.AddWithValue("@UNICO", obj._Unico.Value)
					Else
						.Parameters.Add("@UNICO", SqlDbType.Bit)
						.Parameters("@UNICO").Value = DBNull.Value
					End If
					
					If Not obj._ValorBit Is Nothing Then 
						.Parameters.AddWithValue("@VALOR_BIT", obj._ValorBit.Value)
					Else
						.Parameters.Add("@VALOR_BIT", SqlDbType.Bit)
						.Parameters("@VALOR_BIT").Value = DBNull.Value
					End If
					
					If Not obj._ValorDate Is Nothing Then 
						.Parameters.AddWithValue("@VALOR_DATE", obj._ValorDate.Value)
					Else
						.Parameters.Add("@VALOR_DATE", SqlDbType.DateTime)
						.Parameters("@VALOR_DATE").Value = DBNull.Value
					End If
					
					If Not obj._ValorInt Is Nothing Then 
						.Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
					Else
						.Parameters.Add("@VALOR_INT", SqlDbType.Int)
						.Parameters("@VALOR_INT").Value = DBNull.Value
					End If
					
					If Not obj._ValorString = String.Empty Then
						.Parameters.AddWithValue("@VALOR_STRING", obj._ValorString)
					Else
						.Parameters.Add("@VALOR_STRING", SqlDbType.VarChar)
						.Parameters("@VALOR_STRING").Value = DBNull.Value
					End If
					
					.CommandText = SQLBuilder.ToString
					' For an UPDATE, zero affected rows means the row was changed or deleted after
					' it was loaded. A transaction begun here is rolled back, while a caller's
					' transaction is left for the caller to handle.
					If .ExecuteNonQuery = 0 Then
						AppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPARAMETROS_ESTACOESSingular")))
						If Not SQLTrans Then
							Trans.Rollback
							Trans.Dispose
							Trans = Nothing
						End If
						' Exit Try still runs the Finally block, which releases the connection,
						' and the stored exception is thrown after End Try.
						Exit Try
					End If
				End With
				
				If IsInsert Then
					Command.Parameters.Clear
					' @@IDENTITY returns the last identity value created on this connection; the
					' same command is reused, so the query shares the insert's connection and
					' transaction.
					Command.CommandText = "SELECT @@IDENTITY"
					obj._CodPe = CType(Command.ExecuteScalar, Integer)
				End If
				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				Command.Parameters.Clear()
				Command.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PARAMETROS_ESTACOES WHERE COD_PE = @COD_PE"
				Command.Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
				obj._Tstamp = CInt(Command.ExecuteScalar())
			End Using
			
			If Not SQLTrans Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As SqlException
			' These two error numbers produce the already-registered message naming the station
			' and parameter-type columns. Any other SqlException becomes the generic save error.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				AppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPARAMETROS_ESTACOESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmParametrosEstacoesColESTACAO"), ML.Valor("frmParametrosEstacoesColTIPO_PARAMETRO"))), ex)
			Else
				AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End If
			' Trans.Connection is Nothing once the transaction has already ended, for example
			' after the server rolled it back. Calling Rollback then would raise a new error that
			' hides the original one.
			If Not SQLTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			' Throwing here still runs Finally, so the code reset and connection release happen on
			' the failure paths too.
			Throw AppException
		Catch ex As Exception
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			If Not SQLTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
			Throw AppException
		Finally
			' If an insert fails after the row got its identity, for example while reading TSTAMP,
			' the rollback removes the row. Clearing _CodPe keeps the next Salva an insert rather
			' than an update of a row that no longer exists.
			If IsInsert AndAlso AppException IsNot Nothing Then obj._CodPe = Nothing
			If Not SQLTrans Then DBControl.ReleaseDBConnection(Connection)
		End Try
		
		If Not AppException Is Nothing Then
			Throw AppException
		End If
	End Sub
	
	''' <summary>
	''' Deletes the row whose COD_PE is obj._CodPe, with no TSTAMP check. A code that matches no row
	''' deletes nothing and raises no error. A Nothing _CodPe fails inside the Try and is reported
	''' as the removal error. obj's fields are left unchanged.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOParametroEstacao, Optional ByVal Trans As Object = Nothing)
		
		Dim SQLTrans As Boolean
		Dim Connection As SqlConnection = Nothing
		Dim SQLBuilder As Text.StringBuilder
		Dim AppException As ApplicationException = Nothing
		
		If Trans Is Nothing Then
			SQLTrans = False
			Try
				Connection = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception 
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End Try
		Else
			SQLTrans = True
			Connection = CType(Trans.Connection, SqlConnection)
		End If
		
		Try 
			If Not SQLTrans Then Trans = Connection.BeginTransaction
			
			Using Command As New SqlCommand
				Command.Connection = Connection
				Command.Transaction = CType(Trans, SqlClient.SqlTransaction)
				
				With Command
					SQLBuilder = New Text.StringBuilder
					SQLBuilder.Append("DELETE FROM PARAMETROS_ESTACOES ")
					SQLBuilder.Append("WHERE	COD_PE = @COD_PE ")
					.Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
					.CommandText = SQLBuilder.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not SQLTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As SqlException
			' SQL_POSSUI_DEPENDENCIAS selects the dependency message, and any other SqlException
			' gets the generic removal text. Both Catch blocks only record the exception, so the
			' release below runs before it is thrown.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				AppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			Else
				AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			End If
			If Not SQLTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As Exception
			AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_ESTACOESSingular")), ex)
			If Not SQLTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		End Try
		
		' The connection is released after the Try rather than in a Finally; this reaches every
		' path because no Catch here rethrows.
		If Not SQLTrans Then DBControl.ReleaseDBConnection(Connection)
			
		If Not AppException Is Nothing Then
			Throw AppException
		End If
	End Sub
	
End Class
