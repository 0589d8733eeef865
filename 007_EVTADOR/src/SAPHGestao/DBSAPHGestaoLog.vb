' Reads and writes log rows in SQL Server. The production database keeps them in one GESTAO_LOGS
' table, while the data warehouse keeps one GESTAO_LOGS_<year> table per year. Each public
' operation picks its table through NomeTabela, builds parameterized SQL (SELECT text from
' SqlSelect plus filters, or INSERT/DELETE text), and maps reader rows into BOSAPHGestaoLog
' through CarregaDR. An operation either opens and releases its own connection or joins the
' caller's transaction passed as Trans, and then the caller keeps the commit, the rollback and the
' connection. A year's warehouse table has to exist before rows of that year can be stored or read
' there, and VerificaTabela creates it when it is missing.
Imports System.Data.SqlClient
Imports System.Text

Imports SAPHPBO
Imports TeldeRex


Namespace SAPHGestao

    ''' <summary>
    ''' Stateless data-access class: every member is Shared and works only on the objects and
    ''' transaction passed in, so no state is kept between calls.
    ''' </summary>
    Public Class DBSAPHGestaoLog

#Region "Operações de Carga"

        ''' <summary>
        ''' Loads one log row by key into obj and returns True when a row was found, False when none
        ''' matched. Ano picks the year table only when obj.CurrentDB is DataWarehouse, so such
        ''' callers must pass the year of the row; with the default 0 the name becomes
        ''' GESTAO_LOGS_0. Production ignores Ano.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOSAPHGestaoLog, ByVal CodGestaoLog As Integer, Optional ByVal Ano As Integer = 0, Optional ByVal Trans As Object = Nothing) As Boolean

            Dim cnn As SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim oDR As SqlDataReader = Nothing
            Dim Ret As Boolean = False
            ' Failures during the query are held here and thrown only after the connection is
            ' released, so an owned connection is never left open by an exception.
            Dim oException As ApplicationException = Nothing

            'Conecta com o banco de dados
            If (Trans Is Nothing) Then
                Try
                    cnn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As System.Exception
                    Throw New System.ApplicationException("SAPHGestaoLog: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                ' Trans is late-bound and is expected to be an SqlTransaction; reusing its
                ' connection keeps the read inside the caller's transaction.
                cnn = CType(Trans.Connection, SqlClient.SqlConnection)
            End If

            Try
                sql = New StringBuilder
                sql.Append(SqlSelect(NomeTabela(Ano, obj.CurrentDB)))
                ' Relies on SqlSelect ending with the alias "P " so the WHERE clause is separated
                ' from the table name.
                sql.Append("WHERE  P.COD_GESTAO_LOG = @COD_GESTAO_LOG ")

                Using oCmd As New SqlCommand(sql.ToString, cnn)
                    oCmd.Parameters.AddWithValue("@COD_GESTAO_LOG", CodGestaoLog)

                    If (Not Trans Is Nothing) Then
                        ' A command on a connection with an open transaction has to be enlisted in
                        ' it, otherwise SqlClient refuses to execute it.
                        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                    End If

                    oDR = oCmd.ExecuteReader()

                    ' Only the first row is read; the key is unique, so at most one row can match.
                    If (oDR.Read) Then
                        Ret = True
                        CarregaDR(oDR, obj)
                    End If

                    oDR.Close()
                End Using

            Catch ex As System.Exception
                FechaDataReader(oDR)
                oException = New System.ApplicationException("Erro durante a carga do SAPHGestaoLog. ", ex)
            End Try

            ' The connection is released only when this method opened it; a borrowed one belongs
            ' to the caller's transaction.
            If (Trans Is Nothing) Then
                ReleaseDBConnection(cnn)
            End If

            If (Not oException Is Nothing) Then
                Throw oException
            End If

            Return (Ret)

        End Function

        ''' <summary>
        ''' Returns every log row that matches Filtro, as an array that may be empty, limited to
        ''' nMaxReg rows when nMaxReg is above zero. In the warehouse only one year table is
        ''' queried, so a period that spans years returns only the rows stored in the table of the
        ''' year chosen below.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoLog, ByVal nMaxReg As Integer, ByVal Database As eDatabases, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoLog()
            Dim cnn As SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim oAL As ArrayList = New ArrayList
            Dim obj As BOSAPHGestaoLog
            Dim ano As Integer
            If (Trans Is Nothing) Then
                Try
                    cnn = DBControl.GetDBConnection(Database)
                Catch ex As System.Exception
                    Throw New System.ApplicationException("SAPHGestaoLog: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                cnn = CType(Trans.Connection, SqlClient.SqlConnection)
            End If

            ' The year comes from the start date, or from the end date when there is no start. For
            ' example, a DatahoraI in year Y reads GESTAO_LOGS_Y, even if DatahoraF falls in a
            ' later year.
            ano = 0
            If (Not Filtro Is Nothing) Then
                If (Filtro.DatahoraI.HasValue) Then
                    ano = Filtro.DatahoraI.Value.Year
                ElseIf (Filtro.DatahoraF.HasValue) Then
                    ano = Filtro.DatahoraF.Value.Year
                End If
            End If
            ' The warehouse has no table without a year, so a filter with neither date is refused
            ' before any SQL runs. Production ignores ano.
            If (Database = eDatabases.DataWarehouse And ano = 0) Then Throw New ApplicationException("Filtro de data indefinido para a consulta de logs.")

            Try
                Using oCmd As New SqlCommand
                    sql = New StringBuilder
                    sql.Append(SqlSelect(NomeTabela(ano, Database)))
                    If (nMaxReg > 0) Then
                        ' With nMaxReg = 50 the text starts "SELECT TOP 50" followed by the column
                        ' list. At this point the builder holds only one SELECT keyword, the one
                        ' from SqlSelect.
                        sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If
                    ' Filters are added after TOP so that their values, which go in as parameters,
                    ' never pass through the Replace.
                    MontaFiltros(Filtro, sql, oCmd, bWhere)

                    oCmd.CommandText = sql.ToString
                    oCmd.Connection = cnn
                    If (Not Trans Is Nothing) Then
                        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                    End If

                    oDR = oCmd.ExecuteReader()

                    While oDR.Read()
                        obj = New BOSAPHGestaoLog
                        CarregaDR(oDR, obj)
                        oAL.Add(obj)
                    End While

                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As SqlException
                ' SQL Server error 208 means the object name is invalid; here that is a year table
                ' that was never created, which is reported as "no information for this period"
                ' instead of a failure.
                If ex.Number = 208 Then
                    oException = New ApplicationException("Sem informações para este período!")
                Else
                    ' Closing the reader is best-effort; an error while closing it is swallowed so
                    ' that it cannot hide the original exception being wrapped.
                    Try
                        If (Not oDR Is Nothing) Then
                            oDR.Close()
                            oDR = Nothing
                        End If
                    Catch
                        'Nada !
                    End Try
                    oException = New ApplicationException("Erro durante a carga do array de SAPHGestaoLog. ", ex)
                End If
            Catch ex As System.Exception
                Try
                    If (Not oDR Is Nothing) Then
                        oDR.Close()
                        oDR = Nothing
                    End If
                Catch
                    'Nada !
                End Try
                oException = New System.ApplicationException("Erro durante a carga do array de SAPHGestaoLog. ", ex)
            End Try

            If (Trans Is Nothing) Then
                ReleaseDBConnection(cnn)
            End If

            If (Not oException Is Nothing) Then
                Throw oException
            End If

            ' The ArrayList is converted with the element type given, so the result is a typed
            ' BOSAPHGestaoLog array.
            Return (DirectCast(oAL.ToArray(GetType(BOSAPHGestaoLog)), BOSAPHGestaoLog()))
        End Function

        ''' <summary>
        ''' Appends one condition per filled filter field and adds the matching parameter to oCmd.
        ''' bWhere tracks whether a WHERE has already been written, so the first condition opens
        ''' with WHERE and the rest join with AND. With a null Filtro the SQL and the parameters
        ''' stay unchanged.
        ''' </summary>
        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSAPHGestaoLog, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

            If (Not Filtro Is Nothing) Then

                ' Parameter names differ from the @COD_GESTAO_LOG used by Carrega; both sets exist
                ' only inside their own command.
                If (Filtro.CodGestaoLog.HasValue) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(String.Format("{0}P.COD_GESTAO_LOG = @CodGestaoLog ", vbTab))
                    oCmd.Parameters.AddWithValue("@CodGestaoLog", Filtro.CodGestaoLog.Value)
                End If

                If (Filtro.CodUsuario.HasValue) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(String.Format("{0}P.COD_USUARIO = @CodUsuario ", vbTab))
                    oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
                End If

                If (Not String.IsNullOrWhiteSpace(Filtro.Login)) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' A value containing % or _ is used as a LIKE pattern, otherwise it has to
                    ' match exactly. For example, "jo%" matches every login starting with "jo",
                    ' while "a_b" also becomes a pattern in which _ matches any single character.
                    If (Filtro.Login.Contains("%") Or Filtro.Login.Contains("_")) Then
                        sb.Append(String.Format("{0}P.[LOGIN] LIKE @Login ", vbTab))
                    Else
                        sb.Append(String.Format("{0}P.[LOGIN] = @Login ", vbTab))
                    End If
                    oCmd.Parameters.AddWithValue("@Login", Filtro.Login)
                End If

                If (Not String.IsNullOrWhiteSpace(Filtro.Instalacao)) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    If (Filtro.Instalacao.Contains("%") Or Filtro.Instalacao.Contains("_")) Then
                        sb.Append(String.Format("{0}P.INSTALACAO LIKE @Instalacao ", vbTab))
                    Else
                        sb.Append(String.Format("{0}P.INSTALACAO = @Instalacao ", vbTab))
                    End If
                    oCmd.Parameters.AddWithValue("@Instalacao", Filtro.Instalacao)
                End If

                ' DatahoraI is inclusive and DatahoraF exclusive, so the range is half-open:
                ' setting DatahoraF to the start of the next day covers a whole day with no
                ' overlap.
                If (Filtro.DatahoraI.HasValue) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(String.Format("{0}P.DATAHORA >= @DatahoraI ", vbTab))
                    oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
                End If

                If (Filtro.DatahoraF.HasValue) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(String.Format("{0}P.DATAHORA < @DatahoraF ", vbTab))
                    oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
                End If

                If (Filtro.Operacao.HasValue) Then
                    If (bWhere = False) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(String.Format("{0}P.OPERACAO = @Operacao ", vbTab))
                    oCmd.Parameters.AddWithValue("@Operacao", Filtro.Operacao.Value)
                End If


            End If

        End Sub

#End Region

#Region "DWConstants"
        ''' <summary>
        ''' Creates the warehouse table for the given year if it is not there yet, together with its
        ''' primary key and three indexes, all inside one transaction so that a failure leaves no
        ''' half-built table. For year Y the objects are GESTAO_LOGS_Y, GESTAO_LOGS_Y_PK and the
        ''' _IE_LOGIN, _IE_INSTALACAO and _IE_DATAHORA indexes on it.
        ''' </summary>
        Friend Shared Sub VerificaTabela(ByVal ano As Integer)
            Dim cnn As SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim Trans As SqlTransaction = Nothing
            ' The name is built from an Integer, so only digits are inserted into the DDL text
            ' below.
            Dim strtab As String = String.Format("GESTAO_LOGS_{0}", ano.ToString)

            Try
                cnn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As System.Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoLogsSingular")), ex)
            End Try

            Try

                Trans = cnn.BeginTransaction

                Using oCmd = New SqlCommand
                    oCmd.Connection = cnn
                    oCmd.Transaction = Trans

                    oCmd.CommandText = String.Format("select OBJECT_ID('{0}')", strtab)

                    ' OBJECT_ID returns SQL NULL for an unknown name, which ExecuteScalar surfaces
                    ' as DBNull.Value, so the table is created only when it does not exist.
                    If (oCmd.ExecuteScalar Is System.DBNull.Value) Then
                        'Criação das tabelas
                        sql = New StringBuilder
                        sql.AppendFormat("CREATE TABLE {0}(", strtab)
                        ' COD_GESTAO_LOG is a plain INT primary key here with no identity, which
                        ' is why Insere sends the key explicitly when writing to the warehouse.
                        sql.AppendLine(vbTab + "COD_GESTAO_LOG" + vbTab + vbTab + "INT " + "NOT NULL,")
                        sql.AppendLine(vbTab + "COD_USUARIO" + vbTab + vbTab + vbTab + "INT " + "NULL,")
                        sql.AppendLine(vbTab + "[LOGIN]" + vbTab + vbTab + vbTab + vbTab + "VARCHAR(100) " + "NOT NULL,")
                        sql.AppendLine(vbTab + "INSTALACAO" + vbTab + vbTab + vbTab + "VARCHAR(200) " + "NOT NULL,")
                        sql.AppendLine(vbTab + "DATAHORA" + vbTab + vbTab + vbTab + "DATETIME " + "NOT NULL,")
                        sql.AppendLine(vbTab + "OPERACAO" + vbTab + vbTab + vbTab + "INT" + vbTab + "NOT NULL,")
                        sql.AppendLine(vbTab + "DETALHES" + vbTab + vbTab + vbTab + "VARCHAR(4000) " + "NULL,")

                        sql.AppendFormat(vbTab + "CONSTRAINT" + vbTab + vbTab + vbTab + "{0}_PK ", strtab)
                        sql.AppendLine(vbTab + "PRIMARY KEY" + vbTab + vbTab + vbTab + "(COD_GESTAO_LOG)")

                        sql.AppendLine(")")

                        oCmd.CommandText = sql.ToString
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = String.Format("CREATE INDEX {0}_IE_LOGIN ON {0}(LOGIN)", strtab)
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = String.Format("CREATE INDEX {0}_IE_INSTALACAO ON {0}(INSTALACAO)", strtab)
                        oCmd.ExecuteNonQuery()

                        oCmd.CommandText = String.Format("CREATE INDEX {0}_IE_DATAHORA ON {0}(DATAHORA)", strtab)
                        oCmd.ExecuteNonQuery()

                    End If
                End Using
                ' FinalizaTransacao is called with True on success and False from the handler
                ' below, so the outcome is committed or undone as a whole.
                FinalizaTransacao(Trans, True)

            Catch ex As System.Exception
                FinalizaTransacao(Trans, False)
                Throw New ApplicationException(String.Format("Erro ao veirifcar ou criar a tabela de GESTAO_LOGS para o ano {0}", ano), ex)
            Finally
                ' The connection is always opened here, so it is released in every case, including
                ' after a failed creation.
                ReleaseDBConnection(cnn)
            End Try
        End Sub
#End Region
        ''' <summary>
        ''' Builds the shared column list and FROM clause with the table aliased as P. Callers
        ''' append WHERE or AND conditions that use P., and the TOP insertion in CarregaArray looks
        ''' for the leading SELECT keyword.
        ''' </summary>
        Protected Shared Function SqlSelect(ByVal Tabela As String) As String
            Dim sql As StringBuilder

            sql = New StringBuilder
            sql.Append(String.Format("SELECT{0}COD_GESTAO_LOG ", vbTab))
            sql.Append(String.Format("{0},COD_USUARIO ", vbTab))
            sql.Append(String.Format("{0},[LOGIN] ", vbTab))
            sql.Append(String.Format("{0},DETALHES ", vbTab))
            sql.Append(String.Format("{0},INSTALACAO ", vbTab))
            sql.Append(String.Format("{0},DATAHORA ", vbTab))
            sql.Append(String.Format("{0},OPERACAO ", vbTab))

            sql.Append(String.Format("FROM{0}{1} P ", vbTab, Tabela))

            Return (sql.ToString)
        End Function

        ''' <summary>
        ''' Copies one reader row into obj. NULL integers and dates become Nothing, while NULL LOGIN
        ''' and INSTALACAO become String.Empty, so callers do not have to test those two for
        ''' Nothing.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSAPHGestaoLog)

            'Carrega as propriedades simples do objeto
            If (Not oDR.Item("COD_GESTAO_LOG") Is System.DBNull.Value) Then
                obj._CodGestaoLog = CType(oDR.Item("COD_GESTAO_LOG"), System.Nullable(Of System.Int32))
            Else
                obj._CodGestaoLog = Nothing
            End If

            If (Not oDR.Item("COD_USUARIO") Is System.DBNull.Value) Then
                obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), System.Nullable(Of System.Int32))
            Else
                obj._CodUsuario = Nothing
            End If

            If (Not oDR.Item("LOGIN") Is System.DBNull.Value) Then
                obj._Login = CType(oDR.Item("LOGIN"), String)
            Else
                obj._Login = String.Empty
            End If

            ' Details arrive as one string and go through the DetalhesStr property; when the
            ' column is NULL an empty DetalheLog list is assigned, so _Detalhes is never left from
            ' an earlier load.
            If (Not oDR.Item("DETALHES") Is System.DBNull.Value) Then
                obj.DetalhesStr = CType(oDR.Item("DETALHES"), String)
            Else
                obj._Detalhes = New List(Of BOSAPHGestaoLog.DetalheLog)()
            End If

            If (Not oDR.Item("INSTALACAO") Is System.DBNull.Value) Then
                obj._Instalacao = CType(oDR.Item("INSTALACAO"), String)
            Else
                obj._Instalacao = String.Empty
            End If

            If (Not oDR.Item("DATAHORA") Is System.DBNull.Value) Then
                obj._Datahora = CType(oDR.Item("DATAHORA"), System.Nullable(Of System.DateTime))
            Else
                obj._Datahora = Nothing
            End If

            If (Not oDR.Item("OPERACAO") Is System.DBNull.Value) Then
                obj._Operacao = CType(oDR.Item("OPERACAO"), System.Nullable(Of System.Int32))
            Else
                obj._Operacao = Nothing
            End If

        End Sub


#Region "Operações de Manipulação"
        ''' <summary>
        ''' Inserts obj into the table chosen by obj.CurrentDB and the year of obj.Datahora, so
        ''' Datahora must have a value. In the warehouse obj._CodGestaoLog must also be set, because
        ''' its .Value is sent as the key. In production the key column is not sent and is read back
        ''' into obj after the insert.
        ''' </summary>
        Public Shared Sub Insere(ByRef obj As BOSAPHGestaoLog, Optional ByVal Trans As Object = Nothing)
            Dim cnn As SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bTransControlada As Boolean

            If (Trans Is Nothing) Then
                bTransControlada = False
                Try
                    cnn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As System.Exception
                    Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSAPHGestaoLogsSingular")), ex)
                End Try
            Else
                bTransControlada = True
                cnn = CType(Trans.Connection, SqlClient.SqlConnection)
            End If

            ' Records whether the key was empty before the insert, so that a key assigned during a
            ' failed insert can be cleared in Finally.
            Dim bInsere As Boolean = Not obj._CodGestaoLog.HasValue
            Try
                If (Not bTransControlada) Then
                    ' Without a caller transaction the insert and the key read-back run in a
                    ' transaction owned by this method, committed or rolled back below.
                    Trans = cnn.BeginTransaction
                End If
                Using oCmd = New SqlCommand

                    oCmd.Connection = cnn
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                    sql = New StringBuilder

                    With oCmd
                        'Insere a entidade SAPHGestaoLogs
                        sql.AppendFormat("INSERT INTO {0}( ", NomeTabela(obj.Datahora.Value.Year, obj.CurrentDB))
                        sql.Append(String.Format("{0}COD_USUARIO ", vbTab))
                        sql.Append(String.Format("{0},[LOGIN] ", vbTab))
                        sql.Append(String.Format("{0},DETALHES ", vbTab))
                        sql.Append(String.Format("{0},INSTALACAO ", vbTab))
                        sql.Append(String.Format("{0},DATAHORA ", vbTab))
                        sql.Append(String.Format("{0},OPERACAO ", vbTab))
                        If (obj.CurrentDB = eDatabases.DataWarehouse) Then
                            sql.Append(" ,COD_GESTAO_LOG ")
                        End If

                        sql.Append(") VALUES ( ")
                        sql.Append(String.Format("{0}@COD_USUARIO ", vbTab))
                        sql.Append(String.Format("{0},@LOGIN ", vbTab))
                        sql.Append(String.Format("{0},@DETALHES ", vbTab))
                        sql.Append(String.Format("{0},@INSTALACAO ", vbTab))
                        sql.Append(String.Format("{0},@DATAHORA ", vbTab))
                        sql.Append(String.Format("{0},@OPERACAO ", vbTab))
                        If (obj.CurrentDB = eDatabases.DataWarehouse) Then
                            sql.Append(" ,@COD_GESTAO_LOG ")
                            .Parameters.AddWithValue("@COD_GESTAO_LOG", obj._CodGestaoLog.Value)
                        End If

                        sql.Append(") ")

                        AdicionaParametro(.Parameters, obj._CodUsuario, "@COD_USUARIO", SqlDbType.Int)
                        AdicionaParametro(.Parameters, obj._Login, "@LOGIN", SqlDbType.VarChar)
                        AdicionaParametro(.Parameters, obj.DetalhesStr, "@DETALHES", SqlDbType.VarChar)
                        AdicionaParametro(.Parameters, obj._Instalacao, "@INSTALACAO", SqlDbType.VarChar)
                        AdicionaParametro(.Parameters, obj._Datahora, "@DATAHORA", SqlDbType.DateTime)
                        AdicionaParametro(.Parameters, obj._Operacao, "@OPERACAO", SqlDbType.Int)

                        .CommandText = sql.ToString

                        ' No row inserted is turned into an exception. Exit Try skips the commit,
                        ' Finally still runs, and the exception is thrown after the Try block.
                        If (.ExecuteNonQuery = 0) Then
                            oException = New System.ApplicationException("SAPHGestaoLog:Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                            If (Not bTransControlada) Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If

                    End With

                    'Finalizações da gravação
                    'Identity


                    If (Not obj._CodGestaoLog.HasValue) Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodGestaoLog = CType(oCmd.ExecuteScalar, System.Int32)
                    End If
                End Using
                'fim cmd
                If (Not bTransControlada) Then
                    Trans.Commit()
                    Trans.Dispose() 'liberando memoria na unha
                    Trans = Nothing
                End If

            Catch ex As SqlClient.SqlException
                oException = New System.ApplicationException("Erro durante a gravação em SAPHGestaoLog. ", ex)
                ' Rollback is attempted only while the transaction still has a connection, since a
                ' transaction whose connection is gone can no longer be rolled back.
                If (Not bTransControlada) AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' Throwing here still runs Finally, which clears a newly assigned key and releases
                ' an owned connection.
                Throw oException
            Catch ex As System.Exception
                oException = New System.ApplicationException("Erro durante a gravação em SAPHGestaoLog. ", ex)
                If (Not bTransControlada) AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oException
            Finally
                ' On failure the object gets back its empty key, so a retry again counts as a new
                ' insert and never reuses a key the database did not keep.
                If bInsere AndAlso oException IsNot Nothing Then obj._CodGestaoLog = Nothing
                If (Not bTransControlada) Then
                    ReleaseDBConnection(cnn)
                End If
            End Try

            ' Reached with an exception only from the zero-rows path, because the catch blocks
            ' throw directly.
            If (Not oException Is Nothing) Then
                Throw oException
            End If

        End Sub
        ''' <summary>
        ''' Maps a database to its table name. Production always uses GESTAO_LOGS whatever the year,
        ''' the warehouse uses GESTAO_LOGS_&lt;Ano&gt;, and any other database raises an exception
        ''' before SQL is built.
        ''' </summary>
        Private Shared Function NomeTabela(ByVal Ano As Integer, ByVal database As eDatabases) As Object
            If (database = eDatabases.Producao) Then
                Return "GESTAO_LOGS"
            ElseIf (database = eDatabases.DataWarehouse) Then
                Return String.Format("GESTAO_LOGS_{0}", Ano.ToString)
            Else
                Throw New ApplicationException("Banco de dados inválido para o objeto GESTAO_LOGS")
            End If
        End Function
        ''' <summary>
        ''' Deletes obj by key from the table chosen by obj.CurrentDB and the year of obj.Datahora,
        ''' so both Datahora and _CodGestaoLog must have values. It manages its own transaction
        ''' unless the caller passes one in Trans.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOSAPHGestaoLog, Optional ByVal Trans As Object = Nothing)
            Dim cnn As SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim oException As ApplicationException = Nothing
            Dim bTransControlada As Boolean

            If (Trans Is Nothing) Then
                bTransControlada = False
                Try
                    cnn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As System.Exception
                    Throw New System.ApplicationException("SAPHGestaoLog: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                bTransControlada = True
                cnn = CType(Trans.Connection, SqlClient.SqlConnection)
            End If

            Try
                If (Not bTransControlada) Then
                    Trans = cnn.BeginTransaction
                End If

                Using oCmd = New SqlCommand
                    oCmd.Connection = cnn
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                    With oCmd
                        'Remove os dados da entidade SAPHGestaoLogs
                        sql = New StringBuilder
                        sql.AppendFormat("DELETE FROM {0} ", NomeTabela(obj.Datahora.Value.Year, obj.CurrentDB))
                        sql.Append("WHERE" + vbTab + "COD_GESTAO_LOG = @COD_GESTAO_LOG ")

                        .Parameters.AddWithValue("@COD_GESTAO_LOG", obj._CodGestaoLog.Value)

                        'finalizacao do processo
                        .CommandText = sql.ToString
                        .ExecuteNonQuery()

                    End With 'fim cmd

                End Using
                If (Not bTransControlada) Then
                    Trans.Commit()
                    Trans.Dispose() 'liberando memoria na unha
                    Trans = Nothing
                End If

            Catch ex As SqlClient.SqlException
                ' A delete refused because other rows still reference this one is told apart by
                ' its SQL error number and gets its own message. Every other SQL error gets the
                ' generic removal message.
                If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
                    oException = New ApplicationException("Este registro de SAPHGestaoLogs não pode ser removido porque outros objetos dependem dele.", ex)
                Else
                    oException = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoLogs. ", ex)
                End If
                If (Not bTransControlada) AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As System.Exception
                oException = New ApplicationException("Erro durante a remoção de registro em SAPHGestaoLogs. ", ex)
                If (Not bTransControlada) AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            ' As in Carrega, the exception is held until an owned connection has been released,
            ' and is thrown afterwards.
            If (Not bTransControlada) Then
                ReleaseDBConnection(cnn)
            End If

            If (Not oException Is Nothing) Then
                Throw oException
            End If

        End Sub
#End Region

    End Class
End Namespace
