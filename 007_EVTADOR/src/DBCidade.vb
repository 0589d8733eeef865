' Reads and writes city rows in the CIDADES table for BOCidade objects. It can load one city by
' key or by state and name, fill a list control with city codes and display text, load an array of
' matching cities, save (insert or update), and delete. Each public method gets a connection from
' DBControl, or reuses the connection of a transaction the caller passes in, and builds its SQL in
' a StringBuilder. SqlSelect supplies the shared column list and MontaFiltros supplies the filter
' clauses, while CarregaDR copies a result row into the object's fields. A connection is released
' only by the method that opened it. Errors are wrapped in an ApplicationException and thrown
' after that cleanup. Salva and Remove also apply each change to a mirror CIDADES table, in the
' same transaction, in the database named by DBControl.UserDW.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
''' <summary>
''' Holds only Shared members, so callers use it through the class name. The data itself lives in
''' the BOCidade instance passed by reference, whose underscored fields these methods read and write
''' directly.
''' </summary>
Public Class DBCidade

    Friend BOCidade As Object

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Método que carrega uma instância de BOCidade a partir do banco de dados, usando uma 
    ''' Primary Key como parâmetro.
    ''' </summary>
    ''' <param name="obj">Instância de BOCidade que será carregada a partir do banco de dados</param>
    ''' <param name="CodCidade">Definido como parâmetro para carga do objeto.</param>
    ''' <param name="Trans">Utilizar essa transaction sobre a conexão ativa do objeto</param>
    ''' <remarks>Caso o objeto não tenha sido encontrado, a função retorna False.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOCidade, CodCidade As Integer, Optional Trans As Object = Nothing) As Boolean

        ' bRet starts False, so a query that returns no row makes the function return False and
        ' leaves obj untouched.
        Dim bRet As Boolean = False
        ' The connection and reader are declared outside the Try blocks so that the error path can
        ' still close the reader and the connection can be released after the Try has ended.
        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        Dim oDR As SqlDataReader = Nothing

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Nao - Cria uma conexao local
            Try
                ' The connection comes from obj.CurrentDB, so obj must already be an instance.
                ' CarregaArray, which has no object, always uses eDatabases.Producao.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                ' If no connection can be obtained, the exception is thrown at once, because there
                ' is nothing to release yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            strSQL = New StringBuilder
            ' SqlSelect ends with "FROM CIDADES P " and a trailing space, so the WHERE clause can
            ' be appended directly and the alias P is in scope for it.
            strSQL.Append(SqlSelect)

            strSQL.Append("WHERE  P.COD_CIDADE = @COD_CIDADE ")


            Using oCmd As New SqlCommand(strSQL.ToString, oConn)
                ' The key travels as a parameter and is never part of the SQL text, so this query
                ' text is the same for every call.
                oCmd.Parameters.AddWithValue("@COD_CIDADE", CodCidade)

                If Not Trans Is Nothing Then
                    ' ADO.NET rejects a command on a connection with a pending transaction unless
                    ' the command is enlisted in it, so the caller's transaction must be attached
                    ' here.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                ' Only the first row is read. The predicate is on the primary key, so at most one
                ' row is expected.
                If oDR.Read Then
                    bRet = True
                    ' CarregaDR writes into the fields of the caller's instance. obj is not
                    ' replaced, so other references to the same object see the loaded values.
                    CarregaDR(oDR, obj)
                Else
                    bRet = False
                End If

                ' The reader is closed before the connection is released, since a connection
                ' cannot serve another command while a reader is open on it.
                oDR.Close()
            End Using

        Catch err As Exception
            ' On failure the reader may still be open, so it is closed here. The error is kept in
            ' oErrFinal rather than thrown, so that a locally opened connection is still released
            ' below.
            DBControl.FechaDataReader(oDR)
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCIDADESSingular")), err)
        End Try

        'Fecha a conexão, caso ela tenha sido aberta localmente
        If Trans Is Nothing Then
            ' The connection is released only when this method opened it. A caller's transaction
            ' keeps its connection open for later commands.
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oErrFinal Is Nothing) Then
            ' The wrapped error is thrown only after cleanup, so the caller sees the original
            ' exception as InnerException.
            Throw oErrFinal
        End If

        Return (bRet)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Método que carrega uma instância de BOCidade a partir do banco de dados, usando um 
    ''' Index como parâmetro.
    ''' </summary>
    ''' <param name="obj">Instância de BOCidade que será carregada a partir do banco de dados</param>
    ''' <param name="CodEstado">Definido como parâmetro para carga do objeto.</param>
    ''' <param name="Nome">Definido como parâmetro para carga do objeto.</param>
    ''' <param name="Trans">Utilizar essa transaction sobre a conexão ativa do objeto</param>
    ''' <remarks>Caso o objeto não tenha sido encontrado, a função retorna False.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaAK1(ByRef obj As BOCidade, CodEstado As Integer, Nome As String, Optional Trans As Object = Nothing)

        ' The function declares no return type, so it returns an Object holding the Boolean.
        ' Callers that test the result depend on late-bound conversion.
        Dim bRet As Boolean = False
        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        Dim oDR As SqlDataReader = Nothing

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Não - Cria uma conexão local
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                strSQL = New StringBuilder
                strSQL.Append(SqlSelect)
                ' The match is exact on NOME within one state. If several rows share that name and
                ' state, only the first row the server returns is loaded.
                strSQL.Append("WHERE  P.NOME = @NOME ")
                strSQL.Append("AND    P.COD_ESTADO = @COD_ESTADO ")
                
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.Parameters.AddWithValue("@COD_ESTADO", CodEstado)
                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                Else
                    bRet = False
                End If

                oDR.Close()
                ' The reader variable is cleared after closing, so the error path never closes a
                ' reader twice.
                oDR = Nothing
            End Using

        Catch err As Exception
            DBControl.FechaDataReader(oDR)
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCIDADESSingular")), err)
        End Try

        'Fecha a conexão, caso ela tenha sido aberta localmente
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oErrFinal Is Nothing) Then
            Throw oErrFinal
        End If

        Return (bRet)

    End Function

