''' <summary>
''' Reads teams, each with its base, team type, current event and optional selection event, into
''' BOConsultaEquipeSelecao objects. CarregaList builds the SELECT and its joins, then has
''' MontaFiltros add conditions to the same StringBuilder and command. It maps each row through
''' CarregaDR. A temWhere flag, passed by reference through MontaFiltros and WhereAnd, makes the
''' first condition start with WHERE and each later one with AND.
''' </summary>
Public Class DBConsultaEquipeSelecao

#Region "SELECT"
    ''' <summary>
    ''' Sets temWhere on first use, so three active filters read WHERE a AND b AND c.
    ''' </summary>
    Private Shared Sub WhereAnd(ByRef sb As System.Text.StringBuilder, ByRef temWhere As Boolean)
        If Not temWhere Then
            sb.Append(" WHERE ")
            temWhere = True
        Else
            sb.Append(" AND ")
        End If
    End Sub

    ''' <summary>
    ''' Must run after the FROM and joins and before ORDER BY, because it appends straight onto the
    ''' query text. A null filter adds nothing, so every team joined by the query is returned.
    ''' </summary>
    Protected Shared Sub MontaFiltros(filtro As BOConsultaEquipeSelecao.Filtro, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef temWhere As Boolean)
        If Not filtro Is Nothing Then

            If filtro.Bases IsNot Nothing AndAlso filtro.Bases.Count > 0 Then
                WhereAnd(sb, temWhere)
                ' The codes are written into the text, so bases 3 and 7 give E.COD_BASE IN (3,7).
                ' A null or empty list adds no condition.
                sb.AppendFormat("	E.COD_BASE IN ({0}) ", String.Join(",", filtro.Bases))
            End If

            ' Keeps a team only when its parameter 22 bit is 0. Sorting COD_EQUIPE descending puts
            ' the team's own row ahead of the NULL-coded shared row, so a team setting wins over
            ' the shared one. If neither row exists, the subquery yields NULL and the team is left
            ' out.
            If Not filtro.IncluirNaoAcionaveisPelaCentral Then
                WhereAnd(sb, temWhere)
                sb.AppendLine("(")
                sb.AppendLine("	SELECT TOP 1 ISNULL(VALOR_BIT,0)")
                sb.AppendLine("	FROM PARAMETROS_EQUIPES PE")
                sb.AppendLine("	WHERE ( COD_EQUIPE IS NULL ")
                sb.AppendLine("	OR COD_EQUIPE  = E.COD_EQUIPE)")
                sb.AppendFormat("	AND	TIPO_PARAMETRO = {0}", 22)
                sb.AppendLine("	ORDER BY COD_EQUIPE DESC) = 0 ")
            End If

            If Not filtro.IncluirTerceirizadas Then
                WhereAnd(sb, temWhere)
                sb.Append(" E.COD_EQUIPE NOT IN (")
                sb.Append("	SELECT COD_EQUIPE ")
                sb.Append("	FROM EQUIPES_TERCEIRIZADAS)")
            End If

            ' Situacao is the only value sent as a command parameter; the code lists are written
            ' into the SQL text.
            If filtro.Situacao.HasValue Then
                WhereAnd(sb, temWhere)
                sb.Append(" E.SITUACAO = @SITUACAO ")
                oCmd.Parameters.AddWithValue("@SITUACAO", filtro.Situacao.Value)
            End If

            If filtro.TiposEquipes IsNot Nothing AndAlso filtro.TiposEquipes.Count > 0 Then
                WhereAnd(sb, temWhere)
                sb.AppendFormat("	E.COD_TIPO_EQUIPE IN ({0}) ", String.Join(",", filtro.TiposEquipes))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any column holding DBNull leaves its property at the default value.
    ''' </summary>
    Private Shared Function CarregaDR(ByVal dr As SqlClient.SqlDataReader) As BOConsultaEquipeSelecao
        Dim obj As New BOConsultaEquipeSelecao
        If dr("Base") IsNot DBNull.Value Then obj.Base = CStr(dr("Base"))
        If dr("CodChamado") IsNot DBNull.Value Then obj.CodChamado = CType(dr("CodChamado"), System.Nullable(Of Integer))
        If dr("CodEquipe") IsNot DBNull.Value Then obj.CodEquipe = CInt(dr("CodEquipe"))
        If dr("Datahora") IsNot DBNull.Value Then obj.Datahora = CDate(dr("Datahora"))
        If dr("Descricao") IsNot DBNull.Value Then obj.Descricao = CStr(dr("Descricao"))
        If dr("Equipe") IsNot DBNull.Value Then obj.Equipe = CStr(dr("Equipe"))
        If dr("Evento") IsNot DBNull.Value Then obj.Evento = CInt(dr("Evento"))
        If dr("TipoEquipe") IsNot DBNull.Value Then obj.TipoEquipe = CStr(dr("TipoEquipe"))
        Return obj
    End Function

    Public Shared Function CarregaList(ByVal Filtro As BOConsultaEquipeSelecao.Filtro) As List(Of BOConsultaEquipeSelecao)
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim objlist As New List(Of BOConsultaEquipeSelecao)
        Dim temWhere As Boolean = False
        Using cn As SqlClient.SqlConnection = DBControl.GetDBConnection(eDatabases.Producao), cmd As New SqlClient.SqlCommand
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("SELECT	")
            sb.AppendLine("	B.NOME AS 'Base',")
            sb.AppendLine("	E.COD_EQUIPE AS 'CodEquipe',")
            sb.AppendLine("	E.NOME AS 'Equipe',")
            sb.AppendLine("	TE.NOME AS 'TipoEquipe',")
            ' Selection event fields take priority over the current event. The call code is filled
            ' in only when there is no selection event.
            sb.AppendLine("	ISNULL(EVS.DATAHORA, EV.DATAHORA) AS 'Datahora',")
            sb.AppendLine("	ISNULL(EVS.EVENTO, EV.EVENTO) AS 'Evento',")
            sb.AppendLine("	ISNULL(EVS.DESCRICAO, EV.DESCRICAO) as 'Descricao',")
            sb.AppendLine("	CASE WHEN EVS.COD_EVENTO IS NULL THEN P.COD_CHAMADO ELSE NULL END AS 'CodChamado' ")
            sb.AppendLine("FROM	EQUIPES E")
            sb.AppendLine("	INNER JOIN BASES B			ON E.COD_BASE = B.COD_BASE")
            sb.AppendLine("	INNER JOIN TIPOS_EQUIPES TE	ON E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE")
            sb.AppendLine("	INNER JOIN EVENTOS EV		ON E.COD_EVENTO = EV.COD_EVENTO")
            sb.AppendLine("	LEFT OUTER JOIN DECISOES D	ON EV.COD_DECISAO = D.COD_DECISAO")
            sb.AppendLine("	LEFT OUTER JOIN PACIENTES P	ON D.COD_PACIENTE = P.COD_PACIENTE")
            sb.AppendLine("	LEFT OUTER JOIN EVENTOS EVS	ON E.COD_EVENTO_SELECAO = EVS.COD_EVENTO")

            MontaFiltros(Filtro, sb, cmd, temWhere)

            ' Sorts by base name, then by team code.
            sb.AppendLine(" ORDER BY 1,2")
            cmd.CommandText = sb.ToString
            cmd.Connection = cn
            dr = cmd.ExecuteReader
            ' The reader is closed before the connection it reads from.
            Using dr
                While dr.Read
                    objlist.Add(CarregaDR(dr))
                End While
            End Using
        End Using
        Return objlist
    End Function

#End Region

End Class
