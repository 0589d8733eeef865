' Reads and writes rows of INTEGRANTES_HISTORICO and maps them onto BOIntegranteHistorico objects,
' DataTables and list items. It can load one row by COD_IH or by the team/person/function triple,
' load filtered arrays, lists and DataTables, and insert, update or delete a row. The readers
' share SqlSelect for the column list and CarregaDR to copy a row into an object, and every
' filtered query passes through MontaFiltros, which appends WHERE/AND conditions and their
' parameters to the caller's builder and command. Every method that touches the database takes an
' optional transaction: when one is given its connection is used and left open, otherwise a
' connection comes from DBControl and is released on the way out. Salva and Remove open and commit
' their own transaction when none is passed, and Salva keeps TSTAMP on the object so a later
' update can detect rows changed by someone else.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Every method is Shared, so callers use the class without creating an instance, passing the
''' business object or a filter in.
''' </summary>
Public Class DBIntegranteHistorico

	Friend BOIntegranteHistorico As Object

	#Region "Carrega"

	''' <summary>
	''' Carrega um histórico de BOIntegranteHistorico do banco de dados.
	''' </summary>
	''' <param name="obj">Objeto preenchido</param>
	''' <param name="CodIH">Chave primária</param>
	''' <param name="Trans">Transação de banco de dados</param>
	''' <returns>True se achou o registro no banco de dados</returns>
	''' <remarks>
	''' </remarks>
	Overloads Shared Function Carrega(ByRef obj As BOIntegranteHistorico, Byval CodIH AS Integer, Optional ByVal Trans AS Object = Nothing) AS Boolean

		' Looks up one row by COD_IH using obj.CurrentDB. It returns True and fills obj through
		' CarregaDR when the row exists; when it does not, obj is left untouched and False is
		' returned.
		Dim oConn As SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder ' Utilizado para guardar o comando SQL
		Dim objException As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing

		Dim RetVal AS Boolean = False

        ' A failure to get a connection is thrown at once, wrapped in the WErroDeConexaoBD
        ' message; there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time. The caller keeps
            ' ownership of this connection and it is never released here.
            oConn = Trans.Connection
        End If

        Try
			sql = New System.Text.StringBuilder
			sql.Append(SqlSelect())
			' SqlSelect ends with the FROM clause and alias P, so the key condition can be
			' appended directly.
			sql.Append("WHERE  P.COD_IH = @COD_IH ")
			Using oCmd As New SqlCommand(sql.ToString(), oConn)

				oCmd.Parameters.AddWithValue("@COD_IH", CodIH)

                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, otherwise SqlClient refuses to execute it.
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

				oDR = oCmd.ExecuteReader()

                ' Only the first row is read; obj is filled only when a row exists.
                If oDR.Read() Then
                    RetVal = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

		Catch ex As Exception
            ' The error is stored instead of thrown so the release below still runs; an open
            ' reader is closed first because the connection cannot be released cleanly while it is
            ' busy.
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
              ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)

		End Try

        ' The connection is released only when this method obtained it, never when it came from
        ' the caller's transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

		If objException IsNot Nothing Then
			Throw objException
		End If

		Return RetVal

	End Function

	''' <summary>
	''' Carrega um histórico de BOIntegranteHistorico do banco de dados.
	''' </summary>
	''' <param name="obj">Objeto preenchido</param>
	''' <param name="CodPessoa">Chave primária</param>
	''' <param name="CodFP">Chave primária</param>
	''' <param name="Trans">Transação de banco de dados</param>
	''' <returns>True se achou o registro no banco de dados</returns>
	''' <remarks>
	''' </remarks>
	Public Overloads Shared Function CarregaAK1(ByRef obj As BOIntegranteHistorico, Byval CodEquipe As Integer?, Byval CodPessoa As Integer?, Byval CodFP As Integer?, Optional ByVal Trans AS Object = Nothing)

		' Looks up a row by the combination of COD_EQUIPE, COD_PESSOA and COD_FP instead of by
		' COD_IH, with the same connection, transaction and error handling as Carrega.
		Dim oConn As SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder ' Utilizado para guardar o comando SQL
		Dim objException As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing

		Dim RetVal AS Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

			Using oCmd As New SqlCommand

				sql = New System.Text.StringBuilder
				sql.Append(SqlSelect())
				sql.Append("WHERE  P.COD_EQUIPE = @COD_EQUIPE ")
                ' Each of the three keys is read with .Value, so passing Nothing for any of them
                ' raises inside the Try and reaches the caller as the WErroDuranteCargaDo load
                ' error.
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
                sql.Append("AND  P.COD_PESSOA = @COD_PESSOA ")
                oCmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa.Value)
                sql.Append("AND  P.COD_FP = @COD_FP ")
                oCmd.Parameters.AddWithValue("@COD_FP", CodFP.Value)
                ' The text is assigned only after all conditions are appended, because the SQL and
                ' its parameters are built together on the same command.
                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' If the triple matched more than one row, only the first row returned by the
                ' server would be loaded.
                If oDR.Read Then
                    RetVal = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the variable after closing means the catch handler finds no reader left
                ' to close.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
              ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

		If objException IsNot Nothing Then
			Throw objException
		End If

		Return RetVal

	End Function

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                             ByVal Filtro As FiltroIntegranteHistorico, _
                                             ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, _
                                             Optional ByVal Trans As Object = Nothing)
        ' Fills oList with one ListItem per row that matches the filter, leaving out every COD_IH
        ' held in oExceptionList. It always reads the Producao database. oList and oExceptionList
        ' are late-bound and must expose an Items collection.
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder 'Utilizado para guardar o comando SQL
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)

            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Dim oCmd As New SqlCommand
            Try
                sql = New StringBuilder
                ' TOP goes right after SELECT; with nMaxReg = 10 the text starts "SELECT<tab>TOP
                ' 10 COD_IH, ...". Zero or a negative value adds no limit.
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append("COD_IH, COD_EQUIPE, COD_PESSOA, COD_FP, COD_USUARIO ")
                sql.Append("FROM" & vbTab & "INTEGRANTES_HISTORICO AS P ")
                ' bWhere comes back True when MontaFiltros opened a WHERE clause, which decides
                ' whether the exclusion below starts with WHERE or AND.
                DBIntegranteHistorico.MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' A Nothing or empty exception list skips the NOT IN clause entirely, since an
                ' empty IN list is not valid SQL.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_IH NOT IN ( ")
                    Dim sKeys As New System.Text.StringBuilder
                    Dim nParam As Integer = 0
                    For Each i As SyleNia.ListItem In oExceptionList.Items
                        If sKeys.Length > 0 Then
                            sKeys.Append(",")
                        End If
                        ' Each excluded key gets its own parameter; three items produce "COD_IH
                        ' NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", with each ListItem's Value
                        ' bound to its parameter.
                        sKeys.Append("@Excecao" & nParam.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nParam.ToString, i.Value)
                        nParam += 1
                    Next
                    sql.Append(sKeys.ToString())
                    sql.Append(" ) ")
                End If
                ' Column 2 of this select list is COD_EQUIPE, so the list is sorted by team code.
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failing query leaves its
                ' previous contents in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Each item is built from COD_EQUIPE (column 1) and COD_IH (column 0), both
                    ' converted to strings, in that argument order.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                ' The command is disposed in Finally whether or not the query succeeded; this
                ' method uses Try/Finally where the others use Using.
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not objException Is Nothing Then
            Throw objException
        End If

    End Sub

	''' <summary>
	''' Carrega a tabela de BOIntegranteHistorico1 para um array de BOIntegranteHistorico.
	''' </summary>
	''' <param name="Filtro">Filtro para usar ao carregar o array de objetos</param>
	''' <param name="nMaxReg">Numero máximo de registros a retornar</param>
	''' <param name="Trans">Transação a ser usada no acesso ao banco de dados</param>
	''' <remarks>
	'''	Carrega os objetos BOIntegranteHistorico que satisfaçam os critérios definidos no BOIntegranteHistorico FiltroIntegranteHistorico.
	''' A conexão com o banco de dados será automaticamente aberta.
	''' </remarks>
	Public Overloads Shared Function CarregaArray(Byval Filtro AS FiltroIntegranteHistorico, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans AS Object = Nothing) As BOIntegranteHistorico()

		' Returns one BOIntegranteHistorico per row that matches the filter, read from the
		' Producao database. No match gives an empty array, not Nothing.
		Dim oConn As SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder 'Utilizado para guardar o comando SQL
		Dim objException As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim aList As New ArrayList

        Dim localItem As BOIntegranteHistorico

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)

            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' SqlSelect contains "SELECT" only once, so only its head is rewritten; with
                    ' nMaxReg = 50 it becomes "SELECT TOP 50 COD_IH ...".
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' No ORDER BY is appended, so rows, and which rows a TOP limit keeps, come in
                ' whatever order the server returns them.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' A fresh object is created for each row because CarregaDR writes straight
                    ' into the fields of the object it is given.
                    localItem = New BOIntegranteHistorico
                    CarregaDR(oDR, localItem)
                    aList.Add(localItem)
                Loop
                oDR.Close()
                oDR = Nothing

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        ' ToArray with a Type builds an array of that element type, which CType then exposes as
        ' the typed array.
        Return CType(aList.ToArray(GetType(BOIntegranteHistorico)), BOIntegranteHistorico())

    End Function

	#End Region

	#Region "Métodos auxiliares"

	''' <summary>
	''' Appends one condition for each filter property that has a value and adds a matching
	''' parameter to oCmd. bWhere is shared with the caller, so the first condition opens the WHERE
	''' clause and each later one, here or in the caller, is joined with AND.
	''' </summary>
	Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroIntegranteHistorico, _
		ByRef sb As StringBuilder, _
		ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

		' With no filter nothing is appended and bWhere keeps the caller's value, so the query
		' returns every row.
		If Filtro Is Nothing Then
			Exit Sub
		End If

		' Each field can have an exact value plus "I" (lower) and "F" (upper) bounds, all ANDed
		' together. CodEquipe = 5 with DataHoraI set gives " WHERE P.COD_EQUIPE = @CodEquipe  AND
		' P.DATAHORA >= @DataHoraI ".
		If Filtro.CodIH.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			' Columns are qualified with alias P, so callers that join other tables with the same
			' column names, such as PESSOAS.COD_PESSOA, get no ambiguity.
			sb.Append("	P.COD_IH = @CodIH ")
		    oCmd.Parameters.AddWithValue("@CodIH", Filtro.CodIH.Value)
		End If

		If Filtro.CodIHI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			' Both bounds are inclusive: CodIHI = 10 with CodIHF = 20 keeps COD_IH 10 through 20,
			' and a lower bound above the upper bound returns no rows.
			sb.Append("	P.COD_IH >= @CodIHI ")
		    oCmd.Parameters.AddWithValue("@CodIHI", Filtro.CodIHI.Value)
		End If

		If Filtro.CodIHF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_IH <= @CodIHF ")
		    oCmd.Parameters.AddWithValue("@CodIHF", Filtro.CodIHF.Value)
		End If
		If Filtro.CodEquipe.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE = @CodEquipe ")
		    oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
		End If
		If Filtro.CodEquipeI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
		    oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
		End If
		If Filtro.CodEquipeF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
		    oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
		End If
		If Filtro.CodPessoa.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA = @CodPessoa ")
		    oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
		End If
		If Filtro.CodPessoaI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
		    oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
		End If
		If Filtro.CodPessoaF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
		    oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
		End If
		If Filtro.CodUsuario.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO = @CodUsuario ")
		    oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
		End If
		If Filtro.CodUsuarioI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
		    oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
		End If
		If Filtro.CodUsuarioF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
		    oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
		End If
		If Filtro.CodFP.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_FP = @CodFP ")
		    oCmd.Parameters.AddWithValue("@CodFP", Filtro.CodFP.Value)
		End If
		If Filtro.CodFPI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_FP >= @CodFPI ")
		    oCmd.Parameters.AddWithValue("@CodFPI", Filtro.CodFPI.Value)
		End If
		If Filtro.CodFPF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.COD_FP <= @CodFPF ")
		    oCmd.Parameters.AddWithValue("@CodFPF", Filtro.CodFPF.Value)
		End If
		' An exact DataHora matches only rows whose stored timestamp equals the value down to its
		' time part; the I/F bounds below are used for ranges.
		If Filtro.DataHora.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA = @DataHora ")
		    oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
		End If
		If Filtro.DataHoraI.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA >= @DataHoraI ")
		    oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
		End If
		If Filtro.DataHoraF.HasValue Then
			If Not bWhere Then
				sb.Append(" WHERE ")
				bWhere = true
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	P.DATAHORA <= @DataHoraF ")
		    oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
		End If

	End Sub

	''' <summary>
	''' Builds the column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads these
	''' columns by name, so a column removed here makes that reader fail.
	''' </summary>
	Protected Overloads Shared Function SqlSelect() AS String

		Dim sql As System.Text.StringBuilder = New System.Text.StringBuilder

		sql.Append("SELECT COD_IH ")
		sql.Append("	,COD_EQUIPE ")
		sql.Append("	,COD_PESSOA ")
		sql.Append("	,COD_FP ")
		sql.Append("	,COD_USUARIO ")
		sql.Append("	,DATAHORA ")
		' TSTAMP is cast to INT so the row version fits in the Int32 _Tstamp field. Salva casts the
		' row's stamp to INT when comparing, so both casts must be kept in step.
		sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		' The alias P and the trailing space let callers append "WHERE P...." or MontaFiltros
		' output directly.
		sql.Append("FROM	INTEGRANTES_HISTORICO P ")

		SqlSelect = sql.ToString()
	End Function

	''' <summary>
	''' Copies one reader row into obj's fields by column name, turning DBNull into Nothing.
	''' DirectCast needs the exact stored types: Int32 for the codes and TSTAMP, DateTime for
	''' DATAHORA.
	''' </summary>
	Protected Overloads Shared Sub CarregaDR(ByVal oDR AS SqlDataReader, ByRef obj AS BOIntegranteHistorico)

        If Not IsDBNull(oDR("COD_IH")) Then
            obj._CodIH = DirectCast(oDR("COD_IH"), [Int32])
        Else
            obj._CodIH = Nothing
        End If

        If Not IsDBNull(oDR("COD_EQUIPE")) Then
            obj._CodEquipe = DirectCast(oDR("COD_EQUIPE"), [Int32])
        Else
            obj._CodEquipe = Nothing
        End If

        If Not IsDBNull(oDR("COD_PESSOA")) Then
            obj._CodPessoa = DirectCast(oDR("COD_PESSOA"), [Int32])
        Else
            obj._CodPessoa = Nothing
        End If

        If Not IsDBNull(oDR("COD_FP")) Then
            obj._CodFP = DirectCast(oDR("COD_FP"), [Int32])
        Else
            obj._CodFP = Nothing
        End If

        If Not IsDBNull(oDR("DATAHORA")) Then
            obj._Datahora = DirectCast(oDR("DATAHORA"), [DateTime])
        Else
            obj._Datahora = Nothing
        End If

        ' TSTAMP arrives as Int32 only because SqlSelect casts it; the raw row version value would
        ' fail this DirectCast.
        If Not IsDBNull(oDR("TSTAMP")) Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), [Int32])
        Else
            obj._Tstamp = Nothing
        End If

        If Not IsDBNull(oDR("COD_USUARIO")) Then
            obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), [Int32])
        Else
            obj._CodUsuario = Nothing
        End If

	End Sub

	#End Region

	#Region "Save"

	''' <summary>
	''' Insere ou altera uma obj no banco de dados.
	''' </summary>
	''' <param name="obj">Objeto a salvar</param>
	''' <param name="Trans">Transação a usar</param>
	''' <remarks>
	''' Esta rotina insere ou altera uma obj (dependendo da chave primária) no banco de dados.
	''' A conexão com o banco de dados será automaticamente aberta (se preciso).
	''' </remarks>
	Public Overloads Shared Sub Salva(ByRef obj AS BOIntegranteHistorico, Optional ByVal Trans AS Object = Nothing)

		' Inserts obj when it has no COD_IH, inserts a copy with an explicit key when SaveAs is
		' set and a key is present, and otherwise updates the row with a TSTAMP check. On success
		' obj holds the generated key (plain inserts) and the current stamp (when SaveAs is off).
		Dim bIsInsert AS Boolean

		Dim oConn As SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder 'Utilizado para guardar o comando SQL
		Dim objException As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

        ' bExternalTrans is True only when the caller supplied the transaction. In that case this
        ' method never commits, rolls back or releases the connection.
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                    ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try

            ' The method's own transaction keeps the write and the key and stamp read-backs atomic
            ' when the caller gave none.
            If bExternalTrans = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sql = New System.Text.StringBuilder
                With oCmd

                    'Se a chave é auto gerada, verifique se foi dada
                    If obj._CodIH Is Nothing Or (obj.SaveAs And (obj._CodIH IsNot Nothing)) Then 'SE NÃO FOI DADA, FAÇA INSERT
                        bIsInsert = True
                        sql.Append("INSERT INTO INTEGRANTES_HISTORICO( ")
                        sql.Append("	COD_EQUIPE ")
                        sql.Append("	,COD_PESSOA ")
                        sql.Append("	,COD_USUARIO ")
                        sql.Append("	,COD_FP ")
                        sql.Append("	,DATAHORA ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_EQUIPE ")
                        sql.Append("	,@COD_PESSOA ")
                        sql.Append("	,@COD_USUARIO ")
                        sql.Append("	,@COD_FP ")
                        sql.Append("	,@DATAHORA ")
                        sql.Append(") ")

                        'Verifica se possui SaveAs, caso tenha, não será dejado o AutoNum
                        If obj.SaveAs AndAlso obj._CodIH IsNot Nothing Then
                            bIsInsert = False
                            ' For SaveAs with a code the caller's COD_IH is inserted explicitly, so
                            ' it is spliced in after DATAHORA; with no code SaveAs stays a plain
                            ' insert. The Replace only works while the INSERT
                            ' text above contains ",DATAHORA" and ",@DATAHORA" exactly as written.
                            ' bIsInsert is cleared because the key is already known and must not
                            ' be read back.
                            sql.Replace(",DATAHORA", ",DATAHORA ,COD_IH ")
                            sql.Replace(",@DATAHORA", ",@DATAHORA ,@COD_IH ")
                        End If

                    Else 'SE FOI DADA, FAÇA UPDATE
                        ' The UPDATE matches only when the caller's stamp equals the row's current
                        ' one. If obj was loaded with stamp 1200 and another session has since
                        ' changed the row, no row matches and the change is refused.
                        sql.Append("UPDATE INTEGRANTES_HISTORICO SET ")

                        sql.Append("	COD_EQUIPE = @COD_EQUIPE ")
                        sql.Append("	,COD_PESSOA = @COD_PESSOA ")
                        sql.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sql.Append("	,COD_FP = @COD_FP ")
                        sql.Append("	,DATAHORA = @DATAHORA ")
                        sql.Append("WHERE	COD_IH = @COD_IH ")
                        oCmd.Parameters.AddWithValue("@COD_IH", obj._CodIH.Value)
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' This @COD_IH is added only in the SaveAs-with-key insert; the update branch
                    ' adds its own, so the name is never added twice.
                    If obj.SaveAs AndAlso obj._CodIH IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@COD_IH", obj._CodIH.Value)
                    End If
                    If obj._CodEquipe IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        ' A null field is sent as DBNull with an explicit type, because there is
                        ' no value for AddWithValue to infer the parameter type from.
                        oCmd.Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        oCmd.Parameters("@COD_EQUIPE").Value = System.DBNull.Value
                    End If
                    If obj._CodPessoa IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    Else
                        oCmd.Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                        oCmd.Parameters("@COD_PESSOA").Value = System.DBNull.Value
                    End If
                    If obj._CodUsuario IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        oCmd.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        oCmd.Parameters("@COD_USUARIO").Value = System.DBNull.Value
                    End If
                    If obj._CodFP IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@COD_FP", obj._CodFP.Value)
                    Else
                        oCmd.Parameters.Add("@COD_FP", SqlDbType.Int)
                        oCmd.Parameters("@COD_FP").Value = System.DBNull.Value
                    End If
                    If obj._Datahora IsNot Nothing Then
                        oCmd.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        oCmd.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        oCmd.Parameters("@DATAHORA").Value = System.DBNull.Value
                    End If

                    .CommandText = sql.ToString()
                    ' Zero affected rows means the update found no row with that key and stamp.
                    ' The error is stored and the own transaction rolled back so nothing is
                    ' committed.
                    If .ExecuteNonQuery() = 0 Then
                        objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                            ML.Valor("TabINTEGRANTES_HISTORICOSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Leaving the Try skips the key and stamp read-backs and the commit;
                        ' Finally still runs, and the stored error is thrown at the end of the
                        ' method.
                        Exit Try
                    End If
                End With
                If bIsInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection,
                    ' read inside the same transaction right after the INSERT, and becomes obj's
                    ' new key.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodIH = CInt(oCmd.ExecuteScalar)
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' The stamp is read back by key, so it needs obj._CodIH set, either given or
                    ' just read from the identity.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INTEGRANTES_HISTORICO WHERE COD_IH = @COD_IH"
                    oCmd.Parameters.AddWithValue("@COD_IH", obj._CodIH.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlEx As SqlException
            ' Duplicate-key errors get a message saying team, person and configuration cannot
            ' repeat; every other SQL error gets the generic save message.
            If (SqlEx.Number = SQL_CHAVE_DUPLICADA Or SqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular"), String.Format("{0} {1},{2},{3}.", _
                                        ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                        ML.Valor("frmIntegrantesColCOD_EQUIPE"), _
                                        ML.Valor("frmIntegrantesColCOD_PESSOA"), _
                                        ML.Valor("frmIntegrantesColCONFIGURACAO"))), SqlEx)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), SqlEx)
            End If
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has its connection; it
                ' then disposes the transaction and throws the wrapped error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objException
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)

            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objException
        Finally
            ' After a failed plain insert the key and stamp read back inside the rolled-back
            ' transaction are cleared, so obj is again treated as new on the next Salva.
            If bIsInsert AndAlso Not obj.SaveAs AndAlso objException IsNot Nothing Then obj._CodIH = Nothing : obj._Tstamp = Nothing
            ' Finally releases the connection on every path, including the thrown ones, but only
            ' when this method obtained it.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        If objException IsNot Nothing Then
            Throw objException
        End If

    End Sub

	#End Region

	#Region "Remove"

	Overloads Shared Sub Remove(ByRef obj AS BOIntegranteHistorico, Optional ByVal Trans AS Object = Nothing)

		' Deletes the row with obj's COD_IH, in its own transaction unless one is passed. No
		' TSTAMP is checked, and a key that matches no row completes without error.
		Dim oConn As SqlConnection = Nothing
		Dim sql As System.Text.StringBuilder 'Utilizado para guardar o comando SQL
		Dim objException As ApplicationException = Nothing
		Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                    ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If bExternalTrans = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    sql = New System.Text.StringBuilder
                    sql.Append("DELETE FROM INTEGRANTES_HISTORICO ")
                    sql.Append("WHERE	COD_IH = @COD_IH ")
                    ' A Nothing key raises here, inside the Try, and reaches the caller as the
                    ' removal error.
                    .Parameters.AddWithValue("@COD_IH", obj._CodIH.Value)

                    .CommandText = sql.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlEx As SqlException
            ' A SQL error whose number equals SQL_POSSUI_DEPENDENCIAS becomes the
            ' WErroDependenciaM message; any other becomes the generic removal error.
            If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), SqlEx)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), SqlEx)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The connection is released after any rollback and before the stored error is thrown.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

    End Sub

	#End Region

    #Region "CarregaDT"

    Shared Function CarregaDTConsultaDG(ByVal Filtro As FiltroIntegranteHistorico, ByVal CodTipoEquipe As Int32?, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        ' Returns a DataTable for display that adds team name, function short name, person name
        ' and user name to each history row, optionally limited to one team type.
        Dim oConn As SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder 'Utilizado para guardar o comando SQL
        Dim objException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append(" P.COD_IH, P.COD_EQUIPE, P.COD_PESSOA, P.COD_USUARIO, P.COD_FP, P.DATAHORA, ")
                ' NOMEUSUARIO is the name of the person linked to the user, or the user's LOGIN
                ' when there is none.
                sql.Append(" E.NOME AS NOMEEQUIPE, FP.NOME_CURTO AS FUNCAO, PE.NOME AS NOMEPESSOA, ISNULL(PE2.NOME, U.LOGIN) AS NOMEUSUARIO")
                sql.Append(" FROM INTEGRANTES_HISTORICO P ")
                ' The INNER JOINs drop any history row whose person, function, team, team type or
                ' user has no matching row; only the second PESSOAS join is outer.
                sql.Append(" INNER JOIN PESSOAS PE ON P.COD_PESSOA = PE.COD_PESSOA ")
                sql.Append(" INNER JOIN FUNCOES_PROFISSIONAIS FP ON P.COD_FP = FP.COD_FP ")
                sql.Append(" INNER JOIN EQUIPES E ON E.COD_EQUIPE = P.COD_EQUIPE ")
                sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE  ")
                sql.Append(" INNER JOIN USUARIOS U ON P.COD_USUARIO = U.COD_USUARIO ")
                sql.Append(" LEFT OUTER JOIN PESSOAS PE2 ON U.COD_PESSOA = PE2.COD_PESSOA ")
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' The team-type condition follows the filter's conditions, so bWhere decides
                ' whether it opens WHERE or joins with AND.
                If CodTipoEquipe.HasValue Then
                    If bWhere Then
                        sql.Append(" AND ")
                    Else
                        bWhere = True
                        sql.Append(" WHERE ")
                    End If
                    sql.Append("	E.COD_TIPO_EQUIPE = @CodTipoEquipe ")
                    oCmd.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
                End If
                ' Column 6 is DATAHORA and column 9 is NOMEPESSOA, so rows are sorted by time and
                ' then by person name.
                sql.Append("ORDER BY 6, 9 ")

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDT = New DataTable
                ' The adapter runs the command with its connection and optional transaction and
                ' fills the table's columns and rows.
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()

            End Using
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return oDT
    End Function

    Shared Function CarregaDT(ByVal Filtro As FiltroIntegranteHistorico, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        ' Returns the filtered history rows as a DataTable with the six stored columns and no
        ' TSTAMP, from the database chosen by UseDB.
        Dim oConn As SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder 'Utilizado para guardar o comando SQL
        Dim objException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append(" P.COD_IH, P.COD_EQUIPE, P.COD_PESSOA, P.COD_USUARIO, P.COD_FP, P.DATAHORA ")
                sql.Append(" FROM INTEGRANTES_HISTORICO P ")

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' ORDER BY 1 sorts by COD_IH.
                sql.Append(" ORDER BY 1 ")

                oCmd.CommandText = sql.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDT = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()

            End Using
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabINTEGRANTES_HISTORICOSingular")), _
                ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return oDT
    End Function

    #End Region

End Class
