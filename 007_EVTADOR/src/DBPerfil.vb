' Reads, lists, inserts, updates and deletes rows of the PERFIS table for BOPerfil objects, using
' parameterized SQL over SqlClient. Each public method follows the same pattern. Without a
' transaction it obtains a connection from DBControl and releases it at the end; with one it
' borrows the transaction's connection and leaves it open. Errors raised after the connection is
' obtained are wrapped in an ApplicationException with a localized message from ML.Valor and
' rethrown only after the connection is released. SqlSelect and CarregaDR serve both single-row
' loaders, MontaFiltros builds the list's WHERE clause, and ParametrosSqlCommand supplies values
' for both insert and update.
Option Explicit On

Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBPerfil

    Friend BOPerfil As Object

#Region " Carrega "

    ''' <summary>
    ''' Loads the profile whose COD_PERFIL equals CodPerfil into obj and returns True, or returns
    ''' False and leaves obj untouched when no row matches. With Trans the read runs inside that
    ''' transaction, so it sees changes already made there, and the connection is neither opened nor
    ''' released here.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPerfil, ByVal CodPerfil As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        'Conexao com o banco de dados
        If IsNothing(Trans) = True Then
            Try
                ' The database comes from the profile's CurrentDB, as in CarregaAK1, whereas the
                ' list always uses eDatabases.Producao.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                ' A failure to obtain a connection is thrown at once, since there is no connection
                ' to release yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPERFISSingular")), ex2)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved late-bound; the caller keeps
            ' ownership of this connection.
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'SQL para select
            sql = New StringBuilder
            ' SqlSelect ends with the table name and a trailing space, so the WHERE clause can be
            ' appended directly.
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_PERFIL = @COD_PERFIL ")

            Using oCmd As New SqlCommand(sql.ToString, oConn)
                'Preenche os dados do SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PERFIL", CodPerfil)

                'Verifica se existe transação
                If IsNothing(Trans) = False Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in it, so the transaction is
                    ' assigned before executing.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria um DataReader
                dr = oCmd.ExecuteReader

                ' Only the first row is read and copied into obj through CarregaDR.
                If dr.Read = True Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If

                'Fecha o DataReader
                dr.Close()
            End Using

        Catch ex2 As Exception
            ' Closes a reader left open when the failure came after ExecuteReader. The error is
            ' stored rather than thrown so the connection can be released first.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPERFISSingular")), ex2)
        End Try

        'Libera a conexão com o BD
        If IsNothing(Trans) = True Then
            ' Released only when this method obtained it; a borrowed transaction connection stays
            ' open for the caller.
            DBControl.ReleaseDBConnection(oConn)
        End If

        If IsNothing(ex) = False Then
            ' Rethrown only after the release, so a failed read does not keep a connection.
            Throw ex
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Same load as Carrega but matched on NOME. When several rows share the name, only the first
    ''' one returned is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOPerfil, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        'Conexao com o banco de dados
        If IsNothing(Trans) = True Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPERFISSingular")), ex2)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Dim oCmd As New SqlCommand()
            ' The inner Finally disposes the command even when execution fails, before the outer
            ' Catch wraps the error.
            Try
                'SQL para select
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  NOME = @NOME ")

                'Preenche os dados do SqlCommand
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                'Verifica se existe transação
                If IsNothing(Trans) = False Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria um DataReader
                dr = oCmd.ExecuteReader

                If dr.Read = True Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If

                'Fecha o DataReader
                dr.Close()
                ' Clearing dr after closing keeps the outer Catch from handling a reader that is
                ' already closed.
                dr = Nothing
            Finally
                If IsNothing(oCmd) = False Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex2 As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPERFISSingular")), ex2)
        End Try

        'Libera a conexão com o BD
        If IsNothing(Trans) = True Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If IsNothing(ex) = False Then
            Throw ex
        End If

        Return (bRet)
    End Function


#End Region

