' Maps the APRESENTACOES table to BOApresentacao objects: it loads one row by code or by name,
' loads filtered rows into an array, a DataTable or a list control, and inserts, updates and
' deletes rows. Each public method follows the same sequence: it defaults Opcoes with
' InicializaMAT, calls InicializaConnection, builds SQL from SqlSelect and extends it with
' MontaFiltros, executes through Opcoes, turns any error into an ApplicationException, calls
' FinalizaConnection and then rethrows. Read methods pass False to FinalizaConnection and write
' methods pass True. CarregaDR copies rows into objects by the column names SqlSelect produces,
' and Salva uses the TSTAMP read there as an INT to reject updates of rows changed since they were
' loaded.
Imports TeldeRex
Imports SyleNia

Public Class DBApresentacao

    Friend BOApresentacao As Object

    ''' <summary>
    ''' Returns True only when a row with this code exists, in which case obj is filled from it;
    ''' with no match obj is left untouched and False is returned. Any error is stored, not thrown
    ''' at once, so FinalizaConnection still runs before the exception leaves the method.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOApresentacao, CodApresentacao As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean

        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bCarregado As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)

        Try

            sSql = New System.Text.StringBuilder()
            sSql.Append(SqlSelect())
            ' SqlSelect ends with "FROM APRESENTACOES P " and a trailing space, so the WHERE
            ' clause can be appended directly.
            sSql.Append("WHERE  COD_APRESENTACAO = @COD_APRESENTACAO ")

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_APRESENTACAO", CodApresentacao)
                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
                ' Only the first row is read; any further rows are ignored.
                If oDR.Read Then
                    bCarregado = True
                    DBApresentacao.CarregaDR(oDR, obj)
                End If
                oDR.Close()



            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            ' The converted exception is thrown at the end, after FinalizaConnection.
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oException Is Nothing Then Throw oException
        Return bCarregado

    End Function


    ''' <summary>
    ''' Same flow as Carrega, but the row is found by NOME with "=", not LIKE as in MontaFiltros, so
    ''' wildcard characters in Nome match only themselves.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOApresentacao, ByVal Nome As String, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bCarregado As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append(SqlSelect())
                sSql.Append("WHERE  NOME = @NOME ")

                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
                If oDR.Read Then
                    bCarregado = True
                    DBApresentacao.CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR means that, if a later step fails, the Catch hands Nothing to
                ' FechaDataReader rather than a reader that is already closed.
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oException Is Nothing Then Throw oException
        Return bCarregado
    End Function

    ''' <summary>
    ''' Carrega um RadComboBox ou DropDownList passado como parâmetro, baseado em um FiltroApresentacao e uma lista de Exceção
    ''' </summary>
    ''' <param name="oList">DropDownList ou RadComboBox a ser populado.</param>
    ''' <param name="Filtro">Filtros que indicam quais Apresentacaos devem compor o RadComboBox ou DropDownList.</param>
    ''' <param name="oExceptionList">RadComboBox com a lista das Apresentacaos que devem ser removidas do RadComboBox.</param>
    ''' <param name="Opcoes">Conexao que será usada na carga. Pode ser uma conexão transacional.</param>
    ''' <param name="MaxReg">Máximo de registro que vão ser incluidos no RadComboBox ou DropDownList.</param>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroApresentacao, oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)

        ' oList and oExceptionList are late-bound, so they must expose Items with Count, Clear and
        ' Add, and every item in oExceptionList must be a ListItem, or the For Each cast fails and
        ' the error surfaces through ExceptionInConsulta.
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlClient.SqlCommand()

                sSql = New System.Text.StringBuilder()

                ' This query selects only two columns and does not use SqlSelect or CarregaDR;
                ' column 0 is the code and column 1 the name, and both ORDER BY 2 and the ListItem
                ' built below depend on that order.
                sSql.Append("SELECT" + vbTab)
                ' MaxReg of zero or less means no limit; MaxReg = 20 gives "SELECT", a tab, then
                ' "TOP 20 COD_APRESENTACAO, NOME".
                If MaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If

                sSql.Append("COD_APRESENTACAO, NOME ")
                ' The alias P is required because MontaFiltros prefixes each column with "P.".
                sSql.Append("FROM" + vbTab + "APRESENTACOES AS P ")

                ' bWhere comes back True if MontaFiltros wrote a WHERE, so the exclusion clause
                ' knows whether to start with WHERE or AND.
                DBApresentacao.MontaFiltros(Filtro, sSql, oCmd, bWhere)

                ' Each excluded value gets its own parameter; three items give "COD_APRESENTACAO
                ' NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". A missing or empty exception list
                ' adds no clause.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSql.Append(" AND ")
                    End If
                    sSql.Append(" COD_APRESENTACAO NOT IN ( ")
                    Dim oAux = New Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each item As ListItem In oExceptionList.Items
                        If oAux.Length > 0 Then oAux.Append(",")
                        oAux.Append("@EXCECAO" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, item.Value)
                        nExcecao += 1
                    Next
                    sSql.Append(oAux.ToString)
                    sSql.Append(" ) ")
                End If

                sSql.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
                ' The list is cleared only after the query has run, so if ExecutaDataReader fails
                ' the control keeps its previous items.
                oList.Items.Clear()
                While oDR.Read
                    ' The name becomes the item text and the code its value.
                    oList.Items.Add(New ListItem(oDR.Item(1), oDR.Item(0)))
                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oException Is Nothing Then Throw oException

    End Sub

    ''' <summary>
    ''' Returns every matching row as a BOApresentacao, and an empty array when nothing matches; a
    ''' null Filtro returns all rows up to MaxReg.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroApresentacao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOApresentacao()

        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim vObj As BOApresentacao
        Dim oColl As New ArrayList()

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)


        Try

            Using oCmd As New SqlClient.SqlCommand()

                sSql = New System.Text.StringBuilder()
                sSql.Append(DBApresentacao.SqlSelect())
                If MaxReg > 0 Then
                    ' At this point the builder holds only SqlSelect, which contains "SELECT"
                    ' once, so MaxReg = 5 yields "SELECT TOP 5", a tab, then "ATIVO". No ORDER BY
                    ' is added, so this query does not determine which rows TOP keeps.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                DBApresentacao.MontaFiltros(Filtro, sSql, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)
                While oDR.Read
                    vObj = New BOApresentacao
                    DBApresentacao.CarregaDR(oDR, vObj)
                    oColl.Add(vObj)
                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oException Is Nothing Then Throw oException

        Return DirectCast(oColl.ToArray(GetType(BOApresentacao)), BOApresentacao())

    End Function
    ''' <summary>
    ''' Returns the same columns as SqlSelect, in a DataTable filled by ExecutaDataAdapter; no
    ''' reader is involved, so the Catch has nothing to close.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroApresentacao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Dim oException As ApplicationException = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append(SqlSelect())
                If MaxReg > 0 Then
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSql, oCmd, bWhere)
                oDT = Opcoes.ExecutaDataAdapter(oCmd, sSql.ToString)
            End Using

        Catch ex As Exception
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not oException Is Nothing Then Throw oException

        Return oDT

    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroApresentacao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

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

            If Filtro.CodApresentacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO = @CodApresentacao ")
                oCmd.Parameters.AddWithValue("@CodApresentacao", Filtro.CodApresentacao.Value)
            End If

            ' CodApresentacaoI and CodApresentacaoF are inclusive bounds and may be used
            ' separately or together to form a range.
            If Filtro.CodApresentacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO >= @CodApresentacaoI ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoI", Filtro.CodApresentacaoI.Value)
            End If

            If Filtro.CodApresentacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO <= @CodApresentacaoF ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoF", Filtro.CodApresentacaoF.Value)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so both skip this filter. The
            ' value is bound exactly as given, so without wildcard characters LIKE acts as an
            ' exact match.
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

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps rows whose stamp, cast to INT as in SqlSelect, is strictly greater than
                ' the given value; that value is written into the SQL text rather than bound as a
                ' parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The column names ATIVO, COD_APRESENTACAO, NOME and TSTAMP are the ones CarregaDR reads by
    ''' name, and the alias P is the one MontaFiltros uses; changing either here breaks those
    ''' methods.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As New System.Text.StringBuilder()
        sSql.Append("SELECT	ATIVO ")
        sSql.Append("	,COD_APRESENTACAO ")
        sSql.Append("	,NOME ")
        sSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sSql.Append("FROM	APRESENTACOES P ")
        Return sSql.ToString()
    End Function

    ''' <summary>
    ''' A DBNull in ATIVO, COD_APRESENTACAO or TSTAMP sets the field to Nothing, but a DBNull in
    ''' NOME sets it to String.Empty; Salva stores an empty name back as NULL, so the mapping works
    ''' the same in both directions.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOApresentacao)

        If Not oDR.Item("ATIVO") Is DBNull.Value Then
            obj._Ativo = oDR.Item("ATIVO")
        Else
            obj._Ativo = Nothing
        End If


        If Not oDR.Item("COD_APRESENTACAO") Is DBNull.Value Then
            obj._CodApresentacao = oDR.Item("COD_APRESENTACAO")
        Else
            obj._CodApresentacao = Nothing
        End If


        If Not oDR.Item("NOME") Is DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else
            obj._Nome = String.Empty
        End If

        If Not oDR.Item("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' A missing code means INSERT and a present code means UPDATE guarded by the loaded TSTAMP.
    ''' After a successful write the new code (on insert) and the current stamp are read back into
    ''' obj, so a later Salva of the same object compares against fresh values.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOApresentacao, Optional Opcoes As BOOpcoes = Nothing)
        Dim oException As ApplicationException = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bInsert As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)
        ' Commit and rollback below happen only when this is False, which leaves a transaction
        ' owned by the caller for the caller to finish.
        Dim bTransExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                With oCmd
                    sSql = New System.Text.StringBuilder()

                    ' The insert supplies only ATIVO and NOME; the code is read back afterwards
                    ' with @@IDENTITY and the stamp with the SELECT that follows.
                    If Not obj._CodApresentacao.HasValue Then
                        bInsert = True
                        sSql.Append("INSERT INTO APRESENTACOES( ")
                        sSql.Append("	ATIVO ")
                        sSql.Append("	,NOME ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append("	@ATIVO ")
                        sSql.Append("	,@NOME ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE APRESENTACOES SET ")
                        sSql.Append("	ATIVO = @ATIVO ")
                        sSql.Append("	,NOME = @NOME ")
                        sSql.Append("WHERE	COD_APRESENTACAO = @COD_APRESENTACAO ")
                        .Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
                        ' TSTAMP was read as INT in SqlSelect and is compared as INT here.
                        ' The update therefore matches only if the row is unchanged since it was
                        ' loaded.
                        sSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        ' A null ATIVO is bound as a Bit-typed DBNull, so the parameter has an
                        ' explicit type although there is no value to infer one from.
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If

                    ' An empty name is stored as NULL, the reverse of the String.Empty mapping in
                    ' CarregaDR.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    ' Zero rows affected means no row had this code with the loaded TSTAMP. The
                    ' error is kept, a transaction of this method is rolled back and GoTo skips
                    ' the commit, then it is thrown after Finally.
                    If Opcoes.ExecutaNonQuery(oCmd, sSql.ToString) = 0 Then
                        oException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bTransExterna Then Opcoes.RollbackTransacao(True)
                        GoTo Ending
                    End If
                End With

                If bInsert Then
                    ' oCmd is reused with ExecuteScalar directly rather than through Opcoes, which
                    ' relies on it keeping the connection set by ExecutaNonQuery; clearing the
                    ' parameters first avoids adding a duplicate @COD_APRESENTACAO.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY comes back as a decimal, so CInt converts it to the integer code.
                    obj._CodApresentacao = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM APRESENTACOES WHERE COD_APRESENTACAO = @COD_APRESENTACAO"
                oCmd.Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())

            End Using

            ' Reached only when the write affected rows; the zero-rows path jumps past it.
            If Not bTransExterna Then Opcoes.CommitTransacao(True)

Ending:

        Catch ex As Exception
            ' Any other failure is wrapped together with the resource key of the name column,
            ' rolled back when this method owns the transaction, and thrown; the Finally block
            ' still runs.
            oException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmApresentacoesColNome")
            If Not bTransExterna Then Opcoes.RollbackTransacao(True)
            Throw oException
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso oException IsNot Nothing Then obj._CodApresentacao = Nothing : obj._Tstamp = Nothing
            ' Runs on every path, including the GoTo path and the rethrow from Catch.
            Opcoes.FinalizaConnection(True)
        End Try
        ' Reached with an exception only on the zero-rows path, which sets oException without
        ' throwing.
        If Not oException Is Nothing Then Throw oException

    End Sub

    ''' <summary>
    ''' Saves a BOApresentacaoRemocao for the code and then deletes the row, both through the same
    ''' Opcoes after IniciaTransacao. A delete that affects no rows is not treated as an error, and
    ''' an obj without a code makes .Value throw, which the Catch converts with ExceptionInExclusao.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOApresentacao, Optional Opcoes As BOOpcoes = Nothing)

        Dim oException As ApplicationException = Nothing
        Dim sSql As System.Text.StringBuilder

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabApresentacoesSingular"), eGenero.Feminino)
        Dim bTransExterna As Boolean = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Dim oRemocao As BOApresentacaoRemocao = New BOApresentacaoRemocao()
            oRemocao.CodApresentacao = obj._CodApresentacao.Value
            ' The removal record is written before the DELETE, so if it fails the row is never
            ' deleted.
            oRemocao.Salva(Opcoes)

            Using oCmd As New SqlClient.SqlCommand()
                    sSql = New System.Text.StringBuilder()
                    sSql.Append("DELETE FROM APRESENTACOES ")
                    sSql.Append("WHERE COD_APRESENTACAO = @COD_APRESENTACAO ")
                    oCmd.Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
                    Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
                End Using
                If Not bTransExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            oException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTransExterna Then Opcoes.RollbackTransacao(True)
        Finally
            ' The connection is finalized on both the success and the failure path before any
            ' exception is rethrown.
            Opcoes.FinalizaConnection(True)
        End Try

        If Not oException Is Nothing Then Throw oException

    End Sub

End Class
