' Reads and writes rows of the FUNCOES_PROFISSIONAIS table for BOFuncaoProfissional objects
' through ADO.NET SqlClient, and mirrors every insert, update and delete into a history table of
' the same name. Read paths take the SELECT head from SqlSelect, add conditions through
' MontaFiltros or a key match, and copy each row into an object with CarregaDR. The list loaders
' instead fill the Items collection of the object passed as oList with code and name pairs. The
' loading, saving and removing methods each either use the connection of a caller's transaction or
' open their own and release it, wrapping failures in an ApplicationException whose text comes
' from ML.Valor. Salva and Remove clear the shared Cache that Valor2Texto fills lazily, and Salva
' keeps the TSTAMP read by CarregaDR to detect concurrent changes.
Imports SyleNia
Imports TeldeRex
Public Class DBFuncaoProfissional
    Friend BOFuncaoProfissional As Object

#Region "Leitura de dados"

	''' <summary>
	''' Returns one new BOFuncaoProfissional per row matching Filtro, in whatever order the server
	''' returns them, since no ORDER BY is added. An empty result gives an empty array, not Nothing,
	''' and a Nothing Filtro adds no conditions. Without Trans it always connects to
	''' eDatabases.Producao rather than to an object's CurrentDB.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroFuncaoProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOFuncaoProfissional()
		Dim SQLConn As SqlClient.SqlConnection = Nothing
		Dim sqlSB As Text.StringBuilder
		Dim TException As ApplicationException = Nothing
		Dim DR As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
        Dim colLista As New ArrayList()
        Dim obj As BOFuncaoProfissional

        ' With no transaction this method owns the connection. A failure to get it is thrown at
        ' once, since there is nothing yet to release, and a connection it did get is released
        ' after the query.
        If Trans Is Nothing Then

            Try
                SQLConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            ' Trans is a late-bound Object, so Connection and the Transaction assignment below are
            ' resolved at run time; the caller keeps ownership of both, and neither is released
            ' here.
            SQLConn = Trans.Connection
        End If

        Try
            Using sqlCmd As New SqlClient.SqlCommand
                sqlSB = New Text.StringBuilder
                sqlSB.Append(SqlSelect)
                ' TOP is spliced in by replacing the text SELECT before MontaFiltros runs, so only
                ' the SqlSelect head changes and the subquery SELECT added by the
                ' SomenteParaGeracaoEscalas filter is left alone. For nMaxReg = 10 the head
                ' becomes SELECT TOP 10 followed by the tab and COD_FP; zero or a negative value
                ' means no limit.
                If nMaxReg > 0 Then
                    sqlSB.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sqlSB, sqlCmd, bWhere)

                sqlCmd.CommandText = sqlSB.ToString
                sqlCmd.Connection = SQLConn

                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command is enlisted in that transaction, so the caller's
                ' Trans must be attached.
                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                DR = sqlCmd.ExecuteReader()

                ' Each row gets a fresh object, so the returned array holds no instance the caller
                ' already had.
                Do While DR.Read()
                    obj = New BOFuncaoProfissional
                    CarregaDR(DR, obj)
                    colLista.Add(obj)
                Loop
                DR.Close()

                DR = Nothing
            End Using
        Catch ex As Exception
            ' The error is stored rather than rethrown so that an owned connection is released
            ' first. DR is still Nothing here when ExecuteReader itself failed.
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If

		If Not TException Is Nothing Then
            Throw TException
        End If

        ' ArrayList.ToArray with a Type builds an array of that element type, which is what lets
        ' the DirectCast to BOFuncaoProfissional() succeed.
        Return DirectCast(colLista.ToArray(GetType(BOFuncaoProfissional)), BOFuncaoProfissional())

    End Function

    ''' <summary>
    ''' Loads the row whose COD_FP equals CodFp into the caller's obj and returns True, or returns
    ''' False and leaves obj untouched. obj must already exist, because its CurrentDB picks the
    ''' database when no transaction is given. Only the first row read is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFuncaoProfissional, ByVal CodFp As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False
        If Trans Is Nothing Then
            Try
                SQLConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            SQLConn = Trans.Connection
        End If
        Try

            sqlSB = New System.Text.StringBuilder
            sqlSB.Append(SqlSelect)
            ' SqlSelect ends with its FROM clause and the alias P, so the key condition is
            ' appended straight after it.
            sqlSB.Append("WHERE  COD_FP = @COD_FP ")

            Using sqlCmd As New SqlClient.SqlCommand(sqlSB.ToString, SQLConn)
                sqlCmd.Parameters.AddWithValue("@COD_FP", CodFp)
                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If
                DR = sqlCmd.ExecuteReader()
                If DR.Read() Then
                    bFound = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
        End Try

        ' The owned connection is released before the stored error is thrown, so a failed load
        ' does not keep it.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(SQLConn)
        If Not TException Is Nothing Then Throw TException
        Return bFound

    End Function

    ''' <summary>
    ''' Follows the same flow as Carrega but matches NOME exactly, with = rather than LIKE; NOME is
    ''' one of the two columns the duplicate-key message in Salva says cannot repeat. With no As
    ''' clause the function returns Object, which here holds the Boolean found flag.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOFuncaoProfissional, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False
        If Trans Is Nothing Then
            Try
                SQLConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            SQLConn = Trans.Connection
        End If
        Try
            Using sqlCmd As New SqlClient.SqlCommand
                sqlSB = New Text.StringBuilder
                sqlSB.Append(SqlSelect)
                sqlSB.Append("WHERE  NOME = @NOME ")
                sqlCmd.Parameters.AddWithValue("@NOME", Nome)
                sqlCmd.CommandText = sqlSB.ToString
                sqlCmd.Connection = SQLConn

                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                DR = sqlCmd.ExecuteReader()
                If DR.Read() Then
                    bFound = True
                    CarregaDR(DR, obj)
                End If

                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If

        If Not TException Is Nothing Then
            Throw TException
        End If

        Return bFound

    End Function

    ''' <summary>
    ''' Counterpart of CarregaAK1 keyed on an exact NOME_CURTO match; it returns an Object holding
    ''' True when a row was copied into obj.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOFuncaoProfissional, ByVal NomeCurto As String, Optional ByVal Trans As Object = Nothing)
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False
        If Trans Is Nothing Then
            Try
                SQLConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            SQLConn = Trans.Connection
        End If
        Try
            Using sqlCmd As New SqlClient.SqlCommand
                sqlSB = New Text.StringBuilder
                sqlSB.Append(SqlSelect)
                sqlSB.Append("WHERE  NOME_CURTO = @NOME_CURTO ")
                sqlCmd.Parameters.AddWithValue("@NOME_CURTO", NomeCurto)
                sqlCmd.CommandText = sqlSB.ToString
                sqlCmd.Connection = SQLConn

                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                DR = sqlCmd.ExecuteReader()
                If DR.Read() Then
                    bFound = True
                    CarregaDR(DR, obj)
                End If

                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If

        If Not TException Is Nothing Then
            Throw TException
        End If

        Return bFound

    End Function