#Region " CarregaLista"

    ''' <summary>
    ''' Fills oList with one item per profile matching Filtro, excluding every code held in
    ''' oExceptionList, sorted by name. When nMaxReg is above zero, TOP limits how many rows come
    ''' back.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPerfil, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Conexao com o banco de dados
        If IsNothing(Trans) = True Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPERFISSingular")), ex2)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'SQL para select
            Using oCmd As New SqlCommand()
                sql = New StringBuilder
                sql.Append("SELECT" & vbTab)
                ' Example: nMaxReg = 50 gives "SELECT<tab>TOP 50 COD_PERFIL, NOME"; zero or a
                ' negative value leaves the count unlimited.
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("COD_PERFIL, NOME ")
                ' The alias P is needed because MontaFiltros writes its conditions as
                ' P.COD_PERFIL, P.NOME and P.TIPO_DIREITO.
                sql.Append("FROM" & vbTab & "PERFIS AS P ")

                'Chama o método que monta os filtros
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' oExceptionList is typed Object and its Items are read late-bound. A Nothing or
                ' empty list adds no clause, because NOT IN with an empty list would be invalid
                ' SQL.
                If IsNothing(oExceptionList) = False AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_PERFIL NOT IN ( ")
                    Dim sqlExc As New StringBuilder
                    Dim nExc As Int32 = 0
                    ' Each excluded code gets its own parameter (@Exc0, @Exc1 and so on), joined
                    ' by commas. Example: item values 3 and 7 after a name filter give " AND
                    ' COD_PERFIL NOT IN ( @Exc0,@Exc1 ) " with @Exc0 = 3 and @Exc1 = 7.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sqlExc.Length > 0 Then sqlExc.Append(",")
                        sqlExc.Append("@Exc" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, oItem.Value)
                        nExc += 1
                    Next
                    sql.Append(sqlExc.ToString)
                    sql.Append(" ) ")
                End If

                ' Column 2 of the select is NOME, so the list is sorted by name.
                sql.Append("ORDER BY 2 ")

                'Preenche os dados do SqlCommand
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                'Verifica se existe transação
                If IsNothing(Trans) = False Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                'Cria um DataReader
                dr = oCmd.ExecuteReader

                'Limpa a lista
                oList.Items.Clear()

                'Exibe os itens de acordo com o DataReader
                While dr.Read = True
                    ' The first constructor argument is NOME, with a null becoming an empty
                    ' string, and the second is COD_PERFIL converted to String. The list is
                    ' cleared only after the query succeeds, so a failed query leaves the previous
                    ' items in place.
                    oList.Items.Add(New SyleNia.ListItem(If(dr.IsDBNull(1), String.Empty, CType(dr.Item(1), String)), CType(dr.Item(0), String)))
                End While

                'Fecha o DataReader
                dr.Close()
                dr = Nothing
            End Using
        Catch ex2 As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPERFISPlural")), ex2)
        End Try
        'Libera a conexão com o BD
        If IsNothing(Trans) = True Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If IsNothing(ex) = False Then
            Throw ex
        End If


    End Sub

    Protected Shared Sub MontaFiltros(Filtro As FiltroPerfil,
                                      ByRef sb As StringBuilder,
                                      ByRef oCmd As SqlCommand,
                                      ByRef bWhere As Boolean)

        If IsNothing(Filtro) = False Then
            If Filtro.CodPerfil.HasValue = True Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PERFIL = @CodPerfil ")

                'Adiciona parâmetro para Where
                oCmd.Parameters.AddWithValue("@CodPerfil", CType(Filtro.CodPerfil, Int32))
            End If
            If Filtro.CodPerfilI.HasValue = True Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PERFIL >= @CodPerfilI ")

                'Adiciona parâmetro para Where
                oCmd.Parameters.AddWithValue("@CodPerfilI", CType(Filtro.CodPerfilI, Int32))
            End If
            If Filtro.CodPerfilF.HasValue = True Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PERFIL <= @CodPerfilF ")

                'Adiciona parâmetro para Where
                oCmd.Parameters.AddWithValue("@CodPerfilF", CType(Filtro.CodPerfilF, Int32))
            End If
            ' In Visual Basic a Nothing string compares equal to String.Empty, so a null Nome also
            ' skips this filter.
            If Filtro.Nome <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value goes to LIKE unchanged, so any % or _ wildcards must already be in
                ' Filtro.Nome; without them this is an exact match.
                sb.Append(vbTab & "P.NOME LIKE @Nome ")

                'Adiciona parâmetro para Where
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            If Filtro.TipoDireito.HasValue = True Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_DIREITO = @TipoDireito ")

                'Adiciona parâmetro para Where
                oCmd.Parameters.AddWithValue("@TipoDireito", CType(Filtro.TipoDireito, Int32))
            End If
        End If
    End Sub

#End Region

#Region " ToolFunctions "

    ''' <summary>
    ''' Builds the column list that CarregaDR reads by name. The trailing space after PERFIS lets
    ''' callers append a WHERE clause directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder

        sql.Append("SELECT" & vbTab & "COD_PERFIL ")
        sql.Append(vbTab & ",NOME ")
        sql.Append(vbTab & ",TIPO_DIREITO ")
        sql.Append("FROM" & vbTab & "PERFIS ")

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Copies the current row into obj's fields. A null NOME becomes String.Empty, while a null
    ''' COD_PERFIL or TIPO_DIREITO becomes Nothing. ParametrosSqlCommand maps an empty name back to
    ''' NULL, so a null name survives a load followed by a save.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPerfil)
        If oDR.Item("COD_PERFIL") IsNot DBNull.Value Then
            obj._CodPerfil = CType(oDR.Item("COD_PERFIL"), Int32?)
        Else
            obj._CodPerfil = Nothing
        End If
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR.Item("TIPO_DIREITO") IsNot DBNull.Value Then
            obj._TipoDireito = CType(oDR.Item("TIPO_DIREITO"), Int32?)
        Else
            obj._TipoDireito = Nothing
        End If
    End Sub

#End Region

#Region " Salva "

    ''' <summary>
    ''' Inserts obj when _CodPerfil has no value and otherwise updates the row with that code. After
    ''' an insert, obj._CodPerfil holds the new identity, so a second Salva on the same object
    ''' performs an update. Without Trans the work runs in a transaction committed or rolled back
    ''' here; with Trans the caller decides.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPerfil, Optional ByVal Trans As Object = Nothing)
        Dim bIsInsert As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTransBD As Boolean

        'Conexao com o banco de dados
        If IsNothing(Trans) = True Then
            bTransBD = False
            'Abre conexão com o BD
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPERFISSingular")), ex2)
            End Try
        Else
            ' bTransBD records that the transaction belongs to the caller; every commit, rollback
            ' and connection release below depends on it.
            bTransBD = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Inicia uma Transação caso ela já não tenha sido aberta
            If bTransBD = False Then
                ' Trans is reused to hold the transaction started here, so the command code below
                ' is the same in both cases.
                Trans = oConn.BeginTransaction()
            End If

            'Abre o commando do SQL para atualizar o BD
            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                'Verifica se é Inserção ou Atualização
                sql = New StringBuilder
                With oCmd
                    If obj._CodPerfil.HasValue = False Then
                        bIsInsert = True

                        'SQL para Insert
                        sql.Append("INSERT INTO PERFIS( ")
                        sql.Append(vbTab & "NOME ")
                        sql.Append(vbTab & ",TIPO_DIREITO ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@NOME ")
                        sql.Append(vbTab & ",@TIPO_DIREITO ")
                        sql.Append(") ")
                    Else
                        'SQL para Update
                        sql.Append("UPDATE PERFIS SET ")
                        sql.Append(vbTab & "NOME = @NOME ")
                        sql.Append(vbTab & ",TIPO_DIREITO = @TIPO_DIREITO ")
                        sql.Append("WHERE" & vbTab & "COD_PERFIL = @COD_PERFIL ")
                    End If
                    'Monta parte dos parâmetros do SqlCommand que são comuns aos comandos de Insert e Update
                    ParametrosSqlCommand(oCmd, obj)
                    'Executa o SqlCommand
                    .CommandText = sql.ToString
                    ' Example: an update whose COD_PERFIL matches no row affects 0 rows and is
                    ' treated as a failure.
                    Dim nRowsAffected As Int32 = .ExecuteNonQuery
                    If nRowsAffected = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPERFISSingular")))
                        If bTransBD = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity read and the commit. The Using disposes the
                        ' command, the Finally releases the connection, and the stored error is
                        ' thrown at the end of the method.
                        Exit Try
                    End If

                    'Atualiza as chaves autoincrementais.
                    sql = New StringBuilder
                    If bIsInsert = True Then
                        ' The insert parameters are cleared because the next statement takes none.
                        oCmd.Parameters.Clear()
                        ' @@IDENTITY returns the last identity value generated on this connection,
                        ' read inside the same transaction as the insert.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        ' ExecuteScalar returns a Decimal here, which is converted to Int32. For
                        ' example, a new row numbered 42 sets obj._CodPerfil to 42.
                        obj._CodPerfil = CType(oCmd.ExecuteScalar, Int32)
                    End If
                End With
            End Using
            'Faz o commit da transação caso tudo tenha executado normalmente
            If bTransBD = False Then
                ' Committed only when this method began the transaction; a caller's transaction
                ' stays open.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex2 As SqlException
            ' Duplicate-key errors, identified by the two constants, get a message saying the
            ' profile is already registered and naming the NOME column caption. Other SQL errors
            ' get the generic save message.
            If ex2.Number = SQL_CHAVE_DUPLICADA Or ex2.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPERFISSingular"),
                                                            String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmPerfisColNOME"))), ex2)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPERFISSingular")), ex2)
            End If
            'Voltando às alterações feitas no Banco de Dados
            If bTransBD = False AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once the transaction has already ended,
                ' and Rollback would then throw, so it is skipped.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from inside the Catch, but the Finally still releases the connection before
            ' the exception leaves the method.
            Throw ex
        Catch ex2 As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPERFISSingular")), ex2)
            'Voltando às alterações feitas no Banco de Dados
            If bTransBD = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' Runs on every exit path, including the zero-rows Exit Try and both Catch blocks.
            If bTransBD = False Then
                'Libera a conexão com o BD
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with a stored error only through the zero-rows path, since both Catch blocks
        ' throw directly.
        If IsNothing(ex) = False Then
            Throw ex
        End If
    End Sub

