' Loads, lists, saves and deletes rows of TIPOS_ORCAMENTO for a BOTipoOrcamento object, and copies
' each save and each delete into a table of the same name in a history database. Each public
' method takes an optional transaction. When none is passed, the method opens its own connection
' through DBControl, opens its own transaction for writes, and releases both itself. Otherwise it
' runs on the caller's connection and leaves commit, rollback and release to the caller.
' Single-row loads use SqlSelect for the column list and CarregaDR to copy the row into the
' object's fields, and the list load builds its WHERE clause through MontaFiltros. Salva keeps the
' TSTAMP read at load time as an optimistic concurrency check and refreshes it after every write.
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient
Public Class DBTipoOrcamento

    Friend BOTipoOrcamento As Object

#Region "Read Only Methods"

    ''' <summary>
    ''' Loads the row whose COD_ORCAMENTO equals CodOrcamento into obj and returns True, or returns
    ''' False and leaves obj untouched when no row matches. Any failure after the connection opens
    ''' is wrapped and rethrown only after the connection has been handled.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTipoOrcamento, ByVal CodOrcamento As Integer, Optional ByVal Trans As Object = vbNullString) As Boolean
        Dim Connection As SqlConnection = Nothing
        Dim bRet As Boolean = False
        ' The default vbNullString is a null String reference, so a call without Trans takes this
        ' branch and uses a connection it owns.
        If Trans Is Nothing Then
            'Abre a conexão 
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so any object whose Connection property yields a SqlConnection
            ' is accepted here; later it is cast to SqlTransaction.
            Connection = Trans.Connection
        End If

        Dim sSql As StringBuilder
        Dim errException As ApplicationException = Nothing
        Dim drObj As SqlDataReader = Nothing
        Try
            'Cria o texto do Comando
            sSql = New StringBuilder()
            sSql.Append(SqlSelect())
            ' SqlSelect ends with a trailing space, which lets the WHERE clause be appended
            ' directly.
            sSql.Append("WHERE  COD_ORCAMENTO = @COD_ORCAMENTO ")

            'Cria o comando
            Using dCmd As SqlCommand = New SqlCommand(sSql.ToString, Connection)
                dCmd.Parameters.AddWithValue("@COD_ORCAMENTO", CodOrcamento)
                If Not Trans Is Nothing Then
                    dCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria o Data Reader
                drObj = dCmd.ExecuteReader()

                'Carrega as propriedades do objeto
                If drObj.Read Then
                    bRet = True
                    ' Only the first row is read; COD_ORCAMENTO selects at most one row when it is
                    ' the key.
                    CarregaDR(drObj, obj)
                End If
                drObj.Close()
            End Using
        Catch ex As System.Exception
            ' The reader may still be open if ExecuteReader or CarregaDR failed. It is closed
            ' before the error is stored so the connection can be released below.
            DBControl.FechaDataReader(drObj)
            errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)
        End Try

        'Finaliza a conexão com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)

        ' The error is thrown only here, after an owned connection has been released, so a failed
        ' load does not hold a connection.
        If Not errException Is Nothing Then
            Throw errException
        End If

        Return bRet
    End Function

    'Alterar a chave de Acesso (AK) com nome diferente de Carrega, para acessar
    'outras propriedades de um objeto sem usar a chave primária.  
    'PODE HAVER QUANTOS ELEMENTOS FOREM NECESSÁRIOS, SEM RESTRIÇÃO, COM OU SEM 
    'ARGUMENTOS (para Pesquisas, Filtros e/ou Extensões).

    Public Shared Function CarregaAK1(ByRef obj As BOTipoOrcamento, ByVal Nome As String, Optional ByVal Trans As Object = vbNullString)
        ' Follows the same flow as Carrega but matches on NOME with exact equality and returns
        ' whether a row was found. The command is disposed in an explicit Finally instead of a
        ' Using block.
        Dim Connection As SqlConnection = Nothing
        Dim bRet As Boolean = False
        If Trans Is Nothing Then
            'Abre a conexão 
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Dim sSql As StringBuilder
        Dim errException As ApplicationException = Nothing
        Dim drObj As SqlDataReader = Nothing
        Try
            Dim dCmd As New SqlCommand
            Try
                'Cria o texto do Comando
                sSql = New StringBuilder()
                sSql.Append(SqlSelect())
                sSql.Append("WHERE  NOME = @NOME ")

                'Cria o comando
                dCmd.Parameters.AddWithValue("@NOME", Nome)
                dCmd.CommandText = sSql.ToString
                dCmd.Connection = Connection
                If Not Trans Is Nothing Then
                    dCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria o Data Reader
                drObj = dCmd.ExecuteReader()

                'Carrega as propriedades do objeto
                If drObj.Read Then
                    bRet = True
                    ' If several rows share the same NOME, only the first one returned is loaded.
                    ' With no ORDER BY, which row comes first is up to the server.
                    CarregaDR(drObj, obj)
                End If
                drObj.Close()
                drObj = Nothing
            Finally
                ' dCmd is created before this Try, so it is disposed whether building or running
                ' the query succeeded or failed.
                If Not dCmd Is Nothing Then dCmd.Dispose()
            End Try
        Catch ex As System.Exception
            DBControl.FechaDataReader(drObj)
            errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)
        End Try

        'Finaliza a conexão com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)

        If Not errException Is Nothing Then
            Throw errException
        End If
        Return bRet
    End Function

    '!-- Carrega List Box com as PROPRIEDADES do próprio Obj 
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoOrcamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Fills oList with (NOME, COD_ORCAMENTO) pairs that pass Filtro, leaving out any code
        ' already present in oExceptionList. oList and oExceptionList are late-bound and need an
        ' Items collection.
        Dim Connection As SqlConnection = Nothing
        If Trans Is Nothing Then
            'Abre a conexão 
            Try
                ' Unlike Carrega, this method has no business object to take CurrentDB from, so it
                ' always connects to the Producao database.
                Connection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End Try
        Else
            Connection = Trans.Connection
        End If

        Dim sSql As StringBuilder
        Dim errException As ApplicationException = Nothing
        Dim drObj As SqlDataReader = Nothing
        Try
            Dim dCmd As New SqlCommand
            Dim bWhere As Boolean = False
            Try
                'Cria o texto do Comando
                sSql = New StringBuilder
                sSql.Append("SELECT" & vbTab)
                ' When nMaxReg is zero or negative, no TOP clause is added and every matching row
                ' is returned.
                If nMaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSql.Append("COD_ORCAMENTO, NOME ")
                sSql.Append("FROM" & vbTab & "TIPOS_ORCAMENTO AS P ")
                ' bWhere comes back True if MontaFiltros wrote a WHERE, which tells the exclusion
                ' clause below whether to start with WHERE or with AND.
                MontaFiltros(Filtro, sSql, dCmd, bWhere)

                'Trecho para tratar os itens que ja estão na lista e não podem ser selecionados 
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSql.Append(" AND ")
                    End If

                    ' Each excluded code gets its own parameter. For example, list values 3 and 7
                    ' produce "COD_ORCAMENTO NOT IN ( @EXCECAO0,@EXCECAO1 )" with @EXCECAO0=3 and
                    ' @EXCECAO1=7.
                    sSql.Append(" COD_ORCAMENTO NOT IN ( ")
                    Dim ExceptionString As New StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Every item of the exception list must be a SyleNia.ListItem, because the For
                    ' Each converts each element to that type.
                    For Each obj As SyleNia.ListItem In oExceptionList.Items
                        If ExceptionString.Length > 0 Then ExceptionString.Append(",")
                        ExceptionString.Append("@EXCECAO" & nExcecao.ToString)
                        dCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, obj.Value)
                        nExcecao += 1
                    Next
                    sSql.Append(ExceptionString.ToString)
                    sSql.Append(" ) ")
                End If

                ' Column 2 of this select is NOME, so the list is sorted by name.
                sSql.Append("ORDER BY 2 ")

                'Cria o comando
                dCmd.CommandText = sSql.ToString
                dCmd.Connection = Connection
                If Not Trans Is Nothing Then
                    dCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria o Data Reader
                drObj = dCmd.ExecuteReader()

                'Carrega ListBox
                oList.Items.Clear()
                ' The list is cleared only after ExecuteReader succeeds, so a query error leaves
                ' the old items in place; an error while reading rows leaves a partly filled list.
                Do While drObj.Read
                    ' Each item shows NOME (column 1) and carries COD_ORCAMENTO (column 0) as its
                    ' value text.
                    oList.Items.Add(New SyleNia.ListItem(drObj.Item(1).ToString(), CStr(drObj.Item(0))))
                Loop
                drObj.Close()
                drObj = Nothing
            Finally
                If Not dCmd Is Nothing Then dCmd.Dispose()
            End Try
        Catch ex As System.Exception
            DBControl.FechaDataReader(drObj)
            errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTipoOrcamentoPlural")), ex)
        End Try

        'Finaliza a conexão com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Connection)

        If Not errException Is Nothing Then
            Throw errException
        End If
    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoOrcamento, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        'Cria filtros
        If Not Filtro Is Nothing Then
            If Filtro.Ativo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodOrcamento.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(vbTab & "P.COD_ORCAMENTO = @CodOrcamento ")
                oCmd.Parameters.AddWithValue("@CodOrcamento", Filtro.CodOrcamento.Value)
            End If

            If Filtro.CodOrcamentoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' CodOrcamentoI and CodOrcamentoF are inclusive bounds and can be used alone or
                ' together as a range.
                sb.Append(vbTab & "P.COD_ORCAMENTO >= @CodOrcamentoI ")
                oCmd.Parameters.AddWithValue("@CodOrcamentoI", Filtro.CodOrcamentoI.Value)
            End If

            If Filtro.CodOrcamentoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(vbTab & "P.COD_ORCAMENTO <= @CodOrcamentoF ")
                oCmd.Parameters.AddWithValue("@CodOrcamentoF", Filtro.CodOrcamentoF.Value)
            End If

            ' In VB, Nothing compares equal to String.Empty, so an unset name is skipped. The
            ' value is passed to LIKE unchanged, so the caller supplies any wildcards.
            If Filtro.Nome <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the column list shared by the single-row loads. Columns are aliased to the names
    ''' CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As New StringBuilder
        sSql.Append("SELECT" & vbTab & "P.ATIVO ")
        sSql.Append(vbTab & "," & "P.COD_ORCAMENTO ")
        sSql.Append(vbTab & "," & "P.NOME ")
        sSql.Append(vbTab & "," & "P.VALOR_ORCADO ")
        sSql.Append(vbTab & "," & "P.RESPONSAVEL_PGTO ")
        ' The row version is read as INT and Salva compares it in that INT form, so
        ' _Tstamp must be kept as it was loaded.
        sSql.Append(vbTab & "," & "CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        ' The trailing space lets callers append a WHERE clause directly.
        sSql.Append("FROM" & vbTab & "TIPOS_ORCAMENTO P ")
        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields, reading columns by name so their order in SqlSelect
    ''' does not matter. Each DBNull becomes an empty Nullable, or String.Empty for NOME.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoOrcamento)
        If oDR.Item("ATIVO") IsNot System.DBNull.Value Then
            obj._Ativo = oDR.Item("ATIVO")
        Else
            obj._Ativo = New Nullable(Of Boolean)()
        End If
        If oDR.Item("COD_ORCAMENTO") IsNot System.DBNull.Value Then
            obj._CodOrcamento = oDR.Item("COD_ORCAMENTO")
        Else
            obj._CodOrcamento = New Nullable(Of Integer)()
        End If
        If oDR.Item("NOME") IsNot System.DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else
            ' NOME comes back as String.Empty rather than Nothing; ParametrosSqlCommand turns
            ' String.Empty back into NULL, so a null name survives a load and save.
            obj._Nome = String.Empty
        End If
        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = New Nullable(Of Integer)()
        End If
        If oDR.Item("VALOR_ORCADO") IsNot System.DBNull.Value Then
            obj._ValorOrcado = oDR.Item("VALOR_ORCADO")
        Else
            obj._ValorOrcado = New Nullable(Of Boolean)()
        End If
        If oDR.Item("RESPONSAVEL_PGTO") IsNot System.DBNull.Value Then
            obj._RespPgto = oDR.Item("RESPONSAVEL_PGTO")
        Else
            obj._RespPgto = New Nullable(Of Boolean)()
        End If
    End Sub