#Region "CarregaListas"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Método que carrega uma lista de BOCidades a partir do banco de dados
    ''' </summary>
    ''' <param name="oList">Um objeto que implemente IListControl</param>
    ''' <param name="Filtro">Filtro que diz como o objeto será carregado</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroCidade, _
                                       oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        Dim bWhere As Boolean = False
        Dim oDR As SqlDataReader = Nothing

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Não - Cria uma conexão local
            Try
                ' Unlike Carrega, which takes the database from the object, this method takes it
                ' from UseDB, which defaults to eDatabases.Producao.
                oConn = DBControl.GetDBConnection(UseDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' A missing filter becomes an empty FiltroCidade, so the CodEstado and CodPais checks
            ' below can read it without a null test. An empty filter adds no conditions.
            If (Filtro Is Nothing) Then Filtro = New FiltroCidade

            Using oCmd As New SqlCommand

                strSQL = New StringBuilder
                strSQL.Append("SELECT	")
                ' A positive nMaxReg limits the row count. For example, 20 yields "SELECT TOP 20 "
                ' before the columns, while 0 or a negative value returns every row.
                If nMaxReg > 0 Then
                    strSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The display column depends on how narrow the filter already is. With a state
                ' filter it is the plain city name. With a country filter it is the state UF, a
                ' backslash and the name. With neither, the country name is prefixed as well.
                ' Column 0 is always the city code.
                If Filtro.CodEstado.HasValue Then
                    strSQL.Append("COD_CIDADE, NOME ")
                    strSQL.Append("FROM	CIDADES AS P ")
                Else
                    If Filtro.CodPais.HasValue Then
                        ' With a state UF of XY and a city name Abc, this column yields "XY\Abc".
                        ' The list text can then tell apart cities with the same name in different
                        ' states.
                        strSQL.Append("P.COD_CIDADE, E.UF + '\' + P.NOME ")
                        strSQL.Append("FROM	CIDADES AS P ")
                        ' The join uses the exact text "ESTADOS E", which MontaFiltros looks for.
                        ' A CodPais filter then compares E.COD_PAIS instead of using a subquery on
                        ' ESTADOS.
                        strSQL.Append(" INNER JOIN ESTADOS E    ON P.COD_ESTADO = E.COD_ESTADO ")
                    Else
                        strSQL.Append("P.COD_CIDADE, PA.NOME + '\' + E.UF + '\' + P.NOME ")
                        strSQL.Append("FROM	CIDADES AS P ")
                        strSQL.Append(" INNER JOIN ESTADOS E    ON P.COD_ESTADO = E.COD_ESTADO ")
                        strSQL.Append(" INNER JOIN PAISES PA    ON E.COD_PAIS = PA.COD_PAIS ")
                    End If
                End If
                ' MontaFiltros appends the filter conditions and sets bWhere through ByRef, so the
                ' exclusion clause below knows whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, strSQL, oCmd, bWhere)

                'exceção de ids, para evitar a repetição de informações na tela de carga de região
                If Not oExceptionList Is Nothing Then
                    ' oExceptionList is late-bound and must expose an Items collection with Count.
                    ' Its items are the cities to leave out of the result, so entries already on
                    ' screen are not offered again.
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            strSQL.Append(" WHERE ")
                            bWhere = True
                        Else
                            strSQL.Append(" AND ")
                        End If
                        strSQL.Append(" COD_CIDADE NOT IN ( ")
                        Dim strIDs As StringBuilder = New StringBuilder
                        For Each item As SyleNia.ListItem In oExceptionList.Items
                            Dim nIdCidade As Integer
                            ' Only values that parse as integers are added, and anything else is
                            ' skipped. For example, item values "3", "x" and "7" produce "3,7"
                            ' inside the NOT IN list.
                            If Integer.TryParse(item.Value, nIdCidade) Then
                                If strIDs.Length > 0 Then
                                    strIDs.Append(",")
                                End If
                                strIDs.Append(nIdCidade.ToString)
                            End If
                        Next
                        strSQL.Append(strIDs.ToString)
                        strSQL.Append(" ) ")
                    End If
                End If

                'Adiciona ordenação padrão de acordo com a implementação de cada objeto
                strSQL.Append("ORDER BY 2 ")

                ' The ORDER BY 2 appended above sorts by the second selected column, which is the
                ' display text built earlier, so the list appears in order of that text and not of
                ' the code.
                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                ' Items are cleared only after the query has started successfully. If building or
                ' running the command fails, the list keeps its previous contents.
                oList.Items.Clear()
                Do While oDR.Read

                    ' Each list item is built from the display text in column 1, with NULL turned
                    ' into an empty string, and the city code in column 0 as a string. That code
                    ' is what the exclusion list parses back with Integer.TryParse.
                    oList.Items.Add(New SyleNia.ListItem(If(oDR.IsDBNull(1), String.Empty, CStr(oDR(1))), CStr(oDR(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch err As Exception
            DBControl.FechaDataReader(oDR)
            ' The message is formatted from the plural table name, in contrast with the single-row
            ' loaders, which use the singular name.
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCIDADESPlural")), err)
        End Try

        'Fecha a conexão, caso ela tenha sido aberta localmente
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oErrFinal Is Nothing) Then
            Throw oErrFinal
        End If

    End Sub
#End Region

#Region "Métodos Estáticos de Consulta"

    ''' <summary>
    ''' Método que carrega um array de BOCidade a partir do banco de dados
    ''' </summary>
    ''' <param name="Filtro">Filtro que diz como o objeto será carregado</param>
    ''' <param name="nMaxReg">Quantidade máxima de registros que devem ser retornados (0 para todos)</param>
    Public Shared Function CarregaArray(Filtro As FiltroCidade, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOCidade()

        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        Dim bWhere As Boolean = False
        Dim oDR As SqlDataReader = Nothing
        ' Rows are collected in an untyped ArrayList and converted to a typed BOCidade array only
        ' at the end. An empty result gives a zero-length array, not Nothing.
        Dim oArray As New ArrayList
        Dim oItem As BOCidade

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Não - Cria uma conexão local
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                strSQL = New StringBuilder
                strSQL.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' StringBuilder.Replace changes every occurrence of "SELECT". It runs before
                    ' MontaFiltros on purpose: at this point the builder holds only SqlSelect,
                    ' which contains the word once. Filter subqueries added later contain their
                    ' own SELECT and must not receive the TOP. For example, nMaxReg = 50 gives
                    ' "SELECT TOP 50" followed by the column list.
                    strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' Filtro may be Nothing here, which MontaFiltros treats as no conditions.
                MontaFiltros(Filtro, strSQL, oCmd, bWhere)

                oCmd.CommandText = strSQL.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                Do While oDR.Read
                    ' A new BOCidade is created for each row, so the array elements are
                    ' independent objects.
                    oItem = New BOCidade
                    CarregaDR(oDR, oItem)
                    oArray.Add(oItem)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch err As Exception
            DBControl.FechaDataReader(oDR)
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCIDADESPlural")), err)
        End Try

        'Fecha a conexão, caso ela tenha sido aberta localmente
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oErrFinal Is Nothing) Then
            Throw oErrFinal
        End If

        Return CType(oArray.ToArray(GetType(BOCidade)), BOCidade())
    End Function