#End Region

#Region " Remove "

    ''' <summary>
    ''' Deletes the row whose COD_PERFIL equals obj._CodPerfil, inside a transaction owned here when
    ''' Trans is Nothing. A delete that matches no row completes without error, and obj itself is
    ''' not modified.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPerfil, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTransBD As Boolean

        'Conexao com o banco de dados
        If IsNothing(Trans) = True Then
            bTransBD = False
            'Abre conexão com o BD
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPERFISSingular")), ex2)
            End Try
        Else
            bTransBD = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Inicia uma Transação caso ela já não tenha sido aberta
            If bTransBD = False Then
                Trans = oConn.BeginTransaction()
            End If

            'Abre o commando do SQL para atualizar o BD
            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    'SQL para DELETE
                    sql = New StringBuilder
                    sql.Append("DELETE FROM PERFIS ")
                    sql.Append("WHERE" & vbTab & "COD_PERFIL = @COD_PERFIL ")
                    ' Reading Value of an empty _CodPerfil throws InvalidOperationException. The
                    ' general Catch wraps it as a removal error after rolling back.
                    .Parameters.AddWithValue("@COD_PERFIL", obj._CodPerfil.Value)
                    'Executa o SqlCommand
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            'Faz o commit da transação caso tudo tenha executado normalmente
            If bTransBD = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex2 As SqlException
            ' A server error number equal to SQL_POSSUI_DEPENDENCIAS gets a dependency message;
            ' any other SQL error gets the generic removal message.
            If ex2.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPERFISSingular")), ex2)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPERFISSingular")), ex2)
            End If
            'Voltando às alterações feitas no Banco de Dados
            If bTransBD = False AndAlso Trans IsNot Nothing Then
                ' Same guard as in Salva: rollback is attempted only while the transaction still
                ' has a connection.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex2 As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPERFISSingular")), ex2)
            'Voltando às alterações feitas no Banco de Dados
            If bTransBD = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The Catch blocks here only store the error, so the connection is released at this point
        ' before the stored exception is thrown.
        If bTransBD = False Then
            'Libera a conexão com o BD
            DBControl.ReleaseDBConnection(oConn)
        End If

        If IsNothing(ex) = False Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Adds the values shared by INSERT and UPDATE. Null values are sent as DBNull.Value with an
    ''' explicit SqlDbType instead of a type inferred by AddWithValue.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOPerfil)
        With oCmd
            'Não modificar os valores das chaves primárias durante uma Atualização
            If obj._CodPerfil.HasValue = True Then
                ' @COD_PERFIL is added only when obj already has a key, which is the UPDATE case;
                ' the INSERT text uses no such parameter.
                .Parameters.AddWithValue("@COD_PERFIL", obj._CodPerfil.Value)
            End If
            ' An empty or Nothing name is stored as NULL, the reverse of the mapping in CarregaDR.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters.Item("@NOME").Value = DBNull.Value
            End If
            ' A Nothing TIPO_DIREITO is stored as NULL; otherwise the nullable is unwrapped to
            ' Int32.
            If obj._TipoDireito IsNot Nothing Then
                .Parameters.AddWithValue("@TIPO_DIREITO", CType(obj._TipoDireito, Int32))
            Else
                .Parameters.Add("@TIPO_DIREITO", SqlDbType.Int)
                .Parameters.Item("@TIPO_DIREITO").Value = DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
