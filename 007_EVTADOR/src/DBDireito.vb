' Reads, lists, saves and deletes rows of the DIREITOS table, whose columns are COD_DIREITO and
' NOME, copying them to and from BODireito objects and into list items. Each public method opens
' its own connection unless it is given a transaction object, in which case it uses that
' transaction's connection. A method only releases, commits or rolls back what it opened itself.
' SqlSelect and CarregaDR serve the single-row loaders, and MontaFiltros appends WHERE conditions
' for the list loader. Failures are rethrown as ApplicationException wrapping the original error,
' after the connection the method owns has been released.
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient
Public Class DBDireito
    Friend BODireito As Object
#Region "Métodos estáticos de carga dos objetos"
    ''' <summary>
    ''' Loads the row whose COD_DIREITO equals CodDireito into obj and returns True, or returns
    ''' False and leaves obj untouched when no row matches. Connection errors are thrown at once.
    ''' Query errors are held in oAppEx and thrown only after the connection has been released.
    ''' </summary>
    Public Overloads Shared Function Carrega(ByRef obj As BODireito, ByVal CodDireito As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False
        ' Without a transaction, the connection comes from obj.CurrentDB. With one, its connection
        ' is borrowed and must stay open, so it is neither opened nor released here.
        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE  COD_DIREITO = @COD_DIREITO ")

            Using oCmd As New SqlCommand(sql.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_DIREITO", CodDireito)
                ' A command on a connection that has an open transaction must be enlisted in that
                ' transaction, or SqlClient refuses to execute it.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch e As Exception
            ' Closes the reader if the failure left it open, so the connection can be released or
            ' reused by the caller.
            FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDIREITOSSingular")), e)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If Not oAppEx Is Nothing Then Throw oAppEx
        Return bFound
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but matches on NOME with an equality test, not LIKE. Without a
    ''' transaction it connects to eDatabases.Producao instead of obj.CurrentDB. Only the first row
    ''' read is loaded into obj.
    ''' </summary>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BODireito, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False
        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                With oCmd
                    sql = New StringBuilder
                    sql.Append(SqlSelect())
                    sql.Append("WHERE  NOME = @NOME ")

                    .Parameters.AddWithValue("@NOME", Nome)
                    .CommandText = sql.ToString
                    .Connection = Conn
                    If Not Trans Is Nothing Then .Transaction = Trans

                    oDR = .ExecuteReader
                    If oDR.Read Then
                        bFound = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                    oDR = Nothing
                End With
            End Using
        Catch e As Exception
            FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDIREITOSSingular")), e)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If Not oAppEx Is Nothing Then Throw oAppEx
        Return bFound
    End Function
#End Region
#Region "Métodos estáticos de carga de listas"
    ''' <summary>
    ''' Fills oList with COD_DIREITO/NOME pairs that pass Filtro, leaving out every code in
    ''' oExceptionList. The results are ordered by NOME, and at most nMaxReg rows are returned when
    ''' nMaxReg is above zero.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroDireito, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                With oCmd
                    sql = New StringBuilder
                    sql.Append("SELECT" & vbTab)
                    ' nMaxReg of 0 or less adds no TOP clause, so all matching rows are returned.
                    If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    sql.Append("COD_DIREITO, NOME ")
                    ' The alias P is required, because MontaFiltros writes its conditions against
                    ' P.COD_DIREITO and P.NOME.
                    sql.Append("FROM" & vbTab & "DIREITOS AS P ")


                    ' bWhere comes back True if any filter was written, so the exclusion below
                    ' knows whether to start with WHERE or AND.
                    Call MontaFiltros(Filtro, sql, oCmd, bWhere)
                    If Not oExceptionList Is Nothing Then
                        If oExceptionList.Items.Count > 0 Then
                            If bWhere = False Then
                                sql.Append(" WHERE ")
                                bWhere = True
                            Else
                                sql.Append(" AND ")
                            End If
                            sql.Append(" COD_DIREITO NOT IN ( ")
                            Dim sExList As New StringBuilder()
                            Dim nEx As Integer = 0
                            Dim oItem As ListItem
                            ' Each excluded value gets its own numbered parameter. For three items
                            ' this yields "COD_DIREITO NOT IN (
                            ' @CodDireitoEx0,@CodDireitoEx1,@CodDireitoEx2 )". An empty list adds
                            ' no clause at all.
                            For Each oItem In oExceptionList.Items
                                If sExList.Length > 0 Then sExList.Append(",")
                                sExList.Append("@CodDireitoEx" & nEx.ToString)
                                .Parameters.AddWithValue("@CodDireitoEx" & nEx.ToString, oItem.Value)
                                nEx += 1
                            Next
                            sql.Append(sExList.ToString)
                            sql.Append(" ) ")
                        End If
                    End If
                    ' Column 2 of the select list is NOME.
                    sql.Append("ORDER BY 2 ")
                    .CommandText = sql.ToString
                    .Connection = Conn
                    If Not Trans Is Nothing Then .Transaction = Trans
                    oDR = .ExecuteReader
                    ' The list is cleared only after the query has run, so a failure before this
                    ' point keeps the previous items.
                    oList.Items.Clear()
                    Do While oDR.Read
                        ' Each row becomes a ListItem whose value is COD_DIREITO (column 0) and
                        ' whose text is NOME (column 1) passed through ML.Valor.
                        oList.Items.Add(New ListItem(ML.Valor(oDR(1)), oDR(0)))
                    Loop
                    oDR.Close()
                    oDR = Nothing
                End With
            End Using

        Catch e As Exception
            FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDIREITOSPlural")), e)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub
