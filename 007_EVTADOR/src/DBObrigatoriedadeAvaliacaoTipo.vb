' Runs one parameterized query over the decisions for a team, patient and call, and returns the
' rows as a DataTable. It borrows the connection of a caller's transaction, or else opens one
' through DBControl and releases it afterwards. Any query failure is captured and rethrown as a
' localized ApplicationException, but only after that release.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBObrigatoriedadeAvaliacaoTipo

    ''' <summary>
    ''' Returns the team's decisions on the patient of this call that meet any of three tests:
    ''' DECISAO 1, TIPO_DECISAO 2 on an incident with TIPO_CONDUTA 2, or an event with EVENTO 7.
    ''' </summary>
    Friend Shared Function VerificaEstadoDaEquipeComPaciente(codEquipe As Integer, codChamado As Integer, codPaciente As Integer, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim objConn As SqlConnection = Nothing
        Dim str As StringBuilder
        Dim roleException As ApplicationException = Nothing
        Dim dt As New DataTable

        ' Without a transaction the method owns the connection; with one, Trans is late bound and
        ' must expose Connection and also be a SqlTransaction.
        If Trans Is Nothing Then
            Try
                objConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Pacientes: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            objConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Dim objCmd As New SqlCommand
            Try
                str = New StringBuilder

                str.Append("SELECT   D.COD_EQUIPE, D.COD_PACIENTE, il.NOME, EV.EVENTO  FROM DECISOES D ")
                str.Append("LEFT JOIN INCIDENTES_LOCAIS IL on  D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL And IL.TIPO_CONDUTA = 2  ")
                ' The left join keeps decisions without an event for the same team; for those,
                ' EV columns are null and only the first two tests can match.
                str.Append("LEFT JOIN EVENTOS EV ON D.COD_DECISAO = EV.COD_DECISAO AND D.COD_EQUIPE = EV.COD_EQUIPE ")
                ' The inner join drops decisions whose patient belongs to another call; a decision
                ' with several events for its team yields one row per event.
                str.Append("INNER JOIN PACIENTES P ON D.COD_PACIENTE = P.COD_PACIENTE AND P.COD_CHAMADO = @CodChamado ")

                str.Append("WHERE D.COD_PACIENTE = @CodPaciente AND D.COD_EQUIPE = @CodEquipe AND (D.DECISAO = 1 OR  (D.TIPO_DECISAO = 2 AND IL.TIPO_CONDUTA = 2) OR EV.EVENTO = 7) ")
                objCmd.Parameters.AddWithValue("@CodPaciente", codPaciente)
                objCmd.Parameters.AddWithValue("@CodEquipe", codEquipe)
                objCmd.Parameters.AddWithValue("@CodChamado", codChamado)

                objCmd.CommandText = str.ToString
                objCmd.Connection = objConn
                If Trans IsNot Nothing Then
                    objCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If
                dt = New DataTable
                Dim da As New SqlDataAdapter(objCmd)

                ' SqlDataAdapter.Fill opens a closed connection by itself and closes it again
                ' afterwards.
                da.Fill(dt)
                Dim recordcount As Integer = dt.Rows.Count
                da.Dispose()
            Finally
                If objCmd IsNot Nothing Then
                    objCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' The exception is held rather than thrown so that the connection below is still
            ' released.
            roleException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try
        ' Only a connection this method opened is released, and a caller's transaction keeps its
        ' own.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(objConn)
        End If
        If roleException IsNot Nothing Then
            Throw roleException
        End If

        Return dt
    End Function

End Class