#End Region

    Protected Shared Sub MontaFiltros(Filtro As FiltroCidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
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
            If Filtro.CodCidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CIDADE = @CodCidade ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If
            ' CodCidadeI and CodCidadeF set inclusive bounds and can be used alone or together.
            ' For example, 10 and 20 match codes 10 through 20, both ends included.
            If Filtro.CodCidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CIDADE >= @CodCidadeI ")
                oCmd.Parameters.AddWithValue("@CodCidadeI", Filtro.CodCidadeI.Value)
            End If
            If Filtro.CodCidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CIDADE <= @CodCidadeF ")
                oCmd.Parameters.AddWithValue("@CodCidadeF", Filtro.CodCidadeF.Value)
            End If
            If Filtro.CodEstado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTADO = @CodEstado ")
                oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
            End If
            If Filtro.CodEstadoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTADO >= @CodEstadoI ")
                oCmd.Parameters.AddWithValue("@CodEstadoI", Filtro.CodEstadoI.Value)
            End If
            If Filtro.CodEstadoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTADO <= @CodEstadoF ")
                oCmd.Parameters.AddWithValue("@CodEstadoF", Filtro.CodEstadoF.Value)
            End If
            ' The name is compared with LIKE and passed as given, so callers must add wildcards
            ' themselves. Without them the match is exact. A Nothing name compares equal to
            ' String.Empty in Visual Basic, so it adds no condition.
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
            If Filtro.CodPais.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The builder text is searched for an ESTADOS join. If one exists, its alias E is
                ' used directly. Otherwise the country is reached through a subquery on ESTADOS,
                ' which works for queries built on SqlSelect alone.
                If sb.ToString.Contains("ESTADOS AS E") Or sb.ToString.Contains("ESTADOS E") Then
                    sb.Append("	E.COD_PAIS = @CodPais ")
                Else
                    sb.Append("	P.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WHERE COD_PAIS = @CodPais ) ")
                End If
                oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
            End If
            ' True keeps cities that have at least one neighbourhood in BAIRROS listed in
            ' REGIOES_LOCAIS, and False keeps cities with none. CodPessoa has an effect only
            ' inside this block, where it narrows the regions to those linked to that person in
            ' PESSOAS_REGIOES.
            If Filtro.EmRegiaoExistente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CIDADE ")
                If Filtro.EmRegiaoExistente.Value Then
                    sb.Append("IN ")
                Else
                    sb.Append("NOT IN ")
                End If
                sb.Append(" (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO IN ")
                sb.Append(" (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_BAIRRO=BAIRROS.COD_BAIRRO ")
                If Filtro.CodPessoa.HasValue Then
                    sb.Append(" AND COD_REGIAO IN (SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa ) ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
                End If
                ' Closes both nested subqueries opened above: the one on BAIRROS and the one on
                ' REGIOES_LOCAIS.
                sb.Append(" ))")
            End If

            ' True requires the city to have at least one BAIRROS row with ATIVO = '1', and False
            ' requires it to have none. The subquery is correlated on P.COD_CIDADE.
            If Filtro.ContemBairroAtivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.ContemBairroAtivo.Value Then
                    sb.Append(" NOT")
                End If
                sb.Append(" EXISTS (")
                sb.Append("    SELECT 1 ")
                sb.Append("    FROM BAIRROS B ")
                sb.Append("    WHERE B.COD_CIDADE = P.COD_CIDADE ")
                sb.Append("      AND B.ATIVO = '1'")
                sb.Append(")")
            End If

            ' Like the active-neighbourhood filter, with an extra requirement: the active
            ' neighbourhood must also appear in REGIOES_LOCAIS.
            If Filtro.CidadeContemBairroValido.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.CidadeContemBairroValido.Value Then
                    sb.Append(" NOT")
                End If
                sb.Append(" EXISTS (")
                sb.Append("    SELECT 1 ")
                sb.Append("    FROM BAIRROS B ")
                sb.Append("    WHERE B.COD_CIDADE = P.COD_CIDADE ")
                sb.Append("      AND B.ATIVO = '1'")
                sb.Append("      AND B.COD_BAIRRO IN (")
                sb.Append("          SELECT RL.COD_BAIRRO ")
                sb.Append("          FROM REGIOES_LOCAIS RL ")
                sb.Append("          WHERE RL.COD_BAIRRO = B.COD_BAIRRO")
                sb.Append("      )")
                sb.Append(")")
            End If

            ' The stamp is formatted into the SQL text and compared with the INT form of TSTAMP,
            ' selecting rows whose stamp is greater than the given value. For example, 1200
            ' produces " CAST(P.TSTAMP AS INT) > 1200 ".
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            ' True keeps cities whose code appears in SOS_FAVORITOS_CIDADES, and False adds NOT so
            ' that only the others remain. HasValue was checked first, so the negation below acts
            ' on a real Boolean.
            If Filtro.SOSDaldaren.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.SOSDaldaren Then
                    sb.Append("NOT ")
                End If
                sb.Append(" P.COD_CIDADE IN ( SELECT COD_CIDADE FROM SOS_FAVORITOS_CIDADES) ")
            End If

        End If
    End Sub
    ''' <summary>
    ''' The column list shared by Carrega, CarregaAK1 and CarregaArray. TSTAMP is cast to INT here,
    ''' so CarregaDR can read it as an Integer and Salva can compare the same INT form when it
    ''' updates. The table keeps the alias P, which MontaFiltros relies on.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	ATIVO ")
        sb.Append("	,COD_CIDADE ")
        sb.Append("	,COD_ESTADO ")
        sb.Append("	,NOME ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CIDADES P ")
        Return (sb.ToString)
    End Function
    ''' <summary>
    ''' Columns are read by name, so their order in SqlSelect does not matter, but all five must be
    ''' present in the result. A NULL column becomes Nothing in the object, except NOME, which
    ''' becomes an empty string. This matches ParametrosSqlCommand, which writes an empty name back
    ''' as NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOCidade)
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_CIDADE") IsNot DBNull.Value Then
            obj._CodCidade = CType(oDR("COD_CIDADE"), Integer?)
        Else
            obj._CodCidade = Nothing
        End If
        If oDR("COD_ESTADO") IsNot DBNull.Value Then
            obj._CodEstado = CType(oDR("COD_ESTADO"), Integer?)
        Else
            obj._CodEstado = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' CodCidade decides the operation: an object with no code is inserted, and one with a code is
    ''' updated under the stamp check. The main table and the mirror table change in one
    ''' transaction. If the caller passes a transaction, this method never commits or rolls it back,
    ''' and any failure is left for the caller to handle.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOCidade, Optional Trans As Object = Nothing)
        'Origens possíveis de uma transaction
        '  DBTransactionItem.Salva
        '  DBTransactionGroup.Salva
        Dim bIsInsert As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        ' bSubTrans records whether the transaction belongs to the caller. It controls commit,
        ' rollback and connection release throughout the method.
        Dim bSubTrans As Boolean

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Não - Cria uma conexão local
            bSubTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            bSubTrans = True

            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Se não houver uma transaction inicializada
            If bSubTrans = False Then
                'Inicia um transação com o banco de dados para garantir a integridade
                'de gravação entre as tabelas
                Trans = oConn.BeginTransaction
            End If
            ' Trans is a ByVal parameter, so replacing it with the local transaction above does
            ' not change the caller's variable.
            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                ' When a linked server is used, the session is put into XACT_ABORT mode before any
                ' change. SQL Server requires this for data modifications against a linked server
                ' inside a transaction, and it makes a runtime error roll back the whole
                ' transaction.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                strSQL = New StringBuilder
                With oCmd
                    ' COD_CIDADE is left out of the INSERT column list, so the server generates
                    ' it. The generated value is read back after the statement runs.
                    If obj._CodCidade.HasValue = False Then
                        bIsInsert = True
                        strSQL.Append("INSERT INTO CIDADES( ")
                        strSQL.Append("	ATIVO ")
                        strSQL.Append("	,COD_ESTADO ")
                        strSQL.Append("	,NOME ")
                        strSQL.Append(") VALUES ( ")
                        strSQL.Append("	@ATIVO ")
                        strSQL.Append("	,@COD_ESTADO ")
                        strSQL.Append("	,@NOME ")
                        strSQL.Append(") ")
                    Else
                        strSQL.Append("UPDATE CIDADES SET ")
                        strSQL.Append("	ATIVO = @ATIVO ")
                        strSQL.Append("	,COD_ESTADO = @COD_ESTADO ")
                        strSQL.Append("	,NOME = @NOME ")
                        strSQL.Append("WHERE	COD_CIDADE = @COD_CIDADE ")
                        ' Optimistic concurrency. The row is updated only if its rowversion still
                        ' equals the INT value read at load, once cast to INT. Any save in
                        ' between changes the rowversion, so no row matches.
                        strSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Adds @ATIVO, @COD_ESTADO and @NOME, plus @COD_CIDADE when the object has a
                    ' code, so an insert command carries no key parameter.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = strSQL.ToString
                    ' A row count of zero on the update means the row was deleted or its stamp has
                    ' changed since it was loaded. Exit Try skips the mirror write, Finally still
                    ' runs, and the error is thrown at the end of the method.
                    If .ExecuteNonQuery() = 0 Then
                        oErrFinal = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCIDADESSingular")))
                        If Not bSubTrans Then
                            ' Only a transaction this method began is rolled back here. In a
                            ' caller's transaction, the error is raised and the caller decides
                            ' what to do.
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' The mirror table lives in the database named by DBControl.UserDW. With a linked
                ' server, the name also gets the SAPH_Historico prefix.
                Dim sTabela As String
                If DBControl.UtilizarLinkServer Then
                    sTabela = String.Format("SAPH_Historico.{0}.dbo.CIDADES", DBControl.UserDW)
                Else
                    sTabela = String.Format("{0}.dbo.CIDADES", DBControl.UserDW)
                End If

                strSQL = New StringBuilder
                If bIsInsert Then

                    ' The parameters are cleared because SELECT @@IDENTITY takes none, and because
                    ' the mirror insert needs @COD_CIDADE, which the first insert did not have.
                    oCmd.Parameters.Clear()

                    ' @@IDENTITY returns the last identity value generated in this session. It
                    ' runs right after the CIDADES insert, before the mirror insert.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The new code is stored on the object before the parameters are rebuilt, so
                    ' ParametrosSqlCommand now adds @COD_CIDADE for the mirror row.
                    obj._CodCidade = CInt(oCmd.ExecuteScalar)

                    strSQL.Append(String.Format("INSERT INTO {0}(ATIVO, COD_CIDADE, COD_ESTADO, NOME ", sTabela))
                    strSQL.Append(") VALUES ( ")
                    strSQL.Append("	@ATIVO ")
                    strSQL.Append("	,@COD_CIDADE ")
                    strSQL.Append("	,@COD_ESTADO ")
                    strSQL.Append("	,@NOME ")
                    strSQL.Append(") ")
                Else
                    ' The mirror update is rebuilt without @TSTAMP, because only the main table
                    ' carries the concurrency check.
                    oCmd.Parameters.Clear()

                    strSQL.Append(String.Format("UPDATE {0} SET ", sTabela))
                    strSQL.Append("	ATIVO = @ATIVO ")
                    strSQL.Append("	,COD_ESTADO = @COD_ESTADO ")
                    strSQL.Append("	,NOME = @NOME ")
                    strSQL.Append("WHERE	COD_CIDADE = @COD_CIDADE ")
                End If

                ParametrosSqlCommand(oCmd, obj)

                oCmd.CommandText = strSQL.ToString
                ' Zero rows here means the mirror table has no row with this code. The change is
                ' rolled back as in the main-table case.
                If oCmd.ExecuteNonQuery() = 0 Then
                    oErrFinal = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabBASESSingular")))
                    If Not bSubTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CIDADES WHERE COD_CIDADE = @COD_CIDADE"
                oCmd.Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            'Executa o Commit das alterações.
            'No banco de dados
            If Not bSubTrans Then
                ' The commit happens only for a transaction this method began. Inside a caller's
                ' transaction, nothing is final until the caller commits.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch err As SqlException
            ' A duplicate-key error gets a message stating that the name cannot be repeated. Any
            ' other SQL error gets the generic save message.
            If err.Number = SQL_CHAVE_DUPLICADA Or err.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCIDADESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmCidadesColNOME"))), err)
            Else
                oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCIDADESSingular")), err)

            End If
            ' A transaction that is already finished has no Connection, so the check avoids
            ' calling Rollback on a transaction that can no longer be rolled back, while it is
            ' still disposed.
            If Not bSubTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The throw happens inside the Catch, so Finally runs first: it clears the code and
            ' stamp on a failed insert and releases a local connection.
            Throw oErrFinal
        Catch err As Exception
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCIDADESSingular")), err)
            If Not bSubTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErrFinal
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bIsInsert AndAlso oErrFinal IsNot Nothing Then obj._CodCidade = Nothing : obj._Tstamp = Nothing
            'Fecha a conexão, caso ela tenha sido aberta localmente
            If bSubTrans = False Then
                ' Runs on every path, because it sits in Finally. A connection belonging to a
                ' caller's transaction is left open.
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with an error only after an Exit Try for a zero row count, because both Catch
        ' blocks throw directly.
        If Not (oErrFinal Is Nothing) Then
            Throw oErrFinal
        End If
    End Sub

    ''' <summary>
    ''' Método que apaga um objeto BOCidade no banco de dados.
    ''' </summary>
    ''' <param name="obj">Instância de BOCidade que será apagada do banco de dados</param>
    ''' <param name="Trans">Utilizar essa transaction sobre a conexão ativa do objeto</param>
    ''' <remarks>Em caso de erro de concorrência, uma exceção será retornada.</remarks>
    Public Shared Sub Remove(ByRef obj As BOCidade, Optional Trans As Object = Nothing)
        ' Deletes the row from CIDADES and then the matching row from the mirror table, in one
        ' transaction. Ownership rules match Salva: a caller's transaction is never committed,
        ' rolled back or released here.
        Dim oConn As SqlConnection = Nothing
        Dim oErrFinal As ApplicationException = Nothing
        Dim strSQL As StringBuilder
        Dim bSubTrans As Boolean

        'Checa se está sendo utilizada uma transaction
        If Trans Is Nothing Then
            'Não - Cria uma conexão local
            bSubTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), err)
            End Try
        Else
            bSubTrans = True

            'Utiliza a conexão já definida para a transaction
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            'Se não houver uma transaction inicializada
            If bSubTrans = False Then
                'Inicia um transação com o banco de dados para garantir a integridade
                'de gravação entre as tabelas
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd

                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    strSQL = New StringBuilder
                    strSQL.Append("DELETE FROM CIDADES ")
                    strSQL.Append("WHERE	COD_CIDADE = @COD_CIDADE ")
                    ' obj._CodCidade must have a value. Reading .Value on an empty Nullable
                    ' throws, and the general Catch turns that into a removal error.
                    .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)

                    .CommandText = strSQL.ToString
                    ' The row count is not examined here.
                    .ExecuteNonQuery()

                    'Limpamos a instrução SQL
                    strSQL = New StringBuilder

                    ' The mirror delete puts the integer code straight into the SQL text and picks
                    ' the table name the same way Salva does.
                    If DBControl.UtilizarLinkServer Then
                        strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_CIDADE = {0} ", _
                                                    obj._CodCidade.Value, String.Format("SAPH_Historico.{0}.dbo.CIDADES", DBControl.UserDW)))
                    Else
                        strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_CIDADE = {0} ", _
                                                    obj._CodCidade.Value, String.Format("{0}.dbo.CIDADES", DBControl.UserDW)))
                    End If

                    .CommandText = strSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            'Executa o Commit das alterações.
            'No banco de dados
            If bSubTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch err As SqlException
            ' A dependency error, such as other rows still referring to this city, gets its own
            ' message. Unlike in Salva, both Catch blocks only record the error, and the throw
            ' comes after the connection is released.
            If err.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCIDADESSingular")), err)
            Else
                oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCIDADESSingular")), err)
            End If
            If bSubTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch err As Exception
            oErrFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCIDADESSingular")), err)
            If bSubTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        'Fecha a conexão, caso ela tenha sido aberta localmente
        If bSubTrans = False Then
            ' Released outside the Try, so this also runs after either Catch block has recorded an
            ' error.
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oErrFinal Is Nothing) Then
            Throw oErrFinal
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOCidade)
        With oCmd
            If obj._CodCidade.HasValue Then
                .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._CodEstado.HasValue Then
                .Parameters.AddWithValue("@COD_ESTADO", obj._CodEstado.Value)
            Else
                .Parameters.Add("@COD_ESTADO", SqlDbType.Int)
                .Parameters("@COD_ESTADO").Value = DBNull.Value
            End If
            ' An empty name is written as NULL, and CarregaDR reads NULL back as an empty string,
            ' so the value survives a save and reload unchanged.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

        End With
    End Sub

End Class
