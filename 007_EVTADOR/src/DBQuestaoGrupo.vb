' Maps QUESTOES_GRUPOS rows to BOQuestaoGrupo objects and back through shared methods. The load
' methods build a query from SqlSelect plus MontaFiltros and copy each row with CarregaDR. Salva
' and Remove write the main table and then make the same change on a QUESTOES_GRUPOS table in the
' database named by DBControl.UserDW. Every public method takes an optional transaction: with one
' it runs on Trans.Connection and leaves commit, rollback and release to the caller; without one
' it opens its own connection, plus its own transaction for writes. Failures are wrapped in
' ApplicationException, and updates are guarded by the TSTAMP value read as INT.
Imports System.Text
Imports TeldeRex

Public Class DBQuestaoGrupo

    Friend BOQuestaoGrupo As Object

#Region  "Consultas"
    '------------------------------------------------------------------------------------------------------------------------
    '	Carrega Objeto BOQuestaoGrupo a partir da chave primária.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj as BOQuestaoGrupo, ByVal CodQuestaoGrupo As Integer, _
                               Optional ByVal Trans As Object = Nothing) As Boolean

        ' Looks up one group by key into obj. obj must already exist, because its CurrentDB picks
        ' the database when no transaction is given. When a row is found it fills obj and returns
        ' True; with no match obj is left untouched and False is returned. Query errors are held
        ' in oAE so the connection can be released before the exception is thrown.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bRecordFound As Boolean = False

        ' With no transaction the connection comes from DBControl. A failure there is thrown at
        ' once, since nothing has been acquired yet that would need releasing.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            'Seleciona os dados do Objeto no BD
            sSQL = New StringBuilder()
            sSQL.Append(SqlSelect())
            sSQL.Append("WHERE  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")

            Using oCmd As New SqlClient.SqlCommand(sSQL.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo)

                ' SqlClient rejects a command on a connection that has a pending local transaction
                ' unless the command carries that transaction, so Trans must be assigned before
                ' ExecuteReader.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader()
                ' Only the first row the reader returns is read and copied into obj.
                If oDr.Read() Then
                    bRecordFound = True
                    CarregaDR(oDr, obj)
                End If
                ' The reader is closed before the Using ends and before the connection is
                ' released. An open reader would block further commands on a borrowed transaction
                ' connection.
                oDr.Close()
            End Using

        Catch Ex As Exception
            'Condição de Erro
            DBControl.FechaDataReader(oDr)
            ' A reader still open after a failure is passed to DBControl.FechaDataReader first.
            ' The original exception is kept as the InnerException of the new one.
            oAE = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
        End Try

        ' The connection is released only when this method opened it. A connection borrowed from
        ' Trans stays with the caller.
        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' Throwing only after the release means a failed lookup does not keep an owned connection.
        If oAE IsNot Nothing Then
            Throw oAE
        End If

        'Retorna quantidade de Registros Encontrados
        Return bRecordFound
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Carrega BOQuestaoGrupo a partir da chave alternada 1.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function CarregaAK1(ByRef obj As BOQuestaoGrupo, ByVal Nome As String, _
                                    Optional ByVal Trans As Object = Nothing) As Object

        ' Follows the same flow as Carrega but matches on NOME. When several rows share a name,
        ' only the first row returned is loaded. The found flag is returned boxed in the Object
        ' result.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bRecordFound As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand()
                'Seleciona os dados do Objeto no BD
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect())
                sSQL.Append("WHERE  NOME = @NOME ")
                ' NOME is compared with = here rather than LIKE, so any % or _ in Nome is matched
                ' literally.
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sSQL.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader()
                If oDr.Read() Then
                    bRecordFound = True
                    CarregaDR(oDr, obj)
                End If

                oDr.Close()
                oDr = Nothing
            End Using

        Catch Ex As Exception
            'Condição de Erro
            DBControl.FechaDataReader(oDr)
            oAE = New ApplicationException(String.Format( _
                ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
        End Try


        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oAE IsNot Nothing Then
            Throw oAE
        End If

        'Retorna quantidade de Registros Encontrados
        Return bRecordFound
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Carrega lista de BOQuestaoGrupo a partir da chave alternada 1.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupo, ByVal oExceptionList As Object, _
                                             Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' Fills oList with one item per group, with NOME as text and COD_QUESTAO_GRUPO as value,
        ' leaving out the keys in oExceptionList. Both lists are late bound and need an Items
        ' collection, and exception items must be SyleNia.ListItem.
        Dim oConn As SqlClient.SqlConnection = Nothing
        ' The connection comes from UseDB, which defaults to Producao, because no object is passed
        ' in whose CurrentDB could be used.
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSQL = New StringBuilder()
                sSQL.Append("SELECT	")
                ' An nMaxReg of 0 or less means no limit. A value of 20 yields SELECT TOP 20
                ' COD_QUESTAO_GRUPO, NOME. The number is formatted from an Integer, so only digits
                ' reach the SQL text.
                If nMaxReg > 0 Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sSQL.Append("COD_QUESTAO_GRUPO, NOME ")
                ' The alias P is required because MontaFiltros writes every condition as P.column.
                sSQL.Append("FROM	QUESTOES_GRUPOS AS P ")
                'Monta filtros
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                ' bWhere is set by MontaFiltros when it writes a WHERE, and it decides whether the
                ' exclusion is joined with WHERE or AND. An exception list that is Nothing or
                ' empty adds no clause.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If

                    sSQL.Append(" COD_QUESTAO_GRUPO NOT IN ( ")

                    Dim sExcept As New StringBuilder
                    Dim nExcept As Integer = 0
                    ' Each excluded key gets its own numbered parameter. Two items with values 3
                    ' and 7 give COD_QUESTAO_GRUPO NOT IN ( @EXCECAO0,@EXCECAO1 ) with 3 and 7
                    ' bound. An item that is not a SyleNia.ListItem makes the loop's cast fail,
                    ' and that ends up as the list-load ApplicationException.
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If sExcept.Length > 0 Then sExcept.Append(",")
                        sExcept.Append("@EXCECAO" & nExcept.ToString())
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nExcept.ToString(), li.Value)
                        nExcept += 1
                    Next

                    sSQL.Append(sExcept.ToString())
                    sSQL.Append(" ) ")
                End If

                'Ordena pela chave alternada 1.
                sSQL.Append("ORDER BY 2 ")

                ' The ORDER BY 2 above sorts by the second selected column, NOME. It has to stay
                ' after the NOT IN clause so that the statement stays valid.
                oCmd.CommandText = sSQL.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader()
                ' The target list is cleared only after the query has executed. A failure while
                ' building or running the query therefore leaves the previous items in place.
                oList.Items.Clear()
                While oDr.Read
                    ' Each item's text is NOME (column 1) and its value is the key as a string
                    ' (column 0), following the column order of the SELECT built above.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDr(1)), _
                     CStr(oDr(0))))
                End While
                oDr.Close()
                oDr = Nothing
            End Using

        Catch Ex As Exception
            'Condição de Erro
            DBControl.FechaDataReader(oDr)
            oAE = New ApplicationException(String.Format( _
                ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_GRUPOSPlural")), Ex)
        End Try

        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oAE IsNot Nothing Then
            Throw oAE
        End If
    End Sub
    '------------------------------------------------------------------------------------------------------------------------
    '	Carrega Objetos com campos chave preenchidos a partir dos demais campos.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupo, _
     Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOQuestaoGrupo()

        ' Loads every group matching Filtro as new BOQuestaoGrupo objects tagged with UseDB, at
        ' most nMaxReg of them when nMaxReg is positive. With no match it returns an empty array
        ' rather than Nothing.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oObj As BOQuestaoGrupo
        Dim arrObj As New ArrayList()

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace swaps every SELECT in the builder. At this point only SqlSelect's
                    ' leading keyword is present, so with nMaxReg 10 the text starts SELECT TOP 10
                    ' ATIVO. It must run before MontaFiltros, whose conditions are appended
                    ' afterwards.
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                'Monta filtros
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader()
                While oDr.Read
                    oObj = New BOQuestaoGrupo()
                    ' CurrentDB is set before CarregaDR, so a later Carrega or CarregaAK1 on this
                    ' object reads from the same database the object came from.
                    oObj.CurrentDB = UseDB
                    CarregaDR(oDr, oObj)
                    arrObj.Add(oObj)
                End While
                oDr.Close()
                oDr = Nothing
            End Using

        Catch Ex As Exception
            'Condição de Erro
            DBControl.FechaDataReader(oDr)
            oAE = New ApplicationException(
                String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
        End Try

        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oAE IsNot Nothing Then
            Throw oAE
        End If

        'Retorna array de objetos BOQuestaoGrupo()
        Return CType(arrObj.ToArray(GetType(BOQuestaoGrupo)), BOQuestaoGrupo())
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Carrega DataTable com campos chave preenchidos a partir dos demais campos.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupo, _
     Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        ' Runs the same query as CarregaArray but returns a DataTable filled by SqlDataAdapter.
        ' The columns follow SqlSelect's list, with TSTAMP already cast to INT. No matching rows
        ' yields an empty table.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDt As New DataTable()
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                'Monta filtros da instrução SQL
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString()
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                ' Fill runs oCmd exactly as prepared, so the transaction assignment above must
                ' happen before this point. No reader stays open here, so the error path below has
                ' nothing to close.
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(oDt)
                da.Dispose()
            End Using

        Catch Ex As Exception
            'Condição de Erro
            oAE = New ApplicationException(String.Format( _
                ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
        End Try

        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oAE IsNot Nothing Then
            Throw oAE
        End If

        'Carrega DataTable
        Return oDt
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Monta parâmetros de instrução SQL SELECT
    '------------------------------------------------------------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestaoGrupo, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' Appends one condition and one bound parameter for each filter field that is set, so a
        ' Filtro that is Nothing or empty leaves the query unfiltered. bWhere is ByRef and shared
        ' with the caller: the first condition opens WHERE, and every later one, including the
        ' caller's own additions, joins with AND. For example, Ativo True and Nome A% give WHERE
        ' P.ATIVO = @Ativo AND P.NOME LIKE @Nome.
        If Not Filtro Is Nothing Then
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.Cid101.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CID10_1 = @Cid101 ")
                oCmd.Parameters.AddWithValue("@Cid101", Filtro.Cid101.Value)
            End If

            If Filtro.Cid102.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CID10_2 = @Cid102 ")
                oCmd.Parameters.AddWithValue("@Cid102", Filtro.Cid102.Value)
            End If

            If Filtro.CodQuestaoGrupo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
            End If

            ' CodQuestaoGrupoI and CodQuestaoGrupoF bound the key from below and above, both
            ' inclusive. With 10 and 20, groups 10 through 20 match; either bound can be given
            ' alone.
            If Filtro.CodQuestaoGrupoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
            End If

            If Filtro.CodQuestaoGrupoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
            End If

            ' Text fields use LIKE with the value bound unchanged, so the caller supplies any
            ' wildcards; with none, LIKE must match the whole value. VB treats a Nothing string as
            ' equal to String.Empty, so a Nothing field is skipped as well.
            If Filtro.Decisoes <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISOES LIKE @Decisoes ")
                oCmd.Parameters.AddWithValue("@Decisoes", Filtro.Decisoes)
            End If

            If Filtro.Motivos <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVOS LIKE @Motivos ")
                oCmd.Parameters.AddWithValue("@Motivos", Filtro.Motivos)
            End If

            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            ' ORDEM has the same exact, lower and upper trio as the key. All set conditions are
            ' joined with AND, so Ordem 5 together with OrdemI 6 matches nothing.
            If Filtro.Ordem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ORDEM = @Ordem ")
                oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
            End If

            If Filtro.OrdemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ORDEM >= @OrdemI ")
                oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
            End If

            If Filtro.OrdemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ORDEM <= @OrdemF ")
                oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
            End If

            ' SEXO is matched with LIKE too, so a value without wildcards matches only that exact
            ' text.
            If Filtro.Sexo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SEXO LIKE @Sexo ")
                oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
            End If

            If Filtro.TipoSocorro1.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_SOCORRO_1 = @TipoSocorro1 ")
                oCmd.Parameters.AddWithValue("@TipoSocorro1", Filtro.TipoSocorro1.Value)
            End If

            If Filtro.TipoSocorro2.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_SOCORRO_2 = @TipoSocorro2 ")
                oCmd.Parameters.AddWithValue("@TipoSocorro2", Filtro.TipoSocorro2.Value)
            End If

            If Filtro.TiposAvaliacoes <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPOS_AVALIACOES LIKE @TiposAvaliacoes ")
                oCmd.Parameters.AddWithValue("@TiposAvaliacoes", Filtro.TiposAvaliacoes)
            End If

        End If
    End Sub
    '------------------------------------------------------------------------------------------------------------------------
    ' Retorna instrução SELECT da tabela QUESTOES_GRUPOS
    '------------------------------------------------------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String

        ' CarregaDR reads these columns by name, so every column it reads must be listed here.
        ' TSTAMP is cast to INT to fit obj._Tstamp, and Salva compares it in that form.
        Dim sql As New StringBuilder()

        ' The statement ends with FROM QUESTOES_GRUPOS P and a trailing space. Callers therefore
        ' append WHERE, AND and ORDER BY text directly, and MontaFiltros can use the alias P.
        sql.Append("SELECT	ATIVO ")
        sql.Append("	,CID10_1 ")
        sql.Append("	,CID10_2 ")
        sql.Append("	,COD_QUESTAO_GRUPO ")
        sql.Append("	,DECISOES ")
        sql.Append("	,MOTIVOS ")
        sql.Append("	,NOME ")
        sql.Append("	,ORDEM ")
        sql.Append("	,SEXO ")
        sql.Append("	,TIPO_SOCORRO_1 ")
        sql.Append("	,TIPO_SOCORRO_2 ")
        sql.Append("	,TIPOS_AVALIACOES ")
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	QUESTOES_GRUPOS P ")
        Return sql.ToString()
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Carrega Objeto BOQuestaoGrupo.
    '------------------------------------------------------------------------------------------------------------------------
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj as BOQuestaoGrupo)

        ' Copies every column into obj's underscore fields. DBNull becomes Nothing for the fields
        ' converted with CType, an empty string for DECISOES, NOME, SEXO and TIPOS_AVALIACOES, and
        ' Nothing for MOTIVOS. ParametrosSqlCommand sends both empty and Nothing strings back as
        ' NULL. A NULL column therefore saves back as NULL, and a stored empty string becomes NULL
        ' after a save.
        If Not oDR("ATIVO") Is DBNull.Value Then obj._Ativo = CType(oDR("ATIVO"), Boolean) Else obj._Ativo = Nothing
        If Not oDR("CID10_1") Is DBNull.Value Then obj._Cid101 = CType(oDR("CID10_1"), Boolean) Else obj._Cid101 = Nothing
        If Not oDR("CID10_2") Is DBNull.Value Then obj._Cid102 = CType(oDR("CID10_2"), Boolean) Else obj._Cid102 = Nothing
        If Not oDR("COD_QUESTAO_GRUPO") Is DBNull.Value Then obj._CodQuestaoGrupo = CType(oDR("COD_QUESTAO_GRUPO"), Integer) Else obj._CodQuestaoGrupo = Nothing
        If Not oDR("DECISOES") Is DBNull.Value Then obj._Decisoes = CStr(oDR("DECISOES")) Else obj._Decisoes = ""
        If Not oDR("MOTIVOS") Is DBNull.Value Then obj._Motivos = CStr(oDR("MOTIVOS")) Else obj._Motivos = Nothing
        If Not oDR("NOME") Is DBNull.Value Then obj._Nome = CStr(oDR("NOME")) Else obj._Nome = ""
        If Not oDR("ORDEM") Is DBNull.Value Then obj._Ordem = CType(oDR("ORDEM"), Integer) Else obj._Ordem = Nothing
        If Not oDR("SEXO") Is DBNull.Value Then obj._Sexo = CStr(oDR("SEXO")) Else obj._Sexo = ""
        If Not oDR("TIPO_SOCORRO_1") Is DBNull.Value Then obj._TipoSocorro1 = CType(oDR("TIPO_SOCORRO_1"), Boolean) Else obj._TipoSocorro1 = Nothing
        If Not oDR("TIPO_SOCORRO_2") Is DBNull.Value Then obj._TipoSocorro2 = CType(oDR("TIPO_SOCORRO_2"), Boolean) Else obj._TipoSocorro2 = Nothing
        If Not oDR("TIPOS_AVALIACOES") Is DBNull.Value Then obj._TiposAvaliacoes = CStr(oDR("TIPOS_AVALIACOES")) Else obj._TiposAvaliacoes = ""
        If Not oDR("TSTAMP") Is DBNull.Value Then obj._Tstamp = CType(oDR("TSTAMP"), Integer) Else obj._Tstamp = Nothing

    End Sub

#End Region

#Region  "Persistencia"
    '------------------------------------------------------------------------------------------------------------------------
    '	Given Class Method Salva
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BOQuestaoGrupo, Optional ByVal Trans As Object = Nothing)

        ' Inserts obj when _CodQuestaoGrupo has no value and updates it otherwise. Then, unless
        ' the connected database name contains DW, it repeats the change on the DW copy and
        ' refreshes obj's key and _Tstamp. Without Trans it connects to Producao, opens its own
        ' transaction and commits only after every step succeeds, so any failure rolls back the
        ' whole transaction. With Trans nothing is committed or rolled back here, and the caller
        ' must roll back after an exception.
        Dim bExternalTrans As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim sDWTabName As String

        'Caso não esteja sendo passado uma transação
        If Trans Is Nothing Then
            bExternalTrans = False

            'Abre Conexão com o Banco de Dados
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                'Abre transação com o BD
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                'Utiliza linkserver?
                If DBControl.UtilizarLinkServer AndAlso oConn.Database.ToUpper().Contains("DW") = False Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                'Monta instrução SQL para INSERT / UPDATE
                sSQL = New StringBuilder()
                With oCmd
                    'Query de INSERT / UPDATE
                    If Not obj._CodQuestaoGrupo.HasValue Then
                        ' A key with no value marks a new row. The INSERT leaves COD_QUESTAO_GRUPO
                        ' to the database, and the key is read back afterwards. With a value, the
                        ' UPDATE's TSTAMP test makes a stale obj fail with the altered-data
                        ' message instead of overwriting the row.
                        bInsert = True

                        'Monta instrução SQL
                        sSQL.Append("INSERT INTO QUESTOES_GRUPOS( ")
                        sSQL.Append("	ATIVO ")
                        sSQL.Append("	,CID10_1 ")
                        sSQL.Append("	,CID10_2 ")
                        sSQL.Append("	,DECISOES ")
                        sSQL.Append("	,MOTIVOS ")
                        sSQL.Append("	,NOME ")
                        sSQL.Append("	,ORDEM ")
                        sSQL.Append("	,SEXO ")
                        sSQL.Append("	,TIPO_SOCORRO_1 ")
                        sSQL.Append("	,TIPO_SOCORRO_2 ")
                        sSQL.Append("	,TIPOS_AVALIACOES ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@ATIVO ")
                        sSQL.Append("	,@CID10_1 ")
                        sSQL.Append("	,@CID10_2 ")
                        sSQL.Append("	,@DECISOES ")
                        sSQL.Append("	,@MOTIVOS ")
                        sSQL.Append("	,@NOME ")
                        sSQL.Append("	,@ORDEM ")
                        sSQL.Append("	,@SEXO ")
                        sSQL.Append("	,@TIPO_SOCORRO_1 ")
                        sSQL.Append("	,@TIPO_SOCORRO_2 ")
                        sSQL.Append("	,@TIPOS_AVALIACOES ")
                        sSQL.Append(") ")

                    Else
                        sSQL.Append("UPDATE QUESTOES_GRUPOS SET ")
                        sSQL.Append("	ATIVO = @ATIVO ")
                        sSQL.Append("	,CID10_1 = @CID10_1 ")
                        sSQL.Append("	,CID10_2 = @CID10_2 ")
                        sSQL.Append("	,DECISOES = @DECISOES ")
                        sSQL.Append("	,MOTIVOS = @MOTIVOS ")
                        sSQL.Append("	,NOME = @NOME ")
                        sSQL.Append("	,ORDEM = @ORDEM ")
                        sSQL.Append("	,SEXO = @SEXO ")
                        sSQL.Append("	,TIPO_SOCORRO_1 = @TIPO_SOCORRO_1 ")
                        sSQL.Append("	,TIPO_SOCORRO_2 = @TIPO_SOCORRO_2 ")
                        sSQL.Append("	,TIPOS_AVALIACOES = @TIPOS_AVALIACOES ")
                        sSQL.Append("WHERE	COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' Optimistic concurrency: the row is updated only if its TSTAMP still
                        ' equals the value SqlSelect read as INT, compared in that form. Any
                        ' change since loading makes ExecuteNonQuery return 0. @TSTAMP is bound
                        ' only on this path, because the INSERT has no such check.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If

                    '==========================================================================
                    'ATENCAO! Se ocorrer erro de compilacao no metodo abaixo, sera' necessario
                    'rodar o programa DbMeta.exe e selecionar DbMeta -> Gera Fontes
                    '==========================================================================    
                    'Passa parâmetros ao objeto SQLCommand
                    ParametrosSqlCommand(oCmd, obj)

                    ' SqlClient binds parameters by name when the command executes, so adding them
                    ' before the text is set is fine. On insert @COD_QUESTAO_GRUPO is absent, and
                    ' the INSERT text does not reference it.
                    .CommandText = sSQL.ToString()

                    'Caso n]ao tenha atualizado o registro.
                    If .ExecuteNonQuery() = 0 Then
                        ' Zero affected rows means no row matched both the key and TSTAMP. That
                        ' happens, for example, when obj holds 41 while the row now reads 42, or
                        ' when the row is gone. An owned transaction is rolled back here, and Exit
                        ' Try skips all remaining writes. The exception is thrown after the
                        ' Finally block.
                        oAE = New ApplicationException( _
                         String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabQUESTOES_GRUPOSSingular")))
                        If Not bExternalTrans Then
                            'Aborta transacão com o BD
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With
                'FIM TABELA MESTRE

                If oConn.Database.ToUpper().Contains("DW") = False Then

                    'Recupera nome logico da tabela do DW
                    If DBControl.UtilizarLinkServer Then
                        ' This block, including reading back the new key and TSTAMP, runs only
                        ' when the upper-cased database name does not contain DW. With a linked
                        ' server the DW table has a four-part name,
                        ' SAPH_Historico.<UserDW>.dbo.QUESTOES_GRUPOS. Without one it has a
                        ' three-part name, <UserDW>.dbo.QUESTOES_GRUPOS, on the same server.
                        sDWTabName = String.Format("SAPH_Historico.{0}.dbo.QUESTOES_GRUPOS", DBControl.UserDW)
                    Else
                        sDWTabName = String.Format("{0}.dbo.QUESTOES_GRUPOS", DBControl.UserDW)
                    End If

                    sSQL = New StringBuilder()
                    If bInsert Then
                        ' The main statement's parameters are cleared so that ParametrosSqlCommand
                        ' can bind the full set again later, this time including the key.
                        oCmd.Parameters.Clear()
                        ' @@IDENTITY returns the last identity value produced in this session in
                        ' any table. It is read on the same connection and transaction right after
                        ' the INSERT, becomes obj's key, and is written into the DW row so that
                        ' both copies share it.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodQuestaoGrupo = CInt(oCmd.ExecuteScalar())

                        ' Unlike the main INSERT, the DW INSERT lists COD_QUESTAO_GRUPO
                        ' explicitly, bound from the key just read.
                        sSQL.Append(String.Format("INSERT INTO {0}(ATIVO, CID10_1, CID10_2, COD_QUESTAO_GRUPO, DECISOES, MOTIVOS, NOME, ORDEM, SEXO, TIPO_SOCORRO_1, TIPO_SOCORRO_2, TIPOS_AVALIACOES ", sDWTabName))
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@ATIVO ")
                        sSQL.Append("	,@CID10_1 ")
                        sSQL.Append("	,@CID10_2 ")
                        sSQL.Append("	,@COD_QUESTAO_GRUPO ")
                        sSQL.Append("	,@DECISOES ")
                        sSQL.Append("	,@MOTIVOS ")
                        sSQL.Append("	,@NOME ")
                        sSQL.Append("	,@ORDEM ")
                        sSQL.Append("	,@SEXO ")
                        sSQL.Append("	,@TIPO_SOCORRO_1 ")
                        sSQL.Append("	,@TIPO_SOCORRO_2 ")
                        sSQL.Append("	,@TIPOS_AVALIACOES ")
                        sSQL.Append(") ")
                    Else
                        ' The DW UPDATE has no TSTAMP test, because the main UPDATE has already
                        ' checked it.
                        oCmd.Parameters.Clear()
                        sSQL.Append(String.Format("UPDATE {0} SET ", sDWTabName))
                        sSQL.Append("	ATIVO = @ATIVO ")
                        sSQL.Append("	,CID10_1 = @CID10_1 ")
                        sSQL.Append("	,CID10_2 = @CID10_2 ")
                        sSQL.Append("	,DECISOES = @DECISOES ")
                        sSQL.Append("	,MOTIVOS = @MOTIVOS ")
                        sSQL.Append("	,NOME = @NOME ")
                        sSQL.Append("	,ORDEM = @ORDEM ")
                        sSQL.Append("	,SEXO = @SEXO ")
                        sSQL.Append("	,TIPO_SOCORRO_1 = @TIPO_SOCORRO_1 ")
                        sSQL.Append("	,TIPO_SOCORRO_2 = @TIPO_SOCORRO_2 ")
                        sSQL.Append("	,TIPOS_AVALIACOES = @TIPOS_AVALIACOES ")
                        sSQL.Append("WHERE	COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                    End If

                    '==========================================================================
                    'ATENCAO! Se ocorrer erro de compilacao no metodo abaixo, sera' necessario
                    'rodar o programa DbMeta.exe e selecionar DbMeta -> Gera Fontes
                    '==========================================================================    
                    'Passa parâmetros ao objeto SQLCommand
                    ParametrosSqlCommand(oCmd, obj)

                    oCmd.CommandText = sSQL.ToString()

                    'Caso n]ao tenha atualizado o registro.
                    If oCmd.ExecuteNonQuery() = 0 Then
                        ' Zero rows here means no DW row was written for this key. The message
                        ' uses the WDadoAlteradoF key instead of WDadoAlteradoM. Rolling back an
                        ' owned transaction also undoes the main-table write made above.
                        oAE = New ApplicationException( _
                         String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_GRUPOSSingular")))
                        If Not bExternalTrans Then
                            'Aborta transacão com o BD
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_GRUPOS WHERE COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO"
                    oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
                    ' The read runs inside the same transaction, so it sees the TSTAMP produced by
                    ' the write above.
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End If

            End Using

            ' The commit comes only after both tables and the timestamp read have succeeded. An
            ' external transaction is left open for the caller.
            If Not bExternalTrans Then
                'Comita transacão com o BD
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlEx As SqlClient.SqlException
            'Condição de Erro
            If sqlEx.Number = SQL_CHAVE_DUPLICADA Or sqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ' Duplicate-key errors are reported as a repeated NOME, the column named in the
                ' message; any other SqlException becomes the general save error. This Catch must
                ' stay before the Exception Catch, because VB takes the first Catch that matches.
                oAE = New ApplicationException( _
                 String.Format(ML.Valor("WErroJaCadastradoF"), _
                  ML.Valor("TabQUESTOES_GRUPOSSingular"), _
                  String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                  ML.Valor("frmQuestoesGruposColNOME"))), sqlEx)
            Else
                oAE = New ApplicationException( _
                 String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
                  ML.Valor("TabQUESTOES_GRUPOSSingular")), sqlEx)
            End If

            ' Trans.Connection is checked because a transaction that has already ended, for
            ' instance one aborted by the server under XACT_ABORT, reports no connection. Calling
            ' Rollback on it would throw and hide oAE.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                'Aborta transacão com o BD
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally, which clears a failed insert's key and releases an
            ' owned connection.
            Throw oAE

        Catch Ex As Exception
            'Condição de Erro
            oAE = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteGravacaoDa"), _
              ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                'Aborta transacão com o BD
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oAE

        Finally
            ' A new group that failed to save does not keep the key read before the failure.
            If bInsert AndAlso oAE IsNot Nothing Then
                obj._CodQuestaoGrupo = Nothing
            End If

            ' The release sits in Finally so that every exit, whether a throw or Exit Try, frees a
            ' connection this method opened.
            If Not bExternalTrans Then
                'Fecha conexão com o BD
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' This throw handles the Exit Try paths, where oAE was set but not yet thrown.
        If Not oAE Is Nothing Then
            Throw oAE
        End If

    End Sub
    '------------------------------------------------------------------------------------------------------------------------
    '	 Remove Registro.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOQuestaoGrupo, Optional ByVal Trans As Object = Nothing)

        ' Deletes the group's child questions, the group row and its DW copy. obj must have a key:
        ' reading .Value of an empty key fails inside the Try and surfaces as the removal error.
        ' Neither DELETE's row count is checked, so removing a key that is already gone raises
        ' nothing. With Trans, commit and rollback are left to the caller.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        Dim sSQL As StringBuilder
        Dim oAE As ApplicationException = Nothing

        'Caso não esteja sendo passado uma transação
        If Trans Is Nothing Then
            bExternalTrans = False

            'Abre Conexão com o Banco de Dados
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                  String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try

            If Not bExternalTrans Then
                'Abre transação com o BD
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                'Utiliza linkserver?
                If DBControl.UtilizarLinkServer Then
                    ' Unlike Salva, this does not test the database name for DW, and the DW delete
                    ' below always runs.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                'Remove os filhos
                RemoveFilhos(obj._CodQuestaoGrupo.Value, Trans)

                'Monta instrução SQL
                sSQL = New StringBuilder()
                ' RemoveFilhos runs first and receives Trans, so the group's questions are removed
                ' before the group row itself is deleted.
                sSQL.Append("DELETE FROM QUESTOES_GRUPOS ")
                sSQL.Append("WHERE	COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")

                'Passa parâmetros do BOQuestaoGrupo
                With oCmd
                    ' This parameter stays on the command for the DW statement too, which ignores
                    ' it because the key is written into that text directly.
                    .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
                    .CommandText = sSQL.ToString()

                    'Executa instrução de Remoção
                    .ExecuteNonQuery()

                    sSQL = New StringBuilder()
                    If DBControl.UtilizarLinkServer Then
                        ' The key is formatted into the text from an Integer. For key 42 without a
                        ' linked server this yields DELETE FROM <UserDW>.dbo.QUESTOES_GRUPOS WHERE
                        ' COD_QUESTAO_GRUPO = 42.
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO_GRUPO = {0} ", obj._CodQuestaoGrupo.Value, String.Format("SAPH_Historico.{0}.dbo.QUESTOES_GRUPOS", DBControl.UserDW)))
                    Else
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO_GRUPO = {0} ", obj._CodQuestaoGrupo.Value, String.Format("{0}.dbo.QUESTOES_GRUPOS", DBControl.UserDW)))
                    End If

                    'Executa a instrução de DELETE
                    .CommandText = sSQL.ToString()
                    'Executa instrução de Remoção
                    .ExecuteNonQuery()
                End With

            End Using

            If Not bExternalTrans Then
                'Comita transacão com o BD
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlEx As SqlClient.SqlException
            'Condição de Erro
            If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' SQL_POSSUI_DEPENDENCIAS gets the dependency message. Unlike Salva, both catches
                ' here only record oAE and roll back an owned transaction, and the throw comes
                ' after the connection is released.
                oAE = New ApplicationException(
                 String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_GRUPOSSingular")), SqlEx)
            Else
                oAE = New ApplicationException(
                 String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), SqlEx)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                'Aborta transacão com o BD
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Ex As Exception
            'Condição de Erro
            oAE = New ApplicationException(
             String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                'Aborta transacão com o BD
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Both catches finish without throwing, so this release is reached on every path after the
        ' connection was opened.
        If Not bExternalTrans Then
            'Fecha conexão com o BD
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If
    End Sub
    '------------------------------------------------------------------------------------------------------------------------
    '	Parâmetros
    '------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOQuestaoGrupo)

        ' Binds one parameter per column from obj. @COD_QUESTAO_GRUPO is added only when the key
        ' has a value, which is why Salva's INSERT never references it. An unset value or an empty
        ' or Nothing string is sent as DBNull with an explicit SqlDbType, because there is no
        ' value to take the type from.
        With oCmd
            If obj._CodQuestaoGrupo.HasValue Then
                .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            If obj._Cid101.HasValue Then
                .Parameters.AddWithValue("@CID10_1", obj._Cid101.Value)
            Else
                .Parameters.Add("@CID10_1", SqlDbType.Bit)
                .Parameters("@CID10_1").Value = DBNull.Value
            End If

            If obj._Cid102.HasValue Then
                .Parameters.AddWithValue("@CID10_2", obj._Cid102.Value)
            Else
                .Parameters.Add("@CID10_2", SqlDbType.Bit)
                .Parameters("@CID10_2").Value = DBNull.Value
            End If

            ' In VB, obj._Decisoes <> String.Empty is False for both Nothing and an empty string,
            ' so both become NULL. MOTIVOS reaches the same result through IsNullOrEmpty.
            If obj._Decisoes <> String.Empty Then
                .Parameters.AddWithValue("@DECISOES", obj._Decisoes)
            Else
                .Parameters.Add("@DECISOES", SqlDbType.VarChar)
                .Parameters("@DECISOES").Value = DBNull.Value
            End If

            If Not String.IsNullOrEmpty(obj._Motivos) Then
                .Parameters.AddWithValue("@MOTIVOS", obj._Motivos)
            Else
                .Parameters.Add("@MOTIVOS", SqlDbType.VarChar)
                .Parameters("@MOTIVOS").Value = DBNull.Value
            End If

            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

            If obj._Ordem.HasValue Then
                .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
            Else
                .Parameters.Add("@ORDEM", SqlDbType.Int)
                .Parameters("@ORDEM").Value = DBNull.Value
            End If

            If obj._Sexo <> String.Empty Then
                .Parameters.AddWithValue("@SEXO", obj._Sexo)
            Else
                ' Each NULL is typed by its column: Char for SEXO, and VarChar, Bit or Int for the
                ' others.
                .Parameters.Add("@SEXO", SqlDbType.Char)
                .Parameters("@SEXO").Value = DBNull.Value
            End If

            If obj._TipoSocorro1.HasValue Then
                .Parameters.AddWithValue("@TIPO_SOCORRO_1", obj._TipoSocorro1.Value)
            Else
                .Parameters.Add("@TIPO_SOCORRO_1", SqlDbType.Bit)
                .Parameters("@TIPO_SOCORRO_1").Value = DBNull.Value
            End If

            If obj._TipoSocorro2.HasValue Then
                .Parameters.AddWithValue("@TIPO_SOCORRO_2", obj._TipoSocorro2.Value)
            Else
                .Parameters.Add("@TIPO_SOCORRO_2", SqlDbType.Bit)
                .Parameters("@TIPO_SOCORRO_2").Value = DBNull.Value
            End If

            If obj._TiposAvaliacoes <> String.Empty Then
                .Parameters.AddWithValue("@TIPOS_AVALIACOES", obj._TiposAvaliacoes)
            Else
                .Parameters.Add("@TIPOS_AVALIACOES", SqlDbType.VarChar)
                .Parameters("@TIPOS_AVALIACOES").Value = DBNull.Value
            End If

        End With

    End Sub
    '------------------------------------------------------------------------------------------------------------------------
    ' Verifica se já existe registro com ordem distinta a informada no filtro.
    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function CheckOrdem(ByVal Filtro As FiltroQuestaoGrupo, _
    Optional ByVal Trans As Object = Nothing) As Boolean

        ' Reports whether an ORDEM value is held by a group other than Filtro.CodQuestaoGrupo.
        ' Filtro.Ordem must have a value; reading it otherwise fails inside the Try and is
        ' wrapped. Only the first row returned is examined. With ORDEM 5 held by group 12, a
        ' filter key of 12 gives False, 13 gives True, and no key gives True. When several groups
        ' share the ORDEM, the result depends on which row comes first.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAE As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch Ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            'Seleciona os dados do Objeto no BD
            sb = New StringBuilder()
            sb.Append("SELECT COD_QUESTAO_GRUPO ")
            sb.Append("FROM QUESTOES_GRUPOS ")
            sb.Append("WHERE ORDEM = @ORDEM ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@ORDEM", Filtro.Ordem.Value)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDr = oCmd.ExecuteReader()
                If oDr.Read() Then
                    bRet = True
                    If Filtro.CodQuestaoGrupo.HasValue Then
                        ' The key is parsed from its text form, which yields the same Integer
                        ' value the column holds.
                        Dim CodQuestaoGrupo As Integer = Integer.Parse(oDr("COD_QUESTAO_GRUPO").ToString())
                        bRet = Not (Filtro.CodQuestaoGrupo.Value = CodQuestaoGrupo)
                    End If
                End If
                oDr.Close()
            End Using

        Catch Ex As Exception
            'Condição de Erro
            DBControl.FechaDataReader(oDr)
            oAE = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabQUESTOES_GRUPOSSingular")), Ex)
        End Try

        If Trans Is Nothing Then
            'Fecha conexão
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oAE Is Nothing Then
            Throw oAE
        End If

        'Retorna quantidade de Registros Encontrados
        Return bRet
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    ' Remove Filhos 
    '------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub RemoveFilhos(ByVal CodQuestaoGrupo As Integer, Optional ByVal Trans As Object = Nothing)

        ' Questoes
        Dim oQuestoesList As List(Of BOQuestao) = BOQuestao.CarregaArray(New FiltroQuestao() With {
            .CodQuestaoGrupo = CodQuestaoGrupo}, 0, Nothing, eDatabases.Producao).ToList()

        ' Loads the questions whose CodQuestaoGrupo matches this group and passes Trans to each
        ' question's Remove. The load call itself receives Nothing in place of Trans. An empty
        ' list removes nothing.
        If Not oQuestoesList Is Nothing AndAlso oQuestoesList.Count > 0 Then
            oQuestoesList.ForEach(Sub(x) x.Remove(Trans))
        End If

    End Sub
#End Region

End Class
