' Reads and writes rows of AVALIACOES_ITENS for BOAvaliacaoItem objects: a single item by key or
' by the (COD_AVALIACAO, COD_QUESTAO) pair, filtered lists, arrays and DataTables, plus insert,
' update and delete. Every public method either borrows the connection of a caller's transaction
' or takes its own from GetDBConnection. It runs parameterized SQL and stores any failure as an
' ApplicationException, which is thrown only after its own connection has been passed to
' ReleaseDBConnection. SqlSelect supplies the shared column list under the alias P, MontaFiltros
' appends the filter clauses that refer to that alias, and CarregaDR copies one reader row into
' the object's underscore fields. Salva pairs writes with a TSTAMP concurrency check and then
' reads the new key and stamp back, while ParametrosSqlCommand binds field values and turns empty
' values into NULL.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Holds no state that the shown methods use: every method is Shared and receives the business
''' object or a filter as an argument.
''' </summary>
Public Class DBAvaliacaoItem

    ''' <summary>
    ''' Instance field declared as Object; none of the Shared methods below read or assign it.
    ''' </summary>
    Friend BOAvaliacaoItem As Object 'Ponteiro para o Objeto Pai (BO)

    ' ****************************************************************
    ' Rotinas para carregamento, gravacao e remocao do root-object
    ' ****************************************************************

    ''' <summary>
    ''' Carrega um item de AVALIACOES_ITENS
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function Carrega(ByRef obj As [BOAvaliacaoItem], CodAvaliacaoItem As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Fills obj in place from the row whose COD_AVALIACAO_ITEM matches. It returns True only
        ' when a row was found; when none is found, obj is left unchanged and the result is False.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' With no Trans the connection comes from obj.CurrentDB and belongs to this call. With a
        ' Trans the connection belongs to the caller and is never released here.
        If Trans Is Nothing Then
            Try
                ' A failure to connect is thrown at once. No connection was obtained, so there is
                ' nothing to release.
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved late-bound at run time.
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect())
            ' SqlSelect ends with "FROM AVALIACOES_ITENS P " including the trailing space, which
            ' lets the WHERE clause be appended directly.
            sb.Append("WHERE  COD_AVALIACAO_ITEM = @COD_AVALIACAO_ITEM ")
            Using oCmd As New SqlCommand(sb.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_AVALIACAO_ITEM", CodAvaliacaoItem)

                ' SqlClient refuses to run a command on a connection that has a pending local
                ' transaction unless the command carries that transaction, so this assignment is
                ' required whenever Trans is given.
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader()
                ' Only the first row is read; any further rows are ignored.
                If (oDR.Read()) Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown so that the connection release below still
            ' runs. The caller then receives the wrapped exception with the original as its inner
            ' exception.
            FechaDataReader(oDR)
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
        End Try

        ' Only a connection this call opened itself is released; a borrowed transaction connection
        ' stays open for the caller.
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then
            Throw ae
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Carrega um item de AVALIACOES_ITENS
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CarregaAK1(ByRef obj As [BOAvaliacaoItem], CodAvaliacao As Nullable(Of Integer), CodQuestao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        ' Same flow as Carrega, but it matches the COD_AVALIACAO and COD_QUESTAO pair. The
        ' function declares no return type, so callers receive the Boolean boxed as Object.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_AVALIACAO = @COD_AVALIACAO ")
                ' Both arguments must have values. Calling .Value on an empty Nullable throws
                ' inside the Try, so the caller sees it as a load error and not as a null-argument
                ' error.
                oCmd.Parameters.AddWithValue("@COD_AVALIACAO", CodAvaliacao.Value)
                sb.Append("AND  COD_QUESTAO = @COD_QUESTAO ")
                oCmd.Parameters.AddWithValue("@COD_QUESTAO", CodQuestao.Value)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                If (oDR.Read()) Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the reference means the Catch only tries to close a reader that is
                ' still open.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then
            Throw ae
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Carrega uma lista de itens de AVALIACOES_ITENS
    ''' de acordo com um filtro, excessao e
    ''' uo limite de registros selecionados
    ''' </summary>
    ''' <param name="oList">Lista (ComboBox) que recebera os valores selecionados</param>
    ''' <param name="Filtro">Objeto Filtro que contem os valores escolhidos que determinam os registros a serem retornados</param>
    ''' <param name="oExceptionList">Objeto da lista que contem os valorse que nao serao carregados</param>
    ''' <param name="nMaxReg">Numero maximo de linhas a serem recuperadas. Ex: 100 carrega os 100 primeiros registros. Informar zero para carregar todas as linhas.</param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroAvaliacaoItem, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Fills oList, which is late-bound and must expose Items with Clear and Add of ListItem.
        ' Each entry shows "COD_AVALIACAO - COD_QUESTAO" as text and carries COD_AVALIACAO_ITEM as
        ' its value. Entries in oExceptionList are left out and nMaxReg caps the number of rows.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' For example, nMaxReg = 100 gives "SELECT TOP 100 COD_AVALIACAO_ITEM, ...". Zero
                ' or a negative value adds no cap.
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                ' VARCHAR(11) holds any INT including its sign, so an evaluation 12 with question
                ' 3 shows as "12 - 3".
                sb.Append("COD_AVALIACAO_ITEM, CAST(COD_AVALIACAO AS VARCHAR(11)) + ' - ' + CAST(COD_QUESTAO AS VARCHAR(11)) ")
                ' The table is aliased P because the clauses added by MontaFiltros qualify their
                ' columns with P.
                sb.Append("FROM	AVALIACOES_ITENS AS P ")
                ' bWhere comes back set when MontaFiltros wrote a WHERE, so the exclusion clause
                ' below knows whether to start with WHERE or with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_AVALIACAO_ITEM NOT IN ( ")
                    Dim usql As New StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded item gets its own numbered parameter. With three items the
                    ' clause reads "COD_AVALIACAO_ITEM NOT IN ( @EXC0,@EXC1,@EXC2 )". Values are
                    ' bound as parameters and never concatenated into the SQL text.
                    For Each item As ListItem In oExceptionList.Items
                        If (usql.Length > 0) Then usql.Append(",")
                        usql.Append("@EXC" & nExc.ToString())
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), item.Value)
                        nExc += 1
                    Next
                    sb.Append(usql.ToString())
                    sb.Append(" ) ")
                End If
                ' Sorts by the pair shown in the display text.
                sb.Append("ORDER BY COD_AVALIACAO, COD_QUESTAO ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after the query has executed, so if the query fails the
                ' list keeps its previous entries.
                oList.Items.Clear()
                Do While oDR.Read()
                    ' Column 1 is the display text and column 0 is the key, matching the order of
                    ' the SELECT above.
                    oList.Items.Add(New ListItem(oDR(1).ToString(), CStr(oDR(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabAVALIACOES_ITENSPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then
            Throw ae
        End If
    End Sub
    ''' <summary>
    ''' Carrega um ou mais itens de AVALIACOES_ITENS
    ''' de acordo com filtro.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CarregaArray(Filtro As FiltroAvaliacaoItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As [BOAvaliacaoItem]()
        ' Returns one new BOAvaliacaoItem for each row that matches Filtro. No match gives an
        ' empty array, never Nothing.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alRetorno As New ArrayList
        Dim obj As [BOAvaliacaoItem]

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Replace changes every "SELECT" in the text built so far. It must run before
                ' MontaFiltros: the patient or type filter appends a subquery that begins with
                ' SELECT, and that subquery would otherwise also receive the TOP clause.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                Do While oDR.Read()
                    ' Each object is tagged with the database it came from, so that a later
                    ' Carrega on it reads from the same database.
                    obj = New [BOAvaliacaoItem]()
                    obj.CurrentDB = UseDB
                    CarregaDR(oDR, obj)
                    alRetorno.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then
            Throw ae
        End If

        ' The untyped ArrayList is converted into a strongly typed array of the business objects.
        Return CType(alRetorno.ToArray(GetType([BOAvaliacaoItem])), [BOAvaliacaoItem]())
    End Function
    ''' <summary>
    ''' Retorne um ou mais itens de AVALIACOES_ITENS
    ''' no formato de um DataTable
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CarregaDT(Filtro As FiltroAvaliacaoItem, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        ' Same query as CarregaArray, but the rows go into a DataTable whose columns carry the
        ' SqlSelect names, with TSTAMP already cast to INT.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing
        Dim dtTabela As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' This step comes before MontaFiltros for the same reason as in CarregaArray.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                ' Fill uses the command's connection and transaction as set above. When the
                ' connection is already open, the adapter leaves it open.
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(dtTabela)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            ' No reader is used here, so nothing has to be closed before the error is wrapped.
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then
            Throw ae
        End If

        Return dtTabela
    End Function

    ' ********************************************************************************************
    ' ********************************************************************************************

    ''' <summary>
    ''' Monta comandos WHERE de acordo com um 
    ''' objeto de filtro que for passado
    ''' </summary>
    ''' <param name="Filtro">Objeto selecionado contendo o(s) valor(es) para determinar registros</param>
    ''' <param name="sb">StringBuilder para conter os comandos WHERE</param>
    ''' <param name="oCmd">Objeto SqlCommand do ADO</param>
    ''' <param name="bWhere">Boolean indicando se o argumento WHERE ja foi utilizado</param>
    ''' <remarks></remarks>
    Protected Shared Sub MontaFiltros(Filtro As [FiltroAvaliacaoItem], ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' A Nothing filter adds no condition. Otherwise every property that is set adds one
        ' condition joined with AND. bWhere is passed ByRef so the caller knows afterwards whether
        ' a WHERE already exists.
        If Filtro Is Nothing Then Exit Sub
        If (Filtro.CodAvaliacao IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Columns are qualified with P, so any query that uses this routine must alias
            ' AVALIACOES_ITENS as P.
            sb.Append("	P.COD_AVALIACAO = @CodAvaliacao ")
            oCmd.Parameters.AddWithValue("@CodAvaliacao", [Filtro].CodAvaliacao.Value)
        End If

        If (Filtro.CodAvaliacaoI IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO >= @CodAvaliacaoI ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoI", [Filtro].CodAvaliacaoI.Value)
        End If

        If (Filtro.CodAvaliacaoF IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO <= @CodAvaliacaoF ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoF", [Filtro].CodAvaliacaoF.Value)
        End If

        If (Filtro.CodAvaliacaoItem IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO_ITEM = @CodAvaliacaoItem ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoItem", [Filtro].CodAvaliacaoItem.Value)
        End If

        If (Filtro.CodAvaliacaoItemI IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO_ITEM >= @CodAvaliacaoItemI ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoItemI", [Filtro].CodAvaliacaoItemI.Value)
        End If

        If (Filtro.CodAvaliacaoItemF IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO_ITEM <= @CodAvaliacaoItemF ")
            oCmd.Parameters.AddWithValue("@CodAvaliacaoItemF", [Filtro].CodAvaliacaoItemF.Value)
        End If

        If (Filtro.CodQuestao IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_QUESTAO = @CodQuestao ")
            oCmd.Parameters.AddWithValue("@CodQuestao", [Filtro].CodQuestao.Value)
        End If

        If (Filtro.CodQuestaoI IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_QUESTAO >= @CodQuestaoI ")
            oCmd.Parameters.AddWithValue("@CodQuestaoI", [Filtro].CodQuestaoI.Value)
        End If

        If (Filtro.CodQuestaoF IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_QUESTAO <= @CodQuestaoF ")
            oCmd.Parameters.AddWithValue("@CodQuestaoF", [Filtro].CodQuestaoF.Value)
        End If

        If (Filtro.ValorDecimal IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_DECIMAL = @ValorDecimal ")
            oCmd.Parameters.AddWithValue("@ValorDecimal", [Filtro].ValorDecimal.Value)
        End If

        If (Filtro.ValorDecimalI IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_DECIMAL >= @ValorDecimalI ")
            oCmd.Parameters.AddWithValue("@ValorDecimalI", [Filtro].ValorDecimalI.Value)
        End If

        If (Filtro.ValorDecimalF IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_DECIMAL <= @ValorDecimalF ")
            oCmd.Parameters.AddWithValue("@ValorDecimalF", [Filtro].ValorDecimalF.Value)
        End If

        If (Filtro.ValorInt IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_INT = @ValorInt ")
            oCmd.Parameters.AddWithValue("@ValorInt", [Filtro].ValorInt.Value)
        End If

        If (Filtro.ValorIntI IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_INT >= @ValorIntI ")
            oCmd.Parameters.AddWithValue("@ValorIntI", [Filtro].ValorIntI.Value)
        End If

        If (Filtro.ValorIntF IsNot Nothing) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALOR_INT <= @ValorIntF ")
            oCmd.Parameters.AddWithValue("@ValorIntF", [Filtro].ValorIntF.Value)
        End If

        ' In VB a Nothing string compares equal to String.Empty, so both Nothing and "" skip this
        ' condition.
        If Not [Filtro].ValorTexto = String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE unchanged, so any wildcards have to be part of ValorTexto, as
            ' in "abc%". Without a wildcard the test behaves as equality.
            sb.Append("	P.VALOR_TEXTO LIKE @ValorTexto ")
            oCmd.Parameters.AddWithValue("@ValorTexto", [Filtro].ValorTexto)
        End If

        ' Type and patient belong to the parent AVALIACOES row, so they are matched through a
        ' subquery on COD_AVALIACAO. With both set the result is "P.COD_AVALIACAO IN ( SELECT
        ' A.COD_AVALIACAO FROM AVALIACOES A WHERE A.TIPO = @TipoAvaliacao AND A.COD_PACIENTE =
        ' @CodPaciente )".
        If Filtro.TipoAvaliacao IsNot Nothing Or Filtro.CodPaciente IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_AVALIACAO IN ( ")
            sb.Append(" SELECT A.COD_AVALIACAO FROM AVALIACOES A ")
            Dim usql As New StringBuilder
            ' The subquery keeps its own WHERE/AND flag because its WHERE does not depend on the
            ' outer query's WHERE.
            Dim bWhere2 As Boolean = False
            If (Filtro.TipoAvaliacao IsNot Nothing) Then
                If Not bWhere2 Then
                    usql.Append(" WHERE ")
                    bWhere2 = True
                Else
                    usql.Append(" AND ")
                End If
                usql.Append("	A.TIPO = @TipoAvaliacao ")
                oCmd.Parameters.AddWithValue("@TipoAvaliacao", Filtro.TipoAvaliacao.Value)
            End If
            If (Filtro.CodPaciente IsNot Nothing) Then
                If Not bWhere2 Then
                    usql.Append(" WHERE ")
                    bWhere2 = True
                Else
                    usql.Append(" AND ")
                End If
                usql.Append("	A.COD_PACIENTE = @CodPaciente ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If
            ' Entering this block requires at least one of the two values, so the subquery always
            ' gets at least one condition.
            sb.AppendFormat("{0} ) ", usql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Retorna o comando Select que carrega objeto
    ''' Utilizado para evitar repeticao do comando Select
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared Function SqlSelect() As String
        ' Shared column list for every object load. Callers append WHERE clauses, TOP, or filters
        ' after the FROM clause.
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_AVALIACAO ")
        sb.Append("	,COD_AVALIACAO_ITEM ")
        sb.Append("	,COD_QUESTAO ")
        ' TSTAMP is read as INT under its own alias. CarregaDR reads columns by name, and
        ' Salva compares this value as INT for the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,VALOR_DECIMAL ")
        sb.Append("	,VALOR_INT ")
        sb.Append("	,VALOR_TEXTO ")
        ' The alias P is the one MontaFiltros refers to.
        sb.Append("FROM	AVALIACOES_ITENS P ")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Carrega objeto com um DataReader aberto no elemento corrente.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As [BOAvaliacaoItem])
        ' Columns are read by name, so their order in SqlSelect does not matter but their names
        ' and aliases do. Each NULL becomes Nothing in the matching nullable field.
        If (oDR("COD_AVALIACAO") IsNot DBNull.Value) Then
            obj._CodAvaliacao = oDR("COD_AVALIACAO")
        Else
            obj._CodAvaliacao = Nothing
        End If
        If (oDR("COD_AVALIACAO_ITEM") IsNot DBNull.Value) Then
            obj._CodAvaliacaoItem = oDR("COD_AVALIACAO_ITEM")
        Else
            obj._CodAvaliacaoItem = Nothing
        End If
        If (oDR("COD_QUESTAO") IsNot DBNull.Value) Then
            obj._CodQuestao = oDR("COD_QUESTAO")
        Else
            obj._CodQuestao = Nothing
        End If
        If (oDR("TSTAMP") IsNot DBNull.Value) Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If (oDR("VALOR_DECIMAL") IsNot DBNull.Value) Then
            obj._ValorDecimal = oDR("VALOR_DECIMAL")
        Else
            obj._ValorDecimal = Nothing
        End If
        If (oDR("VALOR_INT") IsNot DBNull.Value) Then
            obj._ValorInt = oDR("VALOR_INT")
        Else
            obj._ValorInt = Nothing
        End If
        ' A NULL text becomes String.Empty rather than Nothing. ParametrosSqlCommand writes an
        ' empty text back as NULL, so NULL and "" map onto each other in both directions.
        If (oDR("VALOR_TEXTO") IsNot DBNull.Value) Then
            obj._ValorTexto = CStr(oDR("VALOR_TEXTO"))
        Else
            obj._ValorTexto = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Inclui um novo ou atualiza um item existente na tabela AVALIACOES_ITENS
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Salva(ByRef obj As [BOAvaliacaoItem], Optional ByVal Trans As Object = Nothing)
        ' Without Trans it always connects to eDatabases.Producao, whatever value obj.CurrentDB
        ' holds.
        Dim bInTrans As Boolean
        Dim bNewItem As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing

        If Trans Is Nothing Then
            bInTrans = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            bInTrans = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' The write and the follow-up reads of the key and the stamp run in one transaction,
            ' so they are committed together.
            If bInTrans = False Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                sb = New StringBuilder

                With oCmd
                    ' Three cases. A key of Nothing gives an INSERT whose new key is read
                    ' afterwards. SaveAs with key 42 gives an INSERT that writes 42 explicitly.
                    ' Key 42 without SaveAs gives an UPDATE of row 42.
                    If ((obj._CodAvaliacaoItem Is Nothing) Or (obj.SaveAs And (obj._CodAvaliacaoItem IsNot Nothing))) Then
                        bNewItem = True
                        sb.Append("INSERT INTO AVALIACOES_ITENS( ")
                        sb.Append("	COD_QUESTAO ")
                        sb.Append("	,COD_AVALIACAO ")
                        sb.Append("	,VALOR_DECIMAL ")
                        sb.Append("	,VALOR_INT ")
                        sb.Append("	,VALOR_TEXTO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_QUESTAO ")
                        sb.Append("	,@COD_AVALIACAO ")
                        sb.Append("	,@VALOR_DECIMAL ")
                        sb.Append("	,@VALOR_INT ")
                        sb.Append("	,@VALOR_TEXTO ")
                        sb.Append(") ")
                        If (obj.SaveAs AndAlso obj._CodAvaliacaoItem IsNot Nothing) Then
                            ' With SaveAs and a key the key is already known, so the identity read
                            ' after the insert is skipped. With no key SaveAs stays a plain insert.
                            bNewItem = False
                            ' The first pattern hits only the column list, because
                            ' ",@COD_AVALIACAO" has an @ after the comma. The second pattern adds
                            ' the matching parameter to the VALUES list, so the column order and
                            ' the value order stay aligned.
                            sb.Replace(",COD_AVALIACAO", ",COD_AVALIACAO_ITEM ,COD_AVALIACAO ")
                            sb.Replace(",@COD_AVALIACAO", ",@COD_AVALIACAO_ITEM ,@COD_AVALIACAO ")
                        End If
                    Else
                        sb.Append("UPDATE AVALIACOES_ITENS SET ")
                        sb.Append("	COD_AVALIACAO = @COD_AVALIACAO ")
                        sb.Append("	,COD_QUESTAO = @COD_QUESTAO ")
                        sb.Append("	,VALOR_DECIMAL = @VALOR_DECIMAL ")
                        sb.Append("	,VALOR_INT = @VALOR_INT ")
                        sb.Append("	,VALOR_TEXTO = @VALOR_TEXTO ")
                        sb.Append("WHERE	COD_AVALIACAO_ITEM = @COD_AVALIACAO_ITEM ")
                        ' The TSTAMP that SqlSelect loaded as INT is compared with the
                        ' row's current value cast to INT. If the row changed after it was
                        ' loaded, the UPDATE touches no row.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' This parameter is added before ParametrosSqlCommand adds the others, and
                        ' only the UPDATE uses it.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' @COD_AVALIACAO_ITEM is added only when the key has a value. The plain INSERT
                    ' does not refer to it, while both the UPDATE and the SaveAs INSERT need it.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString()

                    ' Zero rows means the key is gone or its TSTAMP no longer matches. The error
                    ' is recorded, a transaction owned by this call is rolled back, and Exit Try
                    ' skips the commit. Finally then runs, and the error is thrown at the end of
                    ' the method.
                    If .ExecuteNonQuery() = 0 Then
                        ae = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAVALIACOES_ITENSSingular")))
                        If (bInTrans = False) Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bNewItem Then
                    oCmd.Parameters.Clear()
                    ' The query runs on the same connection and transaction right after the
                    ' INSERT, so it returns the identity value generated by that insert in this
                    ' session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAvaliacaoItem = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM AVALIACOES_ITENS WHERE COD_AVALIACAO_ITEM = @COD_AVALIACAO_ITEM"
                    oCmd.Parameters.AddWithValue("@COD_AVALIACAO_ITEM", obj._CodAvaliacaoItem.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            If bInTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A duplicate-key error produces a message that names the pair, for example
            ' COD_AVALIACAO(12) and COD_QUESTAO(3). A missing value is shown as 0.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ae = New System.ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabAVALIACOES_ITENSSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), String.Format("{0}({1})", ML.Valor("frmAvaliacoesItensColCOD_AVALIACAO"), obj.CodAvaliacao.GetValueOrDefault(0)), String.Format("{0}({1})", ML.Valor("frmAvaliacoesItensColCOD_QUESTAO"), obj.CodQuestao.GetValueOrDefault(0)))), ex)
            Else
                ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End If

            ' Only a transaction started here is rolled back. Its Connection becomes Nothing once
            ' the transaction has completed, so Rollback is tried only while it can still run.
            If (bInTrans = False AndAlso Trans IsNot Nothing) Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally block runs before this exception leaves the method, so the key reset and
            ' the connection release still happen.
            Throw ae
        Catch ex As Exception
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            If (bInTrans = False AndAlso Trans IsNot Nothing) Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ae
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bNewItem AndAlso ae IsNot Nothing Then obj._CodAvaliacaoItem = Nothing : obj._Tstamp = Nothing
            ' Only a connection this call opened is released; a caller's transaction connection is
            ' left open.
            If bInTrans = False Then ReleaseDBConnection(oConn)
        End Try
        ' Reached only after success or after the zero-rows path. In the second case the stored
        ' error is thrown here, once Finally has released the connection.
        If (ae IsNot Nothing) Then Throw ae
    End Sub

    ''' <summary>
    ''' Remove objeto do DB.
    ''' Utiliza os atributos do objeto para fazer a selecao
    ''' a ser removida no DB.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByRef obj As [BOAvaliacaoItem], Optional ByVal Trans As Object = Nothing)
        ' Deletes the row matching obj's key inside its own or the caller's transaction. obj keeps
        ' its key and stamp afterwards, and a key with no matching row affects nothing and raises
        ' no error.
        Dim bInTrans As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ae As System.ApplicationException = Nothing

        If Trans Is Nothing Then
            bInTrans = False
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End Try
        Else
            bInTrans = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If bInTrans = False Then Trans = oConn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With oCmd
                    sb = New StringBuilder

                    sb.Append("DELETE FROM AVALIACOES_ITENS ")
                    sb.Append("WHERE	COD_AVALIACAO_ITEM = @COD_AVALIACAO_ITEM ")
                    ' The key must have a value. An empty key throws inside the Try and surfaces
                    ' as a removal error.
                    .Parameters.AddWithValue("@COD_AVALIACAO_ITEM", obj._CodAvaliacaoItem.Value)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With

            End Using

            If bInTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' The dependency error code gets its own message; every other SQL error is reported as
            ' a general removal failure.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ae = New System.ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            Else
                ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            End If
            ' A transaction this call owns is rolled back only if it is still usable. A caller's
            ' transaction is left for the caller to handle.
            If bInTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ae = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabAVALIACOES_ITENSSingular")), ex)
            If bInTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, the catches here only record the error, so the connection is released
        ' before the error is thrown.
        If bInTrans = False Then ReleaseDBConnection(oConn)
        If (ae IsNot Nothing) Then Throw ae
    End Sub

    ''' <summary>
    ''' Atribui valores aos parametros SqlCommand
    ''' </summary>
    ''' <param name="oCmd">SqlCommand contendo os parametros</param>
    ''' <param name="obj">Objeto a partir do qual serao atribuidos os valores</param>
    ''' <remarks></remarks>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As System.Data.SqlClient.SqlCommand, obj As [BOAvaliacaoItem])
        ' Binds the object's fields to the parameter names used by both the INSERT and the UPDATE
        ' text in Salva.
        With oCmd
            ' The key parameter exists only when a key is present; the plain INSERT text does not
            ' refer to it.
            If obj._CodAvaliacaoItem IsNot Nothing Then .Parameters.AddWithValue("@COD_AVALIACAO_ITEM", obj._CodAvaliacaoItem.Value)
            If obj._CodAvaliacao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_AVALIACAO", obj._CodAvaliacao.Value)
            Else
                ' A missing value is bound as a typed parameter that holds DBNull, so the column
                ' receives NULL with its SQL type declared.
                .Parameters.Add("@COD_AVALIACAO", Data.SqlDbType.Int)
                .Parameters("@COD_AVALIACAO").Value = DBNull.Value
            End If
            If obj._CodQuestao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_QUESTAO", obj._CodQuestao.Value)
            Else
                .Parameters.Add("@COD_QUESTAO", Data.SqlDbType.Int)
                .Parameters("@COD_QUESTAO").Value = DBNull.Value
            End If
            If obj._ValorDecimal IsNot Nothing Then
                .Parameters.AddWithValue("@VALOR_DECIMAL", obj._ValorDecimal.Value)
            Else
                .Parameters.Add("@VALOR_DECIMAL", Data.SqlDbType.Decimal)
                .Parameters("@VALOR_DECIMAL").Value = DBNull.Value
            End If
            If obj._ValorInt IsNot Nothing Then
                .Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
            Else
                .Parameters.Add("@VALOR_INT", Data.SqlDbType.Int)
                .Parameters("@VALOR_INT").Value = DBNull.Value
            End If
            ' Nothing and "" both compare equal to String.Empty here, so either one is stored as
            ' NULL and an empty string is never written.
            If obj._ValorTexto <> String.Empty Then
                .Parameters.AddWithValue("@VALOR_TEXTO", obj._ValorTexto)
            Else
                .Parameters.Add("@VALOR_TEXTO", Data.SqlDbType.VarChar)
                .Parameters("@VALOR_TEXTO").Value = DBNull.Value
            End If

        End With
    End Sub

End Class
