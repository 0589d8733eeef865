' Loads one decision row by its code into a BODecisao, using either a new connection or the
' connection of the caller's transaction. Carrega picks the connection, runs the select filtered
' by CodDecisao, hands the row to CarregaDR, and reports whether a row was found.
Imports System.Data.SqlClient
Imports System.Text.StringBuilder
Imports TeldeRex

Partial Public Class DBDecisao

    Friend BODecisao As Object

    Public Shared Function Carrega(ByRef obj As BODecisao, _
                                   ByVal CodDecisao As Integer, _
                                   Optional ByVal Trans As Object = Nothing, _
                                   Optional ByVal oDataBase As eDatabases? = Nothing) As Boolean
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim ExceptionToThrow As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim Existe As Boolean = False
        If Trans Is Nothing Then
            Try
                ' The database defaults to the object's current one, and oDataBase overrides it
                ' when given.
                Dim CurrentDataBase As eDatabases = obj.CurrentDB
                If oDataBase IsNot Nothing Then
                    CurrentDataBase = CType(oDataBase, eDatabases)
                End If
                Conn = DBControl.GetDBConnection(CurrentDataBase)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else

            ' With a transaction, the caller owns the connection, so it is neither opened here nor
            ' released below.
            Conn = Trans.Connection
        End If

        Try

            sSQL = New Text.StringBuilder
            sSQL.Append(SqlSelect)
            sSQL.Append("WHERE  COD_DECISAO = @COD_DECISAO ")
            Using Cmd As New SqlClient.SqlCommand(sSQL.ToString, Conn)
                Cmd.Parameters.AddWithValue("@COD_DECISAO", CodDecisao)
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader()
                ' Only the first row is read. With no row, CarregaDR is not called and False is
                ' returned.
                If DR.Read Then
                    Existe = True
                    CarregaDR(DR, obj)
                End If

                DR.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            ' The error is held until the connection is released, then rethrown.
            ExceptionToThrow = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If ExceptionToThrow IsNot Nothing Then
            Throw ExceptionToThrow
        End If
        Return Existe
    End Function

End Class