#End Region

#Region "Carga de listas"

    ''' <summary>
    ''' Refills oList.Items with one ListItem per row, taking the text from NOME and the value from
    ''' COD_FP, sorted by NOME, and skipping every code already present as a value in
    ''' oExceptionList. Both lists are late-bound, so any object exposing an Items collection of
    ''' ListItem works. Unlike CarregaArray, the database is chosen by UseDB.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                SQLConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            SQLConn = Trans.Connection
        End If

        Try
            Using sqlCmd As New SqlClient.SqlCommand
                sqlSB = New Text.StringBuilder
                ' The SELECT is written here instead of coming from SqlSelect, so only the two
                ' list columns are read. When nMaxReg is positive, TOP is placed right after
                ' SELECT.
                sqlSB.Append("SELECT	")
                If nMaxReg > 0 Then
                    sqlSB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sqlSB.Append("COD_FP, NOME ")
                sqlSB.Append("FROM	FUNCOES_PROFISSIONAIS AS P ")
                ' MontaFiltros reports through bWhere whether it has already opened a WHERE, so
                ' the exclusion below joins with AND instead of starting a second WHERE.
                MontaFiltros(Filtro, sqlSB, sqlCmd, bWhere)
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sqlSB.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlSB.Append(" AND ")
                    End If
                    ' Each excluded code gets its own numbered parameter rather than being written
                    ' into the text; three items give COD_FP NOT IN ( @Exc0,@Exc1,@Exc2 ). None of
                    ' the parameter names MontaFiltros uses starts with @Exc, so the two sets
                    ' cannot collide.
                    sqlSB.Append(" COD_FP NOT IN ( ")
                    Dim sb As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    For Each li As ListItem In oExceptionList.Items
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append("@Exc" & nExc.ToString)
                        sqlCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sqlSB.Append(sb.ToString)
                    sqlSB.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the second selected column, NOME, which is also the text the
                ' ListItem shows.
                sqlSB.Append("ORDER BY 2 ")
                sqlCmd.CommandText = sqlSB.ToString
                sqlCmd.Connection = SQLConn

                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                DR = sqlCmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a failure before this point
                ' leaves the old items in place, while a failure during reading leaves only the
                ' rows read so far.
                oList.Items.Clear()
                Do While DR.Read()
                    ' DR(1).ToString() turns a NULL NOME into an empty string, and DR(0) is
                    ' converted to String to serve as the item value.
                    oList.Items.Add(New ListItem(DR(1).ToString(), CType(DR(0), String)))
                Loop
                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabFUNCOES_PROFISSIONAISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If

        If Not TException Is Nothing Then
            Throw TException
        End If

    End Sub

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao, except that it shows and sorts by NOME_CURTO; ORDER BY 2 now
    ''' refers to that column.
    ''' </summary>
    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroFuncaoProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                SQLConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            SQLConn = Trans.Connection
        End If

        Try
            Using sqlCmd As New SqlClient.SqlCommand
                sqlSB = New Text.StringBuilder
                sqlSB.Append("SELECT	")
                If nMaxReg > 0 Then
                    sqlSB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sqlSB.Append("COD_FP, NOME_CURTO ")
                sqlSB.Append("FROM	FUNCOES_PROFISSIONAIS AS P ")
                MontaFiltros(Filtro, sqlSB, sqlCmd, bWhere)
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sqlSB.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlSB.Append(" AND ")
                    End If
                    sqlSB.Append(" COD_FP NOT IN ( ")
                    Dim sb As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    For Each li As ListItem In oExceptionList.Items
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append("@Exc" & nExc.ToString)
                        sqlCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sqlSB.Append(sb.ToString)
                    sqlSB.Append(" ) ")
                End If

                sqlSB.Append("ORDER BY 2 ")
                sqlCmd.CommandText = sqlSB.ToString
                sqlCmd.Connection = SQLConn

                If Not Trans Is Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                DR = sqlCmd.ExecuteReader()

                oList.Items.Clear()
                Do While DR.Read()
                    oList.Items.Add(New ListItem(DR(1).ToString(), CType(DR(0), String)))
                Loop
                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabFUNCOES_PROFISSIONAISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If

        If Not TException Is Nothing Then
            Throw TException
        End If

    End Sub

#End Region

#Region "Montagem do SQL"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFuncaoProfissional, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            ' This condition writes WHERE without checking bWhere, so it must stay first, and
            ' every caller passes bWhere as False. The subquery keeps only codes that appear on at
            ' least one PESSOAS row with GERAR_ESCALAS = 1.
            If Filtro.SomenteParaGeracaoEscalas Then
                sb.Append(" WHERE P.COD_FP in (SELECT COD_FP FROM PESSOAS WHERE GERAR_ESCALAS = 1) ")
                bWhere = True
            End If
            ' Nullable filter fields are skipped when Nothing. The exact field, the field ending
            ' in I (which adds >=) and the field ending in F (which adds <=) are independent, so
            ' setting both of the last two gives an inclusive range.
            If Not Filtro.CodFp Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_FP = @CodFp ")
                oCmd.Parameters.AddWithValue("@CodFp", Filtro.CodFp.Value)
            End If
            If Not Filtro.CodFpI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_FP >= @CodFpI ")
                oCmd.Parameters.AddWithValue("@CodFpI", Filtro.CodFpI.Value)
            End If
            If Not Filtro.CodFpF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	COD_FP <= @CodFpF ")
                oCmd.Parameters.AddWithValue("@CodFpF", Filtro.CodFpF.Value)
            End If
            If Not Filtro.Integrante Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	INTEGRANTE = @Integrante ")
                oCmd.Parameters.AddWithValue("@Integrante", Filtro.Integrante.Value)
            End If
            If Not Filtro.MaxDomingos Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_DOMINGOS = @MaxDomingos ")
                oCmd.Parameters.AddWithValue("@MaxDomingos", Filtro.MaxDomingos.Value)
            End If
            If Not Filtro.MaxDomingosI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_DOMINGOS >= @MaxDomingosI ")
                oCmd.Parameters.AddWithValue("@MaxDomingosI", Filtro.MaxDomingosI.Value)
            End If
            If Not Filtro.MaxDomingosF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_DOMINGOS <= @MaxDomingosF ")
                oCmd.Parameters.AddWithValue("@MaxDomingosF", Filtro.MaxDomingosF.Value)
            End If
            If Not Filtro.MaxSabados Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_SABADOS = @MaxSabados ")
                oCmd.Parameters.AddWithValue("@MaxSabados", Filtro.MaxSabados.Value)
            End If
            If Not Filtro.MaxSabadosI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_SABADOS >= @MaxSabadosI ")
                oCmd.Parameters.AddWithValue("@MaxSabadosI", Filtro.MaxSabadosI.Value)
            End If
            If Not Filtro.MaxSabadosF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MAX_SABADOS <= @MaxSabadosF ")
                oCmd.Parameters.AddWithValue("@MaxSabadosF", Filtro.MaxSabadosF.Value)
            End If
            ' In Visual Basic, a String comparison with <> treats Nothing like String.Empty, so an
            ' unset Nome adds no condition. Because LIKE is used, the caller supplies any % or _
            ' wildcards; without them the match is exact.
            If Filtro.Nome <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            If Filtro.NomeCurto <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	NOME_CURTO LIKE @NomeCurto ")
                oCmd.Parameters.AddWithValue("@NomeCurto", Filtro.NomeCurto)
            End If
            If Not Filtro.NroHorasMensais Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	NRO_HORAS_MENSAIS = @NroHorasMensais ")
                oCmd.Parameters.AddWithValue("@NroHorasMensais", Filtro.NroHorasMensais.Value)
            End If
            If Not Filtro.NroHorasMensaisI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	NRO_HORAS_MENSAIS >= @NroHorasMensaisI ")
                oCmd.Parameters.AddWithValue("@NroHorasMensaisI", Filtro.NroHorasMensaisI.Value)
            End If
            If Not Filtro.NroHorasMensaisF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	NRO_HORAS_MENSAIS <= @NroHorasMensaisF ")
                oCmd.Parameters.AddWithValue("@NroHorasMensaisF", Filtro.NroHorasMensaisF.Value)
            End If
            If Not Filtro.Obrigatorio Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	OBRIGATORIO = @Obrigatorio ")
                oCmd.Parameters.AddWithValue("@Obrigatorio", Filtro.Obrigatorio.Value)
            End If
            If Not Filtro.PodeTrabalharMais Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PODE_TRABALHAR_MAIS = @PodeTrabalharMais ")
                oCmd.Parameters.AddWithValue("@PodeTrabalharMais", Filtro.PodeTrabalharMais.Value)
            End If
            If Not Filtro.TempoDescansoHoras Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	TEMPO_DESCANSO_HORAS = @TempoDescansoHoras ")
                oCmd.Parameters.AddWithValue("@TempoDescansoHoras", Filtro.TempoDescansoHoras.Value)
            End If
            If Not Filtro.TempoDescansoHorasI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	TEMPO_DESCANSO_HORAS >= @TempoDescansoHorasI ")
                oCmd.Parameters.AddWithValue("@TempoDescansoHorasI", Filtro.TempoDescansoHorasI.Value)
            End If
            If Not Filtro.TempoDescansoHorasF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	TEMPO_DESCANSO_HORAS <= @TempoDescansoHorasF ")
                oCmd.Parameters.AddWithValue("@TempoDescansoHorasF", Filtro.TempoDescansoHorasF.Value)
            End If
            ' The bound is formatted into the SQL text, and the condition keeps rows whose TSTAMP,
            ' cast to INT as SqlSelect does, is greater than the given value.
            If Not Filtro.Timestamp Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared SELECT head used by CarregaArray and the key loaders. Its column names are
    ''' exactly the ones CarregaDR reads by name, so a column added here needs a matching block
    ''' there, and CarregaDR cannot read a column missing here.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_FP ")
        sb.Append("	,INTEGRANTE ")
        sb.Append("	,NOME ")
        sb.Append("	,NOME_CURTO ")
        sb.Append("	,OBRIGATORIO ")
        ' TSTAMP is returned as INT so it fits the Nullable(Of Int32) in _Tstamp and can be compared
        ' with the row's stamp cast to INT in Salva.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' MontaFiltros needs the alias P for its conditions that refer to P.COD_FP and P.TSTAMP.
        sb.Append("FROM	FUNCOES_PROFISSIONAIS P ")
        Return sb.ToString
    End Function

	''' <summary>
	''' Copies the current reader row into obj's fields by column name. NULL becomes Nothing for the
	''' Nullable fields but String.Empty for NOME and NOME_CURTO. Salva writes an empty string back
	''' as NULL, so a NULL name round-trips as NULL and an empty string is never stored.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFuncaoProfissional)
        If Not oDR.Item("COD_FP") Is DBNull.Value Then
            obj._CodFp = CType(oDR.Item("COD_FP"), System.Nullable(Of Int32))
        Else
            obj._CodFp = Nothing
        End If
        If Not oDR.Item("INTEGRANTE") Is DBNull.Value Then
            obj._Integrante = CType(oDR.Item("INTEGRANTE"), System.Nullable(Of Boolean))
        Else
            obj._Integrante = Nothing
        End If
        If Not oDR.Item("NOME") Is DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If Not oDR.Item("NOME_CURTO") Is DBNull.Value Then
            obj._NomeCurto = CType(oDR.Item("NOME_CURTO"), String)
        Else
            obj._NomeCurto = String.Empty
        End If
        If Not oDR.Item("OBRIGATORIO") Is DBNull.Value Then
            obj._Obrigatorio = CType(oDR.Item("OBRIGATORIO"), System.Nullable(Of Boolean))
        Else
            obj._Obrigatorio = Nothing
        End If
        If Not oDR.Item("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), System.Nullable(Of Int32))
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Loads every BOEscalaRegraEntidade for this role's CodFp and removes those that have a Pessoa
    ''' object whose CodPessoa is Nothing. Entries with no Pessoa at all, or with CodPessoa set, are
    ''' kept. Both the load and Remove receive Nothing as their transaction argument.
    ''' </summary>
    Public Shared Sub RemoveRegras(ByRef obj As BOFuncaoProfissional)
        Dim listaRegrasEntidades() As BOEscalaRegraEntidade = BOEscalaRegraEntidade.CarregaArray(New FiltroEscalaRegraEntidade() With {.CodFp = obj.CodFp}, 0, Nothing)
        For i As Integer = 0 To listaRegrasEntidades.Length - 1
            If listaRegrasEntidades(i).Pessoa IsNot Nothing Then
                If listaRegrasEntidades(i).Pessoa.CodPessoa Is Nothing Then
                    listaRegrasEntidades(i).Remove(Nothing)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Calls Salva(Nothing) on each entry of obj.Regras in index order. Nothing is caught here, so
    ''' the first failure ends the loop and propagates to the caller.
    ''' </summary>
    Public Shared Sub SalvaRegras(ByRef obj As BOFuncaoProfissional)
        For i As Integer = 0 To obj.Regras.Count - 1
            obj.Regras(i).Salva(Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Inserts obj when _CodFp has no value and otherwise updates it under an optimistic TSTAMP
    ''' check; it then writes the same values to the history table and reloads _Tstamp, all inside
    ''' one transaction. Without Trans it opens its own connection and transaction and commits or
    ''' rolls them back; with Trans it only uses them and leaves commit and rollback to the caller.
    ''' On any failure, _CodFp and _Tstamp get back their values from entry.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFuncaoProfissional, Optional ByVal Trans As Object = Nothing)

        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim bInsert As Boolean = False
        Dim bTransExt As Boolean = False
        ' These snapshots are restored by the Finally block whenever TException is set, so a
        ' failed insert does not leave the new identity or stamp on obj.
        Dim oldCodFp As System.Nullable(Of Int32) = obj._CodFp
        Dim oldTstamp As System.Nullable(Of Int32) = obj._Tstamp

        If Trans Is Nothing Then
            bTransExt = False
            Try
                SQLConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            bTransExt = True
            SQLConn = Trans.Connection
        End If

        Try
            ' The transaction starts inside Try, so a failure to begin it is wrapped and the owned
            ' connection is still released in Finally.
            If Not bTransExt Then
                Trans = SQLConn.BeginTransaction()
            End If

            'Salvando os dados principais (pai)
            Using sqlCmd As New SqlClient.SqlCommand
                With sqlCmd
                    .Connection = SQLConn
                    .Transaction = Trans

                    ' SET XACT_ABORT ON makes SQL Server roll back the whole transaction on a
                    ' run-time error, which the writes through the linked server to the history
                    ' database depend on.
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sqlSB = New Text.StringBuilder
                    ' A role with no code is new, so it is inserted. bInsert marks the insert path
                    ' for the history step below.
                    If Not obj._CodFp.HasValue Then
                        bInsert = True
                        sqlSB.Append("INSERT INTO FUNCOES_PROFISSIONAIS( ")
                        sqlSB.Append("	 INTEGRANTE ")
                        sqlSB.Append("	,NOME ")
                        sqlSB.Append("	,NOME_CURTO ")
                        sqlSB.Append("	,OBRIGATORIO ")
                        sqlSB.Append(") VALUES ( ")
                        sqlSB.Append("	 @INTEGRANTE ")
                        sqlSB.Append("	,@NOME ")
                        sqlSB.Append("	,@NOME_CURTO ")
                        sqlSB.Append("	,@OBRIGATORIO ")
                        sqlSB.Append(") ")
                    Else
                        sqlSB.Append("UPDATE FUNCOES_PROFISSIONAIS SET ")
                        sqlSB.Append("	 INTEGRANTE = @INTEGRANTE ")
                        sqlSB.Append("	,NOME = @NOME ")
                        sqlSB.Append("	,NOME_CURTO = @NOME_CURTO ")
                        sqlSB.Append("	,OBRIGATORIO = @OBRIGATORIO ")
                        sqlSB.Append("WHERE	COD_FP = @COD_FP ")
                        .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)
                        ' Optimistic concurrency: the UPDATE matches only if the row still has the
                        ' TSTAMP read by CarregaDR. That value was cast to INT when read and the
                        ' row's stamp is cast the same way here, so _Tstamp must come from a load, not be set by hand.
                        sqlSB.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Unset values are bound as explicit Bit or VarChar parameters holding
                    ' DBNull.Value, so NULL is written. An empty _Nome or _NomeCurto also counts
                    ' as unset.
                    If Not obj._Integrante Is Nothing Then
                        .Parameters.AddWithValue("@INTEGRANTE", obj._Integrante.Value)
                    Else
                        .Parameters.Add("@INTEGRANTE", SqlDbType.Bit)
                        .Parameters.Item("@INTEGRANTE").Value = DBNull.Value
                    End If
                    If Not obj._Nome = String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters.Item("@NOME").Value = DBNull.Value
                    End If
                    If Not obj._NomeCurto = String.Empty Then
                        .Parameters.AddWithValue("@NOME_CURTO", obj._NomeCurto)
                    Else
                        .Parameters.Add("@NOME_CURTO", SqlDbType.VarChar)
                        .Parameters.Item("@NOME_CURTO").Value = DBNull.Value
                    End If
                    If Not obj._Obrigatorio Is Nothing Then
                        .Parameters.AddWithValue("@OBRIGATORIO", obj._Obrigatorio.Value)
                    Else
                        .Parameters.Add("@OBRIGATORIO", SqlDbType.Bit)
                        .Parameters.Item("@OBRIGATORIO").Value = DBNull.Value
                    End If

                    .CommandText = sqlSB.ToString
                    If .ExecuteNonQuery() = 0 Then  '0 significa que um UPDATE nao achou o registro
                        'pois foi apagado ou alterado por outrem
                        TException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")))
                        ' Only an owned transaction is rolled back here; an external one is left
                        ' for the caller. Exit Try jumps to Finally, which restores _CodFp and
                        ' _Tstamp and releases an owned connection, and the Throw after End Try
                        ' then raises the stored exception.
                        If Not bTransExt Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                '----- CONTROLE DE HISTORICO -----

                Dim HistTable As String

                'Definindo string com o prefixo da tabela de historico
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server, the history table has a four-part name: server
                    ' SAPH_Historico, database DBControl.UserDW, schema dbo. Otherwise the
                    ' three-part name points at database UserDW on the same server; for a UserDW
                    ' of X it reads X.dbo.FUNCOES_PROFISSIONAIS.
                    HistTable = String.Format("SAPH_Historico.{0}.dbo.FUNCOES_PROFISSIONAIS", DBControl.UserDW)
                Else
                    HistTable = String.Format("{0}.dbo.FUNCOES_PROFISSIONAIS", DBControl.UserDW)
                End If

                'Montando o comando de gravacao finamente criado
                sqlSB = New Text.StringBuilder
                If bInsert Then
                    With sqlCmd
                        .Parameters.Clear()
                        ' SELECT @@IDENTITY, run on the same command and transaction straight
                        ' after the INSERT, returns the last identity value created in this
                        ' session and gives _CodFp the new code. Both the history row and the
                        ' TSTAMP reload below need that code.
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodFp = CType(.ExecuteScalar, Int32)

                        ' The history insert writes COD_FP explicitly, so the history row carries
                        ' the same code as the main row.
                        sqlSB.AppendFormat("INSERT INTO {0}( ", HistTable)
                        sqlSB.Append("	 COD_FP ")
                        sqlSB.Append("	, INTEGRANTE ")
                        sqlSB.Append("	, NOME ")
                        sqlSB.Append("	, NOME_CURTO ")
                        sqlSB.Append("	, OBRIGATORIO ")
                        sqlSB.Append(") VALUES ( ")
                        sqlSB.Append("	@COD_FP ")
                        sqlSB.Append("	,@INTEGRANTE ")
                        sqlSB.Append("	,@NOME ")
                        sqlSB.Append("	,@NOME_CURTO ")
                        sqlSB.Append("	,@OBRIGATORIO ")
                        sqlSB.Append(") ")
                    End With
                Else
                    ' If this history update matches zero rows, the whole save fails as a
                    ' concurrency error, so every updated role needs an existing history row with
                    ' the same COD_FP.
                    sqlSB.Append(String.Format("UPDATE {0} SET ", HistTable))
                    sqlSB.Append("	INTEGRANTE = @INTEGRANTE ")
                    sqlSB.Append("	, NOME = @NOME ")
                    sqlSB.Append("	, NOME_CURTO = @NOME_CURTO ")
                    sqlSB.Append("	, OBRIGATORIO = @OBRIGATORIO ")
                    sqlSB.Append("WHERE	COD_FP = @COD_FP ")
                End If

                With sqlCmd
                    ' Parameters are cleared and rebound because the command is reused. The
                    ' history statements take no @TSTAMP, and @COD_FP is bound from the code that
                    ' is now set on both paths.
                    .Parameters.Clear()
                    If obj._CodFp.HasValue Then
                        .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)
                    End If
                    If Not obj._Integrante Is Nothing Then
                        .Parameters.AddWithValue("@INTEGRANTE", obj._Integrante.Value)
                    Else
                        .Parameters.Add("@INTEGRANTE", SqlDbType.Bit)
                        .Parameters.Item("@INTEGRANTE").Value = DBNull.Value
                    End If
                    If Not obj._Nome = String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters.Item("@NOME").Value = DBNull.Value
                    End If
                    If Not obj._NomeCurto = String.Empty Then
                        .Parameters.AddWithValue("@NOME_CURTO", obj._NomeCurto)
                    Else
                        .Parameters.Add("@NOME_CURTO", SqlDbType.VarChar)
                        .Parameters.Item("@NOME_CURTO").Value = DBNull.Value
                    End If
                    If Not obj._Obrigatorio Is Nothing Then
                        .Parameters.AddWithValue("@OBRIGATORIO", obj._Obrigatorio.Value)
                    Else
                        .Parameters.Add("@OBRIGATORIO", SqlDbType.Bit)
                        .Parameters.Item("@OBRIGATORIO").Value = DBNull.Value
                    End If

                    .CommandText = sqlSB.ToString

                    If .ExecuteNonQuery() = 0 Then  '0 significa que um UPDATE nao achou o registro
                        'pois foi apagado ou alterado por outrem

                        TException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")))
                        If Not bTransExt Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                With sqlCmd
                    .Parameters.Clear()
                    ' The stamp is read back cast to INT, the same form SqlSelect returns, so obj
                    ' holds the value the row has after this write and a later Salva on the same
                    ' object can pass the concurrency check.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FUNCOES_PROFISSIONAIS WHERE COD_FP = @COD_FP"
                    .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)
                    obj._Tstamp = CType(.ExecuteScalar, Int32)
                End With

            End Using

            If Not bTransExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Clearing the shared Cache makes the next Valor2Texto call reload every role, so new
            ' or renamed roles are seen.
            Cache = Nothing
        Catch ex As SqlClient.SqlException

            ' Duplicate-key errors get a message saying that neither NOME nor NOME_CURTO may
            ' repeat; any other SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                TException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular"), String.Format("{0} {1} {2} {3} .", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmFuncoesProfissionaisColNOME"), ML.Valor("WOu"), ML.Valor("frmFuncoesProfissionaisColNOME_CURTO"))), ex)
            Else
                TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End If
            If Not bTransExt AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has completed, for
                ' example after the server has rolled it back, so Rollback is called only on a
                ' live transaction.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside Catch still runs Finally first, which restores obj and releases an
            ' owned connection. The Throw after End Try is reached only through Exit Try.
            Throw TException
        Catch ex As Exception
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            If Not bTransExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw TException
        Finally
            If Not TException Is Nothing Then
                obj._CodFp = oldCodFp
                obj._Tstamp = oldTstamp
            End If
            ' The connection is released only when this call opened it; the connection of an
            ' external transaction stays open for the caller.
            If Not bTransExt Then DBControl.ReleaseDBConnection(SQLConn)
        End Try
        If Not TException Is Nothing Then Throw TException
    End Sub

    ''' <summary>
    ''' Deletes the role's row and then its history row by COD_FP in one transaction, owned or
    ''' external as in Salva. There is no TSTAMP check and no affected-row count check, so removing
    ''' a row that is already gone still succeeds. obj._CodFp must have a value; otherwise .Value
    ''' throws inside Try and the call fails with the generic removal message.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFuncaoProfissional, Optional ByVal Trans As Object = Nothing)
        Dim SQLConn As SqlClient.SqlConnection = Nothing
        Dim sqlSB As Text.StringBuilder
        Dim TException As ApplicationException = Nothing
        Dim bTransExt As Boolean = False
        If Trans Is Nothing Then
            bTransExt = False
            Try
                SQLConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End Try
        Else
            bTransExt = True
            SQLConn = Trans.Connection
        End If

        Try
            If Not bTransExt Then Trans = SQLConn.BeginTransaction()

            Using sqlCmd As New SqlClient.SqlCommand
                With sqlCmd
                    .Connection = SQLConn
                    .Transaction = Trans
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sqlSB = New Text.StringBuilder
                    ' The main row is deleted first, so an error matching SQL_POSSUI_DEPENDENCIAS
                    ' here stops the method before the history row is touched and produces the
                    ' dependency message.
                    sqlSB.Append("DELETE FROM FUNCOES_PROFISSIONAIS ")
                    sqlSB.Append("WHERE	COD_FP = @COD_FP ")
                    .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)

                    .CommandText = sqlSB.ToString
                    .ExecuteNonQuery()

					sqlSB = New Text.StringBuilder
					If DBControl.UtilizarLinkServer Then
						' The history table name follows the same linked-server choice as in
						' Salva, and the numeric code is formatted straight into the statement,
						' with {0} as the code and {1} as the table.
						sqlSB.Append(String.Format("DELETE FROM {1} WHERE COD_FP = {0} ", obj._CodFp.Value, String.Format("SAPH_Historico.{0}.dbo.FUNCOES_PROFISSIONAIS", DBControl.UserDW)))
					Else
						sqlSB.Append(String.Format("DELETE FROM {1} WHERE COD_FP = {0} ", obj._CodFp.Value, String.Format("{0}.dbo.FUNCOES_PROFISSIONAIS", DBControl.UserDW)))
                    End If
					.CommandText = sqlSB.ToString
					.ExecuteNonQuery()

				End With
            End Using
            If Not bTransExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Cleared as in Salva, so the next Valor2Texto reload no longer contains the removed
            ' role.
            Cache = Nothing
        Catch ex As SqlClient.SqlException
            ' Unlike in Salva, these catches only store the error; the connection is released
            ' after End Try and the stored exception is thrown last.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                TException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            Else
                TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            End If
            If Not bTransExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            TException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabFUNCOES_PROFISSIONAISSingular")), ex)
            If Not bTransExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bTransExt Then
            DBControl.ReleaseDBConnection(SQLConn)
        End If
        If Not TException Is Nothing Then
            Throw TException
        End If
    End Sub

	''' <summary>
	''' Filled from Producao on the first Valor2Texto call. Salva and Remove set it back to Nothing,
	''' so the next call reloads it.
	''' </summary>
	Public Shared Cache As Dictionary(Of Int32, BOFuncaoProfissional) = Nothing
	''' <summary>
	''' Returns the NOME for a role code from the shared Cache, filling it on first use with every
	''' role that CarregaArray returns for a new filter object. The dictionary is built completely
	''' before it is assigned, so Cache never holds a partial set, and the recursive call then takes
	''' the Else branch once.
	''' </summary>
	Public Shared Function Valor2Texto(ByVal Cod_FuncaoProfissional As Int32) As String
		If Cache Is Nothing Then
			Dim arr As BOFuncaoProfissional() = CarregaArray(New FiltroFuncaoProfissional, 0, Nothing)
			Dim dic As New Dictionary(Of Int32, BOFuncaoProfissional)
			Dim c As Integer
			Dim obj As BOFuncaoProfissional
			' For an empty array, LBound is 0 and UBound is -1, so the loop does not run and Cache
			' becomes an empty dictionary.
			For c = LBound(arr) To UBound(arr)
				obj = arr(c)
				' Dictionary.Add throws ArgumentException on a repeated key, which leaves Cache as
				' Nothing, so the next call tries the fill again.
				dic.Add(obj.CodFp, obj)
			Next
			Cache = dic
			Return Valor2Texto(Cod_FuncaoProfissional)
		Else
			' Cache.Item throws KeyNotFoundException for a code that was not present when the
			' cache was filled. A NULL name comes back as String.Empty, because CarregaDR maps it
			' that way.
			Return Cache.Item(Cod_FuncaoProfissional).Nome
		End If
	End Function

End Class
