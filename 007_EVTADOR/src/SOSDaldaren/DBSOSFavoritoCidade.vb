' Loads and replaces the set of city codes kept in SOS_FAVORITOS_CIDADES. CarregaLista returns
' every stored code. SalvaLista treats the given list as the full new contents: it deletes all
' rows, inserts each code, then stamps the Cidades type through DBSOSAtualizacao.MarcaAtualizacao.
' Both methods accept an optional transaction. When one is given they use its connection and leave
' commit, rollback and release to the caller; otherwise they open a connection from the chosen
' database themselves and manage it to the end.
Imports System.Data.SqlClient
Imports System.Text

Namespace SOSDaldaren
Friend Class DBSOSFavoritoCidade
    ''' <summary>
    ''' Carrega o array de Favortios Cidades
    ''' </summary>
    Shared Function CarregaLista(Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal trans As Object = Nothing) As List(Of Integer)
        ' The list is in server order because the query has no ORDER BY, and an empty table gives
        ' an empty list. On a read failure, the partial list is discarded and the wrapped error is
        ' thrown after the connection is released.
        Dim conn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim lista As New List(Of Integer)

        If trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(database)
            Catch ex As Exception
                Throw New ApplicationException("Favoritos Cidades: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            conn = trans.Connection
        End If

        Try
            Using cmm As New SqlClient.SqlCommand
                SQL = New StringBuilder
                SQL.AppendLine("SELECT   COD_CIDADE ")
                SQL.AppendLine("FROM     SOS_FAVORITOS_CIDADES ")
                cmm.CommandText = SQL.ToString()
                cmm.Connection = conn
                If Not trans Is Nothing Then
                    cmm.Transaction = trans
                End If

                Using dr As SqlDataReader = cmm.ExecuteReader
                    While dr.Read
                        ' dr returns Object, which is converted implicitly to Integer, so a NULL
                        ' code would fail here and surface as the load error below.
                        lista.Add(dr("COD_CIDADE"))
                    End While
                    dr.Close()
                End Using
            End Using

        Catch ex As Exception
            oEx = New ApplicationException("Erro durante a carga do array de Favoritos Cidades. ", ex)
        End Try

        If trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return lista
    End Function

    Shared Sub SalvaLista(ByRef lista As List(Of Integer), Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        ' bAchei is True when the caller owns the transaction. It decides who begins, commits,
        ' rolls back and releases.
        Dim bAchei As Boolean

        If Trans Is Nothing Then
            bAchei = False
            Try
                conn = DBControl.GetDBConnection(database)
            Catch inner As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "Favoritos Cidades"), inner)
            End Try
        Else
            bAchei = True
            conn = Trans.Connection
        End If

        Try
            ' Beginning a local transaction makes the delete, every insert and the timestamp
            ' succeed or fail as one unit.
            If bAchei = False Then Trans = conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = conn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                'Limpa a tabela.
                oCmd.CommandText = "DELETE FROM SOS_FAVORITOS_CIDADES"
                ' Emptying the table first makes this a full replacement. An empty lista therefore
                ' leaves the table empty, but the Cidades stamp is still updated.
                oCmd.ExecuteNonQuery()

                'GRAVA A NOVA LISTA
                Dim sbSQL As New StringBuilder
                sbSQL.AppendLine("INSERT INTO SOS_FAVORITOS_CIDADES (")
                sbSQL.AppendLine(" COD_CIDADE ")
                sbSQL.AppendLine(" ) VALUES ( ")
                sbSQL.AppendLine(" @COD_CIDADE ")
                sbSQL.AppendLine(" ) ")
                oCmd.CommandText = sbSQL.ToString

                ' The one command is reused, and clearing its parameters each time keeps a single
                ' @COD_CIDADE. If the table rejects a repeated code, the duplicate-key branch
                ' below handles it.
                For Each [oN] As Integer In lista
                    oCmd.Parameters.Clear()
                    oCmd.Parameters.AddWithValue("@COD_CIDADE", [oN])
                    oCmd.ExecuteNonQuery()
                Next
            End Using

            'MARCA DATAHORA DA ALTERACAO
            DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.Cidades, Trans)

            ' The stamp is written before the commit, so a reader of PegaUltimaAtualizacao sees
            ' the new time only together with the new list.
            If bAchei = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SQLex As SqlException
            ' The two duplicate-key error numbers get an "already registered" message; any other
            ' SQL error gets the generic save message.
            If SQLex.Number = SQL_CHAVE_DUPLICADA Or SQLex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), "Favorito Cidade"), SQLex)
            Else
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), "Favorito Cidade"), SQLex)
            End If
            If bAchei = False AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction is already
                ' completed or rolled back by the server, and calling Rollback then would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), "Favorito Cidade"), ex)
            If bAchei = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' Finally runs even after the Throw in the catch blocks, so a connection opened here
            ' is released on every path.
            If bAchei = False Then DBControl.ReleaseDBConnection(conn)
        End Try

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

End Class
End Namespace
