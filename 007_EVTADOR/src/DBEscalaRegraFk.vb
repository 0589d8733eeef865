' Reads, lists, saves and deletes ESCALAS_REGRAS_FK rows (key COD_ESCALAS_REGRAS_FK, plus COD_FK
' and PARAMETRO) for BOEscalaRegraFk objects through ADO.NET. Every public method either borrows
' the connection of a SqlTransaction passed by the caller or takes one from DBControl and hands it
' back before returning or throwing. The reads share SqlSelect for the column list and CarregaDR
' for copying a reader row into the object's fields, and CarregaArray adds WHERE conditions
' through MontaFiltros. Salva and Remove run inside the caller's transaction when one is given;
' otherwise they open, commit or roll back their own. Failures are wrapped in ApplicationException
' with messages looked up through ML.Valor.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' All methods are Shared, and each one owns a connection only when no Trans is passed.
''' </summary>
Public Class DBEscalaRegraFk

    Friend BOEscalaRegraFk As Object


    ''' <summary>
    ''' Fills obj from the row whose key equals CodEscalasRegrasFk and returns True; when no row
    ''' matches it returns False and leaves obj unchanged. Without a Trans the connection comes from
    ''' obj.CurrentDB, so obj must not be Nothing even when only the key is known.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEscalaRegraFk, ByVal CodEscalasRegrasFk As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim DBConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False


        'abre conexao, caso nao esteja em uma transacao
        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time; that connection stays
            ' open and belongs to the caller.
            DBConn = Trans.Connection
        End If

        Try
            'instancia e monta instrucao sql
            sb = New StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with the table name and a trailing space and has no WHERE, so the key
            ' condition can be appended directly.
            sb.Append("WHERE  COD_ESCALAS_REGRAS_FK = @COD_ESCALAS_REGRAS_FK ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, DBConn)
                oCmd.Parameters.AddWithValue("@COD_ESCALAS_REGRAS_FK", CodEscalasRegrasFk)
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' Only the first row returned is read and mapped.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch err As Exception
            ' The error is kept rather than thrown so the connection below is still released; it
            ' is thrown afterwards.
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)

        End Try

        'devolve conexao, caso esteja fora transacao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConn)

        'dispara excecao, se necessario
        If Not oErr Is Nothing Then Throw oErr

        Return bRetorno

    End Function


    ''' <summary>
    ''' Returns every row passing the filter, capped at nMaxReg rows when it is positive; no match
    ''' gives an empty array, not Nothing. Without a Trans it always reads from eDatabases.Producao,
    ''' while Carrega, Salva and Remove use obj.CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegraFk, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegraFk()
        Dim DBConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim AL As New ArrayList
        Dim obj As BOEscalaRegraFk

        'abre conexao, caso nao esteja em uma transacao
        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch err As Exception
                Throw New ApplicationException("EscalaRegraFk: Erro durante a conexão com o banco de dados. ", err)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                'instancia e monta instrucao sql
                sb = New StringBuilder
                ' With nMaxReg = 50 the Replace below turns the text into SELECT TOP 50 followed
                ' by the column list; 0 or a negative count leaves it unlimited. Replace touches
                ' every SELECT in the text, and SqlSelect contains just one.
                sb.Append(SqlSelect)

                'filtros
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                ' bWhere is still False and SqlSelect has no WHERE, so the first active filter
                ' opens the WHERE and each later one joins with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                'informa instrucao e conexao ao command
                oCmd.CommandText = sb.ToString
                ' The command starts empty so MontaFiltros can add its parameters before the text
                ' is final.
                oCmd.Connection = DBConn

                'informa transacao ao command, caso exista
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'le dados e monta array
                oDR = oCmd.ExecuteReader
                ' A new object is made for each row, so the array never shares instances.
                Do While oDR.Read()
                    obj = New BOEscalaRegraFk
                    CarregaDR(oDR, obj)
                    AL.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch err As Exception
            DBControl.FechaDataReader(oDR)
            oErr = New ApplicationException("Erro durante a carga do array de EscalaRegraFk. ", err)
        End Try

        'devolve conexao, caso esteja fora transacao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConn)

        'dispara excecao, se necessario
        If Not oErr Is Nothing Then Throw oErr

        'retorna objeto
        Return AL.ToArray(GetType(BOEscalaRegraFk))

    End Function


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaRegraFk, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodEscalasRegrasFk IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_REGRAS_FK = @CodEscalasRegrasFk ")
            oCmd.Parameters.AddWithValue("@CodEscalasRegrasFk", Filtro.CodEscalasRegrasFk)
        End If
        If Filtro.CodEscalasRegrasFkI IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_REGRAS_FK >= @CodEscalasRegrasFkI ")
            oCmd.Parameters.AddWithValue("@CodEscalasRegrasFkI", Filtro.CodEscalasRegrasFkI)
        End If
        If Filtro.CodEscalasRegrasFkF IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_REGRAS_FK <= @CodEscalasRegrasFkF ")
            oCmd.Parameters.AddWithValue("@CodEscalasRegrasFkF", Filtro.CodEscalasRegrasFkF)
        End If
        If Filtro.CodFk IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_FK = @CodFk ")
            oCmd.Parameters.AddWithValue("@CodFk", Filtro.CodFk)
        End If
        If Filtro.CodFkI IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" COD_FK >= @CodFkI ")
            oCmd.Parameters.AddWithValue("@CodFkI", Filtro.CodFkI)
        End If
        If Filtro.CodFkF IsNot Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_FK <= @CodFkF ")
            oCmd.Parameters.AddWithValue("@CodFkF", Filtro.CodFkF)
        End If
        ' VB string comparison treats Nothing as equal to String.Empty, so an unset Parametro adds
        ' no condition. The value goes to LIKE unchanged, so the caller supplies any % or _
        ' wildcards; without them it behaves as an exact match.
        If Filtro.Parametro <> String.Empty Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	PARAMETRO LIKE @Parametro ")
            oCmd.Parameters.AddWithValue("@Parametro", Filtro.Parametro)
        End If

    End Sub


    'devolve string com instrucao sql para select
    Protected Shared Function SqlSelect() As String

        ' The text ends after the table name with a trailing space and has no WHERE, which Carrega
        ' and MontaFiltros both rely on when appending. These column names must match the ones
        ' CarregaDR reads by name.
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_ESCALAS_REGRAS_FK ")
        sb.Append("	,COD_FK ")
        sb.Append("	,PARAMETRO ")
        sb.Append("FROM	ESCALAS_REGRAS_FK ")

        Return sb.ToString

    End Function


    'carrega objeto a partir de um SqlDataReader
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEscalaRegraFk)

        ' A database NULL becomes Nothing for the two integer fields and String.Empty for
        ' PARAMETRO. Salva writes String.Empty back as NULL, so an empty string and NULL are not
        ' kept as distinct values.
        If oDR("COD_ESCALAS_REGRAS_FK") IsNot System.DBNull.Value Then obj._CodEscalasRegrasFk = CType(oDR("COD_ESCALAS_REGRAS_FK"), Integer?) Else obj._CodEscalasRegrasFk = Nothing
        If oDR("COD_FK") IsNot System.DBNull.Value Then obj._CodFk = CType(oDR("COD_FK"), Integer?) Else obj._CodFk = Nothing
        If oDR("PARAMETRO") IsNot System.DBNull.Value Then obj._Parametro = CType(oDR("PARAMETRO"), String) Else obj._Parametro = String.Empty


    End Sub


    ''' <summary>
    ''' Inserts when obj has no key yet; otherwise updates the row with that key, writing COD_FK and
    ''' PARAMETRO. With no Trans it opens a connection from obj.CurrentDB and a local transaction
    ''' that it commits or rolls back itself; with a Trans it only joins it, leaving commit,
    ''' rollback and the connection to the caller. After a successful insert obj holds the new
    ''' identity key.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEscalaRegraFk, Optional ByVal Trans As Object = Nothing)

        Dim DBConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim bTransExterna As Boolean

        'se nao estiver em uma transacao, cria uma transacao local
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                DBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)
            End Try
        Else
            bTransExterna = True
            DBConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            If Not bTransExterna Then
                'cria transacao no banco de dados
                Trans = DBConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                'cria objeto command
                oCmd.Connection = DBConn
                ' By this point Trans is either the caller's transaction or the one just begun
                ' here.
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'monta instrucao sql
                sb = New StringBuilder

                With oCmd
                    ' A key of Nothing marks a new object; the key column is left out of the
                    ' INSERT and is read back afterwards.
                    If obj._CodEscalasRegrasFk Is Nothing Then

                        'inserindo novo objeto na base de dados
                        bInsert = True

                        sb.Append("INSERT INTO ESCALAS_REGRAS_FK( ")
                        sb.Append("	COD_FK ")
                        sb.Append("	,PARAMETRO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_FK ")
                        sb.Append("	,@PARAMETRO ")
                        sb.Append(") ")

                    Else

                        'atualizando objeto existente
                        bInsert = False

                        sb.Append("UPDATE ESCALAS_REGRAS_FK SET ")
                        sb.Append("	COD_FK = @COD_FK ")
                        sb.Append("	,PARAMETRO = @PARAMETRO ")
                        sb.Append("WHERE	COD_ESCALAS_REGRAS_FK = @COD_ESCALAS_REGRAS_FK ")

                        'parametros chave
                        .Parameters.AddWithValue("@COD_ESCALAS_REGRAS_FK", obj._CodEscalasRegrasFk)
                    End If

                    'parametros para nulo
                    If obj._CodFk IsNot Nothing Then .Parameters.AddWithValue("@COD_FK", obj._CodFk) Else .Parameters.Add("@COD_FK", SqlDbType.Int).Value = System.DBNull.Value
                    ' As with COD_FK above, an empty or Nothing Parametro is stored as NULL
                    ' through an explicitly typed parameter, matching how CarregaDR reads NULL
                    ' back as String.Empty.
                    If obj._Parametro <> String.Empty Then .Parameters.AddWithValue("@PARAMETRO", obj._Parametro) Else .Parameters.Add("@PARAMETRO", SqlDbType.VarChar).Value = System.DBNull.Value

                    'finaliza instrucao sql e atribui ao command
                    .CommandText = sb.ToString()

                    'executa instrucao sql
                    Dim nRowsAffected As Integer = .ExecuteNonQuery()

                    'dispara excecao caso dado tenha sido alterado
                    If nRowsAffected = 0 Then
                        ' Zero rows means the UPDATE found no row with that key, for example one
                        ' deleted since it was loaded. The local transaction is rolled back here,
                        ' Exit Try skips the identity read and the commit, Finally still runs, and
                        ' the error is thrown after the try block.
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_REGRAS_FKSingular")))
                        If Not bTransExterna Then
                            'desfaz transacao
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                'carrega objeto do banco, caso esteja inserindo
                If bInsert Then
                    ' The same connection and transaction are reused so SELECT @@IDENTITY returns
                    ' the identity produced by the INSERT just run; the insert's parameters are
                    ' cleared first.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEscalasRegrasFk = CType(oCmd.ExecuteScalar, Integer)
                End If

            End Using

            ' Only a local transaction is committed here; a caller's transaction stays open for
            ' the caller to finish.
            If Not bTransExterna Then
                'efetiva transacao
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlExc As System.Data.SqlClient.SqlException

            ' Duplicate-key errors, told apart by the SQL_CHAVE_DUPLICADA and
            ' SQL_CHAVE_INDICE_DUPLICADA numbers, get the already-registered message; any other
            ' SQL error gets the generic save message.
            If SqlExc.Number = SQL_CHAVE_DUPLICADA Or SqlExc.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_REGRAS_FKSingular"), String.Empty), SqlExc)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), SqlExc)
            End If

            ' Rollback is skipped when Trans.Connection is Nothing, because SqlTransaction drops
            ' its connection once the server has already ended the transaction; Dispose still
            ' runs. A caller's transaction is never rolled back here.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                'desfaz transacao
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally, which resets the key and releases a local
            ' connection.
            Throw oErr

        Catch err As Exception

            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                'desfaz transacao
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oErr

        Finally
            ' A failed insert resets the key to Nothing, so obj still reads as new and the next
            ' Salva inserts again instead of updating a row that was rolled back.
            If bInsert AndAlso oErr IsNot Nothing Then obj._CodEscalasRegrasFk = Nothing

            If Not bTransExterna Then
                'devolve conexao
                DBControl.ReleaseDBConnection(DBConn)
            End If

        End Try

        ' oErr can only be set here by the zero-rows path, because both catch blocks throw
        ' themselves.
        If Not oErr Is Nothing Then Throw oErr

    End Sub


    ''' <summary>
    ''' Deletes the row keyed by obj._CodEscalasRegrasFk, following the same local-or-caller
    ''' transaction rules as Salva. obj must already have a key: reading .Value on an empty key
    ''' throws inside the try, so it surfaces as the generic removal error after any local rollback.
    ''' The affected-row count is not checked, so deleting a row that is already gone completes
    ''' without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEscalaRegraFk, Optional ByVal Trans As Object = Nothing)

        Dim DBConn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim bTransExterna As Boolean


        'se nao estiver em uma transacao, cria uma transacao local
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                DBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch err As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)
            End Try
        Else
            bTransExterna = True
            DBConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try

            'cria transacao no banco de dados
            If Not bTransExterna Then Trans = DBConn.BeginTransaction

            ' The command is disposed in the Finally below, so it is released even when
            ' ExecuteNonQuery fails and control moves to the outer catch.
            Dim oCmd As New SqlClient.SqlCommand
            Try
                oCmd.Connection = DBConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With oCmd

                    'instrucao sql
                    sb = New StringBuilder
                    sb.Append("DELETE FROM ESCALAS_REGRAS_FK ")
                    sb.Append("WHERE	COD_ESCALAS_REGRAS_FK = @COD_ESCALAS_REGRAS_FK ")
                    .Parameters.AddWithValue("@COD_ESCALAS_REGRAS_FK", obj._CodEscalasRegrasFk.Value)
                    .CommandText = sb.ToString()

                    'executa instrucao sql
                    .ExecuteNonQuery()

                End With

            Finally

                If oCmd IsNot Nothing Then oCmd.Dispose()

            End Try

            'conclui transacao
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlExc As System.Data.SqlClient.SqlException

            ' SQL_POSSUI_DEPENDENCIAS marks a delete refused because other rows still depend on
            ' this one; it gets the dependency message, other SQL errors the generic removal
            ' message.
            If SqlExc.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), SqlExc)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), SqlExc)
            End If

            ' Unlike Salva, these catch blocks only record oErr; the throw waits until the
            ' connection below has been released.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch err As Exception

            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRAS_FKSingular")), err)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' A caller's connection is left open, since it belongs to the caller's transaction.
        If Not bTransExterna Then
            'devolve conexao
            DBControl.ReleaseDBConnection(DBConn)
        End If

        ' Any error is thrown only after the local transaction has been rolled back and the
        ' connection returned.
        If Not oErr Is Nothing Then Throw oErr

    End Sub

End Class
