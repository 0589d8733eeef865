' Reads and writes rows of the PARAMETROS_CC table through parameterized SqlClient commands. Salva
' and Remove each run one statement inside a transaction, and they begin and commit their own
' transaction when the caller passes none. Carrega and CarregaAK1 load a single row: they build on
' SqlSelect for the column list and hand the reader row to CarregaDR for mapping. CarregaDT
' returns a DataTable, and the two list loaders fill an Items collection. Each method wraps its
' failures in an ApplicationException that keeps the original as inner exception, and releases a
' DBControl connection only when it obtained that connection itself.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' Shared data access for rows of PARAMETROS_CC. Every public method takes an optional Trans.
''' With Trans, the method uses Trans.Connection and leaves commit, rollback and closing to the
''' caller. Without it, the method opens a Producao connection (or the UseDB one, where offered)
''' and releases it itself.
''' </summary>
Public Class DBParamCC
    Friend BOCc As Object

    ''' <summary>
    ''' The result has no WHERE clause and ends right after "FROM PARAMETROS_CC ", so callers append
    ''' their own WHERE directly; that trailing space must stay. CarregaDR reads these columns by
    ''' name, so removing one here makes Carrega and CarregaAK1 fail. CarregaDT exposes the same
    ''' columns as its DataTable schema.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT ")
        sSQL.Append(" COD_PARAMETRO_CC ")
        sSQL.Append(" ,COD_CONSULTA_CUSTOMIZADA_BD ")
        sSQL.Append(" ,NOME ")
        sSQL.Append(" ,NUMERO ")
        sSQL.Append("	,DESCRICAO ")
        sSQL.Append(" ,TIPO ")
        sSQL.Append(", FORM ")
        sSQL.Append(", NULO ")
        sSQL.Append(", VALOR ")
        sSQL.Append(", VALOR_PADRAO ")
        sSQL.Append(", VALOR_MINIMO ")
        sSQL.Append(", VALOR_MAXIMO ")
        sSQL.Append("FROM	PARAMETROS_CC ")

        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' The method inserts when obj has no key and otherwise updates the row with that key. obj is
    ''' ByRef and gets its new key after an insert. Trans is typed Object, so Connection,
    ''' BeginTransaction, Commit and Rollback are bound at run time, and the assignment to
    ''' cmd.Transaction converts it. A caller's Trans must therefore be a SqlTransaction on an open
    ''' connection.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOParametroscc, Optional ByVal Trans As Object = Nothing)
        Dim inserindo As Boolean
        Dim cn As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bTemTrans As Boolean


        ' A connection failure is thrown before the main Try starts, so the Finally that releases
        ' cn never runs for a connection that was never obtained.
        If Trans Is Nothing Then
            bTemTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch Ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), Ex)
            End Try
        Else
            bTemTrans = True
            cn = Trans.Connection
        End If
        Try
            ' Running in the method's own transaction keeps the INSERT and the later SELECT
            ' @@IDENTITY on one connection and session until the commit.
            If Not bTemTrans Then Trans = cn.BeginTransaction()
            Using cmd As New SqlCommand()
                cmd.Connection = cn
                cmd.Transaction = Trans

                sbSQL = New StringBuilder()

                With cmd
                    ' The choice reads the Nullable backing field: any value, including 0, selects
                    ' UPDATE, and only Nothing selects INSERT.
                    If Not obj._cod_Parametro_cc.HasValue Then
                        inserindo = True
                        sbSQL.Append("INSERT INTO PARAMETROS_CC( ")
                        sbSQL.Append("  NOME ")
                        sbSQL.Append(" ,COD_CONSULTA_CUSTOMIZADA_BD ")
                        sbSQL.Append(" ,NUMERO ")
                        sbSQL.Append("	,DESCRICAO ")
                        sbSQL.Append(" ,TIPO ")
                        sbSQL.Append(" ,FORM ")
                        sbSQL.Append(" ,NULO ")
                        sbSQL.Append(" ,VALOR ")
                        sbSQL.Append(" ,VALOR_PADRAO ")
                        sbSQL.Append(" ,VALOR_MINIMO ")
                        sbSQL.Append(" ,VALOR_MAXIMO ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append("  @NOME")
                        sbSQL.Append(" ,@COD_CONSULTA_CUSTOMIZADA_BD ")
                        sbSQL.Append(" ,@NUMERO ")
                        sbSQL.Append("	,@DESCRICAO ")
                        sbSQL.Append(" ,@TIPO ")
                        sbSQL.Append(" ,@FORM ")
                        sbSQL.Append(" ,@NULO ")
                        sbSQL.Append(" ,@VALOR ")
                        sbSQL.Append(" ,@VALOR_PADRAO ")
                        sbSQL.Append(" ,@VALOR_MINIMO ")
                        sbSQL.Append(" ,@VALOR_MAXIMO ")
                        sbSQL.Append(") ")
                    Else
                        ' The UPDATE leaves COD_CONSULTA_CUSTOMIZADA_BD out of its SET list, so an
                        ' existing row keeps its owner. The @COD_CONSULTA_CUSTOMIZADA_BD parameter
                        ' added below goes unreferenced in this branch.
                        sbSQL.Append("UPDATE PARAMETROS_CC SET")
                        sbSQL.Append("  NOME = @NOME")
                        sbSQL.Append(" ,NUMERO =  @NUMERO")
                        sbSQL.Append("	,DESCRICAO = @DESCRICAO")
                        sbSQL.Append(" ,TIPO = @TIPO")
                        sbSQL.Append(", FORM = @FORM")
                        sbSQL.Append(", NULO = @NULO ")
                        sbSQL.Append(", VALOR = @VALOR")
                        sbSQL.Append(", VALOR_PADRAO = @VALOR_PADRAO")
                        sbSQL.Append(", VALOR_MINIMO = @VALOR_MINIMO")
                        sbSQL.Append(", VALOR_MAXIMO = @VALOR_MAXIMO")
                        sbSQL.Append(" WHERE PARAMETROS_CC.COD_PARAMETRO_CC = @COD_PARAMETRO_CC ")
                        .Parameters.AddWithValue("@COD_PARAMETRO_CC", obj.cod_parametrocc)
                    End If

                    ' Each nullable property without a value is sent as DBNull. The SqlDbType
                    ' member passed to AddWithValue in these else branches is only an initial
                    ' value; the next line replaces it, so what reaches the server is DBNull or
                    ' the empty string set there.
                    If obj.numero.HasValue Then
                        .Parameters.AddWithValue("@NUMERO", obj.numero)
                    Else
                        .Parameters.AddWithValue("@NUMERO", SqlDbType.VarChar)
                        .Parameters("@NUMERO").Value = DBNull.Value
                    End If

                    ' Text columns are never written as NULL. VB's <> treats Nothing as equal to
                    ' "", so a nome of Nothing or "" takes this else branch and is stored as ''.
                    ' CarregaAK1 can then find it with Nome = String.Empty.
                    If obj.nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj.nome)
                    Else
                        .Parameters.AddWithValue("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = String.Empty
                    End If

                    If obj.codconsltacustomizadabd.HasValue Then
                        .Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", obj.codconsltacustomizadabd)
                    Else
                        .Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", SqlDbType.Int)
                        .Parameters("@COD_CONSULTA_CUSTOMIZADA_BD").Value = DBNull.Value
                    End If

                    If obj.descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj.descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = String.Empty
                    End If

                    If obj.tipo.HasValue Then
                        .Parameters.AddWithValue("@TIPO", obj.tipo)
                    Else
                        .Parameters.AddWithValue("@TIPO", SqlDbType.Int)
                        .Parameters("@TIPO").Value = DBNull.Value
                    End If

                    If obj.form.HasValue Then
                        .Parameters.AddWithValue("@FORM", obj.form)
                    Else
                        .Parameters.AddWithValue("@FORM", SqlDbType.Int)
                        .Parameters("@FORM").Value = DBNull.Value
                    End If

                    ' When nulo has a value it is passed as-is. CarregaDR reads the column back
                    ' with CBool, so the stored value must convert to Boolean.
                    If obj.nulo.HasValue Then
                        .Parameters.AddWithValue("@NULO", obj.nulo)
                    Else
                        .Parameters.AddWithValue("@NULO", SqlDbType.Char)
                        .Parameters("@NULO").Value = DBNull.Value
                    End If

                    ' VALOR, VALOR_PADRAO, VALOR_MINIMO and VALOR_MAXIMO are free text here.
                    ' Nothing in this method checks that the value lies between the minimum and
                    ' the maximum.
                    If obj.valor <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR", obj.valor)
                    Else
                        .Parameters.Add("@VALOR", SqlDbType.VarChar)
                        .Parameters("@VALOR").Value = String.Empty
                    End If

                    If obj.valor_padrao <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR_PADRAO", obj.valor_padrao)
                    Else
                        .Parameters.Add("@VALOR_PADRAO", SqlDbType.VarChar)
                        .Parameters("@VALOR_PADRAO").Value = String.Empty
                    End If

                    If obj.valor_minimo <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR_MINIMO", obj.valor_minimo)
                    Else
                        .Parameters.Add("@VALOR_MINIMO", SqlDbType.VarChar)
                        .Parameters("@VALOR_MINIMO").Value = String.Empty
                    End If

                    If obj.valor_maximo <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR_MAXIMO", obj.valor_maximo)
                    Else
                        .Parameters.Add("@VALOR_MAXIMO", SqlDbType.VarChar)
                        .Parameters("@VALOR_MAXIMO").Value = String.Empty
                    End If

                    .CommandText = sbSQL.ToString

                    ' A zero row count means the UPDATE matched no row (for example, a
                    ' cod_parametrocc already deleted). Only the method's own transaction is
                    ' rolled back here; a caller's Trans is left for the caller. Exit Try disposes
                    ' cmd through the Using, runs the Finally, and reaches the Throw after End
                    ' Try.
                    If .ExecuteNonQuery = 0 Then
                        excp = New ApplicationException("Parametro não foi pôde ser atualizado!")
                        If Not bTemTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' The same command is reused, so its parameters are cleared first. @@IDENTITY
                ' gives the last identity generated on this connection, and it is read before the
                ' commit.
                If inserindo Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj.cod_parametrocc = CInt(cmd.ExecuteScalar)
                End If

            End Using

            ' The method commits only the transaction it began. With a caller's Trans, the insert
            ' or update stays uncommitted until the caller commits.
            If Not bTemTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlEx As SqlException
            ' The two duplicate-key error numbers held in constants get their own "already
            ' registered" message; every other SqlException gets the generic save message.
            ' Trans.Connection is checked because a SqlTransaction that has already completed, for
            ' example when Commit itself failed, reports Nothing there, and calling Rollback on it
            ' would throw a second error.
            If sqlEx.Number = SQL_CHAVE_DUPLICADA Or sqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                excp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabACESSOSSingular"), ""), sqlEx)
            Else
                excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabACESSOSSingular")), sqlEx)
            End If
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excp
        Catch Ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabACESSOSSingular")), Ex)
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excp
        Finally
            ' This runs on every path out of the Try, including Exit Try and both Throws, so the
            ' method's own connection is always handed back to DBControl.
            If Not bTemTrans Then DBControl.ReleaseDBConnection(cn)
        End Try

        ' Only the Exit Try path reaches this line with excp set, because both Catch blocks throw
        ' directly.
        If Not excp Is Nothing Then
            Throw excp
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row whose key is obj.cod_parametrocc. The row count is not checked, so a key
    ''' with no row completes without error. Unlike Salva, errors are held in excp and thrown only
    ''' after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOParametroscc, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bTemTrans As Boolean


        If Trans Is Nothing Then
            bTemTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch Ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), Ex)
            End Try
        Else
            bTemTrans = True
            cn = Trans.Connection
        End If

        Try
            If Not bTemTrans Then Trans = cn.BeginTransaction()
            ' The inner Try/Finally disposes the command before the commit, whether or not the
            ' DELETE failed.
            cmd = New SqlCommand()
            Try
                cmd.Connection = cn
                cmd.Transaction = Trans

                With cmd

                    sbSQL = New StringBuilder()
                    sbSQL.Append("DELETE FROM PARAMETROS_CC ")
                    sbSQL.Append("WHERE	COD_PARAMETRO_CC = @COD_PARAMETRO_CC ")
                    .Parameters.AddWithValue("@COD_PARAMETRO_CC", obj.cod_parametrocc)

                    .CommandText = sbSQL.ToString

                    .ExecuteNonQuery()
                End With

            Finally
                If Not cmd Is Nothing Then DirectCast(cmd, IDisposable).Dispose()
            End Try
            If Not bTemTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SqlExc As SqlException
            ' A dependency error, held in a constant, means other rows still reference this one,
            ' and the caller gets a dependency message instead of the generic removal message. In
            ' both cases the method's own transaction is rolled back.
            If SqlExc.Number = SQL_POSSUI_DEPENDENCIAS Then
                excp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabACESSOSSingular")), SqlExc)
            Else
                excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabACESSOSSingular")), SqlExc)
            End If
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabACESSOSSingular")), Ex)
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' No Catch block rethrows, so this release runs after both success and failure, before
        ' excp is thrown.
        If Not bTemTrans Then DBControl.ReleaseDBConnection(cn)

        If Not excp Is Nothing Then
            Throw excp
        End If
    End Sub
    ''' <summary>
    ''' Adds parameters for NUMERO, NOME, DESCRICAO, TIPO, FORM and NULO to ocmd. Unlike Salva, it
    ''' turns an empty or Nothing string into DBNull instead of ''.
    ''' </summary>
    Protected Shared Sub AddValue(ByRef ocmd As SqlCommand, ByRef obj As BOParametroscc)
        With ocmd
            If obj.numero.HasValue Then
                .Parameters.AddWithValue("@NUMERO", obj.numero)
            Else
                .Parameters.AddWithValue("@NUMERO", SqlDbType.Int)
                .Parameters("@NUMERO").Value = DBNull.Value
            End If

            If Not String.IsNullOrEmpty(obj.nome) Then
                .Parameters.AddWithValue("@NOME", obj.nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

            If Not String.IsNullOrEmpty(obj.descricao) Then
                .Parameters.AddWithValue("@DESCRICAO", obj.descricao)
            Else
                .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                .Parameters("@DESCRICAO").Value = DBNull.Value
            End If

            If obj.tipo.HasValue Then
                .Parameters.AddWithValue("@TIPO", obj.tipo)
            Else
                .Parameters.AddWithValue("@TIPO", SqlDbType.Int)
                .Parameters("@TIPO").Value = DBNull.Value
            End If

            If obj.form.HasValue Then
                .Parameters.AddWithValue("@FORM", obj.form)
            Else
                .Parameters.AddWithValue("@FORM", SqlDbType.Int)
                .Parameters("@FORM").Value = DBNull.Value
            End If

            If obj.nulo.HasValue Then
                .Parameters.AddWithValue("@NULO", obj.nulo)
            Else
                .Parameters.AddWithValue("@NULO", SqlDbType.Char)
                .Parameters("@NULO").Value = DBNull.Value
            End If

            If Not String.IsNullOrEmpty(obj.descricao) Then
                .Parameters.AddWithValue("@DESCRICAO", obj.descricao)
            Else
                .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                .Parameters("@DESCRICAO").Value = DBNull.Value
            End If

        End With
    End Sub
    ''' <summary>
    ''' Copies one reader row into obj, NOME included.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOParametroscc)
        ' Each column is compared with DBNull.Value before conversion, because CType of DBNull to
        ' Integer? throws. Integer columns become Nothing when NULL, and text columns fall back to
        ' String.Empty.
        If oDR("COD_PARAMETRO_CC") IsNot DBNull.Value Then
            obj.cod_parametrocc = CType(oDR("COD_PARAMETRO_CC"), Integer?)
        Else
            obj.cod_parametrocc = Nothing
        End If

        If oDR("COD_CONSULTA_CUSTOMIZADA_BD") IsNot DBNull.Value Then
            obj.codconsltacustomizadabd = CType(oDR("COD_CONSULTA_CUSTOMIZADA_BD"), Integer?)
        Else
            obj.codconsltacustomizadabd = Nothing
        End If

        If oDR("NUMERO") IsNot DBNull.Value Then
            obj.numero = CType(oDR("NUMERO"), Integer?)
        Else
            obj.numero = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj.nome = CStr(oDR("NOME"))
        Else
            obj.nome = String.Empty
        End If

        ' The text columns test for empty and not for DBNull. A stored '' loads as String.Empty,
        ' the same value Salva writes for an empty property.
        If Not String.IsNullOrEmpty(oDR("DESCRICAO")) Then
            obj.descricao = CStr(oDR("DESCRICAO"))
        Else
            obj.descricao = String.Empty
        End If

        If oDR("TIPO") IsNot DBNull.Value Then
            obj.tipo = CType(oDR("TIPO"), Integer?)
        Else
            obj.tipo = Nothing
        End If

        If oDR("FORM") IsNot DBNull.Value Then
            obj.form = CType(oDR("FORM"), Integer?)
        Else
            obj.form = Nothing
        End If

        If Not String.IsNullOrEmpty(oDR("VALOR")) Then
            obj.valor = CStr(oDR("VALOR"))
        Else
            obj.valor = String.Empty
        End If

        ' CBool accepts a bit or a number (nonzero is True) and text such as "True" or "1". Any
        ' other stored value throws, and Carrega reports it as its wrapped load error.
        If oDR("NULO") IsNot DBNull.Value Then
            obj.nulo = CBool(oDR("NULO"))
        Else
            obj.nulo = Nothing
        End If

        If Not String.IsNullOrEmpty(oDR("VALOR_PADRAO")) Then
            obj.valor_padrao = CStr(oDR("VALOR_PADRAO"))
        Else
            obj.valor_padrao = String.Empty
        End If

        If Not String.IsNullOrEmpty(oDR("VALOR_MINIMO")) Then
            obj.valor_minimo = CStr(oDR("VALOR_MINIMO"))
        Else
            obj.valor_minimo = String.Empty
        End If

        If Not String.IsNullOrEmpty(oDR("VALOR_MAXIMO")) Then
            obj.valor_maximo = CStr(oDR("VALOR_MAXIMO"))
        Else
            obj.valor_maximo = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when a row with CodParametroCC was read and copied into obj. With no
    ''' match, obj keeps its previous values and the result is False. Only the first row returned is
    ''' read.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOParametroscc, ByVal CodParametroCC As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Carregado As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Erro de conexão", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            sbSQL = New StringBuilder()
            sbSQL.Append(SqlSelect())
            sbSQL.Append("WHERE  COD_PARAMETRO_CC = @COD_PARAMETRO_CC ")

            ' oDR is declared outside the Using, so when an exception occurs the Catch can still
            ' pass the open reader to DBControl.FechaDataReader after the command has been
            ' disposed.
            Using cmd As New SqlCommand(sbSQL.ToString, cn)
                cmd.Parameters.AddWithValue("@COD_PARAMETRO_CC", CodParametroCC)


                If Not Trans Is Nothing Then cmd.Transaction = Trans

                oDR = cmd.ExecuteReader()

                If oDR.Read Then
                    Carregado = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using
        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            excp = New ApplicationException("Não é possível carregar o Parâmetro", Ex)
        End Try
        ' The release sits after the Catch, so it runs whether or not the load failed, and it runs
        ' before the wrapped exception is thrown.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not excp Is Nothing Then
            Throw excp
        End If

        Return Carregado
    End Function
#Region "Verificar e Otimizar Função"
    ''' <summary>
    ''' Looks a row up by NOME instead of by key. If several rows share a name, only the first one
    ''' the server returns is loaded, and the query has no ORDER BY to fix which one that is. The
    ''' result follows the same True/False rule as Carrega.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOParametroscc, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlConnection = Nothing

        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oSQLDR As SqlDataReader = Nothing
        Dim Carregado As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            Dim oCmd As New SqlCommand
            Try
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                sbSQL.Append("WHERE  NOME = @NOME ")
                ' Matching is an equality on NOME, so a name saved as '' by Salva is found by
                ' passing String.Empty.
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                oSQLDR = oCmd.ExecuteReader()
                If oSQLDR.Read = True Then
                    Carregado = True
                    CarregaDR(oSQLDR, obj)
                End If

                oSQLDR.Close()
                oSQLDR = Nothing

            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch Ex As Exception
            DBControl.FechaDataReader(oSQLDR)
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCENTRAISSingular")), Ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not excp Is Nothing Then Throw excp
        Return Carregado

    End Function
#End Region


    ''' <summary>
    ''' Fills oList with one item per row: the text is NOME and the value is
    ''' COD_CONSULTA_CUSTOMIZADA_BD, sorted by NOME. Rows whose code equals any item value in
    ''' oExceptionList are skipped, and the result is optionally capped at nMaxReg rows. oList and
    ''' oExceptionList are late bound and need an Items collection; oList also needs Clear and Add.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim cn As SqlConnection = Nothing

        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oSQLDR As SqlDataReader = Nothing
        Dim Carregado As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Dim oCmd As New SqlCommand
        Dim fs As SyleNia.ListItem
        Dim sbExceptions As StringBuilder
        Dim nExcecao As Integer

        Try
            sbSQL = New StringBuilder
            sbSQL.Append("SELECT	")

            ' nMaxReg is written into the SQL as an integer literal, and zero or a negative value
            ' adds no TOP. Example: nMaxReg = 5 gives "SELECT TOP 5 COD_CONSULTA_CUSTOMIZADA_BD,
            ' NOME ".
            If nMaxReg > 0 Then
                sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
            End If
            sbSQL.Append("COD_CONSULTA_CUSTOMIZADA_BD, NOME ")
            sbSQL.Append("FROM	PARAMETROS_CC AS P ")

            If Not oExceptionList Is Nothing Then
                If oExceptionList.Items.Count > 0 Then
                    ' Carregado is still False at this point, so this branch writes WHERE. The AND
                    ' branch only matters if another filter were appended before it.
                    If Not Carregado Then
                        sbSQL.Append(" WHERE ")
                        Carregado = True
                    Else
                        sbSQL.Append(" AND ")
                    End If
                    sbSQL.Append(" COD_CONSULTA_CUSTOMIZADA_BD NOT IN ( ")

                    sbExceptions = New StringBuilder
                    nExcecao = 0
                    ' Each exception item gets its own numbered parameter, so its value is never
                    ' concatenated into the SQL. Example: items with values 4, 9 and 12 give "NOT
                    ' IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )", bound to 4, 9 and 12. An empty Items
                    ' collection adds no filter at all.
                    For Each fs In oExceptionList.Items
                        If sbExceptions.Length > 0 Then
                            sbExceptions.Append(",")
                        End If

                        sbExceptions.Append("@EXCECAO" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, fs.Value)
                        nExcecao += 1

                    Next
                    sbSQL.Append(sbExceptions.ToString)
                    sbSQL.Append(" ) ")

                End If
            End If

            ' The sort uses the position of NOME in the select list, so reordering the two columns
            ' above changes the sort.
            sbSQL.Append("ORDER BY 2 ")

            oCmd.CommandText = sbSQL.ToString
            oCmd.Connection = cn
            If Not Trans Is Nothing Then oCmd.Transaction = Trans

            oSQLDR = oCmd.ExecuteReader()
            ' oList is cleared only after the query has started, so a failure before ExecuteReader
            ' leaves the old items in place. A failure while reading leaves a partial list.
            oList.Items.Clear()
            While oSQLDR.Read = True
                ' Column 1 (NOME) becomes the item text and column 0 (the consulta code) becomes
                ' its value.
                oList.Items.Add(New SyleNia.ListItem(oSQLDR(1), oSQLDR(0)))
            End While

            oSQLDR.Close()
            oSQLDR = Nothing

        Catch Ex As Exception
            DBControl.FechaDataReader(oSQLDR)
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESPlural")), Ex)
        Finally
            If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
        If Not excp Is Nothing Then Throw excp
    End Sub
    ''' <summary>
    ''' Returns every SqlSelect column for the rows of one COD_CONSULTA_CUSTOMIZADA_BD. With no
    ''' matching rows, the table comes back empty and Fill still gives it the result's columns. Any
    ''' failure discards the table and throws instead.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal CodConsultaCustomizadaBD As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim cn As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch Ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBAIRROSSingular")), Ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            Dim oCmd As New SqlCommand
            Try
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect())
                sbSQL.Append("Where cod_consulta_customizada_bd = @cod_consulta_customizada_bd ")

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = cn
                oCmd.Parameters.AddWithValue("@cod_consulta_customizada_bd", CodConsultaCustomizadaBD)
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dt = New DataTable()
                Dim da As New SqlDataAdapter(oCmd)
                ' SqlDataAdapter.Fill opens the connection only if it is closed and leaves it in
                ' the state it found it, so a caller's open transaction connection stays open.
                da.Fill(dt)

                da.Dispose()

            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch Ex As Exception
            excp = New ApplicationException("Erro ao carregar os Parâmetros", Ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not excp Is Nothing Then Throw excp
        Return dt
    End Function
    ''' <summary>
    ''' Fills oList with one item per parameter of the given consulta: the text is DESCRICAO and the
    ''' value is COD_PARAMETRO_CC. The query has no ORDER BY, so the server decides the order. UseDB
    ''' picks the database only when no Trans is given; with Trans, the transaction's connection is
    ''' used.
    ''' </summary>
    Public Shared Sub CarregaLista(ByVal oList As Object, ByVal Cod_Consulta_Customizada_BD As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim cn As SqlConnection = Nothing

        Dim sbSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oSQLDR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            Dim oCmd As New SqlCommand
            Try
                sbSQL = New StringBuilder
                sbSQL.Append(" SELECT	")
                sbSQL.Append(" COD_PARAMETRO_CC ")
                sbSQL.Append(",DESCRICAO ")
                sbSQL.Append("FROM	PARAMETROS_CC  ")
                sbSQL.Append("WHERE COD_CONSULTA_CUSTOMIZADA_BD = @COD_CONSULTA_CUSTOMIZADA_BD")

                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = cn
                oCmd.Parameters.AddWithValue("@COD_CONSULTA_CUSTOMIZADA_BD", Cod_Consulta_Customizada_BD)
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                oSQLDR = oCmd.ExecuteReader()
                ' The list is cleared after ExecuteReader succeeds, so a query error keeps the
                ' previous items. A consulta with no parameters leaves the list empty.
                oList.Items.Clear()
                While oSQLDR.Read = True
                    oList.Items.Add(New SyleNia.ListItem(oSQLDR(1), oSQLDR(0)))
                End While

                oSQLDR.Close()
                oSQLDR = Nothing
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch Ex As Exception
            DBControl.FechaDataReader(oSQLDR)
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESPlural")), Ex)
        End Try
        ' The release runs after the Catch, on both success and failure, and only for a connection
        ' this method obtained itself.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If Not excp Is Nothing Then Throw excp
    End Sub
End Class