#End Region

#Region "Write Methods"

    ''' <summary>
    ''' Inserts obj when it has no COD_ORCAMENTO and updates it otherwise, then writes the same data
    ''' to the history table in the same transaction. On success obj holds the new code (for an
    ''' insert) and the new TSTAMP.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTipoOrcamento, Optional ByVal Trans As Object = vbNullString)
        Dim Connection As SqlConnection = Nothing
        Dim bInsert As Boolean
        Dim sSql As StringBuilder
        Dim errException As ApplicationException = Nothing
        Dim bTransExt As Boolean ' Indica se a transação é uma externa ou será criada aqui
        ' As in Carrega, an omitted Trans is Nothing, so this call owns both the connection and
        ' the transaction it opens just below.
        If Trans Is Nothing Then
            bTransExt = False

            'Abre a conexão
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End Try
        Else
            bTransExt = True
            Connection = Trans.Connection
        End If

        Try
            'Cria uma transação
            If bTransExt = False Then Trans = Connection.BeginTransaction

            ' The command is tied to the transaction because SqlClient rejects commands on a
            ' connection with a pending transaction unless that transaction is assigned.
            Using dCmd As New SqlCommand
                dCmd.Connection = Connection
                dCmd.Transaction = Trans

                ' With a linked server, XACT_ABORT ON makes SQL Server roll back the whole
                ' transaction on a runtime error, which distributed writes through a linked server
                ' require.
                If DBControl.UtilizarLinkServer Then
                    dCmd.CommandText = "SET XACT_ABORT ON"
                    dCmd.ExecuteNonQuery()
                End If

                'Cria o texto do Comando
                sSql = New StringBuilder()
                ' An object with no code has never been stored, so it is inserted and the database
                ' assigns the code.
                If obj._CodOrcamento Is Nothing Then
                    bInsert = True

                    'Cria o comando de insert
                    sSql.Append("INSERT INTO TIPOS_ORCAMENTO( ")
                    sSql.Append(vbTab & "ATIVO ")
                    sSql.Append(vbTab & "," & "NOME ")
                    sSql.Append(vbTab & "," & "VALOR_ORCADO ")
                    sSql.Append(vbTab & "," & "RESPONSAVEL_PGTO ")
                    sSql.Append(") VALUES ( ")
                    sSql.Append(vbTab & "@ATIVO ")
                    sSql.Append(vbTab & "," & "@NOME ")
                    sSql.Append(vbTab & "," & "@VALOR_ORCADO ")
                    sSql.Append(vbTab & "," & "@RESPONSAVEL_PGTO ")
                    sSql.Append(") ")
                Else
                    'Cria o comando de Update
                    sSql.Append("UPDATE TIPOS_ORCAMENTO SET ")
                    sSql.Append(vbTab & "ATIVO = @ATIVO ")
                    sSql.Append(vbTab & "," & "NOME = @NOME ")
                    sSql.Append(vbTab & "," & "VALOR_ORCADO = @VALOR_ORCADO ")
                    sSql.Append(vbTab & "," & "RESPONSAVEL_PGTO = @RESPONSAVEL_PGTO ")
                    sSql.Append("WHERE" & vbTab & "COD_ORCAMENTO = @COD_ORCAMENTO ")
                    ' The update succeeds only if the row's TSTAMP still equals the value read at
                    ' load. If another writer changed the row since then, no row matches.
                    sSql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                    dCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If
                ' ParametrosSqlCommand runs after @TSTAMP is added and adds @COD_ORCAMENTO only
                ' when obj has a code, which is the case only for updates.
                ParametrosSqlCommand(dCmd, obj)
                dCmd.CommandText = sSql.ToString
                ' Zero affected rows means no row matched the code and stamp, reported as data
                ' changed by someone else.
                If dCmd.ExecuteNonQuery() = 0 Then
                    errException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTipoOrcamentoSingular")))

                    'rollback
                    If bTransExt = False Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    ' Exit Try skips the remaining writes. The Finally block still runs, and the
                    ' stored error is thrown after the Try.
                    Exit Try
                End If
                ' The fresh stamp is stored so a later Salva on the same object passes the
                ' concurrency check. For an insert, @@IDENTITY finds the row just added.
                dCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_ORCAMENTO WHERE COD_ORCAMENTO = " & If(bInsert, "@@IDENTITY", "@COD_ORCAMENTO")
                obj._Tstamp = CInt(dCmd.ExecuteScalar)

                Dim sTN As String
                'Tabela de Historico
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server, the history table is addressed by a four-part name on
                    ' the SAPH_Historico server; otherwise it is addressed by a three-part name in
                    ' the UserDW database on the same server.
                    sTN = String.Format("SAPH_Historico.{0}.dbo.TIPOS_ORCAMENTO", DBControl.UserDW)
                Else
                    sTN = String.Format("{0}.dbo.TIPOS_ORCAMENTO", DBControl.UserDW)
                End If

                sSql = New StringBuilder()

                'Cria o texto do Comando
                If bInsert Then
                    ' Clearing removes the parameters of the first statement so
                    ' ParametrosSqlCommand can add them again without duplicates.
                    dCmd.Parameters.Clear()
                    dCmd.CommandText = "SELECT @@IDENTITY"
                    ' The new code is read before the history insert runs, because @@IDENTITY
                    ' returns the latest identity value generated in the session. After this, obj
                    ' has a code, so ParametrosSqlCommand will add @COD_ORCAMENTO.
                    obj._CodOrcamento = CInt(dCmd.ExecuteScalar())

                    'Cria o comando de insert
                    sSql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_ORCAMENTO, NOME, VALOR_ORCADO, RESPONSAVEL_PGTO ", sTN))
                    sSql.Append(") VALUES ( ")
                    sSql.Append(vbTab & "@ATIVO ")
                    sSql.Append(vbTab & "," & "@COD_ORCAMENTO ")
                    sSql.Append(vbTab & "," & "@NOME ")
                    sSql.Append(vbTab & "," & "@VALOR_ORCADO ")
                    sSql.Append(vbTab & "," & "@RESPONSAVEL_PGTO ")
                    sSql.Append(") ")
                Else
                    ' Clearing also drops @TSTAMP, because the history update does not check
                    ' stamps.
                    dCmd.Parameters.Clear()

                    'Cria o comando de Update
                    sSql.Append(String.Format("UPDATE {0} SET ", sTN))
                    sSql.Append(vbTab & "ATIVO = @ATIVO ")
                    sSql.Append(vbTab & "," & "NOME = @NOME ")
                    sSql.Append(vbTab & "," & "VALOR_ORCADO = @VALOR_ORCADO ")
                    sSql.Append(vbTab & "," & "RESPONSAVEL_PGTO = @RESPONSAVEL_PGTO ")
                    sSql.Append("WHERE" & vbTab & "COD_ORCAMENTO = @COD_ORCAMENTO ")
                End If
                ParametrosSqlCommand(dCmd, obj)

                dCmd.CommandText = sSql.ToString

                ' If the history table has no row for this code, the main write is rolled back too
                ' when this call owns the transaction.
                If dCmd.ExecuteNonQuery() = 0 Then
                    errException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTipoOrcamentoSingular")))

                    'rollback
                    If bTransExt = False Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
            End Using

            'Commit
            If bTransExt = False Then
                ' Commit happens only after both the main write and the history write succeeded.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A duplicate-key error is reported as a repeated NOME.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                errException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTipoOrcamentoSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTipoOrcamentoColNOME"))), ex)
            Else
                errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End If

            'rollback
            If bTransExt = False AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction whose Connection is Nothing has already been completed, and
                ' calling Rollback on it would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Finally still runs after this Throw, resetting the code of a failed insert and
            ' releasing an owned connection.
            Throw errException
        Catch ex As System.Exception
            errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)

            'rollback
            If bTransExt = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw errException
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInsert AndAlso errException IsNot Nothing Then obj._CodOrcamento = Nothing
            'Fecha a conexão com o banco de dados
            If bTransExt = False Then DBControl.ReleaseDBConnection(Connection)
        End Try
        ' Only the zero-rows path reaches this line with an error, because the catch blocks throw
        ' directly.
        If Not errException Is Nothing Then
            Throw errException
        End If
    End Sub

    ''' <summary>
    ''' Deletes obj's row, then its history row, in one transaction. The object's fields are left as
    ''' they were.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTipoOrcamento, Optional ByVal Trans As Object = vbNullString)
        Dim Connection As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim errException As ApplicationException = Nothing
        Dim bTransExt As Boolean ' Indica se a transação é uma externa ou será criada aqui
        If Trans Is Nothing Then
            bTransExt = False

            'Abre a conexão
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As System.Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End Try
        Else
            bTransExt = True
            Connection = Trans.Connection
        End If

        Try
            'Cria uma transação
            If bTransExt = False Then Trans = Connection.BeginTransaction

            Using dCmd As New SqlCommand
                'Cria um comando
                dCmd.Connection = Connection
                dCmd.Transaction = Trans
                If DBControl.UtilizarLinkServer Then
                    dCmd.CommandText = "SET XACT_ABORT ON"
                    dCmd.ExecuteNonQuery()
                End If

                'Delete
                sSql = New StringBuilder()
                sSql.Append("DELETE FROM TIPOS_ORCAMENTO ")
                sSql.Append("WHERE" & vbTab & "COD_ORCAMENTO = @COD_ORCAMENTO ")

                ' If obj has no code, .Value throws inside the Try, and the error is reported as a
                ' removal failure.
                dCmd.Parameters.AddWithValue("@COD_ORCAMENTO", obj._CodOrcamento.Value)

                dCmd.CommandText = sSql.ToString
                ' The affected row count is not checked, so removing a code that does not exist
                ' completes without error.
                dCmd.ExecuteNonQuery()

                sSql = New StringBuilder()
                If DBControl.UtilizarLinkServer Then
                    ' The code is an Integer formatted into the statement text. The history table
                    ' name is built as in Salva.
                    sSql.Append(String.Format("DELETE FROM {1} WHERE COD_ORCAMENTO = {0} ", obj._CodOrcamento.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_ORCAMENTO", DBControl.UserDW)))
                Else
                    sSql.Append(String.Format("DELETE FROM {1} WHERE COD_ORCAMENTO = {0} ", obj._CodOrcamento.Value, String.Format("{0}.dbo.TIPOS_ORCAMENTO", DBControl.UserDW)))
                End If

                dCmd.CommandText = sSql.ToString
                dCmd.ExecuteNonQuery()

            End Using

            'Commit
            If bTransExt = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A foreign-key dependency is reported with its own message, so the caller can tell it
            ' from other failures.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                errException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            Else
                errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            End If

            'rollback
            If bTransExt = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As System.Exception
            errException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTipoOrcamentoSingular")), ex)
            'rollback
            If bTransExt = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The connection is released before the stored error is thrown, so a failed delete does
        ' not keep it.
        If bTransExt = False Then DBControl.ReleaseDBConnection(Connection)
        If Not errException Is Nothing Then
            Throw errException
        End If
    End Sub

    ''' <summary>
    ''' Adds one parameter for each stored column from obj's fields. Empty values are sent as typed
    ''' DBNull (Bit for the flags, VarChar for the name).
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTipoOrcamento)
        With oCmd
            ' @COD_ORCAMENTO is omitted when there is no code, which is safe because the INSERT
            ' statement does not reference it.
            If obj._CodOrcamento IsNot Nothing Then
                .Parameters.AddWithValue("@COD_ORCAMENTO", obj._CodOrcamento.Value)
            End If
            If obj._Ativo IsNot Nothing Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = System.DBNull.Value
            End If
            ' An empty name is stored as NULL, matching how CarregaDR reads NULL back as
            ' String.Empty.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = System.DBNull.Value
            End If
            If obj._ValorOrcado IsNot Nothing Then
                .Parameters.AddWithValue("@VALOR_ORCADO", obj._ValorOrcado.Value)
            Else
                .Parameters.Add("@VALOR_ORCADO", SqlDbType.Bit)
                .Parameters("@VALOR_ORCADO").Value = System.DBNull.Value
            End If
            If obj._RespPgto IsNot Nothing Then
                .Parameters.AddWithValue("@RESPONSAVEL_PGTO", obj._RespPgto.Value)
            Else
                .Parameters.Add("@RESPONSAVEL_PGTO", SqlDbType.Bit)
                .Parameters("@RESPONSAVEL_PGTO").Value = System.DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
