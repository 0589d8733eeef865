' Reads, inserts and deletes TORVILIA_CHAMADOS rows with parameterized SQL. Reads start from
' SqlSelect, CarregaArray adds a TOP clause and MontaFiltros conditions, and CarregaDR copies each
' row into a BOTorviliaChamado. Insere and Remove begin their own transaction when none is given.
' Failures become ApplicationException with a message from ML.Valor, raised after any owned
' connection has been released.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Namespace Torvilia
''' <summary>
''' Data access for TORVILIA_CHAMADOS. Every method takes an optional transaction. Without one, it
''' gets and releases its own connection. With one, it uses Trans.Connection and leaves commit and
''' release to the caller.
''' </summary>
Public Class DBTorviliaChamado
    'Método que carrega o objeto.
    Public Shared Function Carrega(ByRef obj As BOTorviliaChamado, CodChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Runs SqlSelect plus a match on COD_CHAMADO, fills obj from the first row and returns
        ' whether a row was found.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim AppException As ApplicationException = Nothing
        Dim bExisteRegistro As Boolean = False
        Dim sb As StringBuilder
        Dim sSQL As String

        'Verificação da Conexão.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection here and the Transaction assignments below bind
            ' at run time and need a SqlTransaction.
            cn = Trans.Connection
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect)
            ' SqlSelect ends with a space after the table alias, so this clause joins cleanly; the
            ' column is unqualified, which works because the query reads a single table.
            sb.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")
            sSQL = sb.ToString
            Using cmd As New SqlCommand(sSQL, cn)
                cmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader()
                ' Only the first row is used; when none comes back obj keeps its previous values
                ' and the method returns False.
                If dr.Read Then
                    bExisteRegistro = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            ' The error is stored instead of thrown so that an owned connection is still released
            ' below before the caller sees it.
            AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
        End Try
        'Fechando a conexão.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If AppException IsNot Nothing Then
            Throw AppException
        End If

        Return bExisteRegistro
    End Function
    'Método que carrega uma lista de objetos.
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaChamado()
        ' Returns every row that passes Filtro, capped at nMaxReg when it is above zero; no match
        ' gives an empty array, not Nothing.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim AppException As ApplicationException = Nothing
        Dim array As New ArrayList
        Dim obj As BOTorviliaChamado
        Dim bWhere As Boolean = False
        Dim sb As StringBuilder

        'Verificação da Conexão.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using sqlCmd As New SqlCommand
                sb = New StringBuilder()
                sb.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' Example: nMaxReg = 50 turns the base query into "SELECT TOP 50 P.COD_CHAMADO
                    ' ..."; zero or a negative value leaves it unlimited. Replace changes every
                    ' "SELECT" in the text, and the base query has exactly one.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' Conditions are appended after FROM and their parameters added to this same
                ' command, so the text and the parameters stay in step.
                MontaFiltros(Filtro, sb, sqlCmd, bWhere)

                sqlCmd.CommandText = sb.ToString
                sqlCmd.Connection = cn
                If Trans IsNot Nothing Then
                    sqlCmd.Transaction = Trans
                End If

                dr = sqlCmd.ExecuteReader()
                While dr.Read()
                    obj = New BOTorviliaChamado
                    CarregaDR(dr, obj)
                    array.Add(obj)
                End While

                dr.Close()
                ' Cleared so that the catch handler does not act on a reader that is already
                ' closed.
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
        End Try
        'Fechando a conexão.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If AppException IsNot Nothing Then
            Throw AppException
        End If

        ' ArrayList.ToArray with the element type builds a BOTorviliaChamado array, which is then
        ' converted to the declared return type.
        Return array.ToArray(GetType(BOTorviliaChamado))
    End Function
    'Método que Monta a cláusula Where do comando SQL para filtros.
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter, or one with both fields unset, adds no WHERE, so every row is
        ' returned.
        If Filtro IsNot Nothing Then

            If Filtro.CodChamado IsNot Nothing Then
                ' bWhere is ByRef so the caller learns whether a WHERE already exists: the first
                ' condition opens it and later ones join with AND. With both fields set the text
                ' becomes "WHERE P.COD_CHAMADO = @CodChamado AND P.ID_ABERTURA = @IdAbertura".
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.IdAbertura IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ID_ABERTURA = @IdAbertura ")
                oCmd.Parameters.AddWithValue("@IdAbertura", Filtro.IdAbertura.Value)
            End If

        End If
    End Sub
    'Query base para as consultas(selects) do banco de dados.
    Protected Shared Function SqlSelect() As String
        ' Column list and table alias P are shared by every read; the filters rely on the alias,
        ' and CarregaArray replaces the leading SELECT keyword to add TOP.
        Dim sb As New StringBuilder()
        sb.Append("SELECT ")
        sb.Append("	P.COD_CHAMADO ")
        sb.Append("	,P.ID_ABERTURA ")
        sb.Append("FROM	TORVILIA_CHAMADOS P ")
        Return sb.ToString
    End Function
    'Carrega o objeto à partir do DataReader
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTorviliaChamado)
        ' Writes the backing fields directly by column name, so these names must match the columns
        ' listed in SqlSelect.
        obj._CodChamado = oDR("COD_CHAMADO")
        obj._IdAbertura = oDR("ID_ABERTURA")

    End Sub
    'Método para gravar o objeto no banco de dados.
    Public Shared Sub Insere(ByRef obj As BOTorviliaChamado, Optional ByVal Trans As Object = Nothing)
        ' Inserts obj as one new row. With no Trans it opens a connection and its own transaction,
        ' commits on success and rolls back on failure; a given Trans is only used here, never
        ' committed, rolled back or released.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim bTransExterna As Boolean = False
        Dim AppException As ApplicationException = Nothing
        Dim sb As StringBuilder
        Dim sSql As String

        'Configuração da Transação.
        If Trans Is Nothing Then
            ' bTransExterna False means this method owns the transaction: it begins it, commits or
            ' rolls it back, and releases the connection. True leaves all three to the caller.
            bTransExterna = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                ' The transaction is begun inside the Try so that a failure to begin it still
                ' reaches the catch handlers and the Finally release.
                Trans = cn.BeginTransaction
            End If
            Using sqlCmd As New SqlCommand
                sqlCmd.Connection = cn
                sqlCmd.Transaction = Trans
                'GRAVANDO O OBJETO...
                sb = New StringBuilder()
                With sqlCmd
                    sb.Append("INSERT INTO TORVILIA_CHAMADOS( ")
                    sb.Append("	COD_CHAMADO ")
                    sb.Append("	,ID_ABERTURA ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@COD_CHAMADO ")
                    sb.Append("	,@ID_ABERTURA ")
                    sb.Append(") ")
                    ' .Value throws if CodChamado is Nothing. BOTorviliaChamado.Insere checks both
                    ' fields before calling here.
                    .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    .Parameters.AddWithValue("@ID_ABERTURA", obj._IdAbertura)

                    sSql = sb.ToString
                    .CommandText = sSql
                    ' An insert that reports zero affected rows counts as a failure: an owned
                    ' transaction is rolled back, Exit Try runs the Finally release, and the
                    ' stored error is thrown after End Try.
                    If .ExecuteNonQuery = 0 Then
                        AppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_CHAMADOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
            End Using

            'Gravação OK
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' The two duplicate-key error numbers get the WErroJaCadastradoM message; any other
            ' SQL error gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA _
                Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then

                AppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_CHAMADOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaESsColCOD_HOSPITAL"))), ex)
            Else
                AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' A transaction's Connection is Nothing once it has been committed or rolled back,
                ' so this check avoids rolling back a finished transaction.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from inside the catch; the Finally block still releases an owned connection
            ' first.
            Throw AppException
        Catch ex As Exception
            AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw AppException
        Finally
            ' Finally covers success, the zero-row exit and both rethrows, so an owned connection
            ' is released on every path.
            If Not bTransExterna Then
                'Fechando a conexão.
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
        ' Reached with an error only through the Exit Try path above.
        If AppException IsNot Nothing Then
            Throw AppException
        End If

    End Sub
    'Método para remover o objeto do banco de dados.
    Public Shared Sub Remove(ByRef obj As BOTorviliaChamado, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row matching obj's CodChamado, with the same transaction ownership as
        ' Insere. Unlike Insere, the catch handlers store the error without throwing, so the
        ' connection is released first and the error raised at the end.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim bTransExterna As Boolean = False
        Dim AppException As ApplicationException = Nothing
        Dim sb As StringBuilder

        'Configuração da Transação.
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = cn.BeginTransaction
            End If
            Using sqlCmd As New SqlCommand
                sqlCmd.Connection = cn
                sqlCmd.Transaction = Trans
                'REMOVENDO O OBJETO...
                With sqlCmd
                    sb = New StringBuilder()
                    sb.Append("DELETE FROM TORVILIA_CHAMADOS ")
                    sb.Append("WHERE	COD_CHAMADO = @COD_CHAMADO ")
                    ' .Value throws when CodChamado is Nothing; BOTorviliaChamado.Remove checks
                    ' this before calling.
                    .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)

                    .CommandText = sb.ToString
                    ' The affected-row count is not checked, so a code with no matching row
                    ' completes without error.
                    .ExecuteNonQuery()
                End With
            End Using

            'Remoção OK
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects the WErroDependenciaM message; any other SQL error
            ' gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                AppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            Else
                AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            AppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_CHAMADOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Runs after both success and a caught error, so the owned connection is released before
        ' the stored error is thrown.
        If Not bTransExterna Then
            'Fechando a conexão.
            DBControl.ReleaseDBConnection(cn)
        End If
        If AppException IsNot Nothing Then
            Throw AppException
        End If

    End Sub

End Class
End Namespace
