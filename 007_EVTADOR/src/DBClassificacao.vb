Imports System.Text
Imports TeldeRex
Imports EVTADOR.BOClassificacao
Imports EVTADOR.DALClassificacao

Public Class DBClassificacao

    Friend BOClassificacao As Object

#Region "Funções de carga"

    ''' <summary>
    ''' Carrega um determinado objeto a partir da sua chave primária.
    ''' </summary>
    ''' <param name="obj">Objeto (ByRef)</param>
    ''' <param name="CodClassificacao">CodClassificacao (Integer)</param>
    ''' <param name="Trans">Transação de banco de dados (default null)</param>
    ''' <returns>True se o objeto foi encontrado</returns>
    ''' <remarks>Levanta uma exceção em caso de erro</remarks>
    Public Shared Function Carrega(ByRef obj As BOClassificacao,
     ByVal CodClassificacao As Integer,
     Optional ByVal Trans As Object = Nothing) As Boolean

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' With no transaction given, this method opens and releases its own connection. With a
        ' transaction, it uses the transaction's connection and leaves it open. Trans is
        ' late-bound, so Connection is resolved at run time.
        If Trans Is Nothing Then
            Try
                DB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' Connection failures are thrown at once because no connection is held yet. Later
                ' errors are deferred so the connection can be released first.
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End Try
        Else
            DB = Trans.Connection
        End If

        'Carrega o objeto
        Try
            sSql = New StringBuilder
            sSql.Append(SqlSelect)
            sSql.Append("WHERE  P.COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")

            Using oCmd As New SqlClient.SqlCommand(sSql.ToString, DB)
                oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO", CodClassificacao)
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                ' Returns False without touching obj when no row matches the key.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            ' The error is kept in oAppEx rather than thrown here, so the connection release below
            ' always runs before it is rethrown.
            oAppEx = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DB)
        End If
        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If
        Return bRet

    End Function


    ''' <summary>
    ''' Carrega um determinado objeto a partir da sua chave alternativa AK1.
    ''' </summary>
    ''' <param name="obj">Objeto (ByRef)</param>
    ''' <param name="Nome">Nome (String)</param>
    ''' <param name="Trans">Transação de banco de dados (default nothing)</param>
    ''' <returns>True se o objeto foi encontrado</returns>
    ''' <remarks>Levanta uma exceção em caso de erro</remarks>
    Public Shared Function CarregaAK1(ByRef obj As BOClassificacao,
     ByVal Nome As String,
     Optional ByVal Trans As Object = Nothing)

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Without a transaction this connects to obj.CurrentDB.
                DB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End Try
        Else
            DB = Trans.Connection
        End If

        'Carrega o objeto
        Try
            Using oCmd As New SqlClient.SqlCommand

                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                ' NOME is compared with equality here, not LIKE, so the match is exact under the
                ' column's collation.
                sSql.Append("WHERE  P.NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = DB
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DB)
        End If
        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If
        Return bRet

    End Function


    ''' <summary>
    ''' Carrega uma coleção de objetos na lista fornecida como parâmetro (oList).
    ''' </summary>
    ''' <param name="oList">Lista (ByVal)</param>
    ''' <param name="Filtro">Objeto com os filtros aplicados na carga</param>
    ''' <param name="oExceptionList">Lista de itens proibidos</param>
    ''' <param name="nMaxReg">Número máximo de registros retornados (default 0)</param>
    ''' <param name="Trans">Transação de banco de dados (default nothing)</param>
    ''' <remarks>Levanta uma exceção em caso de erro</remarks>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
     ByVal Filtro As FiltroClassificacao,
     ByVal oExceptionList As Object,
     Optional ByVal nMaxReg As Integer = 0,
     Optional ByVal Trans As Object = Nothing,
     Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                DB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End Try
        Else
            DB = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT" & vbTab)
                ' nMaxReg of 0 or less means no row limit. For example, 25 gives "SELECT\tTOP 25
                ' COD_CLASSIFICACAO, NOME".
                If nMaxReg > 0 Then sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' Only the key and name are selected, so CarregaDR cannot be used on this reader.
                ' Rows become list items directly.
                sSql.Append("COD_CLASSIFICACAO, NOME ")
                sSql.Append("FROM" & vbTab & "CLASSIFICACOES AS P ")

                ' bWhere comes back True if any filter was written, so the exclusion clause below
                ' knows whether to open with WHERE or AND.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                ' Trata a lista de exceções
                If oExceptionList IsNot Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sSql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sSql.Append(" AND ")
                        End If
                        ' Each excluded value is sent as its own parameter and never placed in the
                        ' SQL text. With three items the clause is "NOT IN (
                        ' @EXCECAO0,@EXCECAO1,@EXCECAO2 )".
                        sSql.Append(" COD_CLASSIFICACAO NOT IN ( ")
                        Dim sbuilder As New Text.StringBuilder
                        Dim nExcecao As Integer = 0
                        For Each Item As SyleNia.ListItem In oExceptionList.Items
                            If sbuilder.Length > 0 Then
                                sbuilder.Append(",")
                            End If
                            sbuilder.Append("@EXCECAO" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, Item.Value)
                            nExcecao += 1
                        Next
                        sSql.Append(sbuilder.ToString)
                        sSql.Append(" ) ")
                    End If
                End If

                ' Column 2 of this select is NOME, so the list is ordered by name.
                sSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = DB
                If Not (Trans Is Nothing) Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                ' The list is cleared only after the query has run. If the command fails, the list
                ' keeps its previous items.
                oList.Items.Clear()
                While oDR.Read
                    ' Item text is NOME and item value is the key as a string, read by position
                    ' from the select above.
                    oList.Items.Add(New SyleNia.ListItem(If(oDR.IsDBNull(1), String.Empty, CStr(oDR(1))), CStr(oDR(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCLASSIFICACOESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DB)
        End If
        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If

    End Sub


    ''' <summary>
    ''' Carrega um array de objetos a partir de um filtro (ou todos).
    ''' </summary>
    ''' <param name="Filtro">Objeto com o filtro (see DALClassificacao.FiltroClassificacao)</param>
    ''' <param name="nMaxReg">Número máximo de registros retornados (default 0)</param>
    ''' <param name="Trans">Transação de banco de dados (default nothing)</param>
    ''' <returns>Array de objetos (see BOClassificacao[])</returns>
    ''' <remarks>Levanta uma exceção em caso de erro</remarks>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroClassificacao,
     Optional ByVal nMaxReg As Integer = 0,
     Optional ByVal Trans As Object = Nothing) As BOClassificacao()

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New ArrayList
        Dim obj As BOClassificacao

        If Trans Is Nothing Then
            Try
                DB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Classficações: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            DB = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                'Monta o comando SQL
                sSql = New System.Text.StringBuilder
                sSql.Append(SqlSelect)
                ' Replace runs before the filters are appended, so it only scans the SqlSelect
                ' text, which holds a single "SELECT". For example, 50 gives "SELECT TOP
                ' 50\tCOD_CLASSIFICACAO".
                If nMaxReg > 0 Then sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' Aplica os filtros
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                ' No ORDER BY is added, so row order is whatever the server returns.
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = DB
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                While oDR.Read
                    obj = New BOClassificacao
                    CarregaDR(oDR, obj)
                    oList.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException( _
             "Erro durante a carga do array de classificações. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DB)
        End If
        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If
        ' An empty result gives a zero-length array, not Nothing.
        Return CType(oList.ToArray(GetType(BOClassificacao)), BOClassificacao())
    End Function


    ''' <summary>
    ''' Monta a cláusula WHERE com base nos parâmetros fornecidos em FILTRO.
    ''' </summary>
    ''' <param name="Filtro">Objeto com o filtro (see DALClassificacao.FiltroClassificacao)</param>
    ''' <param name="sb">Instrução SQL que está sendo montada (by ref)</param>
    ''' <param name="oCmd">Comando SQL (by ref)</param>
    ''' <param name="bWhere">Indica se já existe WHERE na instrução SQL (by ref)</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroClassificacao,
                                      ByRef sb As StringBuilder,
                                      ByRef oCmd As SqlClient.SqlCommand,
                                      ByRef bWhere As Boolean)

        ' A Nothing filter adds no condition, so every row is returned, subject only to TOP.
        If Filtro Is Nothing Then Exit Sub

        ' Each filter has its own parameter name, so a range and an exact key can be combined. For
        ' example, I=10 and F=20 give "WHERE P.COD_CLASSIFICACAO >= @CodClassificacaoI AND
        ' P.COD_CLASSIFICACAO <= @CodClassificacaoF".
        If Filtro.CodClassificacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CLASSIFICACAO = @CodClassificacao ")
            oCmd.Parameters.AddWithValue("@CodClassificacao", Filtro.CodClassificacao.Value)
        End If

        If Filtro.CodClassificacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CLASSIFICACAO >= @CodClassificacaoI ")
            oCmd.Parameters.AddWithValue("@CodClassificacaoI", Filtro.CodClassificacaoI.Value)
        End If

        If Filtro.CodClassificacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CLASSIFICACAO <= @CodClassificacaoF ")
            oCmd.Parameters.AddWithValue("@CodClassificacaoF", Filtro.CodClassificacaoF.Value)
        End If

        ' In VB a Nothing string equals String.Empty, so a Nothing name also skips this filter.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' LIKE is used, so the caller supplies any wildcards. A name without % or _ behaves as
            ' an exact match.
            sb.Append(vbTab & "P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.Ocorrencia.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.OCORRENCIA = @Ocorrencia ")
            oCmd.Parameters.AddWithValue("@Ocorrencia", Filtro.Ocorrencia.Value)
        End If
    End Sub


    ''' <summary>
    ''' Função auxiliar para criar a SQL de SELECT.
    ''' </summary>
    ''' <returns>String com SQL</returns>
    Protected Shared Function SqlSelect() As String
        Dim sSql As StringBuilder

        sSql = New StringBuilder
        sSql.Append("SELECT" & vbTab & "COD_CLASSIFICACAO ")
        sSql.Append(vbTab & ",NOME ")
        sSql.Append(vbTab & ",OCORRENCIA ")
        ' The rowversion is read as INT, and Salva compares it with CAST([TSTAMP] AS INT).
        ' Both sides must use the same casts for the concurrency check to match.
        sSql.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The alias P is required because the WHERE clauses built elsewhere qualify columns as P.
        sSql.Append("FROM" & vbTab & "CLASSIFICACOES P ")

        Return sSql.ToString
    End Function


    ''' <summary>
    ''' Carrega e instância de objeto com dados que vêm de um SqlDataReader (do método FromDB).
    ''' </summary>
    ''' <param name="oDR">SqlDataReader</param>
    ''' <param name="obj">Objeto (by ref)</param>
    ''' <remarks>Não avança posição do Reader (não faz Read).</remarks>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOClassificacao)

        ' Columns are read by name, so the reader must come from SqlSelect or another query
        ' returning all four columns.
        If oDR.Item("COD_CLASSIFICACAO") IsNot DBNull.Value Then
            obj._CodClassificacao = CType(oDR.Item("COD_CLASSIFICACAO"), Integer?)
        Else
            obj._CodClassificacao = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            ' A NULL name becomes an empty string. ParametrosSqlCommand turns an empty name back
            ' into NULL, so the value round-trips.
            obj._Nome = String.Empty
        End If

        If oDR.Item("OCORRENCIA") IsNot DBNull.Value Then
            obj._Ocorrencia = CType(oDR.Item("OCORRENCIA"), Integer?)
        Else
            obj._Ocorrencia = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._TStamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._TStamp = Nothing
        End If

    End Sub

