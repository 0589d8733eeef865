' Reads accepted checklist-term rows, each joined to its user and any linked person, and returns
' them as a BOChecklistConsultaTermoAceito array. CarregaArray takes the base query from SqlSelect
' and can cap the row count. It then passes the builder and command to
' DBChecklistTermoAceito.MontaFiltros, orders by display name and copies each row through
' CarregaDR. A supplied transaction provides the connection; without one, a connection is obtained
' and released inside the call.
Imports System.Text

Imports EVTADOR.DB.BO
Imports EVTADOR.DBControl.eDatabases

Imports SyleNia
Imports TeldeRex

Namespace Checklist

#Region "DBChecklistConsultaTermoAceito"
    Public Class DBChecklistConsultaTermoAceito

        ''' <summary>
        ''' Returns only the column list and joins, with no WHERE or ORDER BY, so callers append
        ''' after it; the INNER JOIN drops acceptance rows with no matching USUARIOS row.
        ''' </summary>
        Friend Shared Function SqlSelect() As String
            Dim strSQL As New StringBuilder
            strSQL.Append("SELECT	P.COD_USUARIO ")
            strSQL.Append("	,P.COD_CHECKLIST_TERMO ")
            strSQL.Append("	,P.COD_CHECKLIST_TERMO_ACEITO ")
            strSQL.Append("	,P.DATAHORA ")
            ' Falls back to the user's LOGIN when no PESSOAS row matches or its NOME is null.
            strSQL.Append("	,ISNULL(PE.NOME, U.LOGIN) AS NOME ")

            strSQL.Append("FROM	CHECKLIST_TERMOS_ACEITOS P ")

            strSQL.Append("     INNER JOIN USUARIOS U   ON P.COD_USUARIO = U.COD_USUARIO ")
            strSQL.Append("     LEFT OUTER JOIN PESSOAS PE   ON U.COD_PESSOA = PE.COD_PESSOA ")

            Return strSQL.ToString

        End Function

        ''' <summary>
        ''' A DBNull column becomes Nothing, except NOME, which becomes String.Empty, so Nome is
        ''' never left Nothing by a load.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistConsultaTermoAceito)

            If oDR("COD_USUARIO") IsNot DBNull.Value Then
                obj.CodUsuario = oDR("COD_USUARIO")
            Else
                obj.CodUsuario = Nothing
            End If
            If oDR("COD_CHECKLIST_TERMO") IsNot DBNull.Value Then
                obj.CodChecklistTermo = oDR("COD_CHECKLIST_TERMO")
            Else
                obj.CodChecklistTermo = Nothing
            End If
            If oDR("COD_CHECKLIST_TERMO_ACEITO") IsNot DBNull.Value Then
                obj.CodChecklistTermoAceito = oDR("COD_CHECKLIST_TERMO_ACEITO")
            Else
                obj.CodChecklistTermoAceito = Nothing
            End If
            If oDR("DATAHORA") IsNot DBNull.Value Then
                obj.Datahora = oDR("DATAHORA")
            Else
                obj.Datahora = Nothing
            End If
            If oDR("NOME") IsNot DBNull.Value Then
                obj.Nome = oDR("NOME")
            Else
                obj.Nome = String.Empty
            End If

        End Sub

        ''' <summary>
        ''' Trans is read late-bound as Object, so it must expose Connection and be assignable to
        ''' the command's Transaction.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistTermoAceito, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistConsultaTermoAceito()

            Dim cnSapHdb As SqlClient.SqlConnection = Nothing
            Dim strSQL As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim booWhere As Boolean = False
            Dim arr As New ArrayList
            Dim obj As BOChecklistConsultaTermoAceito

            If Trans Is Nothing Then
                Try
                    cnSapHdb = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), ex)
                End Try
            Else
                cnSapHdb = Trans.Connection
            End If
            Try
                Using cm As New SqlClient.SqlCommand
                    strSQL = New StringBuilder
                    strSQL.Append(SqlSelect)
                    ' With nMaxReg = 50 the text starts SELECT TOP 50; zero or less leaves the row
                    ' count uncapped, and the replace runs before filters are appended.
                    If nMaxReg > 0 Then
                        strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If
                    DBChecklistTermoAceito.MontaFiltros(Filtro, strSQL, cm, booWhere)

                    ' Added after the filter step so the ordering ends the statement, using the
                    ' same expression that fills NOME.
                    strSQL.Append(" ORDER BY ISNULL(PE.NOME, U.LOGIN) ")

                    cm.CommandText = strSQL.ToString
                    cm.Connection = cnSapHdb
                    If Trans IsNot Nothing Then
                        cm.Transaction = Trans
                    End If
                    dr = cm.ExecuteReader
                    While dr.Read
                        obj = New BOChecklistConsultaTermoAceito
                        CarregaDR(dr, obj)
                        arr.Add(obj)
                    End While
                    dr.Close()
                    dr = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(dr)
                ' Held rather than thrown so the connection release below still runs before it is
                ' rethrown.
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TERMOS_ACEITOSSingular")), ex)
            End Try
            ' A transaction's connection is left to the caller.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cnSapHdb)
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return arr.ToArray(GetType(BOChecklistConsultaTermoAceito))
        End Function

    End Class
#End Region

End Namespace
