' Provides database access for the SAPH_VersoesDB table: it reads one row by Versao, lists rows as
' a typed array or a DataTable with an optional filter and row cap, and deletes rows by Versao.
' Every public method follows the same pattern. It reuses the connection of a transaction the
' caller passes, or takes a new connection from DBControl and releases it at the end. Errors are
' caught and wrapped in an ApplicationException, which is thrown only after that release.
' SqlSelect supplies the column list that CarregaDR reads by name, and MontaFiltros appends WHERE
' conditions and their parameters to the command being built.
Imports System.Data.SqlClient
Imports System.Text
''' -----------------------------------------------------------------------------
''' Classe:	DBSaphVersoesdb
''' -----------------------------------------------------------------------------
''' <summary>
''' Classe DBSaphVersoesdb com as funções de acesso ao banco de dados.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class DBSaphVersoesdb

    Friend BOSaphVersoesdb As Object

#Region " Carrega "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega registro a partir chave primária e prepara objeto.
    ''' </summary>
    ''' <param name="obj">Objeto preenchido na saída da função.</param>
    ''' <returns>Verdadeiro se encontrou o registro procurado.</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOSaphVersoesdb, ByVal sVersao As String,
                                      Optional ByVal Trans As Object = Nothing) As Boolean

        ' Carrega fills obj from the first row whose Versao equals sVersao and returns True, or
        ' returns False and leaves obj untouched when no row matches.
        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False
        ' Without a transaction, a fresh connection is requested; a failure here is rethrown at
        ' once because there is nothing yet to release.
        If (Trans Is Nothing) Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("SaphVersoesdb: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' With a transaction, its connection is reused and the command is bound to it below,
            ' since ADO.NET refuses to run a command on a connection with a pending local
            ' transaction unless the command carries that transaction.
            oCon = Trans.Connection
        End If

        Try
            sSQL = New StringBuilder
            sSQL.Append(SqlSelect)
            sSQL.Append(" where Versao = @Versao ")
            Using oCmd = New SqlClient.SqlCommand(sSQL.ToString, oCon)
                ' A Nothing sVersao is sent as an empty string, so the parameter always has a
                ' value.
                oCmd.Parameters.AddWithValue("@Versao", If(sVersao, String.Empty))
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                ' Only one row is read even if several share the same Versao; the reader is then
                ' closed before the Using block disposes the command.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As System.Exception
            ' On failure the reader is closed through DBControl and the exception is kept rather
            ' than thrown, so the connection release below still happens.
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException("Erro durante a carga do SaphVersoesdb. ", ex)
        End Try

        ' Only a connection this method obtained is released; the caller's transaction connection
        ' stays open for further work.
        If (Trans Is Nothing) Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        If (Not oAppEx Is Nothing) Then
            Throw oAppEx
        End If

        Return bAchou
    End Function

#End Region

#Region " CarregaArray "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um array de objetos a partir de um filtro.
    ''' </summary>
    ''' <param name="Filtro">Objeto de filtro das propriedodes do objeto.</param>
    ''' <param name="nMaxReg">Numero maximo de registros a serem retornados, 0 = todos</param>
    ''' <returns>Um array de BOSaphVersoesdb</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSaphVersoesdb, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOSaphVersoesdb()

        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Rows collect in an untyped ArrayList and are converted to a BOSaphVersoesdb array at the
        ' end, so a query with no matches returns an empty array, not Nothing.
        Dim aObjs As New ArrayList
        Dim nObj As BOSaphVersoesdb
        If (Trans Is Nothing) Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("SaphVersoesdb: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If

        Try
            Using oCmd = New SqlClient.SqlCommand()
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect)
                ' Example: nMaxReg = 10 turns "SELECT arquivo ..." into "SELECT TOP 10 arquivo
                ' ..."; 0 or a negative value leaves the result unlimited.
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts False so the first active filter writes WHERE and each later one
                ' writes AND; the filter parameters land on this same oCmd.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oCon
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' Each row gets a new object, so the array entries share no state.
                    nObj = New BOSaphVersoesdb
                    CarregaDR(oDR, nObj)
                    aObjs.Add(nObj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' The reader is closed on failure and the error held until the connection is released,
            ' as in Carrega.
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException("Erro durante a carga do array de SaphVersoesdb. ", ex)
        End Try


        If (Trans Is Nothing) Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        If (Not oAppEx Is Nothing) Then
            Throw oAppEx
        End If

        Return CType(aObjs.ToArray(GetType(BOSaphVersoesdb)), BOSaphVersoesdb())

    End Function

#End Region

#Region " CarregaDT "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega um datatable a partir de um filtro.
    ''' </summary>
    ''' <param name="Filtro">Objeto de filtro das propriedodes do objeto.</param>
    ''' <param name="nMaxReg">Numero maximo de registros a serem retornados, 0 = todos</param>
    ''' <returns>Um DataTable</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaDT(ByVal Filtro As FiltroSaphVersoesdb, _
                                     Optional ByVal nMaxReg As Integer = 0, _
                                     Optional ByVal Trans As Object = Nothing) As DataTable

        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        ' The table is created before the query, so a filter matching nothing returns a DataTable
        ' with no rows rather than Nothing.
        Dim oDT As New DataTable
        Dim bWhere As Boolean = False

        If (Trans Is Nothing) Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("SaphVersoesdb: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If

        Try
            Using oCmd = New SqlClient.SqlCommand()
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oCon
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                ' The adapter runs the same filtered and capped SELECT as CarregaArray, and oDT
                ' receives columns named as in SqlSelect.
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            ' No reader is held here, so only the exception is kept until the connection is
            ' released.
            oAppEx = New ApplicationException("Erro durante a carga do data table de SaphVersoesdb. ", ex)
        End Try


        If (Trans Is Nothing) Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        If (Not oAppEx Is Nothing) Then
            Throw oAppEx
        End If

        Return oDT
    End Function

#End Region

#Region " MontaFiltros "


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Adiciona cláusulas WHERE conforme Filtro.
    ''' </summary>
    ''' <param name="Filtro">Critérios para seleção dos registros.</param>
    ''' <param name="sb">StringBuilder que contém a query.</param>
    ''' <param name="oCmd">Comando que será executado.</param>
    ''' <param name="bWhere">Verdadeiro se já adicionou fitros na query.</param>
    ''' -----------------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSaphVersoesdb, ByRef sb As StringBuilder, _
                                      ByRef oCmd As Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' A Nothing Filtro adds no condition, so every row of the table is selected.
        If Not Filtro Is Nothing Then
            'STRING
            If Filtro.Arquivo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.arquivo LIKE @Arquivo ")
                ' Example: Arquivo = "log%" and Versao = "2" give " WHERE P.arquivo LIKE @Arquivo
                ' AND P.Versao LIKE @Versao", with both parameters added to oCmd.
                oCmd.Parameters.AddWithValue("@Arquivo", Filtro.Arquivo)
            End If

            'STRING
            If Filtro.Conexao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Conexao LIKE @Conexao ")
                oCmd.Parameters.AddWithValue("@Conexao", Filtro.Conexao)
            End If

            'STRING
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Descricao LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            'DATETIME
            If Not Filtro.Dh Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DH = @Dh ")
                oCmd.Parameters.AddWithValue("@Dh", Filtro.Dh.Value)
            End If

            'DATETIME
            If Not Filtro.DhI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DH >= @DhI ")
                oCmd.Parameters.AddWithValue("@DhI", Filtro.DhI.Value)
            End If

            'DATETIME
            If Not Filtro.DhF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DH <= @DhF ")
                oCmd.Parameters.AddWithValue("@DhF", Filtro.DhF.Value)
            End If

            'STRING
            If Filtro.Resultado <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.resultado LIKE @Resultado ")
                oCmd.Parameters.AddWithValue("@Resultado", Filtro.Resultado)
            End If

            'STRING
            If Filtro.Versao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Versao LIKE @Versao ")
                oCmd.Parameters.AddWithValue("@Versao", Filtro.Versao)
            End If

        End If

    End Sub

#End Region

#Region " SqlSelect "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retorna select usado para consultas.
    ''' </summary>
    ''' <returns>Instrução SQL SELECT.</returns>
    ''' -----------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String
        ' The column names here are the ones CarregaDR reads by name, and the alias P is what the
        ' MontaFiltros conditions refer to, so renaming one needs the others changed too. The text
        ' starts with "SELECT", which the TOP insertion in CarregaArray and CarregaDT replaces.
        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT	arquivo ")
        sSQL.Append("	,Conexao ")
        sSQL.Append("	,Descricao ")
        sSQL.Append("	,DH ")
        sSQL.Append("	,resultado ")
        sSQL.Append("	,Versao ")
        sSQL.Append("FROM	SAPH_VersoesDB P ")

        Return sSQL.ToString
    End Function

#End Region

#Region " CarregaDR "


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega objeto com valores do data reader.
    ''' </summary>
    ''' <param name="oDR">SqlClient.SqlDataReader a ser usado para extrair valores.</param>
    ''' <param name="obj">Objeto que será preenchido com valores.</param>
    ''' -----------------------------------------------------------------------------
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOSaphVersoesdb)
        ' Each string column that is DBNull becomes String.Empty, so callers never see Nothing in
        ' these fields; obj is written through its underscore fields directly.
        If oDR("arquivo") IsNot DBNull.Value Then
            obj._Arquivo = CType(oDR("arquivo"), String)
        Else
            obj._Arquivo = String.Empty
        End If

        If oDR("Conexao") IsNot DBNull.Value Then
            obj._Conexao = CType(oDR("Conexao"), String)
        Else
            obj._Conexao = String.Empty
        End If

        If oDR("Descricao") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR("Descricao"), String)
        Else
            obj._Descricao = String.Empty
        End If

        ' DH keeps a null as Nothing instead of a default date, so a missing timestamp stays
        ' distinct from a real one.
        If oDR("DH") IsNot DBNull.Value Then
            obj._Dh = CType(oDR("DH"), Nullable(Of DateTime))
        Else
            obj._Dh = Nothing
        End If

        If oDR("resultado") IsNot DBNull.Value Then
            obj._Resultado = CType(oDR("resultado"), String)
        Else
            obj._Resultado = String.Empty
        End If

        If oDR("Versao") IsNot DBNull.Value Then
            obj._Versao = CType(oDR("Versao"), String)
        Else
            obj._Versao = String.Empty
        End If

    End Sub

#End Region

#Region " Remove "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Remove registro.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOSaphVersoesdb, Optional ByVal Trans As Object = Nothing)


        Dim oCon As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        ' bInTrans records whether the caller owns the transaction; it decides below who commits,
        ' rolls back and releases the connection.
        Dim bInTrans As Boolean

        If (Trans Is Nothing) Then
            bInTrans = False
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("SaphVersoesdb: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bInTrans = True
            oCon = Trans.Connection
        End If

        Try
            If Not bInTrans Then
                ' Without a caller transaction, a local one is begun on the new connection so the
                ' delete is committed or rolled back as a unit.
                Trans = oCon.BeginTransaction
            End If
            Using oCmd = New SqlClient.SqlCommand()
                With oCmd
                    .Connection = oCon
                    .Transaction = Trans
                    sSQL = New StringBuilder
                    ' Only the row whose Versao matches the passed record is deleted, as one
                    ' statement inside the transaction.
                    sSQL.Append("DELETE FROM SAPH_VersoesDB ")
                    sSQL.Append(" where Versao = @Versao ")
                    ' Only obj._Versao identifies the row, with Nothing sent as an empty string;
                    ' every row with that Versao is deleted.
                    .Parameters.AddWithValue("@Versao", If(obj._Versao, String.Empty))
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            ' Only a local transaction is committed and disposed here; a caller's transaction is
            ' left for the caller to commit.
            If Not bInTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' An error number equal to SQL_POSSUI_DEPENDENCIAS produces a message saying other
            ' objects depend on this record; any other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException("Este saphversoesdb não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                oAppEx = New ApplicationException("Erro durante a remoção do saphversoesdb. ", ex)
            End If
            ' The rollback applies only to a local transaction, and only while its Connection is
            ' still set, as it is no longer once the transaction has completed. A caller's
            ' transaction is left for the caller to roll back.
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAppEx = New ApplicationException("Erro durante a remoção do saphversoesdb. ", ex)
            ' Non-SQL errors follow the same rollback rule with the generic message.
            If Not bInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The connection is released only when this method opened it, after any commit or rollback
        ' has finished.
        If Not bInTrans Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        ' The stored exception is thrown last, so the connection release above happens on both
        ' success and failure.
        If (Not oAppEx Is Nothing) Then
            Throw oAppEx
        End If

    End Sub

#End Region

End Class
