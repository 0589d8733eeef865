Imports TeldeRex

Public Class DBUsuario
	Friend BOUsuario As Object


    ''' <summary>
    ''' Loads the USUARIOS row whose COD_USUARIO matches into the existing obj through CarregaDR and
    ''' returns True, or returns False and leaves obj untouched when no row matches. Without Trans
    ''' it opens a connection for obj.CurrentDB and releases it before returning; with Trans it runs
    ''' on the caller's connection and transaction and leaves both open. Query errors are held and
    ''' thrown only after the release, so a failure does not leave a connection opened here behind.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOUsuario, ByVal CodUsuario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sqlstr As Text.StringBuilder
		Dim oErr As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim blnHasRows As Boolean = False

		If Trans Is Nothing Then
			Try
				' obj must already exist, because its CurrentDB picks the database; a connection
				' failure is thrown at once since there is nothing to release yet.
				cn = GetDBConnection(obj.CurrentDB)
			Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
			End Try
		Else
            ' Trans is typed Object, so Connection is resolved late-bound at run time; this line
            ' sits outside any Try, so a failure here reaches the caller unwrapped.
            cn = Trans.Connection
		End If

		Try
			sqlstr = New System.Text.StringBuilder
			sqlstr.Append(SqlSelect)
			' SqlSelect ends with "FROM USUARIOS P " and no WHERE, so the key condition can be
			' appended directly after it.
			sqlstr.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
			Using oCmd As New SqlClient.SqlCommand(sqlstr.ToString, cn)
				oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario)

				' A command on a connection that has a pending local transaction must be given
				' that transaction, otherwise SqlClient refuses to execute it.
				If Not Trans Is Nothing Then oCmd.Transaction = Trans

				dr = oCmd.ExecuteReader
				' Only the first row is read; the key is expected to match at most one row.
				If dr.Read Then
					blnHasRows = True
					CarregaDR(dr, obj)
				End If

				dr.Close()
			End Using

		Catch exc As Exception
			' dr is still Nothing if ExecuteReader itself failed; either way it goes to
			' FechaDataReader before the connection is released.
			FechaDataReader(dr)
            ' Stored instead of thrown so the release step below still runs for a connection
            ' opened here.
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabUSUARIOSSingular")), exc)
		End Try

		' Only a connection opened by this method is released; a caller's transaction keeps its
		' connection.
		If Trans Is Nothing Then ReleaseDBConnection(cn)

		If Not (oErr Is Nothing) Then
			Throw oErr
		Else
			Return blnHasRows
		End If
	End Function

	''' <summary>
	''' Same flow as Carrega, but the user is looked up by LOGIN with an exact match, unlike the
	''' LIKE used for Login in MontaFiltros. No return type is declared, so the Boolean comes back
	''' boxed as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOUsuario, ByVal Login As String, Optional ByVal Trans As Object = Nothing)
		Dim oCmd As SqlClient.SqlCommand
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sqlstr As Text.StringBuilder
		Dim oErr As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim blnHasRows As Boolean = False

	    If Trans Is Nothing Then
		    Try
                cn = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
            End Try
        Else
            cn = Trans.Connection
        End If

		Try
			' Created before the inner Try so its Finally can dispose the command even when
			' building or executing the query fails.
			oCmd = New SqlClient.SqlCommand
			Try
                sqlstr = New System.Text.StringBuilder
                sqlstr.Append(SqlSelect)
                sqlstr.Append("WHERE  LOGIN = @LOGIN ")
                oCmd.Parameters.AddWithValue("@LOGIN", Login)

                oCmd.CommandText = sqlstr.ToString()
                oCmd.Connection = cn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    blnHasRows = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' Cleared after closing so the outer handler does not pass an already closed
                ' reader to FechaDataReader.
                dr = Nothing
			Finally
				If Not (oCmd Is Nothing) Then oCmd.Dispose()
			End Try

		Catch exc As Exception
            FechaDataReader(dr)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabUSUARIOSSingular")), exc)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

		If Not (oErr Is Nothing) Then
			Throw oErr
		Else
			Return blnHasRows
		End If
	End Function

	''' <summary>
	''' Same flow as CarregaAK1 keyed on COD_PESSOA; if several users share one person, only the
	''' first row returned fills obj.
	''' </summary>
	Public Shared Function CarregaAK2(ByRef obj As BOUsuario, ByVal CodPessoa As Integer, Optional ByVal Trans As Object = Nothing)
		Dim oCmd As SqlClient.SqlCommand
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sqlstr As Text.StringBuilder
		Dim oErr As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim blnHasRows As Boolean = False

		If Trans Is Nothing Then
			Try
				cn = GetDBConnection(obj.CurrentDB)
			Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
            End Try
		Else
            cn = Trans.Connection
        End If

		Try
			oCmd = New SqlClient.SqlCommand
			Try
                sqlstr = New System.Text.StringBuilder
                sqlstr.Append(SqlSelect)
                sqlstr.Append("WHERE  COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)

                oCmd.CommandText = sqlstr.ToString()
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    blnHasRows = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                dr = Nothing
			Finally
				If Not (oCmd Is Nothing) Then oCmd.Dispose()
			End Try

		Catch exc As Exception
            FechaDataReader(dr)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabUSUARIOSSingular")), exc)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

		If Not (oErr Is Nothing) Then
			Throw oErr
		Else
			Return blnHasRows
		End If
	End Function

    ''' <summary>
    ''' Fills the late-bound list's Items with one entry per user, text "LOGIN - NOME" and value
    ''' COD_USUARIO, sorted by that text, applying Filtro and leaving out every code present in
    ''' oExceptionList. Without Trans it always connects to eDatabases.Producao, since there is no
    ''' business object to supply a database. An nMaxReg of zero or less means no row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim oCmd As SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sqlstr As System.Text.StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sqlstr = New System.Text.StringBuilder
                sqlstr.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' For nMaxReg = 10 the query starts "SELECT TOP 10 P.COD_USUARIO, ...".
                    sqlstr.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' The label is built in SQL; under the usual CONCAT_NULL_YIELDS_NULL setting a
                ' NULL LOGIN or NOME makes the whole label NULL.
                sqlstr.Append("P.COD_USUARIO, P.LOGIN + ' - ' + P1.NOME ")
                sqlstr.Append("FROM	USUARIOS AS P ")
                ' The inner join drops users without a matching person, and the exact text
                ' "PESSOAS AS P1 " lets MontaFiltros filter NomePessoa and FuncaoPessoa on P1
                ' directly instead of through a subquery.
                sqlstr.Append(" INNER JOIN PESSOAS AS P1 ON P.COD_PESSOA = P1.COD_PESSOA ")

                ' MontaFiltros sets bWhere through ByRef when it writes WHERE, so the exception
                ' clause below knows whether to open with WHERE or AND.
                MontaFiltros(Filtro, sqlstr, oCmd, bWhere)

                ' monta o where dos itens que estiverem na lista de excecao
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If bWhere = False Then
                        sqlstr.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlstr.Append(" AND ")
                    End If

                    sqlstr.Append(" COD_USUARIO NOT IN ( ")

                    Dim oSB As New Text.StringBuilder
                    ' Each Value goes through CInt before being written into the text, so only
                    ' integers reach the SQL; a non-numeric Value raises a conversion error that
                    ' the outer handler wraps. Example: values "3" and "7" produce " COD_USUARIO
                    ' NOT IN ( 3,7 ) ".
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        ' The comma is written before every item except the first, so no trailing
                        ' comma has to be removed.
                        If oSB.Length > 0 Then oSB.Append(",")
                        oSB.Append(CInt(oItem.Value))
                    Next

                    sqlstr.Append(oSB.ToString)
                    sqlstr.Append(" ) ")

                End If

                ' monta a ordem da consulta
                sqlstr.Append("ORDER BY 2 ")

                oCmd.CommandText = sqlstr.ToString()
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader
                ' Cleared only after the query has run, so a failing query leaves the previous
                ' items in place; a failure while reading leaves a partial list.
                oList.Items.Clear()
                Do While dr.Read()
                    ' Column 1 is the label and column 0 the code; a NULL label becomes an empty
                    ' string through DBNull.ToString.
                    oList.Items.Add(New SyleNia.ListItem(dr(1).ToString, CStr(dr(0))))
                Loop

                dr.Close()
                dr = Nothing
            Finally
                If Not (oCmd Is Nothing) Then oCmd.Dispose()
            End Try

        Catch exc As Exception
            FechaDataReader(dr)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOSPlural")), exc)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not oErr Is Nothing Then
            Throw oErr
        End If

    End Sub
    ''' <summary>
    ''' Same flow as CarregaListaAK1Excecao, but the label is the person's name followed by the
    ''' short name of their professional function, and the two inner joins drop users with no person
    ''' or whose person has no matching function.
    ''' </summary>
    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroUsuario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim oCmd As SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sqlstr As System.Text.StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sqlstr = New System.Text.StringBuilder
                sqlstr.Append("SELECT	")
                If nMaxReg > 0 Then
                    sqlstr.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                sqlstr.Append("P.COD_USUARIO, P1.NOME, P1.COD_FP AS FUNCAO, FP.NOME_CURTO AS NOMEFUNCAO ")
                sqlstr.Append("FROM	USUARIOS AS P ")
                ' Written as "PESSOAS P1 " without AS, which MontaFiltros also recognises for its
                ' P1 shortcut.
                sqlstr.Append(" INNER JOIN PESSOAS P1   ON P1.COD_PESSOA = P.COD_PESSOA ")
                sqlstr.Append(" INNER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = P1.COD_FP ")

                MontaFiltros(Filtro, sqlstr, oCmd, bWhere)

                ' monta o where dos itens que estiverem na lista de excecao
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If bWhere = False Then
                        sqlstr.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlstr.Append(" AND ")
                    End If

                    sqlstr.Append(" COD_USUARIO NOT IN ( ")

                    Dim oSB As New Text.StringBuilder
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If oSB.Length > 0 Then oSB.Append(",")
                        oSB.Append(CInt(oItem.Value))
                    Next

                    sqlstr.Append(oSB.ToString)
                    sqlstr.Append(" ) ")

                End If

                ' monta a ordem da consulta
                sqlstr.Append("ORDER BY 2 ")

                oCmd.CommandText = sqlstr.ToString()
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While dr.Read()
                    ' The label joins NOME and NOMEFUNCAO with " - "; for NOME "X" and NOME_CURTO
                    ' "Y" the text is "X - Y", and a DBNull value formats as an empty string.
                    oList.Items.Add(New SyleNia.ListItem(String.Format("{0} - {1}", dr(1), dr(3)), CStr(dr(0))))
                Loop

                dr.Close()
                dr = Nothing
            Finally
                If Not (oCmd Is Nothing) Then oCmd.Dispose()
            End Try

        Catch exc As Exception
            FechaDataReader(dr)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabUSUARIOSPlural")), exc)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not oErr Is Nothing Then
            Throw oErr
        End If

    End Sub

    ''' <summary>
    ''' Returns every user matching Filtro as new BOUsuario objects filled by CarregaDR, in whatever
    ''' order the server returns them since no ORDER BY is added. Without Trans it connects to
    ''' UseDB, production by default. No match yields an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUsuario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOUsuario()

        Dim oCmd As SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sqlstr As System.Text.StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New System.Collections.ArrayList
        Dim obj As BOUsuario
        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(UseDB)
            Catch exc As Exception
                ' Connection and load messages in this method are fixed Portuguese text rather
                ' than ML lookups.
                Throw New ApplicationException("Usuários: Erro durante a conexão com o banco de dados. ", exc)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sqlstr = New System.Text.StringBuilder
                sqlstr.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' Must run before MontaFiltros: Replace changes every "SELECT" in the builder,
                    ' and the filters can append subqueries that also contain SELECT. At this
                    ' point only the one from SqlSelect exists, so nMaxReg = 5 yields "SELECT TOP
                    ' 5 ATIVO ...".
                    sqlstr.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sqlstr, oCmd, bWhere)

                oCmd.CommandText = sqlstr.ToString()
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader
                Do While dr.Read()
                    ' A new object per row, so each array element is its own instance.
                    obj = New BOUsuario
                    CarregaDR(dr, obj)
                    oList.Add(obj)
                Loop

                dr.Close()
                dr = Nothing
            Finally
                If Not (oCmd Is Nothing) Then oCmd.Dispose()
            End Try

        Catch exc As Exception
            FechaDataReader(dr)
            oErr = New ApplicationException("Erro durante a carga do array de usuários. ", exc)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(cn)

        If Not oErr Is Nothing Then Throw oErr

        ' ToArray with the element type builds a real BOUsuario array, which is what lets
        ' DirectCast succeed.
        Return DirectCast(oList.ToArray(GetType(BOUsuario)), BOUsuario())

	End Function

    ''' <summary>
    ''' Appends one condition per set member of Filtro, joined by AND, and adds the matching
    ''' parameters to oCmd. bWhere carries in whether the text already has a WHERE and carries out
    ''' whether one was written, so callers can append further conditions. Conditions name the
    ''' USUARIOS alias P, so every query passed in must alias that table as P. A Nothing Filtro adds
    ''' nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroUsuario, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            If Filtro.Ativo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodPessoa.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If

            If Filtro.CodPessoaI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
            End If

            If Filtro.CodPessoaF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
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

            ' In VB a Nothing string compares equal to String.Empty, so both Nothing and "" skip
            ' this filter; the value is used with LIKE, so any wildcards must come from the
            ' caller.
            If Filtro.Login <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LOGIN LIKE @Login ")
                oCmd.Parameters.AddWithValue("@Login", Filtro.Login)
            End If

            ' Compared for equality against the stored SENHA column exactly as passed, with no
            ' transformation here.
            If Filtro.Senha <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SENHA = @Senha ")
                oCmd.Parameters.AddWithValue("@Senha", Filtro.Senha)
            End If

            If Filtro.CodPerfil.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Profile membership is tested by subquery on USUARIOS_PERFIS, so a user with
                ' several profiles still appears once.
                sb.Append("	P.COD_USUARIO IN (SELECT COD_USUARIO FROM USUARIOS_PERFIS WHERE COD_PERFIL = @CodPerfil) ")
                oCmd.Parameters.AddWithValue("@CodPerfil", Filtro.CodPerfil.Value)
            End If

            If Filtro.NomePessoa <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Decided by searching the text built so far for a PESSOAS join aliased P1: if
                ' present, P1.NOME is filtered directly, otherwise a subquery on PESSOAS is used.
                ' CarregaArray's query has no such join and takes the subquery; both list queries
                ' take the direct form. Changing the spacing or alias of those joins switches the
                ' branch.
                If sb.ToString.Contains("PESSOAS AS P1 ") Or sb.ToString.Contains("PESSOAS P1 ") Then
                    sb.Append("	P1.NOME LIKE @NomePessoa ")

                Else
                    sb.Append("	P.COD_PESSOA IN ( SELECT COD_PESSOA FROM PESSOAS WHERE NOME LIKE @NomePessoa ) ")

                End If
                oCmd.Parameters.AddWithValue("@NomePessoa", Filtro.NomePessoa)
            End If

            If Filtro.FuncaoPessoa.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same text test as for NomePessoa, choosing between P1.COD_FP and a subquery.
                If sb.ToString.Contains("PESSOAS AS P1 ") Or sb.ToString.Contains("PESSOAS P1 ") Then
                    sb.Append("	P1.COD_FP = @FuncaoPessoa ")
                Else
                    sb.Append("	P.COD_PESSOA IN ( SELECT COD_PESSOA FROM PESSOAS WHERE COD_FP = @FuncaoPessoa ) ")
                End If
                oCmd.Parameters.AddWithValue("@FuncaoPessoa", Filtro.FuncaoPessoa.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is written into the SQL text rather than passed as a parameter; only
                ' rows whose TSTAMP, cast to INT, is greater than it are kept.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            If Filtro.CodPessoaNull.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CodPessoaNull True gives "P.COD_PESSOA IS NULL", False gives "P.COD_PESSOA IS
                ' NOT NULL".
                sb.Append("	P.COD_PESSOA IS ")
                If Not Filtro.CodPessoaNull Then sb.Append("NOT")
                sb.Append(" NULL ")
            End If

            If Filtro.GestaoCodCidade.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' City, region and service management each filter through their own link table by
                ' subquery, so when several are set a user must match all of them.
                sb.Append("	P.COD_USUARIO IN ( SELECT COD_USUARIO FROM GESTAO_USUARIOS_CIDADES G WHERE G.COD_CIDADE = @GestaoCodCidade ) ")
                oCmd.Parameters.AddWithValue("@GestaoCodCidade", Filtro.GestaoCodCidade.Value)
            End If

            If Filtro.GestaoCodRegiao.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO IN ( SELECT COD_USUARIO FROM GESTAO_USUARIOS_REGIOES G WHERE G.COD_REGIAO = @GestaoCodRegiao ) ")
                oCmd.Parameters.AddWithValue("@GestaoCodRegiao", Filtro.GestaoCodRegiao.Value)
            End If

            If Filtro.GestaoCodServico.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO IN ( SELECT COD_USUARIO FROM GESTAO_USUARIOS_SERVICOS G WHERE G.COD_SERVICO = @GestaoCodServico ) ")
                oCmd.Parameters.AddWithValue("@GestaoCodServico", Filtro.GestaoCodServico.Value)
            End If

            ' The Count check guarantees at least one code, which the trailing-comma removal below
            ' relies on.
            If Not Filtro.ListaCodUsuario Is Nothing AndAlso Filtro.ListaCodUsuario.Count > 0 Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_USUARIO IN ( ")
                For Each nCodUsuario As Integer In Filtro.ListaCodUsuario
                    ' Codes are integers written into the text; for 4 and 9 the builder gets " 4,
                    ' 9, ", the last two characters ", " are then removed and " ) " closes the
                    ' list, leaving " P.COD_USUARIO IN (  4,  9 ) ".
                    sb.AppendFormat(" {0}, ", nCodUsuario.ToString)
                Next
                sb.Remove(sb.Length - 2, 2)
                sb.Append(" ) ")
            End If

        End If

    End Sub

	''' <summary>
	''' Base SELECT for the single-row loads and CarregaArray; its column names are the ones
	''' CarregaDR reads. TSTAMP is cast to INT so it comes back as an Integer that Salva can compare
	''' for concurrency. The alias P is required by MontaFiltros, and the text ends without WHERE so
	''' callers add their own.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New Text.StringBuilder

		sb.Append("SELECT	ATIVO ")
		sb.Append("	,COD_PESSOA ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,LOGIN ")
		sb.Append("	,SENHA ")
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	USUARIOS P ")

		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the reader's current row into obj's underscore fields. NULL columns become Nothing
	''' for the nullable fields and String.Empty for LOGIN and SENHA; ParametrosSqlCommand turns
	''' empty strings back into NULL on save, so the round trip keeps NULL as NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOUsuario)
        If oDR("ATIVO") IsNot DBNull.Value Then
            ' DirectCast unboxes the boxed Boolean straight into Boolean?, which the runtime
            ' allows for a nullable of the same underlying type.
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_PESSOA") IsNot DBNull.Value Then
            obj._CodPessoa = DirectCast(oDR("COD_PESSOA"), Integer?)
        Else
            obj._CodPessoa = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("LOGIN") IsNot DBNull.Value Then
            obj._Login = CStr(oDR("LOGIN"))
        Else
            obj._Login = String.Empty
        End If
        If oDR("SENHA") IsNot DBNull.Value Then
            obj._Senha = CStr(oDR("SENHA"))
            ' _SenhaGravada records the password as read; when SENHA is NULL it keeps whatever
            ' value it had before.
            obj._SenhaGravada = obj._Senha
        Else
            obj._Senha = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

	''' <summary>
	''' Inserts obj when _CodUsuario is Nothing, otherwise updates it only if its TSTAMP still
	''' matches, then writes the same values to the USUARIOS table of the history database. Without
	''' Trans both writes share a transaction opened here and committed at the end; with Trans the
	''' caller commits or rolls back. On success obj gets its new TSTAMP and, for an insert, its new
	''' COD_USUARIO.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOUsuario, Optional ByVal Trans As Object = Nothing)

		Dim oCmd As SqlClient.SqlCommand
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sqlstr As Text.StringBuilder
		Dim oErr As ApplicationException = Nothing
		Dim blnUseTrans As Boolean

		If Trans Is Nothing Then
			blnUseTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
			End Try
		Else
			blnUseTrans = True
			cn = Trans.Connection
		End If

		Dim bIsInsert As Boolean
		Try
			If blnUseTrans = False Then
				' One transaction covers the main and history writes so they commit or roll back
				' together.
				Trans = cn.BeginTransaction
			End If

			oCmd = New SqlClient.SqlCommand
			Try
                oCmd.Connection = cn
                oCmd.Transaction = Trans
                If UtilizarLinkServer() Then
                    ' SQL Server needs XACT_ABORT ON to modify data on a linked server inside a
                    ' transaction; it also makes any error abort the whole transaction.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sqlstr = New System.Text.StringBuilder
                With oCmd
                    If obj._CodUsuario Is Nothing Then
                        bIsInsert = True
                        sqlstr.Append("INSERT INTO USUARIOS( ")
                        sqlstr.Append("	ATIVO ")
                        sqlstr.Append("	,COD_PESSOA ")
                        sqlstr.Append("	,LOGIN ")
                        sqlstr.Append("	,SENHA ")
                        sqlstr.Append(") VALUES ( ")
                        sqlstr.Append("	@ATIVO ")
                        sqlstr.Append("	,@COD_PESSOA ")
                        sqlstr.Append("	,@LOGIN ")
                        sqlstr.Append("	,@SENHA ")
                        sqlstr.Append(") ")
                    Else
                        sqlstr.Append("UPDATE USUARIOS SET ")
                        sqlstr.Append("	ATIVO = @ATIVO ")
                        sqlstr.Append("	,COD_PESSOA = @COD_PESSOA ")
                        sqlstr.Append("	,LOGIN = @LOGIN ")
                        sqlstr.Append("	,SENHA = @SENHA ")
                        sqlstr.Append("WHERE	COD_USUARIO = @COD_USUARIO ")
                        ' Optimistic concurrency: the row only matches if its TSTAMP still equals
                        ' the one loaded. Example: loaded 1500, another save moved it to 1512, so
                        ' no row is updated and the check below reports the data as changed.
                        sqlstr.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Adds @COD_USUARIO only when the code is set, so the insert, which does not
                    ' use it, gets no such parameter.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sqlstr.ToString
                    ' Zero rows means the update found no row with that code and timestamp. An own
                    ' transaction is rolled back here; GoTo FIM leaves both Try blocks, whose
                    ' Finally parts dispose the command, reset the code and release the connection
                    ' before oErr is thrown.
                    If .ExecuteNonQuery = 0 Then
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabUSUARIOSSingular")))
                        If blnUseTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo FIM
                    End If
                    ' Reads back the new TSTAMP so obj can be saved again; after an update it keys
                    ' on @COD_USUARIO, after an insert on @@IDENTITY, the last identity value
                    ' generated in this session.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM USUARIOS WHERE COD_USUARIO = " & If(obj._CodUsuario.HasValue, "@COD_USUARIO", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                Dim tabelaUsuarios As String
                If UtilizarLinkServer() Then
                    tabelaUsuarios = String.Format("SAPH_Historico.{0}.dbo.USUARIOS", UserDW)
                Else
                    tabelaUsuarios = String.Format("{0}.dbo.USUARIOS", UserDW)
                End If

                ' Atualiza banco histórico
                sqlstr = New System.Text.StringBuilder
                If bIsInsert Then
                    ' @@IDENTITY is read again since the timestamp SELECT in between inserts
                    ' nothing. Setting _CodUsuario here must come before ParametrosSqlCommand
                    ' below, so that the history insert receives @COD_USUARIO.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodUsuario = CInt(oCmd.ExecuteScalar)

                    sqlstr.Append(String.Format("INSERT INTO {0}(ATIVO, COD_PESSOA, COD_USUARIO, LOGIN, SENHA ", tabelaUsuarios))
                    sqlstr.Append(") VALUES ( ")
                    sqlstr.Append("	@ATIVO ")
                    sqlstr.Append("	,@COD_PESSOA ")
                    sqlstr.Append("	,@COD_USUARIO ")
                    sqlstr.Append("	,@LOGIN ")
                    sqlstr.Append("	,@SENHA ")
                    sqlstr.Append(") ")

                Else

                    ' Drops the old set, including @TSTAMP, before the history parameters are
                    ' rebuilt from obj.
                    oCmd.Parameters.Clear()

                    sqlstr.Append(String.Format("UPDATE {0} SET ", tabelaUsuarios))
                    sqlstr.Append("	ATIVO = @ATIVO ")
                    sqlstr.Append("	,COD_PESSOA = @COD_PESSOA ")
                    sqlstr.Append("	,LOGIN = @LOGIN ")
                    sqlstr.Append("	,SENHA = @SENHA ")
                    sqlstr.Append("WHERE	COD_USUARIO = @COD_USUARIO ")
                End If

                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sqlstr.ToString
                ' A history row missing for the code counts as a failure too, and an own
                ' transaction rolls back the main write with it.
                If oCmd.ExecuteNonQuery = 0 Then
                    oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabBASESSingular")))
                    If blnUseTrans = False Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    GoTo FIM
                End If

			Finally
				If Not (oCmd Is Nothing) Then oCmd.Dispose()
			End Try

			' Only a transaction opened here is committed; a caller's one stays open.
			If blnUseTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch oE As SqlClient.SqlException
            ' Duplicate key or duplicate unique index errors become a message saying login or
            ' person cannot repeat; any other SQL error gets the generic save message.
            If oE.Number = SQL_CHAVE_DUPLICADA Or oE.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ' Violação de constraint UNIQUE
                oErr = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabUSUARIOSSingular"), String.Format("{0} {1}{2} {3} .", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmUsuariosColLOGIN"), ML.Valor("frmUsuariosColCOD_PESSOA"), ML.Valor("WOu"))), oE)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabUSUARIOSSingular")), oE)
            End If
            If blnUseTrans = False AndAlso Trans IsNot Nothing Then
				' Connection is checked because SqlTransaction.Connection becomes null once the
				' server has already ended the transaction, as XACT_ABORT does on error; calling
				' Rollback then would throw.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			' The Finally below runs as this exception leaves, so the code reset and connection
			' release still happen first.
			Throw oErr

		Catch exc As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabUSUARIOSSingular")), exc)
            If blnUseTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Finally
            ' For a failed insert the code taken from @@IDENTITY is dropped again, so obj still
            ' reads as new and a retry inserts rather than updates.
            If bIsInsert AndAlso oErr IsNot Nothing Then obj._CodUsuario = Nothing
            If blnUseTrans = False Then
                ReleaseDBConnection(cn)
            End If
        End Try

FIM:
		' Reached on success with oErr Nothing, or through GoTo after a write that affected zero
		' rows.
		If Not (oErr Is Nothing) Then Throw oErr
	End Sub

	''' <summary>
	''' Deletes the user from USUARIOS and then from the history database's USUARIOS by COD_USUARIO,
	''' within one transaction opened here or the caller's. Row counts are not checked, so a code
	''' with no row ends without error. Unlike Salva, errors are kept and thrown only after the
	''' connection is released.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOUsuario, Optional ByVal Trans As Object = Nothing)

		Dim oCmd As SqlClient.SqlCommand
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sqlstr As Text.StringBuilder
		Dim oErr As ApplicationException = Nothing
		Dim blnUseTrans As Boolean

		If Trans Is Nothing Then
			blnUseTrans = False
			Try
				cn = GetDBConnection(obj.CurrentDB)
            Catch exc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabUSUARIOSSingular")), exc)
            End Try
		Else
			blnUseTrans = True
			cn = Trans.Connection
		End If

		Try
			If blnUseTrans = False Then
				Trans = cn.BeginTransaction
			End If

			oCmd = New SqlClient.SqlCommand
			Try
                oCmd.Connection = cn
                oCmd.Transaction = Trans
                If UtilizarLinkServer() Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                ' removendo tabela principal
                sqlstr = New Text.StringBuilder
                With oCmd
                    sqlstr.Append("DELETE FROM USUARIOS ")
                    sqlstr.Append("WHERE	COD_USUARIO = @COD_USUARIO ")
                    ' _CodUsuario must have a value; .Value on Nothing throws, and the general
                    ' handler below wraps that as a removal error.
                    .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    .CommandText = sqlstr.ToString
                    .ExecuteNonQuery()

                    sqlstr = New System.Text.StringBuilder
                    If UtilizarLinkServer() Then
                        ' The integer code is written into the text; {1} is the history table
                        ' name, prefixed with the linked server when one is used.
                        sqlstr.Append(String.Format("DELETE FROM {1} WHERE COD_USUARIO = {0} ", obj._CodUsuario.Value, String.Format("SAPH_Historico.{0}.dbo.USUARIOS", UserDW)))
                    Else
                        sqlstr.Append(String.Format("DELETE FROM {1} WHERE COD_USUARIO = {0} ", obj._CodUsuario.Value, String.Format("{0}.dbo.USUARIOS", UserDW)))
                    End If
                    .CommandText = sqlstr.ToString
                    .ExecuteNonQuery()
                End With

            Finally
				If Not (oCmd Is Nothing) Then oCmd.Dispose()
			End Try

			If blnUseTrans = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch oE As SqlClient.SqlException
            ' The dependency error number gets a message that other records still refer to this
            ' user; any other SQL error gets the generic removal message.
            If oE.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabUSUARIOSSingular")), oE)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabUSUARIOSSingular")), oE)
            End If
            If blnUseTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exc As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabUSUARIOSSingular")), exc)
            If blnUseTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If blnUseTrans = False Then
            ReleaseDBConnection(cn)
        End If

        If Not (oErr Is Nothing) Then Throw oErr
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOUsuario)
        With oCmd
            If obj._CodUsuario IsNot Nothing Then
                .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
            End If
            If Not obj._Ativo Is Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If Not obj._CodPessoa Is Nothing Then
                .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
            Else
                .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                .Parameters("@COD_PESSOA").Value = DBNull.Value
            End If
            If obj._Login <> String.Empty Then
                .Parameters.AddWithValue("@LOGIN", obj._Login)
            Else
                .Parameters.Add("@LOGIN", SqlDbType.VarChar)
                .Parameters("@LOGIN").Value = DBNull.Value
            End If
            If obj._Senha <> String.Empty Then
                .Parameters.AddWithValue("@SENHA", obj._Senha)
            Else
                .Parameters.Add("@SENHA", SqlDbType.VarChar)
                .Parameters("@SENHA").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