#End Region

#Region "Funções de Gravação"

    ''' <summary>
    ''' SAVE - Salva um registro na base de dados.
    ''' </summary>
    ''' <param name="obj">Objeto (by ref)</param>
    ''' <param name="Trans">Transação de banco de dados (default nothing)</param>
    ''' <remarks>Em caso de erro levanta uma exceção</remarks>
    Public Shared Sub Salva(ByRef obj As BOClassificacao, Optional ByVal Trans As Object = Nothing)

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bIsInsert As Boolean

        If Trans Is Nothing Then
            Try
                bExternalTrans = False
                DB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End Try
        Else
            ' bExternalTrans True means the caller's transaction is used. This method then never
            ' commits, rolls back or releases it. False means this method owns the transaction and
            ' the connection.
            bExternalTrans = True
            DB = Trans.Connection
        End If

        Try
            ' The main-table write and the history write share this transaction, so a failure in
            ' either leaves both tables unchanged when the transaction is owned here.
            If Trans Is Nothing Then Trans = DB.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                'Configura abertura da transação
                oCmd.Connection = DB
                oCmd.Transaction = Trans
                'Configura para que qualquer erro no BD aborte a transação.
                If DBControl.UtilizarLinkServer Then
                    ' This runs on the same connection inside the transaction, before any write,
                    ' so it covers every statement that follows through the linked server.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                'Insere/Atualiza a tabela principal
                sSql = New StringBuilder
                With oCmd
                    ' A record with no key is inserted. One with a key is updated under the
                    ' row-version check.
                    If Not obj._CodClassificacao.HasValue Then
                        bIsInsert = True
                        sSql.Append("INSERT INTO CLASSIFICACOES( ")
                        sSql.Append(vbTab & "NOME ")
                        sSql.Append(vbTab & ",OCORRENCIA ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append(vbTab & "@NOME ")
                        sSql.Append(vbTab & ",@OCORRENCIA ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE CLASSIFICACOES SET ")
                        sSql.Append(vbTab & "NOME = @NOME ")
                        sSql.Append(vbTab & ",OCORRENCIA = @OCORRENCIA ")
                        sSql.Append("WHERE" & vbTab & "COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")
                        ' If another writer changed the row since it was loaded, its rowversion
                        ' differs, no row matches, and the zero count below reports the data as
                        ' changed.
                        sSql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._TStamp)
                    End If
                    'Parâmetros
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sSql.ToString
                    ' Zero rows affected is the concurrency signal. The transaction is rolled back
                    ' only when owned here, otherwise the caller decides.
                    If .ExecuteNonQuery() = 0 Then
                        oAppEx = New ApplicationException( _
                         String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCLASSIFICACOESSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' GoTo leaves the Using and the Try, so the command is disposed and the
                        ' Finally releases the connection before the error is thrown at Ending.
                        GoTo Ending
                    End If
                End With

                'Atualiza o Data Warehouse
                Dim TableName As String
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server the history table is reached by a four-part name
                    ' through SAPH_Historico. Otherwise it uses a three-part name with UserDW in
                    ' the database slot.
                    TableName = String.Format("SAPH_Historico.{0}.dbo.CLASSIFICACOES", DBControl.UserDW)
                Else
                    TableName = String.Format("{0}.dbo.CLASSIFICACOES", DBControl.UserDW)
                End If

                sSql = New StringBuilder
                If bIsInsert Then
                    'Pega o ID (chave primária gerada automaticamente) inserido logo acima
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The key must be assigned before ParametrosSqlCommand below so that
                    ' @COD_CLASSIFICACAO is added for the history insert.
                    obj._CodClassificacao = CType(oCmd.ExecuteScalar(), Integer)

                    sSql.Append(String.Format("INSERT INTO {0}(COD_CLASSIFICACAO, NOME, OCORRENCIA ", TableName))
                    sSql.Append(") VALUES ( ")
                    sSql.Append(vbTab & "@COD_CLASSIFICACAO ")
                    sSql.Append(vbTab & ",@NOME ")
                    sSql.Append(vbTab & ",@OCORRENCIA ")
                    sSql.Append(") ")
                Else
                    ' This also drops @TSTAMP, which the history update does not use.
                    oCmd.Parameters.Clear()
                    sSql.Append(String.Format("UPDATE {0} SET ", TableName))
                    sSql.Append(vbTab & "NOME = @NOME ")
                    sSql.Append(vbTab & ",OCORRENCIA = @OCORRENCIA ")
                    sSql.Append("WHERE" & vbTab & "COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")
                End If
                'Parâmetros
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sSql.ToString
                ' Zero rows here means the history row was not found. It is reported with the same
                ' changed-data message and rolls back the main write when owned.
                If oCmd.ExecuteNonQuery() = 0 Then
                    oAppEx = New ApplicationException( _
                     String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCLASSIFICACOESSingular")))
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    GoTo Ending
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CLASSIFICACOES WHERE COD_CLASSIFICACAO = @COD_CLASSIFICACAO"
                oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO", obj._CodClassificacao.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' 2601 and 2627 are SQL Server's duplicate-key errors for a unique index and a unique
            ' constraint. The message names NOME as the column that cannot repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException( _
                 String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCLASSIFICACOESSingular"), _
                 String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmClassificacoesColNOME"))), ex)
            Else
                oAppEx = New ApplicationException( _
                 String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oAppEx

        Catch ex As Exception
            oAppEx = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oAppEx

        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bIsInsert AndAlso oAppEx IsNot Nothing Then obj._CodClassificacao = Nothing : obj._Tstamp = Nothing
            ' Runs on every exit, including the GoTo and the rethrows above, so an owned
            ' connection is always released.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(DB)
            End If
        End Try

Ending:
        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If

    End Sub


    ''' <summary>
    ''' Remove - Remove um registro na base de dados.
    ''' </summary>
    ''' <param name="obj">Objeto (by ref)</param>
    ''' <param name="Trans">Transação de banco de dados (default nothing)</param>
    ''' <remarks>Em caso de erro levanta uma exceção</remarks>
    Public Shared Sub Remove(ByRef obj As BOClassificacao, Optional ByVal Trans As Object = Nothing)

        Dim DB As SqlClient.SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            Try
                bExternalTrans = False
                DB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                 String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            DB = Trans.Connection
        End If

        Try
            ' Same ownership rule as Salva: bExternalTrans False means this method commits or rolls
            ' back and releases the connection.
            If Trans Is Nothing Then Trans = DB.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                'Configura abertura da transação
                oCmd.Connection = DB
                oCmd.Transaction = Trans
                'Configura para que qualquer erro no BD aborte a transação.
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    'Remove a tabela principal
                    sSql = New StringBuilder
                    sSql.Append("DELETE FROM CLASSIFICACOES ")
                    sSql.Append("WHERE" & vbTab & "COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")
                    ' A record with no key throws here. The general catch below wraps that as a
                    ' removal error.
                    .Parameters.AddWithValue("@COD_CLASSIFICACAO", obj._CodClassificacao.Value)
                    .CommandText = sSql.ToString
                    ' The main row is deleted before the history row. A referencing row makes this
                    ' statement fail with 547, so the history copy is kept.
                    .ExecuteNonQuery()

                    'Remove do Data Warehouse
                    sSql = New StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        sSql.Append(String.Format("DELETE FROM {1} WHERE COD_CLASSIFICACAO = {0} ", _
                         obj._CodClassificacao.Value, String.Format("SAPH_Historico.{0}.dbo.CLASSIFICACOES", DBControl.UserDW)))
                    Else
                        sSql.Append(String.Format("DELETE FROM {1} WHERE COD_CLASSIFICACAO = {0} ", _
                         obj._CodClassificacao.Value, String.Format("{0}.dbo.CLASSIFICACOES", DBControl.UserDW)))
                    End If
                    .CommandText = sSql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error, reported as a dependency error.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException( _
                 String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            Else
                oAppEx = New ApplicationException( _
                 String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oAppEx = New ApplicationException( _
             String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCLASSIFICACOESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Unlike Salva, errors here are all held until the connection is released, and then
        ' thrown.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(DB)
        End If

        If oAppEx IsNot Nothing Then
            Throw oAppEx
        End If

    End Sub


    ''' <summary>
    ''' Carrega parâmetros de um SqlCommand (na gravação) vindos de um objeto.
    ''' </summary>
    ''' <param name="oCmd">SqlCommand (by ref)</param>
    ''' <param name="obj">Objeto (BOClassificacao)</param>
    ''' <remarks>Sempre limpar os parâmetros do comando SQL antes de chamar este método.</remarks>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOClassificacao)
        With oCmd
            ' On insert the key has no value yet, so @COD_CLASSIFICACAO is left out. The insert
            ' statement does not use it.
            If obj._CodClassificacao.HasValue Then
                .Parameters.AddWithValue("@COD_CLASSIFICACAO", obj._CodClassificacao.Value)
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                ' An empty or Nothing name is stored as NULL, typed VarChar because there is no
                ' value to infer the type from.
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Ocorrencia.HasValue Then
                .Parameters.AddWithValue("@OCORRENCIA", obj._Ocorrencia)
            Else
                ' A missing occurrence is stored as NULL, typed Int so that it matches the column.
                .Parameters.Add("@OCORRENCIA", SqlDbType.Int)
                .Parameters("@OCORRENCIA").Value = DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
