' Reads, counts, saves and deletes rows of the ANEXOS table, moving them into and out of BOAnexo
' objects through SqlClient. Every public method follows the same pattern. It takes a connection
' from DBControl, unless a transaction is passed, in which case it reuses that transaction's
' connection, enlists the command and never releases the connection. It then builds the SQL in a
' StringBuilder with parameters, catches any failure into an ApplicationException, releases its
' own connection and only then throws. The readers share SqlSelect for the column list and
' CarregaDR to copy a row into a BOAnexo, and most of them append WHERE conditions through
' MontaFiltros. Salva and Remove open and commit their own transaction when none is passed.
Imports SyleNia
Imports System.Text
Imports System.Data.SqlClient
Public Class DBAnexo
	Friend BOAnexo As Object
	''' <summary>
	''' Loads the row whose COD_ANEXO equals CodAnexo into obj and returns True, or returns False
	''' and leaves obj unchanged when no row matches. obj.CurrentDB chooses the database only when
	''' Trans is Nothing.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOAnexo, ByVal CodAnexo As Integer, _
			Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Achou As Boolean = False
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				' A connection failure is thrown at once, because nothing has been acquired yet
				' that would need releasing.
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			sb = New StringBuilder
			' SqlSelect ends with "FROM ANEXOS P ", so the condition appended next can use the
			' alias P.
			sb.Append(SqlSelect)
			sb.Append("WHERE  P.COD_ANEXO = @COD_ANEXO ")
			Using cmd As New SqlCommand(sb.ToString, Conn)
				cmd.Parameters.AddWithValue("@COD_ANEXO", CodAnexo)
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				dr = cmd.ExecuteReader
				' COD_ANEXO is compared by equality, so at most the first row returned is read.
				If dr.Read Then
					Achou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			appExp = New ApplicationException("Erro durante a carga do Anexo. ", ex)
		End Try
		' Only a connection obtained by this method is released. A caller's transaction keeps its
		' connection.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		Return Achou
	End Function
	''' <summary>
	''' Loads into obj the row with the highest COD_ANEXO among the rows for CodChamado. For
	''' example, if COD_CHAMADO 7 has attachments 10, 12 and 15, row 15 is loaded. When CodChamado
	''' has no rows, MAX yields NULL, the equality matches nothing and the method returns False.
	''' </summary>
	Public Shared Function CarregaUltimo(ByRef obj As BOAnexo, ByVal CodChamado As Integer, _
			Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Achou As Boolean = False
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			sb = New StringBuilder
			sb.Append(SqlSelect())
			sb.Append("WHERE  P.COD_CHAMADO = @COD_CHAMADO ")
            sb.Append(" AND P.COD_ANEXO = (SELECT MAX(COD_ANEXO) FROM ANEXOS WHERE COD_CHAMADO = @COD_CHAMADO) ")
			Using cmd As New SqlCommand(sb.ToString, Conn)
				cmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				dr = cmd.ExecuteReader
				If dr.Read Then
					Achou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			appExp = New ApplicationException("Erro durante a carga do Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		Return Achou
	End Function
	''' <summary>
	''' Loads the row matched by both MESSAGE_ID and NOME_ANEXO, the pair that Salva reports as
	''' unique. No return type is declared, so the Boolean Achou comes back as Object.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOAnexo, ByVal MessageID As String, ByVal Nome As String, _
			Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Achou As Boolean = False
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			' Here the SQL text and its parameters are built side by side, and CommandText and
			' Connection are set only once both conditions are in place.
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				sb.Append("WHERE  MESSAGE_ID = @MESSAGE_ID ")
				cmd.Parameters.AddWithValue("@MESSAGE_ID", MessageID)
                sb.Append("AND  NOME_ANEXO = @NOME_ANEXO ")
                cmd.Parameters.AddWithValue("NOME_ANEXO", Nome)
                cmd.CommandText = sb.ToString
				cmd.Connection = Conn
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				dr = cmd.ExecuteReader
				If dr.Read Then
					Achou = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
				' Clearing dr means a failure after this point passes Nothing to FechaDataReader
				' instead of a reader that is already closed.
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			appExp = New ApplicationException("Erro durante a carga do Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		Return Achou
	End Function
	''' <summary>
	''' Fills oList.Items with entries showing "MESSAGE_ID - NOME_ANEXO", each holding COD_ANEXO as
	''' its value and sorted by that text, and skips any code listed in oExceptionList. Both lists
	''' are late-bound and must expose an Items collection of ListItem. Without a transaction the
	''' query always runs on eDatabases.Producao.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAnexo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Filtrado As Boolean = False
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT" & vbTab)
				' A value of zero or less means no limit. For example, nMaxReg = 50 produces
				' "SELECT<tab>TOP 50 COD_ANEXO, ...".
				If nMaxReg > 0 Then
					sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
				End If
				' ISNULL turns a missing part into empty text so the concatenation is never NULL.
				' A row with no MESSAGE_ID shows " - name".
				sb.Append("COD_ANEXO, ISNULL(MESSAGE_ID, '') + ' - ' + ISNULL(NOME_ANEXO, '') ")
				sb.Append("FROM" & vbTab & "ANEXOS AS P ")
				' Filtrado comes back True if MontaFiltros wrote WHERE, and that decides whether
				' the exclusion below opens with WHERE or AND.
				MontaFiltros(Filtro, sb, cmd, Filtrado)
				' An exception list that is Nothing or empty adds no clause, which avoids an empty
				' "NOT IN ( )".
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not Filtrado Then
						sb.Append(" WHERE ")
						Filtrado = True
					Else
						sb.Append(" AND ")
					End If
					' Each excluded value gets its own parameter. Three items give "COD_ANEXO NOT
					' IN ( @Exc0,@Exc1,@Exc2 )".
					sb.Append(" COD_ANEXO NOT IN ( ")
					Dim sList As New Text.StringBuilder
					Dim nExc As Integer = 0
					For Each li As ListItem In oExceptionList.Items
						If sList.Length > 0 Then sList.Append(",")
						sList.Append("@Exc" & nExc.ToString)
						cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
						nExc += 1
					Next
					sb.Append(sList.ToString)
					sb.Append(" ) ")
				End If
				' ORDER BY 2 sorts by the second selected column, the concatenated display text.
				sb.Append("ORDER BY 2 ")
				cmd.CommandText = sb.ToString
				cmd.Connection = Conn
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				dr = cmd.ExecuteReader
				' The old items are cleared only once the query has succeeded, so a failed query
				' leaves the list as it was.
				oList.Items.Clear()
				While dr.Read
					' The ListItem constructor takes text then value, so the display text dr(1)
					' comes first and COD_ANEXO dr(0) second.
					oList.Items.Add(New ListItem(dr(1), dr(0)))
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			appExp = New ApplicationException("Erro durante a carga do Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
	End Sub
	''' <summary>
	''' Returns a new BOAnexo, including the file bytes, for each row matching Filtro, or an empty
	''' array when none match. No ORDER BY is added, so the row order is whatever the database
	''' returns. UseDB chooses the database when no transaction is passed.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As BOAnexo()
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dr As SqlDataReader = Nothing
		Dim Filtrado As Boolean = False
		Dim Items As New ArrayList
		Dim myObj As BOAnexo
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append(SqlSelect())
				' Replace affects every "SELECT" in the text. SqlSelect contains the word only
				' once, at the start, and the filters are added afterwards, so only the head
				' becomes, for example, "SELECT TOP 20<tab> ...".
				If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				MontaFiltros(Filtro, sb, cmd, Filtrado)
				cmd.CommandText = sb.ToString
				cmd.Connection = Conn
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				dr = cmd.ExecuteReader
				While dr.Read
					myObj = New BOAnexo
					CarregaDR(dr, myObj)
					Items.Add(myObj)
				End While
				dr.Close()
				dr = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(dr)
			appExp = New ApplicationException("Erro durante a carga do array de Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		' ToArray with the element type yields a typed BOAnexo() rather than Object(), so the
		' CType succeeds.
		Return CType(Items.ToArray(GetType(BOAnexo)), BOAnexo())
	End Function
    ''' <summary>
    ''' Same as CarregaArray except that the ANEXO column is neither selected nor read, so the
    ''' returned objects carry no file bytes and _Anexo keeps BOAnexo's initial value.
    ''' </summary>
    Public Shared Function CarregaArraySemArquivo(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As BOAnexo()
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appExp As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim Filtrado As Boolean = False
        Dim Items As New ArrayList
        Dim myObj As BOAnexo
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Using cmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect(True))
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sb, cmd, Filtrado)
                cmd.CommandText = sb.ToString
                cmd.Connection = Conn
                If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                dr = cmd.ExecuteReader
                While dr.Read
                    myObj = New BOAnexo
                    CarregaDR(dr, myObj, True)
                    Items.Add(myObj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            appExp = New ApplicationException("Erro durante a carga do array de Anexo. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not appExp Is Nothing Then Throw appExp
        Return CType(Items.ToArray(GetType(BOAnexo)), BOAnexo())
    End Function
	''' <summary>
	''' Counts the rows matching Filtro with the same conditions the loaders use. The alias P is
	''' required because every condition from MontaFiltros is prefixed with "P.".
	''' </summary>
	Public Shared Function Conta(ByVal Filtro As FiltroAnexo, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As Integer
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim Filtrado As Boolean = False
		Dim nTotal As Integer = 0
		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT count(*) ")
				sb.Append(" FROM" & vbTab & "ANEXOS P ")
				MontaFiltros(Filtro, sb, cmd, Filtrado)
				cmd.CommandText = sb.ToString
				cmd.Connection = Conn
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				' count(*) always returns exactly one row, so ExecuteScalar gives 0 rather than
				' Nothing when nothing matches.
				nTotal = CType(cmd.ExecuteScalar, Integer)
			End Using
		Catch ex As Exception
			appExp = New ApplicationException("Erro durante a carga do data table de Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		Return nTotal
	End Function
	''' <summary>
	''' Returns a DataTable with DATA, DATAHORA_VISUALIZACAO, COD_CHAMADO, COD_ANEXO and NOME_ANEXO
	''' for the matching rows, newest DATA first. The file bytes are not included.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroAnexo,
								Optional ByVal nMaxReg As Int32 = 0,
								Optional ByVal Trans As Object = Nothing,
								Optional ByVal UseDB As eDatabases = eDatabases.Producao,
								Optional ByVal sFiltroServicos As String = "") As DataTable

		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim dt As New DataTable
		Dim Filtrado As Boolean = False

		If Trans Is Nothing Then
			Try
				Conn = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			Conn = Trans.Connection
		End If
		Try
			Using cmd As New SqlCommand
				sb = New StringBuilder
				sb.Append("SELECT ")
				sb.Append(vbTab & " P.DATA ")
				sb.Append(vbTab & ",P.DATAHORA_VISUALIZACAO ")
				sb.Append(vbTab & ",P.COD_CHAMADO ")
				sb.Append(vbTab & ",P.COD_ANEXO ")
				sb.Append(vbTab & ",P.NOME_ANEXO ")
				sb.Append(" FROM" & vbTab & "ANEXOS P ")

				MontaFiltros(Filtro, sb, cmd, Filtrado)

				' ORDER BY has to follow the conditions, so it is appended only after
				' MontaFiltros.
				sb.Append(" ORDER BY P.DATA DESC ")
				cmd.CommandText = sb.ToString
				cmd.Connection = Conn
				If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
				' Fill builds the table's columns from the result schema, so the table holds
				' exactly the five columns selected above.
				Dim da As New SqlDataAdapter(cmd)
				da.Fill(dt)
				da.Dispose()
			End Using
		Catch ex As Exception
			appExp = New ApplicationException("Erro durante a carga do data table de Anexo. ", ex)
		End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(Conn)
		End If
		If Not appExp Is Nothing Then Throw appExp
		Return dt
	End Function

    ''' <summary>
    ''' Like CarregaDT, but it uses the full SqlSelect column list, including the ANEXO bytes,
    ''' MESSAGE_ID and ORIGEM, and adds no ORDER BY.
    ''' </summary>
    Public Shared Function CarregaDT2(ByVal Filtro As FiltroAnexo,
                                Optional ByVal nMaxReg As Int32 = 0,
                                Optional ByVal Trans As Object = Nothing,
                                Optional ByVal UseDB As eDatabases = eDatabases.Producao,
                                Optional ByVal sFiltroServicos As String = "") As DataTable

        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appExp As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim Filtrado As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Using cmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                MontaFiltros(Filtro, sb, cmd, Filtrado)

                cmd.CommandText = sb.ToString
                cmd.Connection = Conn
                If Not Trans Is Nothing Then cmd.Transaction = CType(Trans, System.Data.SqlClient.SqlTransaction)
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            appExp = New ApplicationException("Erro durante a carga do data table de Anexo. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not appExp Is Nothing Then Throw appExp
        Return dt
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAnexo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodAnexo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ANEXO = @CodAnexo ")
                oCmd.Parameters.AddWithValue("@CodAnexo", Filtro.CodAnexo.Value)
            End If
            ' CodAnexoI and CodAnexoF are inclusive bounds. They can be used alone for an open
            ' range or together with each other and with CodAnexo.
            If Filtro.CodAnexoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ANEXO >= @CodAnexoI ")
                oCmd.Parameters.AddWithValue("@CodAnexoI", Filtro.CodAnexoI.Value)
            End If
            If Filtro.CodAnexoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ANEXO <= @CodAnexoF ")
                oCmd.Parameters.AddWithValue("@CodAnexoF", Filtro.CodAnexoF.Value)
            End If
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            ' The same inclusive-bound rule applies to CodChamadoI and CodChamadoF, and to DataI
            ' and DataF below.
            If Filtro.CodChamadoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Filtro.CodChamadoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            If Filtro.Origem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ORIGEM = @Origem ")
                oCmd.Parameters.AddWithValue("@Origem", Filtro.Origem.Value)
            End If
            ' P.DATA is compared exactly, so a stored value that includes a time of day matches
            ' only that exact moment.
            If Filtro.Data.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATA = @Data ")
                oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
            End If
            If Filtro.DataI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATA >= @DataI ")
                oCmd.Parameters.AddWithValue("@DataI", Filtro.DataI.Value)
            End If
            If Filtro.DataF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATA <= @DataF ")
                oCmd.Parameters.AddWithValue("@DataF", Filtro.DataF.Value)
            End If
            ' In VB a Nothing string compares equal to String.Empty, so both skip this filter. The
            ' value goes to LIKE unchanged, so the caller must supply any wildcards. Without them
            ' the match is exact.
            If Filtro.NomeAnexo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NOME_ANEXO LIKE @NomeAnexo ")
                oCmd.Parameters.AddWithValue("@NomeAnexo", Filtro.NomeAnexo)
            End If
            ' True selects rows with no COD_CHAMADO and False selects rows that have one. No
            ' parameter is needed.
            If Filtro.CodChamadoNull.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.CodChamadoNull.Value Then
                    sb.Append(vbTab & "P.COD_CHAMADO IS NULL ")
                Else
                    sb.Append(vbTab & "P.COD_CHAMADO IS NOT NULL ")
                End If
            End If
            ' True keeps rows that have a DATAHORA_VISUALIZACAO and False keeps rows without one.
            If Filtro.Visualizado.HasValue Then
                    If Not bWhere  Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    If filtro.Visualizado.Value   Then
                        sb.Append(vbTab & "P.DATAHORA_VISUALIZACAO IS NOT NULL ")
                    Else 
                        sb.Append(vbTab & "P.DATAHORA_VISUALIZACAO IS NULL ")
                    End If
            End If          
        End If
    End Sub
	''' <summary>
	''' Builds the shared column list and "FROM ANEXOS P" with no WHERE. SemArquivo leaves out the
	''' ANEXO column. The text contains the word SELECT exactly once, which the TOP replacement in
	''' CarregaArray relies on.
	''' </summary>
	Protected Shared Function SqlSelect(Optional ByVal SemArquivo as Boolean = False) As String
		Dim sb As StringBuilder = New StringBuilder
		sb.Append("SELECT" & vbTab & " ")
		sb.Append(vbTab & " P.COD_ANEXO ")
        sb.Append(" ,P.MESSAGE_ID ")
        sb.Append(vbTab & ",P.COD_CHAMADO ")
		sb.Append(vbTab & ",P.ORIGEM ")
		If(Not SemArquivo) Then sb.Append(vbTab & ",P.ANEXO ")
		sb.Append(vbTab & ",P.NOME_ANEXO ")
		sb.Append(vbTab & ",P.DATA ")
		sb.Append(vbTab & ",P.DATAHORA_VISUALIZACAO ")

		sb.Append(" FROM" & vbTab & "ANEXOS P ")
		Return sb.ToString
	End Function
	''' <summary>
	''' Copies the reader's current row into obj's fields by column name, so the query must select
	''' each column read here. DBNull becomes Nothing for the nullable fields and String.Empty for
	''' the two text fields. With SemArquivo True the ANEXO column is not touched.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAnexo, Optional ByVal SemArquivo as Boolean = False)
        If(Not SemArquivo) Then
            If oDR("ANEXO") IsNot System.DBNull.Value Then
                obj._Anexo = CType(oDR("ANEXO"),Byte())
            Else
                obj._Anexo = Nothing
            End If
        End If

		If oDR("COD_ANEXO") IsNot System.DBNull.Value Then
			obj._CodAnexo = CType(oDR("COD_ANEXO"), Nullable(Of Int32))
		Else
			obj._CodAnexo = Nothing
		End If
		If oDR("COD_CHAMADO") IsNot System.DBNull.Value Then
			obj._CodChamado = CType(oDR("COD_CHAMADO"), Nullable(Of Int32))
		Else
			obj._CodChamado = Nothing
		End If
		If oDR("ORIGEM") IsNot System.DBNull.Value Then
			obj._Origem = CType(oDR("ORIGEM"), Nullable(Of Int32))
		Else
			obj._Origem = Nothing
		End If
		If oDR("DATA") IsNot System.DBNull.Value Then
			obj._Data = CType(oDR("DATA"), Nullable(Of DateTime))
		Else
			obj._Data = Nothing
		End If
		If oDR("DATAHORA_VISUALIZACAO") IsNot System.DBNull.Value Then
			obj._DatahoraVisualizacao = CType(oDR("DATAHORA_VISUALIZACAO"), Nullable(Of DateTime))
		Else
			obj._DatahoraVisualizacao = Nothing
		End If
		If oDR("NOME_ANEXO") IsNot System.DBNull.Value Then
			obj._NomeAnexo = CType(oDR("NOME_ANEXO"), String)
		Else
			' Storing empty text instead of Nothing matches Salva, which writes empty text back as
			' NULL, so a load followed by a save keeps NULL as NULL.
			obj._NomeAnexo = String.Empty
        End If
        If oDR("MESSAGE_ID") IsNot System.DBNull.Value Then
            obj._MessageID = CType(oDR("MESSAGE_ID"), String)
        Else
            obj._MessageID = String.Empty
        End If

    End Sub
	''' <summary>
	''' Inserts a new row when obj._CodAnexo is Nothing, and otherwise updates the row with that
	''' code. All seven data columns are written every time, with Nothing or empty values written as
	''' NULL. After an insert outside DataWarehouse, the new identity value is read back into
	''' _CodAnexo.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOAnexo, Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim bNova As Boolean 
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		' bExternalTrans is True when the caller passed a transaction. In that case this method never
		' commits, rolls back or releases, and on failure the caller must roll back its own
		' transaction.
		Dim bExternalTrans As Boolean 
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bExternalTrans = True
			Conn = Trans.Connection
		End If
		Try
			' Its own transaction keeps the write and the identity read below on one connection as
			' a single unit.
			If Not bExternalTrans  Then Trans = Conn.BeginTransaction()

			Using cmd As New SqlCommand
				cmd.Connection = Conn
				cmd.Transaction = CType(Trans, SqlTransaction)
				sb = New StringBuilder
				With cmd
					If obj._CodAnexo Is Nothing Then
						bNova = True
						sb.Append("INSERT INTO ANEXOS( ")
						sb.Append(vbTab & "ANEXO ")
						sb.Append(vbTab & ",COD_CHAMADO ")
						sb.Append(vbTab & ",ORIGEM ")
						sb.Append(vbTab & ",DATA ")
						sb.Append(vbTab & ",DATAHORA_VISUALIZACAO ")
						sb.Append(vbTab & ",NOME_ANEXO ")
                        sb.Append(vbTab & ",MESSAGE_ID ")
                        sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@ANEXO ")
						sb.Append(vbTab & ",@COD_CHAMADO ")
						sb.Append(vbTab & ",@ORIGEM ")
						sb.Append(vbTab & ",@DATA ")
						sb.Append(vbTab & ",@DATAHORA_VISUALIZACAO ")
						sb.Append(vbTab & ",@NOME_ANEXO ")
						sb.Append(vbTab & ",@MESSAGE_ID ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE ANEXOS SET ")
						sb.Append(vbTab & "ANEXO = @ANEXO ")
						sb.Append(vbTab & ",COD_CHAMADO = @COD_CHAMADO ")
						sb.Append(vbTab & ",ORIGEM = @ORIGEM ")
						sb.Append(vbTab & ",DATA = @DATA ")
						sb.Append(vbTab & ",DATAHORA_VISUALIZACAO = @DATAHORA_VISUALIZACAO ")
						sb.Append(vbTab & ",NOME_ANEXO = @NOME_ANEXO ")
						sb.Append(vbTab & ",MESSAGE_ID = @MESSAGE_ID ")
						sb.Append("WHERE" & vbTab & "COD_ANEXO = @COD_ANEXO ")
						' COD_ANEXO is bound only for UPDATE, because INSERT lets the table
						' generate it.
						.Parameters.AddWithValue("@COD_ANEXO", obj._CodAnexo.Value)
					End If
					If Not obj._Anexo Is Nothing Then
						.Parameters.AddWithValue("@ANEXO", obj._Anexo)
					Else
						' A null value is added with an explicit SqlDbType, so the NULL parameter
						' has a type matching its column.
						.Parameters.Add("@ANEXO", SqlDbType.Image)
						.Parameters("@ANEXO").Value = System.DBNull.Value
					End If
					If Not obj._CodChamado Is Nothing Then
						.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
					Else
						.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
						.Parameters("@COD_CHAMADO").Value = System.DBNull.Value
					End If
					If Not obj._Origem Is Nothing Then
						.Parameters.AddWithValue("@ORIGEM", obj._Origem.Value)
					Else
						.Parameters.Add("@ORIGEM", SqlDbType.Int)
						.Parameters("@ORIGEM").Value = System.DBNull.Value
					End If
					If Not obj._Data Is Nothing Then
						.Parameters.AddWithValue("@DATA", obj._Data.Value)
					Else
						.Parameters.Add("@DATA", SqlDbType.DateTime)
						.Parameters("@DATA").Value = System.DBNull.Value
					End If
					If Not obj._DatahoraVisualizacao Is Nothing Then
						.Parameters.AddWithValue("@DATAHORA_VISUALIZACAO", obj._DatahoraVisualizacao.Value)
					Else
						.Parameters.Add("@DATAHORA_VISUALIZACAO", SqlDbType.DateTime)
						.Parameters("@DATAHORA_VISUALIZACAO").Value = System.DBNull.Value
					End If
					' Empty text is stored as NULL, and CarregaDR turns NULL back into empty text.
					If obj._NomeAnexo  <> String.Empty Then
						.Parameters.AddWithValue("@NOME_ANEXO", obj._NomeAnexo)
					Else
						.Parameters.Add("@NOME_ANEXO", SqlDbType.VarChar)
						.Parameters("@NOME_ANEXO").Value = System.DBNull.Value
					End If
                    If obj._MessageID  <> String.Empty Then
                        .Parameters.AddWithValue("@MESSAGE_ID", obj._MessageID)
                    Else
                        .Parameters.Add("@MESSAGE_ID", SqlDbType.VarChar)
                        .Parameters("@MESSAGE_ID").Value = System.DBNull.Value
                    End If
					.CommandText = sb.ToString
					' Zero affected rows, which for an UPDATE means no row has that code, is
					' reported as a concurrent change. The method's own transaction is rolled
					' back, and GoTo skips the commit. The Finally block still runs on the way
					' out.
					If .ExecuteNonQuery = 0 Then
						appExp = new ApplicationException("Este Anexo foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
						If Not bExternalTrans  Then
							Trans.Rollback
							Trans.Dispose
							Trans = Nothing
						End If
						GoTo Final
					End If
				End With
				' Recupera o valor gerado automaticamente
				' para as tabelas com identidade
				If bNova And Not (obj.CurrentDB = eDatabases.DataWarehouse) Then
					cmd.Parameters.Clear
					cmd.CommandText = "SELECT @@IDENTITY"
					Try
						obj._CodAnexo = New Nullable(Of Integer)(CInt(cmd.ExecuteScalar))
					Catch
					End Try
				End If
			End Using
			If Not bExternalTrans  Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
			' On success appExp is Nothing, so the jump to Final returns normally.
			GoTo Final
		Catch sqlEX As SqlException
			' Duplicate-key errors get a message naming the MESSAGE_ID and NOME_ANEXO pair. Any
			' other SQL error gets the general save message.
			If sqlEX.Number = SQL_CHAVE_DUPLICADA Or sqlEX.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				appExp = New ApplicationException("Este anexo já está cadastrado no sistema. Não pode haver repetição entre (MESSAGE_ID E NOME_ANEXO)  ", sqlEX)
			Else
				appExp = New ApplicationException("Erro durante a gravação do anexo. ", sqlEX)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				' A SqlTransaction that is already committed or rolled back has a Connection of
				' Nothing, and this check avoids a second rollback.
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
            ' The Finally block runs before this exception leaves the method.
            Throw appExp
		Catch ex As Exception
			appExp = New ApplicationException("Erro durante a gravação do anexo. ", ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
            Throw appExp
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code.
			If bNova AndAlso obj.CurrentDB <> eDatabases.DataWarehouse AndAlso appExp IsNot Nothing Then obj._CodAnexo = Nothing
			' The method's own connection is released on every path, including the throws in the
			' Catch blocks.
			If Not bExternalTrans  Then DBControl.ReleaseDBConnection(Conn)
		End Try
Final:
		If Not appExp Is Nothing Then Throw appExp
	End Sub
	''' <summary>
	''' Deletes the row whose code is obj._CodAnexo. When no row has that code, nothing is reported.
	''' A foreign-key conflict becomes a "has dependencies" message, and any failure rolls back the
	''' method's own transaction before the error is thrown. obj itself is not changed.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOAnexo,Optional ByVal Trans As Object = Nothing)
		Dim Conn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim appExp As ApplicationException = Nothing
		Dim bExternalTrans As Boolean 
		If Trans Is Nothing Then
			bExternalTrans = False
			Try
				Conn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException("Anexo: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			bExternalTrans = True
			Conn = Trans.Connection
		End If
		Try
			If Not bExternalTrans  Then Trans = Conn.BeginTransaction()
			Using cmd As New SqlCommand
				cmd.Connection = Conn
				cmd.Transaction = CType(Trans, SqlTransaction)
				With cmd
					sb = New StringBuilder
					sb.Append("DELETE FROM ANEXOS ")
					sb.Append("WHERE" & vbTab & "COD_ANEXO = @COD_ANEXO ")
					' If _CodAnexo is Nothing, .Value throws. The general Catch below then wraps
					' that as a removal error.
					.Parameters.AddWithValue("@COD_ANEXO", obj._CodAnexo.Value)
					.CommandText = sb.ToString
					.ExecuteNonQuery()
				End With
			End Using
			If Not bExternalTrans  Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
		Catch SqlEx As SqlException
			If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
				appExp = New ApplicationException("Este anexo não pode ser removido porque outros objetos dependem dele.", SqlEx)
			Else
				appExp = New ApplicationException("Erro durante a remoção do anexo. ", SqlEx)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		Catch ex As Exception
			appExp = New ApplicationException("Erro durante a remoção do anexo. ", ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback
				Trans.Dispose
				Trans = Nothing
			End If
		End Try
		' The release follows both Catch blocks, so it runs on success and on failure before the
		' stored error is thrown.
		If Not bExternalTrans  Then DBControl.ReleaseDBConnection(Conn)
		If Not appExp Is Nothing Then Throw appExp
	End Sub
End Class
