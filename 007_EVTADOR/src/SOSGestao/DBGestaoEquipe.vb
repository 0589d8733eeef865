' Loads teams with one SQL query and turns each row into a BOGestaoEquipe. CarregaList opens the
' connection and builds the base SELECT with its joins. MontaFiltros then appends conditions and
' parameters to the same StringBuilder and command, and CarregaDR maps each row it reads. The
' bWhere flag is shared by reference, so the first condition added starts with WHERE and each
' later one with AND. Errors are wrapped in ApplicationException with localized text from
' ML.Valor.
Imports System.Text
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Namespace SOSGestao
    Public Class DBGestaoEquipe

        Public Shared Function CarregaList(Filtro As FiltroGestaoEquipe, database As eDatabases) As List(Of BOGestaoEquipe)
            Dim oConn As SqlClient.SqlConnection = Nothing
            ' A connection failure is wrapped and rethrown at once, because nothing else has been
            ' opened yet.
            Try
                oConn = DBControl.GetDBConnection(database)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), ex)
            End Try

            ' A query failure is kept here instead of being thrown, so the connection can be
            ' released first and the error raised afterwards.
            Dim aeDefault As ApplicationException = Nothing
            Dim bWhere As Boolean = False
            Dim oDR As SqlClient.SqlDataReader = Nothing
            Dim obj As BOGestaoEquipe
            Dim Result As New List(Of BOGestaoEquipe)
            Try
                Using oCmd As New SqlClient.SqlCommand
                    Dim sb As New StringBuilder
                    sb.Append(" SELECT	 ")
                    sb.Append("	P.COD_EQUIPE AS COD_EQUIPE ")
                    sb.Append("	,P.NOME AS NOME ")
                    sb.Append("	,P.SITUACAO AS SITUACAO ")
                    sb.Append("	,P.GPS_ID AS GPS_ID ")
                    sb.Append("	,V.GPS_ID AS GPS_ID_VEICULO ")
                    sb.Append("	, P.COD_TIPO_EQUIPE AS COD_TIPO_EQUIPE ")
                    sb.Append("	,TE.NOME AS TIPO_EQUIPE ")
                    sb.Append("	,EV.EVENTO AS EVENTO ")
                    sb.Append(" FROM	EQUIPES P ")
                    ' The left joins keep teams that have no vehicle or no event, and those
                    ' columns come back null. The inner join drops any team whose type has no
                    ' TIPOS_EQUIPES row.
                    sb.Append(" LEFT OUTER JOIN VEICULOS V ON V.COD_VEICULO = P.COD_VEICULO ")
                    sb.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE ")
                    sb.Append(" LEFT OUTER JOIN EVENTOS EV ON EV.COD_EVENTO = P.COD_EVENTO ")

                    MontaFiltros(Filtro, sb, oCmd, bWhere)

                    sb.Append(" ORDER BY P.NOME ")

                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oConn

                    oDR = oCmd.ExecuteReader
                    While oDR.Read
                        obj = New BOGestaoEquipe
                        CarregaDR(oDR, obj)
                        Result.Add(obj)
                    End While
                    oDR.Close()
                    oDR = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                aeDefault = New ApplicationException(String.Format("{1} {0}", String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPESSingular")), oConn.Database), ex)
            End Try
            ' Runs both after success and after a caught query error, so the connection is
            ' released before any stored error is thrown.
            DBControl.ReleaseDBConnection(oConn)

            If aeDefault IsNot Nothing Then
                Throw aeDefault
            End If

            Return Result
        End Function
        ''' <summary>
        ''' Appends filter conditions joined with AND, and a Nothing filter leaves the query
        ''' unfiltered. The caller shares sb, oCmd and bWhere, so the conditions and parameters land
        ''' in the command being built.
        ''' </summary>
        Private Shared Sub MontaFiltros(Filtro As FiltroGestaoEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
            If Filtro Is Nothing Then
                Return
            End If

            ' In VB a Nothing string equals String.Empty, so an unset name adds no condition. The
            ' value goes to LIKE as given, so any wildcards must already be in it.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            ' The status flags are joined with OR inside one bracketed group, and that group is
            ' joined with AND to the other filters. With no flag set, status is not restricted.
            Dim sbI As New StringBuilder
            If Filtro.ExibirDisponiveis Then
                sbI.Append(" OR (P.SITUACAO = 1 AND (EV.COD_DECISAO IS NULL OR EV.EVENTO = 7) ) ")
                sbI.Append(" OR (P.SITUACAO = 1 AND P.COD_EVENTO IS NULL) ")
            End If
            If Filtro.ExibirEmMissao Then
                sbI.Append(" OR (EV.EVENTO <> 7 AND P.SITUACAO <> 2 AND EV.COD_DECISAO IS NOT NULL) ")
            End If
            If Filtro.ExibirEmFA Then
                sbI.Append(" OR (P.SITUACAO = 2) ")
            End If
            If Filtro.ExibirInativas Then
                sbI.Append(" OR (P.SITUACAO = 3) ")
            End If


            If sbI.Length > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Every fragment starts with " OR", so Substring(3) removes the leading OR of the
                ' first one. For example, with only ExibirEmFA set, " OR (P.SITUACAO = 2) "
                ' becomes " (  (P.SITUACAO = 2)  ) ".
                sb.AppendFormat(" ( {0} ) ", sbI.ToString.Substring(3))
            End If

            ' Keeps teams whose current event decision leads, through the patient, to a call whose
            ' C.MOTIVO is in the list. EV is left joined, so a team with no event has a null
            ' EV.COD_DECISAO and is excluded whenever this filter is used.
            If Filtro.ListaMotivos IsNot Nothing AndAlso Filtro.ListaMotivos.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.AppendLine(" EV.COD_DECISAO IN (")
                sb.AppendLine("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.AppendLine("		INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.AppendLine("		INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO")
                sb.AppendLine("	WHERE D.COD_DECISAO = EV.COD_DECISAO ")
                sb.AppendLine("	AND C.MOTIVO ")
                ' Each value is converted with CInt. One value gives "= 4", and several give "IN
                ' (1,4)".
                If Filtro.ListaMotivos.Count = 1 Then
                    sb.AppendFormat(" = {0} ", CStr(CInt(Filtro.ListaMotivos(0))))
                Else
                    sb.AppendFormat(" IN ({0}) ", String.Join(",", Filtro.ListaMotivos.Select(Function(x) CInt(x)).ToArray()))
                End If
                sb.Append(") ")
            End If

            If Filtro.ListaCodTipoEquipe IsNot Nothing AndAlso Filtro.ListaCodTipoEquipe.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_TIPO_EQUIPE ")
                ' Works the same way as the C.MOTIVO filter. A single type code gives
                ' "P.COD_TIPO_EQUIPE = 3", and the codes 3 and 5 give "IN (3,5)".
                If Filtro.ListaCodTipoEquipe.Count = 1 Then
                    sb.AppendFormat(" = {0} ", CStr(Filtro.ListaCodTipoEquipe(0)))
                Else
                    sb.AppendFormat(" IN ({0}) ", String.Join(",", Filtro.ListaCodTipoEquipe.ToArray()))
                End If
            End If
        End Sub
        ''' <summary>
        ''' Null columns become Nothing for the nullable codes and Situacao, and String.Empty for
        ''' the text fields. EVENTO becomes eEventos.Nenhum, and it is null whenever the team has no
        ''' event row.
        ''' </summary>
        Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOGestaoEquipe)
            If oDR.Item("COD_EQUIPE") IsNot DBNull.Value Then
                obj.CodEquipe = oDR.Item("COD_EQUIPE")
            Else
                obj.CodEquipe = Nothing
            End If
            If oDR.Item("EVENTO") IsNot DBNull.Value Then
                obj.Evento = CType(oDR.Item("EVENTO"), eEventos)
            Else
                obj.Evento = eEventos.Nenhum
            End If
            If oDR.Item("COD_TIPO_EQUIPE") IsNot DBNull.Value Then
                obj.CodTipoEquipe = oDR.Item("COD_TIPO_EQUIPE")
            Else
                obj.CodTipoEquipe = Nothing
            End If
            If oDR.Item("NOME") IsNot DBNull.Value Then
                obj.Nome = oDR.Item("NOME")
            Else
                obj.Nome = String.Empty
            End If
            If oDR.Item("SITUACAO") IsNot DBNull.Value Then
                obj.Situacao = oDR.Item("SITUACAO")
            Else
                obj.Situacao = Nothing
            End If
            If oDR.Item("GPS_ID") IsNot DBNull.Value Then
                obj.GPSID = oDR.Item("GPS_ID")
            Else
                obj.GPSID = String.Empty
            End If
            If oDR.Item("GPS_ID_VEICULO") IsNot DBNull.Value Then
                obj.GPSIDVeiculo = oDR.Item("GPS_ID_VEICULO")
            Else
                obj.GPSIDVeiculo = String.Empty
            End If
            If oDR.Item("TIPO_EQUIPE") IsNot DBNull.Value Then
                obj.TipoEquipe = oDR.Item("TIPO_EQUIPE")
            Else
                obj.TipoEquipe = String.Empty
            End If
        End Sub

    End Class
End Namespace
