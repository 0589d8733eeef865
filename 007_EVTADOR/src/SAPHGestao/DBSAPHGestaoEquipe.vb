' Loads teams from a chosen database, sorted by name, with their vehicle GPS id, team type name
' and current event. CarregaList builds the SELECT and passes the builder and command to
' MontaFiltros, which appends conditions in a fixed order and adds their parameters. CarregaList
' then appends ORDER BY and maps each row through CarregaDR. bWhere is the state shared across
' these steps and decides whether the next condition opens with WHERE or joins with AND. A
' connection failure throws at once; a query failure is kept until the connection is released,
' then rethrown.
Imports SAPHPBO.Enumeradores
Imports System.Text
Imports TeldeRex

Namespace SAPHGestao
Public Class DBSAPHGestaoEquipe

    ''' <summary>
    ''' The connection comes from the database the caller passes. Filtro may be Nothing, in which
    ''' case no condition is added and every team is returned.
    ''' </summary>
    Public Shared Function CarregaList(Filtro As FiltroSAPHGestaoEquipe, database As eDatabases) As List(Of BOSAPHGestaoEquipe)
        Dim cmd As SqlClient.SqlCommand
        Dim db As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oE As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim obj As BOSAPHGestaoEquipe
        Dim objList As New List(Of BOSAPHGestaoEquipe)
        Try
            db = DBControl.GetDBConnection(database)
        Catch Ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), Ex)
        End Try
        Try
            cmd = New SqlClient.SqlCommand
            Using cmd
                sb = New StringBuilder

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
                ' The LEFT joins keep teams with no vehicle or no event, which come back with NULL
                ' GPS_ID_VEICULO and EVENTO for CarregaDR to handle. The INNER join to
                ' TIPOS_EQUIPES drops any team whose type code has no match.
                sb.Append(" LEFT OUTER JOIN VEICULOS V ON V.COD_VEICULO = P.COD_VEICULO ")
                sb.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE ")
                sb.Append(" LEFT OUTER JOIN EVENTOS EV ON EV.COD_EVENTO = P.COD_EVENTO ")

                MontaFiltros(Filtro, sb, cmd, bWhere)
                ' ORDER BY is appended after MontaFiltros so it lands after the WHERE clause.
                sb.Append(" ORDER BY P.NOME ")
                cmd.CommandText = sb.ToString
                cmd.Connection = db
                dr = cmd.ExecuteReader

                While dr.Read()
                    obj = New BOSAPHGestaoEquipe()
                    CarregaDR(dr, obj)
                    objList.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch Ex As Exception
            DBControl.FechaDataReader(dr)
            ' The failure is stored rather than thrown so the release below runs on failure too.
            oE = New ApplicationException(String.Format("{1} {0}", String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPESSingular")), db.Database), Ex)
        End Try
        DBControl.ReleaseDBConnection(db)
        If oE IsNot Nothing Then Throw oE
        Return objList
    End Function

    ''' <summary>
    ''' Appends conditions to sb and values to oCmd.Parameters. Each block writes WHERE if bWhere is
    ''' False and sets it, otherwise AND, so any combination of filters yields valid SQL and the
    ''' blocks are combined with AND.
    ''' </summary>
    Private Shared Sub MontaFiltros(Filtro As FiltroSAPHGestaoEquipe,
                                    ByRef sb As StringBuilder,
                                    ByRef oCmd As SqlClient.SqlCommand,
                                    ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            ' Nome is passed as a parameter and compared with LIKE unchanged, so any wildcard must
            ' already be in the value.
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
            ' The status flags are OR-ed together in SBAux, each fragment starting with " OR ",
            ' and then placed into the query as one parenthesized group.
            Dim SBAux As New StringBuilder

            If Filtro.ExibirDisponiveis Then
                ' The available case is two alternatives: status 1 with an event that has no
                ' decision or is event 7, or status 1 with no event at all.
                SBAux.Append(" OR (P.SITUACAO = 1 AND (EV.COD_DECISAO IS NULL OR EV.EVENTO = 7) ) ")
                SBAux.Append(" OR (P.SITUACAO = 1 AND P.COD_EVENTO IS NULL) ")
            End If

            If Filtro.ExibirEmMissao Then
                SBAux.Append(" OR (EV.EVENTO <> 7 AND P.SITUACAO <> 2 AND EV.COD_DECISAO IS NOT NULL) ")
            End If


            If Filtro.ExibirEmFA Then
                SBAux.Append(" OR (P.SITUACAO = 2) ")
            End If

            If Filtro.ExibirInativas Then
                SBAux.Append(" OR (P.SITUACAO = 3) ")
            End If

            ' With no flag set, no status condition is added and every status passes. Substring(3)
            ' strips the leading " OR". For example, with ExibirEmFA and ExibirInativas set, the
            ' group holds (P.SITUACAO = 2) OR (P.SITUACAO = 3).
            If SBAux.Length > 0 Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.AppendFormat(" ( {0} ) ", SBAux.ToString.Substring(3))

            End If

            ' FILTROS DO ANDAMENTO
            If Filtro.ListaMotivos IsNot Nothing AndAlso Filtro.ListaMotivos.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' This correlated subquery keeps a team only if its event's decision belongs to a
                ' patient whose call has one of the listed reasons. A team with no event has NULL
                ' EV.COD_DECISAO, so the IN test is not true and the team is excluded.
                sb.AppendLine(" EV.COD_DECISAO IN (")
                sb.AppendLine("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.AppendLine("		INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.AppendLine("		INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO")
                sb.AppendLine("	WHERE D.COD_DECISAO = EV.COD_DECISAO ")

                sb.AppendLine("	AND C.MOTIVO ")
                ' Reasons are converted with CInt and written into the SQL text. One reason gives
                ' a form like "= 5"; several give "IN (5,8)".
                If Filtro.ListaMotivos.Count = 1 Then
                    sb.AppendFormat(" = {0} ", CStr(CInt(Filtro.ListaMotivos.Item(0))))
                Else
                    sb.AppendFormat(" IN ({0}) ", String.Join(",", Filtro.ListaMotivos.Select(Function(x) CInt(x)).ToArray))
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
                ' Type codes are written into the text as given. One code uses "="; several use a
                ' comma-separated IN, e.g. IN (1,4).
                If Filtro.ListaCodTipoEquipe.Count = 1 Then
                    sb.AppendFormat(" = {0} ", CStr(Filtro.ListaCodTipoEquipe.Item(0)))
                Else
                    sb.AppendFormat(" IN ({0}) ", String.Join(",", Filtro.ListaCodTipoEquipe.ToArray))
                End If
            End If

            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The service code is the only condition here bound through its own parameter,
                ' @COD_SERVICO.
                sb.Append(" P.COD_SERVICO_APOIO = @COD_SERVICO ")
                oCmd.Parameters.AddWithValue("@COD_SERVICO", Filtro.CodServico.Value)
            End If

            If Filtro.CodCidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' A team matches the city if its base is in a neighbourhood of that city, or if
                ' the call behind its event's decision originates from a place in that city. The
                ' outer parentheses keep this OR from mixing with the surrounding AND conditions.
                sb.Append("( P.COD_BASE IN ( ")
                sb.Append("	SELECT COD_BASE FROM BASES B ")
                sb.Append("		INNER JOIN BAIRROS BA ON B.COD_BAIRRO = BA.COD_BAIRRO ")
                sb.Append("		WHERE BA.COD_CIDADE = @COD_CIDADE) ")

                sb.Append("OR ")

                sb.Append("  EV.COD_DECISAO IN ( ")
                sb.Append("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.Append("       INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.Append("	   INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO ")
                sb.Append("	   INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
                sb.Append("	   INNER JOIN BAIRROS B	ON L.COD_BAIRRO = B.COD_BAIRRO ")
                sb.Append("	   WHERE B.COD_CIDADE = @COD_CIDADE)")

                sb.Append(")")
                ' @COD_CIDADE appears twice in the text but is added once; both uses bind to the
                ' same value.
                oCmd.Parameters.AddWithValue("@COD_CIDADE", Filtro.CodCidade.Value)
            End If

            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The same two-way match is used for a region: either the base belongs to the
                ' region, or the call's origin neighbourhood is listed for the region in
                ' REGIOES_LOCAIS.
                sb.Append("( P.COD_BASE IN ( ")
                sb.Append("	SELECT COD_BASE FROM BASES B ")
                sb.Append("		WHERE B.COD_REGIAO = @COD_REGIAO) ")

                sb.Append("OR ")

                sb.Append("  EV.COD_DECISAO IN ( ")
                sb.Append("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.Append("       INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.Append("	   INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO ")
                sb.Append("	   INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
                sb.Append("	   INNER JOIN REGIOES_LOCAIS R ON L.COD_BAIRRO = R.COD_BAIRRO ")
                sb.Append("	   WHERE R.COD_REGIAO = @COD_REGIAO) ")
                sb.Append(")")
                oCmd.Parameters.AddWithValue("@COD_REGIAO", Filtro.CodRegiao.Value)
            End If

            If Filtro.ListaServicos IsNot Nothing AndAlso Filtro.ListaServicos.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                ' Service codes are joined into the text; codes 2 and 3 give P.COD_SERVICO_APOIO
                ' IN (2,3).
                sb.AppendFormat(" P.COD_SERVICO_APOIO IN ({0}) ", String.Join(",", Filtro.ListaServicos.ToArray))
            End If

            ' If CodCidade is also set, this block applies as well, joined by AND.
            If Filtro.ListaCidades IsNot Nothing AndAlso Filtro.ListaCidades.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                ' This is the list form of the city match. The base branch and the call-origin
                ' branch reuse the same IN list built from ListaCidades.
                sb.Append("( P.COD_BASE IN ( ")
                sb.Append("	SELECT COD_BASE FROM BASES B ")
                sb.Append("		INNER JOIN BAIRROS BA ON B.COD_BAIRRO = BA.COD_BAIRRO ")
                sb.AppendFormat("		WHERE BA.COD_CIDADE IN ({0}))", String.Join(",", Filtro.ListaCidades.ToArray))

                sb.Append("OR ")

                sb.Append("  EV.COD_DECISAO IN ( ")
                sb.Append("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.Append("       INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.Append("	   INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO ")
                sb.Append("	   INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
                sb.Append("	   INNER JOIN BAIRROS B	ON L.COD_BAIRRO = B.COD_BAIRRO ")
                sb.AppendFormat("	   WHERE B.COD_CIDADE IN ({0}))", String.Join(",", Filtro.ListaCidades.ToArray))
                sb.Append(")")
            End If

            If Filtro.ListaRegioes IsNot Nothing AndAlso Filtro.ListaRegioes.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                ' This is the list form of the region match. It has the same two branches as the
                ' single-region block, with the codes joined into IN lists.
                sb.Append("( P.COD_BASE IN ( ")

                sb.Append("	SELECT COD_BASE FROM BASES B ")
                sb.AppendFormat("		WHERE B.COD_REGIAO IN ({0})) ", String.Join(",", Filtro.ListaRegioes.ToArray))

                sb.Append("OR ")

                sb.Append("  EV.COD_DECISAO IN ( ")

                sb.Append("	SELECT D.COD_DECISAO FROM DECISOES D  ")
                sb.Append("       INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.Append("	   INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO ")
                sb.Append("	   INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
                sb.Append("	   INNER JOIN REGIOES_LOCAIS R ON L.COD_BAIRRO = R.COD_BAIRRO ")
                sb.AppendFormat("	   WHERE R.COD_REGIAO IN ({0})) ", String.Join(",", Filtro.ListaRegioes.ToArray))
                sb.Append(")")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Copies one row into obj. NULL text columns become String.Empty, other NULLs become Nothing,
    ''' and a missing event becomes eEventos.Nenhum.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As Data.SqlClient.SqlDataReader, ByRef obj As BOSAPHGestaoEquipe)
        If oDR("COD_EQUIPE") IsNot DBNull.Value Then
            obj.CodEquipe = oDR("COD_EQUIPE")
        Else
            obj.CodEquipe = Nothing
        End If
        If oDR("EVENTO") IsNot DBNull.Value Then
            obj.Evento = CType(oDR("EVENTO"), eEventos)
        Else
            obj.Evento = eEventos.Nenhum
        End If
        If oDR("COD_TIPO_EQUIPE") IsNot DBNull.Value Then
            obj.CodTipoEquipe = oDR("COD_TIPO_EQUIPE")
        Else
            obj.CodTipoEquipe = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj.Nome = oDR("NOME")
        Else
            obj.Nome = String.Empty
        End If


        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj.Situacao = oDR("SITUACAO")
        Else
            obj.Situacao = Nothing
        End If

        If oDR("GPS_ID") IsNot DBNull.Value Then
            obj.GPSID = oDR("GPS_ID")
        Else
            obj.GPSID = String.Empty
        End If

        If oDR("GPS_ID_VEICULO") IsNot DBNull.Value Then
            obj.GPSIDVeiculo = oDR("GPS_ID_VEICULO")
        Else
            obj.GPSIDVeiculo = String.Empty
        End If

        If oDR("TIPO_EQUIPE") IsNot DBNull.Value Then
            obj.TipoEquipe = oDR("TIPO_EQUIPE")
        Else
            obj.TipoEquipe = String.Empty
        End If

    End Sub
End Class
End Namespace
