' Reads and writes rows of the AVALIACOES table for BOAvaliacao objects through ADO.NET SqlClient.
' Each public method follows the same pattern. With no transaction object it takes a connection
' from DBControl and gives it back through ReleaseDBConnection at the end; with one, it borrows
' Trans.Connection and attaches Trans to the command. Errors raised while querying are wrapped in
' an ApplicationException whose text comes from ML.Valor and are thrown only after the connection
' is released. The loaders share SqlSelect for the column list, MontaFiltros for optional WHERE
' conditions and CarregaDR to copy a reader row into the object's fields. Salva and Remove open,
' commit and roll back their own transaction when none is passed, and Salva uses the TSTAMP the
' loaders stored in the object to refuse overwriting a row that changed since it was read.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

Public Class DBAvaliacao
    Friend BOAvaliacao As Object
#Region " Acesso ao Banco de Dados "

    '''<summary>
    '''Carrega um(a) BOAvaliacao
    '''</summary>
    Public Shared Function Carrega(ByRef obj As BOAvaliacao, _
          ByVal CodAvaliacao As Integer, _
          Optional ByVal Trans As Object = Nothing) As Boolean
        ' Looks up one row by primary key and copies it into obj. obj must already exist, because
        ' its CurrentDB chooses the database when no transaction is passed. Returns True only when
        ' a row was found. For example, CodAvaliacao 15 with no matching row returns False and
        ' leaves every field of obj as it was.
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            ' A connection failure is thrown at once, since nothing has been acquired yet that
            ' would need releasing.
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            ' Trans is late-bound as Object. Its connection is only borrowed: this method neither
            ' commits nor releases it.
            oConn = Trans.Connection
        End If
        '
        '-- select
        Try
            SQLstring = New StringBuilder
            SQLstring.Append(SqlSelect)
            ' SqlSelect ends right after "FROM AVALIACOES P " with a trailing space, so the WHERE
            ' clause can be appended directly.
            SQLstring.Append("WHERE  COD_AVALIACAO = @COD_AVALIACAO ")
            '
            Using oCmd As New SqlCommand(SQLstring.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_AVALIACAO", CodAvaliacao)
                If Not (Trans Is Nothing) Then
                    ' A command run on a connection with a pending local transaction must carry
                    ' that transaction, or SqlClient refuses to execute it.
                    oCmd.Transaction = Trans
                End If
                '
                dr = oCmd.ExecuteReader()
                ' Only the first row is read. The match is on COD_AVALIACAO equality, so at most
                ' one row is expected.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                '
                dr.Close()
            End Using
            '
        Catch exp As Exception
            ' The error is kept in Ex instead of thrown so the release of an own connection below
            ' still runs. dr is still Nothing here if ExecuteReader itself failed.
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOESSingular")), exp)
        End Try
        '
        '-- fecha conexao
        If Trans Is Nothing Then
            ' Only a connection this method acquired is released; a borrowed transaction
            ' connection stays open for its owner.
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
        Return bRet
    End Function

    ''' <summary>
    ''' Looks up one evaluation by COD_PACIENTE, DATAHORA and TIPO together, the same trio Salva
    ''' names in its duplicate-key message. The function has no As clause, so its Boolean found-flag
    ''' comes back typed as Object. All three arguments need values. Calling .Value on an empty one
    ''' raises inside the Try, and the caller receives the load-error ApplicationException.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOAvaliacao, _
          ByVal CodPaciente As Integer?, _
          ByVal Tipo As Integer?, _
          ByVal Datahora As DateTime?, _
          Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            oConn = Trans.Connection
        End If
        '
        '-- select
        Try
            Using oCmd As New SqlCommand
                '
                SQLstring = New StringBuilder
                SQLstring.Append(SqlSelect)
                ' The conditions and their parameters are matched by name, so the order in which
                ' the three clauses are appended does not affect the result.
                SQLstring.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)
                SQLstring.Append("AND  DATAHORA = @DATAHORA ")
                oCmd.Parameters.AddWithValue("@DATAHORA", Datahora.Value)
                SQLstring.Append("AND  TIPO = @TIPO ")
                oCmd.Parameters.AddWithValue("@TIPO", Tipo.Value)
                '
                oCmd.CommandText = SQLstring.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                '
                dr = oCmd.ExecuteReader()
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                '
                dr.Close()
                ' Clearing dr after Close keeps the catch from handling an already closed reader
                ' if disposing the command throws.
                dr = Nothing
            End Using
        Catch exp As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOESSingular")), exp)
        End Try
        '
        '-- fecha conexao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
        Return bRet
    End Function

    ''' <summary>
    ''' Fills a list control's Items with one entry per evaluation. Each entry's value is
    ''' COD_AVALIACAO, and its text joins COD_PACIENTE, DATAHORA in style 120 and TIPO with ' - '.
    ''' Rows whose code appears in oExceptionList are left out, and nMaxReg above 0 limits the
    ''' count. For example, patient 42 with type 3 gives text like '42 - yyyy-mm-dd hh:mi:ss - 3'.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
              ByVal Filtro As FiltroAvaliacao, _
              ByVal oExceptionList As Object, _
              Optional ByVal nMaxReg As Integer = 0, _
              Optional ByVal Trans As Object = Nothing, _
              Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        '
        '-- testa transação e cria conexao
        If Trans Is Nothing Then
            Try
                ' Uses UseDB because no BOAvaliacao is passed in whose CurrentDB could choose the
                ' database.
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            oConn = Trans.Connection
        End If
        '
        '-- select
        Try
            Using oCmd As New SqlCommand
                '
                SQLstring = New StringBuilder
                ' The column list is built here instead of taken from SqlSelect, so TOP can be
                ' written directly after SELECT.
                SQLstring.Append("SELECT	")
                If nMaxReg > 0 Then
                    SQLstring.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' CAST and CONVERT turn the numbers and the date into text so they can be joined
                ' with +. ISNULL turns a NULL part into an empty string; without it, one NULL
                ' column would make the whole text NULL.
                SQLstring.Append("COD_AVALIACAO, ISNULL(CAST(COD_PACIENTE AS VARCHAR(11)), '') + ' - ' + ISNULL(CONVERT(VARCHAR(19), DATAHORA, 120), '') + ' - ' + ISNULL(CAST(TIPO AS VARCHAR(11)), '') ")
                ' The alias P is required because MontaFiltros writes every condition as P.column.
                SQLstring.Append("FROM	AVALIACOES AS P ")
                ' MontaFiltros reports through bWhere whether it wrote a WHERE. That decides
                ' whether the exclusion below starts with WHERE or AND.
                MontaFiltros(Filtro, SQLstring, oCmd, bWhere)
                '-- monta exceções
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        SQLstring.Append(" WHERE ")
                        bWhere = True
                    Else
                        SQLstring.Append(" AND ")
                    End If
                    ' Each excluded item gets its own numbered parameter. For example, three items
                    ' give "COD_AVALIACAO NOT IN ( @Exc0,@Exc1,@Exc2 )".
                    SQLstring.Append(" COD_AVALIACAO NOT IN ( ")
                    Dim sepExc = New StringBuilder()
                    Dim nExc As Integer = 0
                    ' Every item in oExceptionList.Items is taken as a ListItem, and its Value is
                    ' bound as the code to exclude.
                    For Each itExc As ListItem In oExceptionList.Items
                        If sepExc.Length > 0 Then sepExc.Append(",")
                        sepExc.AppendFormat("@Exc{0}", nExc)
                        ' The name in the SQL text and the bound parameter use the same counter,
                        ' so each @ExcN in the text has a matching value.
                        oCmd.Parameters.AddWithValue(String.Format("@Exc{0}", nExc), itExc.Value)
                        nExc += 1
                    Next
                    SQLstring.Append(sepExc.ToString)
                    SQLstring.Append(" ) ")
                End If
                '
                SQLstring.Append("ORDER BY 2 ")
                '
                oCmd.CommandText = SQLstring.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                '
                dr = oCmd.ExecuteReader()
                ' Items are cleared only after the query has run, so a query that fails to execute
                ' leaves the old items in place. Rows arrive in ORDER BY 2 order, which compares
                ' the composed text as strings, so '10 - ...' sorts before '9 - ...'.
                oList.Items.Clear()
                Do While dr.Read
                    ' Column 1, the composed text, becomes the item's text and column 0, the code,
                    ' becomes its value.
                    oList.Items.Add(New ListItem(Convert.ToString(dr.Item(1)), dr.Item(0)))
                Loop
                '
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabAVALIACOESSingular")), exp)
        End Try
        '
        '-- fecha conexao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
    End Sub

    '''<summary>
    '''Retorna um ARRAY de objetos BOAvaliacao populado com os objetos
    '''retornados a partir do filtro informado.
    '''
    '''Retorna NOTHING caso nenhum objeto tenha sido retornado.
    '''</summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAvaliacao, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing, _
                 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAvaliacao()
        ' Builds one new BOAvaliacao per matching row and sets its CurrentDB to UseDB, so later
        ' loads through that object go to the same database. With no rows, ArrayList.ToArray
        ' returns a zero-length array.
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList
        Dim obj As BOAvaliacao

        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            oConn = Trans.Connection
        End If
        '
        '-- select
        Try
            Using oCmd As New SqlCommand
                '
                SQLstring = New StringBuilder
                SQLstring.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder, so it runs before
                    ' MontaFiltros. Run afterwards, it would also put TOP into the CodChamado
                    ' subquery. With nMaxReg 10 the text starts "SELECT TOP 10 COD_AVALIACAO". A
                    ' value of 0 or below adds no limit.
                    SQLstring.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                '
                MontaFiltros(Filtro, SQLstring, oCmd, bWhere)
                '
                oCmd.CommandText = SQLstring.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                '
                dr = oCmd.ExecuteReader()
                Do While dr.Read
                    obj = New BOAvaliacao
                    obj.CurrentDB = UseDB
                    ' Each row gets a fresh object, so the array never holds two references to the
                    ' same instance.
                    CarregaDR(dr, obj)
                    arr.Add(obj)
                Loop
                '
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabAVALIACOESSingular")), exp)
        End Try
        '
        '-- fecha conexao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
        Return CType(arr.ToArray(GetType(BOAvaliacao)), BOAvaliacao())
    End Function

    '''<summary>
    '''Retorna um DataTable populado com os objetos
    '''retornados a partir do filtro informado.
    '''
    '''Retorna o DataTable vazio, caso nenhum objeto tenha sido retornado.
    '''</summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroAvaliacao, _
                Optional ByVal nMaxReg As Integer = 0, _
                Optional ByVal Trans As Object = Nothing, _
                 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        ' Returns the query result as a DataTable with the SqlSelect columns, TSTAMP already cast
        ' to INT; no BOAvaliacao objects are built. On error, the partly filled table is discarded
        ' and the ApplicationException is thrown instead.
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim tb As New DataTable
        Dim bWhere As Boolean = False
        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            oConn = Trans.Connection
        End If
        '
        '-- select
        Try
            Using oCmd As New SqlCommand
                '
                SQLstring = New StringBuilder
                SQLstring.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Same TOP rewrite as in CarregaArray, and for the same reason it runs before
                    ' the filters are appended.
                    SQLstring.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                '
                MontaFiltros(Filtro, SQLstring, oCmd, bWhere)
                '
                oCmd.CommandText = SQLstring.ToString
                oCmd.Connection = oConn
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                '
                Dim oDA As New SqlDataAdapter(oCmd)
                ' Fill reads every row through the adapter, so there is no reader for the catch to
                ' close.
                oDA.Fill(tb)
                oDA.Dispose()
                '
            End Using
        Catch exp As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOESSingular")), exp)
        End Try
        '
        '-- fecha conexao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
        Return tb
    End Function
#End Region
#Region " SQL & DataReader "
    Protected Shared Sub MontaFiltros(Filtro As FiltroAvaliacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds no text and leaves bWhere as the caller passed it.
        If Filtro Is Nothing Then Exit Sub
        '
        If Filtro.CodAvaliacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO = @CodAvaliacao ")
            oCmd.Parameters.AddWithValue("@CodAvaliacao", Filtro.CodAvaliacao.Value)
        End If
        '
        If Filtro.CodAvaliacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO >= @CodAvaliacaoI ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoI", Filtro.CodAvaliacaoI.Value)
        End If
        '
        If Filtro.CodAvaliacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO <= @CodAvaliacaoF ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoF", Filtro.CodAvaliacaoF.Value)
        End If
        '
        If Filtro.CodEquipe.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE = @CodEquipe ")
            oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
        End If
        '
        If Filtro.CodEquipeI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
            oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
        End If
        '
        If Filtro.CodEquipeF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
            oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
        End If
        '
        If Filtro.CodPaciente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE = @CodPaciente ")
            oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
        End If
        '
        If Filtro.CodPacienteI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
            oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
        End If
        '
        If Filtro.CodPacienteF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
            oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
        End If
        '
        If Filtro.CodUsuario.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO = @CodUsuario ")
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If
        '
        If Filtro.CodUsuarioI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
            oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
        End If
        '
        If Filtro.CodUsuarioF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
            oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
        End If
        '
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
        '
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
        '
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
        '
        If Filtro.Tipo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO = @Tipo ")
            oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
        End If
        '
        If Filtro.TipoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO >= @TipoI ")
            oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
        End If
        '
        If Filtro.TipoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO <= @TipoF ")
            oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
        End If
        '
        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Keeps rows whose TSTAMP, cast to INT as in SqlSelect, is greater than the filter
            ' value. Unlike the other conditions, the value is written into the SQL text rather
            ' than bound as a parameter.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If

        If Filtro.CodChamado.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Keeps evaluations of the patients whose PACIENTES row has the given COD_CHAMADO. The
            ' subquery contains its own SELECT, which is why the callers apply their TOP rewrite
            ' before calling MontaFiltros.
            sb.Append("	P.COD_PACIENTE IN ( SELECT COD_PACIENTE FROM PACIENTES WHERE COD_CHAMADO = @CodChamado ) ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If
    End Sub

    ''' <summary>
    ''' Shared column list for Carrega, CarregaAK1, CarregaArray and CarregaDT. The column names
    ''' must match what CarregaDR reads by name. The text ends after the FROM clause so callers can
    ''' append WHERE or filter conditions.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_AVALIACAO ")
        sb.Append("	,COD_EQUIPE ")
        sb.Append("	,COD_PACIENTE ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,TIPO ")
        ' TSTAMP is cast to INT so that it fits _Tstamp as an Integer. Salva compares that integer
        ' with the row's stamp cast to INT.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	AVALIACOES P ")
        '
        Return sb.ToString
    End Function

    '''<summary>
    '''Carrega objeto a partir de SqlDataReader.
    '''</summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAvaliacao)
        ' Each column is read by name, so the reader must come from SqlSelect's column list. A
        ' DBNull becomes Nothing in the nullable field instead of failing the cast.
        If Not oDR.Item("COD_AVALIACAO") Is DBNull.Value Then
            obj._CodAvaliacao = CType(oDR.Item("COD_AVALIACAO"), Integer?)
        Else
            obj._CodAvaliacao = Nothing
        End If
        If Not oDR.Item("COD_EQUIPE") Is DBNull.Value Then
            obj._CodEquipe = CType(oDR.Item("COD_EQUIPE"), Integer?)
        Else
            obj._CodEquipe = Nothing
        End If
        If Not oDR.Item("COD_PACIENTE") Is DBNull.Value Then
            obj._CodPaciente = CType(oDR.Item("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If
        If Not oDR.Item("COD_USUARIO") Is DBNull.Value Then
            obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If Not oDR.Item("DATAHORA") Is DBNull.Value Then
            obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?)
        Else
            obj._Datahora = Nothing
        End If
        If Not oDR.Item("TIPO") Is DBNull.Value Then
            obj._Tipo = CType(oDR.Item("TIPO"), Integer?)
        Else
            obj._Tipo = Nothing
        End If

        If Not oDR.Item("TSTAMP") Is DBNull.Value Then
            ' TSTAMP arrives already cast to INT by SqlSelect, which is what lets CType produce an
            ' Integer? here.
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    '''<summary>
    '''Salva objeto de acordo com sua chamada SaveAs ou Save
    '''</summary>
    Public Shared Sub Salva(ByRef obj As BOAvaliacao, Optional ByVal Trans As Object = Nothing)
        ' Chooses INSERT or UPDATE from the object's code and SaveAs flag, binds the values
        ' through ParametrosSqlCommand, then refreshes the object's code and stamp. It connects to
        ' eDatabases.Producao whatever obj.CurrentDB holds. With no code it inserts and reads back
        ' the identity. With a code and SaveAs it inserts a row carrying that code. With a code
        ' and no SaveAs it updates, and succeeds only while the stored stamp still equals
        ' obj._Tstamp.
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        ' True when the caller supplied Trans. In that case commit, rollback and connection
        ' release are left to the caller.
        Dim bTransInScope As Boolean
        Dim bInsert As Boolean
        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            bTransInScope = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            bTransInScope = True
            oConn = Trans.Connection
        End If
        '
        '-- dispara transação
        Try
            If Not bTransInScope Then
                ' An own local transaction makes the write and the follow-up identity and stamp
                ' reads succeed or fail together.
                Trans = oConn.BeginTransaction
            End If
            '
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                '
                SQLstring = New StringBuilder
                With oCmd
                    '
                    '-- faz ajustes de um eventual objetos com sequência por coluna só pra poder fazer o insert
                    If Not obj._CodAvaliacao.HasValue Or (obj.SaveAs = True And obj._CodAvaliacao.HasValue) Then
                        ' Reached when there is no code or when SaveAs is set. For example, code 7
                        ' with SaveAs False goes to the UPDATE branch instead.
                        bInsert = True
                        ' The column list leaves out COD_AVALIACAO, so a plain insert lets the
                        ' database assign the code that is read back through @@IDENTITY below.
                        SQLstring.Append("INSERT INTO AVALIACOES( ")
                        SQLstring.Append("	COD_EQUIPE ")
                        SQLstring.Append("	,COD_PACIENTE ")
                        SQLstring.Append("	,COD_USUARIO ")
                        SQLstring.Append("	,DATAHORA ")
                        SQLstring.Append("	,TIPO ")
                        SQLstring.Append(") VALUES ( ")
                        SQLstring.Append("	@COD_EQUIPE ")
                        SQLstring.Append("	,@COD_PACIENTE ")
                        SQLstring.Append("	,@COD_USUARIO ")
                        SQLstring.Append("	,@DATAHORA ")
                        SQLstring.Append("	,@TIPO ")
                        SQLstring.Append(") ")


                        If obj.SaveAs AndAlso obj._CodAvaliacao.HasValue Then
                            ' With SaveAs and a code the code is already known, so the identity
                            ' lookup below is skipped. With no code SaveAs stays a plain insert.
                            bInsert = False

                            ' The search for ",COD_PACIENTE" hits only the column list, because in
                            ' the VALUES list the comma is followed by '@'; the second Replace
                            ' handles the values. Both lists then hold COD_AVALIACAO between
                            ' COD_EQUIPE and COD_PACIENTE, so columns and values stay aligned.
                            ' ParametrosSqlCommand binds @COD_AVALIACAO because the code has a
                            ' value.
                            SQLstring.Replace(",COD_PACIENTE", ",COD_AVALIACAO ,COD_PACIENTE ")
                            SQLstring.Replace(",@COD_PACIENTE", ",@COD_AVALIACAO ,@COD_PACIENTE ")

                        End If

                    Else
                        SQLstring.Append("UPDATE AVALIACOES SET ")
                        SQLstring.Append("	COD_EQUIPE = @COD_EQUIPE ")
                        SQLstring.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                        SQLstring.Append("	,COD_USUARIO = @COD_USUARIO ")
                        SQLstring.Append("	,DATAHORA = @DATAHORA ")
                        SQLstring.Append("	,TIPO = @TIPO ")
                        SQLstring.Append("WHERE	COD_AVALIACAO = @COD_AVALIACAO ")
                        ' If another save changed the row since obj was loaded, its stamp differs
                        ' and no row matches; a deleted row also matches nothing. Either way the
                        ' zero-count branch below reports that the data changed.
                        SQLstring.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' The stamp parameter belongs only to the UPDATE; the INSERT text never
                        ' references it.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Values are bound after the branch, so INSERT and UPDATE share the same
                    ' parameter names.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = SQLstring.ToString
                    ' A zero count becomes the data-changed error. An own transaction is rolled
                    ' back here, and Exit Try passes through Finally, which releases the
                    ' connection; Ex is then thrown after the Try. A caller's transaction is not
                    ' rolled back here.
                    If .ExecuteNonQuery = 0 Then
                        Ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAVALIACOESSingular")))
                        If Not bTransInScope Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    '
                    '-- recupera identity de objetos com sequência por coluna
                    If bInsert Then
                        ' The write's parameters are cleared before the command text changes.
                        ' @@IDENTITY is read on the same connection and transaction right after
                        ' the insert, and CType converts the returned number to Integer.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodAvaliacao = CType(oCmd.ExecuteScalar, Integer)
                    End If
                    ' The stored TSTAMP is read back in its INT form, so the next update of this
                    ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                    If Not obj.SaveAs Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AVALIACOES WHERE COD_AVALIACAO = @COD_AVALIACAO"
                        oCmd.Parameters.AddWithValue("@COD_AVALIACAO", obj._CodAvaliacao.Value)
                        ' Reads the stamp using the code just assigned or already held, so it
                        ' serves both fresh inserts and updates.
                        obj._Tstamp = CInt(oCmd.ExecuteScalar())
                    End If
                    '
                End With
            End Using
            '
            If Not bTransInScope Then
                ' Only a transaction this method began is committed; a caller's transaction
                ' remains open for the caller to finish.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            '
        Catch exSql As SqlClient.SqlException
            ' Duplicate-key errors get a message that names COD_PACIENTE, DATAHORA and TIPO as the
            ' combination that may not repeat. Any other SQL error gets the generic write message.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabAVALIACOESSingular"), String.Format("{0} {1},{2},{3}.", _
                    ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                    ML.Valor("frmAvaliacoesColCOD_PACIENTE"), _
                    ML.Valor("frmAvaliacoesColDATAHORA"), _
                    ML.Valor("frmAvaliacoesColTIPO"))),
                    exSql)
            Else
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOESSingular")), exSql)
            End If
            '
            If Not bTransInScope AndAlso Trans IsNot Nothing Then
                ' Rollback runs only while the transaction still reports a connection, so an
                ' already ended transaction does not raise a second error that would replace Ex.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally first, so the code and stamp reset and the
            ' connection release happen before the caller sees the error.
            Throw Ex
            '
        Catch exp As Exception
            ' Non-SQL failures get the generic write message and the same rollback of an own
            ' transaction.
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOESSingular")), exp)
            If Not bTransInScope AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Ex
            '
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso Ex IsNot Nothing Then obj._CodAvaliacao = Nothing : obj._Tstamp = Nothing
            '-- fecha conexao
            If Not bTransInScope Then
                ' The release sits in Finally, so every exit path gives back a connection this
                ' method acquired, including the catches' Throw statements and Exit Try. The reset
                ' just above skips a SaveAs with a code, because that path cleared bInsert and
                ' keeps its code.
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
    End Sub

    '''<summary>
    '''Remove objeto da tabela
    '''</summary>
    Public Shared Sub Remove(ByRef obj As BOAvaliacao, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row with obj's code, inside its own transaction on eDatabases.Producao when
        ' none is given. There is no stamp check and the affected count is ignored, so removing a
        ' code with no row ends without error. obj must have a code: an empty one raises inside
        ' the Try and is reported as a removal error. obj's fields are left as they were.
        Dim oConn As SqlConnection = Nothing
        Dim SQLstring As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim bTransInScope As Boolean
        '
        '-- testa transação e cria conexão
        If Trans Is Nothing Then
            bTransInScope = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOESSingular")), exp)
            End Try
        Else
            bTransInScope = True
            oConn = Trans.Connection
        End If
        '
        '-- dispara transação
        Try
            If Not bTransInScope Then
                Trans = oConn.BeginTransaction
            End If
            '
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    '
                    SQLstring = New StringBuilder
                    SQLstring.Append("DELETE FROM AVALIACOES ")
                    SQLstring.Append("WHERE	COD_AVALIACAO = @COD_AVALIACAO ")
                    .Parameters.AddWithValue("@COD_AVALIACAO", obj._CodAvaliacao.Value)
                    '
                    .CommandText = SQLstring.ToString
                    .ExecuteNonQuery()
                    '
                End With
            End Using
            '
            If Not bTransInScope Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            '
        Catch exSql As SqlClient.SqlException
            ' A dependency error gets its own message. Unlike Salva, these catches only record Ex,
            ' which is thrown after the connection release below.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabAVALIACOESSingular")), exSql)
            Else

                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOESSingular")), exSql)
            End If
            If Not bTransInScope AndAlso Trans IsNot Nothing Then
                ' Same guard as in Salva: rollback runs only while the transaction still reports a
                ' connection.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exp As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOESSingular")), exp)
            If Not bTransInScope AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        '
        '-- fecha conexao
        If Not bTransInScope Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        '
        '-- se existe erro, dispara uma Exception
        If Not (Ex Is Nothing) Then Throw Ex
        '
    End Sub

    '''<summary>
    '''Cria parâmetros no SqlCommand
    '''</summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOAvaliacao)
        '
        With oCmd
            ' @COD_AVALIACAO is added only when the object has a code. The plain INSERT never
            ' references it, while the UPDATE and the SaveAs insert both need it and both run only
            ' with a code.
            If obj._CodAvaliacao.HasValue Then
                .Parameters.AddWithValue("@COD_AVALIACAO", obj._CodAvaliacao.Value)
            End If
            If obj._CodEquipe.HasValue Then
                .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
            Else
                ' An empty field is sent as DBNull with an explicit SqlDbType, so the column is
                ' written as NULL and the parameter still has a type.
                .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                .Parameters.Item("@COD_EQUIPE").Value = DBNull.Value
            End If
            If obj._CodPaciente.HasValue Then
                .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
            Else
                .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                .Parameters.Item("@COD_PACIENTE").Value = DBNull.Value
            End If
            If obj._CodUsuario.HasValue Then
                .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
            Else
                .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                .Parameters.Item("@COD_USUARIO").Value = DBNull.Value
            End If
            If obj._Datahora.HasValue Then
                .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
            Else
                ' The date column is typed DateTime, matching how CarregaDR reads DATAHORA back as
                ' DateTime?.
                .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                .Parameters.Item("@DATAHORA").Value = DBNull.Value
            End If
            If obj._Tipo.HasValue Then
                .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
            Else
                .Parameters.Add("@TIPO", SqlDbType.Int)
                .Parameters.Item("@TIPO").Value = DBNull.Value
            End If

        End With
    End Sub
#End Region
End Class
