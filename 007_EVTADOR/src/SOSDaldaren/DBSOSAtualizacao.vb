' Reads and stamps one date/time per update type in SOS_ATUALIZACOES. PegaUltimaAtualizacao
' returns the stored DATAHORA for a type. MarcaAtualizacao sets that column to the server's
' GETDATE() inside a transaction the caller supplies. The other SOS data classes call
' MarcaAtualizacao after their writes, so the stamp commits or rolls back together with the data
' it describes.
Imports System.Data.SqlClient
Imports System.Text

Namespace SOSDaldaren
Friend Class DBSOSAtualizacao
    ''' <summary>
    ''' If trans is Nothing, the method uses a connection of its own; otherwise it uses the
    ''' transaction's connection. Query errors are stored in ex and thrown only after the connection
    ''' is released. A type with no row raises an exception instead of returning a default Date.
    ''' </summary>
    Shared Function PegaUltimaAtualizacao(ByVal tipo As BOSOSAtualizacao.eSOSTipoAtualizacao, Optional ByVal trans As Object = Nothing) As Date
        Dim conn As SqlConnection = Nothing
        Dim dt As Date
        Dim ex As ApplicationException = Nothing

        If trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch inner As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), "SOS Atualização"), inner)
            End Try
        Else
            ' trans is typed Object, so Connection is resolved at run time, and any argument must
            ' expose that property.
            conn = trans.Connection
        End If

        Try

            Using cmm As New SqlClient.SqlCommand
                Dim sb As New StringBuilder

                sb.AppendLine("SELECT   DATAHORA ")
                sb.AppendLine("FROM     SOS_ATUALIZACOES ")
                sb.AppendLine("WHERE    TIPO = @tipo ")

                With cmm
                    .Connection = conn
                    If Not trans Is Nothing Then
                        .Transaction = trans
                    End If
                    .Parameters.AddWithValue("tipo", CInt(tipo))
                    .CommandText = sb.ToString
                End With

                Using dr As SqlDataReader = cmm.ExecuteReader
                    ' Only the first row returned is read. With no ORDER BY, duplicate rows for
                    ' one type would give whichever the server returns first.
                    If dr.Read Then
                        dt = dr("DATAHORA")
                    Else
                        ex = New ApplicationException("SOS Atualização: Tipo não encontrado!")
                    End If
                    dr.Close()
                End Using
            End Using
        Catch inner As Exception
            ex = New ApplicationException("Erro durante a carga de SOS Atualizacao.", inner)
        End Try

        ' A connection taken from the caller's transaction belongs to the caller and is left open.
        If trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Marca sos atualização com a data/hora atual
    ''' </summary>
    Shared Sub MarcaAtualizacao(ByVal tipo As BOSOSAtualizacao.eSOSTipoAtualizacao, ByVal trans As Object)
        ' A transaction is required because there is no Nothing check. Zero rows updated means the
        ' type row is missing, and the exception lets the caller's error handling roll back its
        ' whole transaction.
        Using cmm As New SqlClient.SqlCommand
            cmm.Connection = trans.Connection
            cmm.Transaction = trans

            cmm.CommandText = "UPDATE SOS_ATUALIZACOES SET DATAHORA = GETDATE() WHERE TIPO = @tipo"
            cmm.Parameters.AddWithValue("@tipo", CInt(tipo))

            If cmm.ExecuteNonQuery = 0 Then
                Throw New ApplicationException("SOS Atualização: Tipo não encontrado!")
            End If
        End Using
    End Sub
End Class
End Namespace
