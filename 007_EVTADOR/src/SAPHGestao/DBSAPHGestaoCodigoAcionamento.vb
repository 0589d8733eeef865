' Loads, from the production database, one row per andamento joined to its team and that team's
' decision, carrying the call code, team name and activation code. CarregaList builds the SELECT
' and lets DBAndamento.MontaFiltros append the conditions and parameters. It then maps each row
' through CarregaDR. A connection failure is thrown at once; a query failure is held in oE until
' the connection is released, then rethrown.
Imports System.Text
Imports SAPHPBO.Enumeradores
Imports EVTADOR.SAPHGestao
Imports TeldeRex

Namespace SAPHGestao
Public Class DBSAPHGestaoCodigoAcionamento
    Public Shared Function CarregaList(Filtro As FiltroAndamento) As List(Of BOSAPHGestaoCodigoAcionamento)
        Dim cmd As SqlClient.SqlCommand
        Dim db As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oE As ApplicationException = Nothing
        ' bWhere starts False so the first condition appended by the filter builder opens with
        ' WHERE rather than AND.
        Dim bWhere As Boolean = False

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim obj As BOSAPHGestaoCodigoAcionamento
        Dim objList As New List(Of BOSAPHGestaoCodigoAcionamento)
        Try
            db = DBControl.GetDBConnection(eDatabases.Producao)
        Catch Ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAndamentosSingular")), Ex)
        End Try
        Try
            cmd = New SqlClient.SqlCommand
            Using cmd
                sb = New StringBuilder

                sb.Append(" SELECT	 ")
                sb.Append("	P.COD_CHAMADO, ")
                sb.Append("	E.NOME, ")
                sb.Append("	D.CODIGO_ACIONAMENTO ")
                sb.Append("FROM ANDAMENTOS P ")
                sb.Append("	INNER JOIN EQUIPES E	ON E.NOME = P.EQUIPE ")
                sb.Append("	INNER JOIN DECISOES D	ON E.COD_EQUIPE = D.COD_EQUIPE AND D.COD_DECISAO = P.COD_DECISAO ")

                DBAndamento.MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = db
                dr = cmd.ExecuteReader

                While dr.Read()
                    obj = New BOSAPHGestaoCodigoAcionamento()
                    CarregaDR(dr, obj)
                    objList.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch Ex As Exception
            DBControl.FechaDataReader(dr)
            ' The failure is stored instead of thrown so ReleaseDBConnection below still runs; the
            ' message is prefixed with the database name.
            oE = New ApplicationException(String.Format("{1} {0}", String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAndamentosSingular")), db.Database), Ex)
        End Try
        DBControl.ReleaseDBConnection(db)
        If oE IsNot Nothing Then Throw oE
        Return objList
    End Function

    ''' <summary>
    ''' Copies one reader row into obj. NULL columns become Nothing, or String.Empty for the team
    ''' name, so no DBNull reaches the object.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As Data.SqlClient.SqlDataReader, ByRef obj As BOSAPHGestaoCodigoAcionamento)
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj.CodChamado = oDR("COD_CHAMADO")
        Else
            obj.CodChamado = Nothing
        End If
        If oDR("CODIGO_ACIONAMENTO") IsNot DBNull.Value Then
            obj.CodigoAcionamento = oDR("CODIGO_ACIONAMENTO")
        Else
            obj.CodigoAcionamento = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj.Equipe = oDR("NOME")
        Else
            obj.Equipe = String.Empty
        End If
    End Sub
End Class
End Namespace