#End Region
#Region "Métodos compartilhados"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroDireito, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Not Filtro.CodDireito Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_DIREITO = @CodDireito ")
                oCmd.Parameters.AddWithValue("@CodDireito", Filtro.CodDireito.Value)
            End If
            If Not Filtro.CodDireitoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CodDireitoI and CodDireitoF are inclusive bounds. Setting both gives a closed
                ' range of codes.
                sb.Append(vbTab & "P.COD_DIREITO >= @CodDireitoI ")
                oCmd.Parameters.AddWithValue("@CodDireitoI", Filtro.CodDireitoI.Value)
            End If
            If Not Filtro.CodDireitoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_DIREITO <= @CodDireitoF ")
                oCmd.Parameters.AddWithValue("@CodDireitoF", Filtro.CodDireitoF.Value)
            End If
            ' In VB a Nothing string compares equal to String.Empty, so an unset Nome is skipped
            ' too. The value is passed to LIKE as given, so any wildcards must already be in
            ' Filtro.Nome.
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
            If Not Filtro.TipoDireito Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_DIREITO = @TipoDireito ")
                oCmd.Parameters.AddWithValue("@TipoDireito", Filtro.TipoDireito.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The trailing space lets callers append a WHERE clause directly. The table has no alias here,
    ''' so MontaFiltros conditions, which use P., do not fit after it.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT" & vbTab & "COD_DIREITO ")
        sb.Append(vbTab & ",NOME ")
        sb.Append("FROM" & vbTab & "DIREITOS ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A NULL COD_DIREITO becomes Nothing and a NULL NOME becomes String.Empty. This mirrors Salva,
    ''' which writes an empty NOME back as NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BODireito)
        If oDR("COD_DIREITO") IsNot DBNull.Value Then
            obj._CodDireito = oDR("COD_DIREITO")
        Else
            obj._CodDireito = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
    End Sub
#End Region
#Region "Métodos de manipulação de objetos"
    ''' <summary>
    ''' Inserts obj when _CodDireito is Nothing, otherwise updates the row with that code, then
    ''' stores the new key in obj after an insert. Without a caller transaction, the method opens a
    ''' connection and runs everything in its own transaction, which it commits or rolls back
    ''' itself.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BODireito, Optional ByVal Trans As Object = Nothing)
        '"Declarações"
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExistingTransaction As Boolean
        Dim bInsert As Boolean
        '"Prepara conexões"
        If Trans Is Nothing Then
            bExistingTransaction = False
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), e)
            End Try
        Else
            bExistingTransaction = True
            Conn = Trans.Connection
        End If
        '"Grava o objeto no banco de dados"
        Try
            ' The INSERT and the identity read that follows share this transaction, so the key is
            ' read before anything is committed.
            If bExistingTransaction = False Then Trans = Conn.BeginTransaction
            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans
                sql = New StringBuilder
                With oCmd
                    '"Insert if _CodDireito is Nothing or Update if it isn't"
                    If obj._CodDireito Is Nothing Then
                        '"Monta SQL de INSERT"
                        bInsert = True
                        sql.Append("INSERT INTO DIREITOS( ")
                        sql.Append(vbTab & "NOME ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@NOME ")
                        sql.Append(") ")
                    Else
                        '"Monta SQL de UPDATE caso seja edição de objeto"
                        sql.Append("UPDATE DIREITOS SET ")
                        sql.Append(vbTab & "NOME = @NOME ")
                        sql.Append("WHERE" & vbTab & "COD_DIREITO = @COD_DIREITO ")
                        ' Only the UPDATE needs the key parameter. The INSERT lets the database
                        ' generate COD_DIREITO.
                        .Parameters.AddWithValue("@COD_DIREITO", obj._CodDireito.Value)


                    End If
                    ' An empty name is stored as NULL, typed as VarChar so the parameter has a
                    ' type even though its value is DBNull.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If


                    '"Prepara o comando SQL" 
                    .CommandText = sql.ToString
                    '"Grava no banco de dados" 

                    If .ExecuteNonQuery = 0 Then
                        '"Caso o número de linhas alteradas retorne 0, avisa usuário" & _
                        '"que o objeto pode ter sido alterado ou removido por outro usuário"
                        oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabDIREITOSSingular")))
                        ' Zero affected rows, typically an UPDATE whose COD_DIREITO row no longer
                        ' exists, is reported as changed data. Only a transaction owned by this
                        ' method is rolled back; a caller's transaction is left for the caller.
                        If bExistingTransaction = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Jumping out of the Try still runs Finally, so the connection is released
                        ' before oAppEx is thrown at Finaliza.
                        GoTo Finaliza
                    End If
                End With
                If bInsert = True Then
                    '"Caso se trate de inserção, obtem chave gerada"
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY gives the last identity value generated on this connection, here
                    ' the INSERT just run in the same transaction.
                    obj._CodDireito = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            If bExistingTransaction = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch odbEX As SqlClient.SqlException
            ' A duplicate-key error, matching either constant, gets a message naming the NOME
            ' column as the value that cannot repeat. Any other SQL error gets the generic save
            ' message.
            If odbEX.Number = SQL_CHAVE_DUPLICADA Or odbEX.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabDIREITOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmDireitosColNOME"))), odbEX)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDIREITOSSingular")), odbEX)
            End If
            If bExistingTransaction = False AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction loses its Connection once it has already been completed or
                ' rolled back by the server. In that case Rollback is skipped, since it would
                ' throw over the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx

        Catch e As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDIREITOSSingular")), e)
            If bExistingTransaction = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Finally
            ' Runs on success, on the GoTo and on both rethrows, and releases only a connection
            ' this method opened.
            If bExistingTransaction = False Then ReleaseDBConnection(Conn)
        End Try
' Reached only through the zero-rows path, which is the one case that leaves oAppEx set without
' having thrown.
Finaliza:
        '"Lança exceção de banco de dados"
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_DIREITO equals obj._CodDireito, using the same connection and
    ''' transaction ownership rules as Salva. A delete that matches no row raises nothing.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BODireito, Optional ByVal Trans As Object = Nothing)
        '"Declarações"
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExistingTransaction As Boolean
        '"Prepara conexões"
        If Trans Is Nothing Then
            bExistingTransaction = False
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), e)
            End Try
        Else
            bExistingTransaction = True
            Conn = Trans.Connection
        End If
        Try
            ' The DELETE runs inside a transaction even when it is the only statement, so it can
            ' be rolled back on failure.
            If bExistingTransaction = False Then Trans = Conn.BeginTransaction
            Using oCmd As New SqlCommand
                oCmd.Connection = Conn
                oCmd.Transaction = Trans
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM DIREITOS ")
                    sql.Append("WHERE" & vbTab & "COD_DIREITO = @COD_DIREITO ")
                    ' obj._CodDireito must hold a value. Reading .Value on Nothing throws, and the
                    ' general Catch wraps that as a removal error.
                    .Parameters.AddWithValue("@COD_DIREITO", obj._CodDireito.Value)
                    .CommandText = sql.ToString
                    '"Remove o objeto do banco de dados"
                    .ExecuteNonQuery()
                End With
            End Using
            If bExistingTransaction = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch odbEX As SqlClient.SqlException
            ' The dependency error number gets its own message, for rows that are still referenced
            ' elsewhere. Unlike Salva, errors here are only stored and are thrown after the
            ' release below.
            If odbEX.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabDIREITOSSingular")), odbEX)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDIREITOSSingular")), odbEX)
            End If

            If bExistingTransaction = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDIREITOSSingular")), e)
            If bExistingTransaction = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The release happens outside the Try, after both the success and the error paths, and
        ' before any stored error is rethrown.
        If bExistingTransaction = False Then ReleaseDBConnection(Conn)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

#End Region
End Class
