Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Namespace Checklist
Public Class DBChecklistItemConsulta

    ''' <summary>
    ''' Returns one row per distinct checklist answer that the user CodUsuario may see under a
    ''' permission of type TipoPermissao, narrowed by Filtro. It builds the SQL text, lets
    ''' MontaFiltros append conditions and parameters, then maps each row through CarregaDR. Any
    ''' failure surfaces as an ApplicationException, but only after an owned connection has been
    ''' released.
    ''' </summary>
    Public Shared Function CarregaList(ByVal CodUsuario As Integer, TipoPermissao As eChecklistTipoPermissao, ByVal Filtro As FiltroChecklistItemConsulta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOChecklistItemConsulta)

        Dim connection As SqlConnection = Nothing
        ' The caught error is kept here rather than thrown at once, so the connection release
        ' further down runs on both the success path and the failure path.
        Dim e As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim list As New List(Of BOChecklistItemConsulta)
        Dim obj As BOChecklistItemConsulta

        ' Without a transaction this method opens and releases its own connection. With one, the
        ' caller's connection is borrowed and left open.
        If Trans Is Nothing Then
            Try
                ' The connection always targets the production database. It is released at the end
                ' only when this method opened it.
                connection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' A failure to connect is wrapped with a localized message naming the evaluations
                ' table. In that case no reader or command was ever created.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
            End Try
        Else
            ' Trans is typed as Object, so its Connection is resolved at run time. It must also be
            ' assignable to SqlCommand.Transaction further down.
            connection = Trans.Connection
        End If

        Try
            ' Using disposes the command whether the read succeeds or throws. The reader is
            ' handled separately in the Try and Catch.
            Using cmd As New SqlCommand
                With cmd

                    Dim sfb As New StringBuilder()
                    sfb.Append("SELECT DISTINCT")
                    ' TOP has to come after DISTINCT in SQL Server syntax. An nMaxReg of zero or
                    ' below returns every row.
                    If nMaxReg > 0 Then sfb.AppendFormat(" TOP {0} ", nMaxReg.ToString)
                    ' CarregaDR reads each selected column by name, so renaming or removing a
                    ' column or alias here needs the same change there.
                    sfb.AppendLine("			A.COD_EQUIPE, ")
                    sfb.AppendLine("        	A.COD_VEICULO,")
                    sfb.AppendLine("        	A.COD_USUARIO,")
                    sfb.AppendLine("        	A.DATAHORA,")
                    sfb.AppendLine("        	Q.NOME AS NOME_ITEM,")
                    sfb.AppendLine("        	R.COD_CHECKLIST_RESPOSTA,")
                    sfb.AppendLine("        	R.REGRA_NAO_CONFORME,")
                    sfb.AppendLine("        	R.RESPOSTA_DATA,")
                    sfb.AppendLine("        	R.RESPOSTA_NUMERO,")
                    sfb.AppendLine("        	R.RESPOSTA_TEXTO,")
                    sfb.AppendLine("        	R.CONFORME,")
                    sfb.AppendLine("        	R.COMENTARIO, ")
                    sfb.AppendLine("        	AC.COD_CHECKLIST_ACAO")
                    sfb.AppendLine("        FROM CHECKLIST_AVALIACOES A")
                    ' The chain from team to base to neighborhood to region supplies B.COD_CIDADE
                    ' and RL.COD_REGIAO. The user permission join below compares against those
                    ' values.
                    sfb.AppendLine("			INNER JOIN EQUIPES E						ON A.COD_EQUIPE = E.COD_EQUIPE")
                    sfb.AppendLine("			INNER JOIN BASES BS							ON E.COD_BASE = BS.COD_BASE")
                    sfb.AppendLine("			INNER JOIN BAIRROS B						ON BS.COD_BAIRRO = B.COD_BAIRRO")
                    sfb.AppendLine("			INNER JOIN REGIOES_LOCAIS RL				ON B.COD_BAIRRO = RL.COD_BAIRRO")
                    sfb.AppendLine("        	INNER JOIN CHECKLIST_AVALIACOES_GRUPOS AG	ON A.COD_CHECKLIST_AVALIACAO = AG.COD_CHECKLIST_AVALIACAO")
                    sfb.AppendLine("        	INNER JOIN CHECKLIST_GRUPOS G	            ON AG.COD_CHECKLIST_GRUPO = G.COD_CHECKLIST_GRUPO")
                    ' Answers are reached through the evaluation's groups. An evaluation with no
                    ' group or no answers therefore produces no rows.
                    sfb.AppendLine("        	INNER JOIN CHECKLIST_RESPOSTAS R			ON AG.COD_CHECKLIST_AVALIACAO_GRUPO = R.COD_CHECKLIST_AVALIACAO_GRUPO")
                    sfb.AppendLine("        	INNER JOIN CHECKLIST_QUESTOES Q				ON R.COD_CHECKLIST_QUESTAO = Q.COD_CHECKLIST_QUESTAO ")
                    ' A permission can match a group through several team-type rows and users, so
                    ' duplicate rows are possible. The DISTINCT above collapses them.
                    sfb.AppendLine("			INNER JOIN CHECKLIST_PERMISSOES_EQUIPES PE	ON G.COD_CHECKLIST_GRUPO = PE.COD_CHECKLIST_GRUPO AND (PE.COD_TIPO_EQUIPE IS NULL OR PE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE)")
                    sfb.AppendLine("			INNER JOIN CHECKLIST_PERMISSOES P			ON PE.COD_CHECKLIST_PERMISSAO = P.COD_CHECKLIST_PERMISSAO")
                    ' A NULL city or region on the permission row acts as a wildcard. Only rows
                    ' with INTEGRANTE NULL that belong to @CodUsuario grant visibility.
                    sfb.AppendLine("			INNER JOIN CHECKLIST_PERMISSOES_USUARIOS U1	")
                    sfb.AppendLine("				ON P.COD_CHECKLIST_PERMISSAO = U1.COD_CHECKLIST_PERMISSAO AND ")
                    sfb.AppendLine("					(U1.COD_CIDADE IS NULL OR U1.COD_CIDADE = B.COD_CIDADE) AND")
                    sfb.AppendLine("					(U1.COD_REGIAO IS NULL OR U1.COD_REGIAO = RL.COD_REGIAO) AND")
                    sfb.AppendLine("					U1.INTEGRANTE IS NULL AND")
                    sfb.AppendLine("					U1.COD_USUARIO = @CodUsuario ")
                    ' This is a LEFT JOIN so that answers with no corrective action still appear,
                    ' with COD_CHECKLIST_ACAO as NULL.
                    sfb.AppendLine("        	LEFT OUTER JOIN CHECKLIST_ACOES AC			ON R.COD_CHECKLIST_RESPOSTA = AC.COD_CHECKLIST_RESPOSTA ")
                    ' This WHERE is always present, which is why MontaFiltros receives bWhere
                    ' already set to True.
                    sfb.AppendLine(" WHERE   P.TIPO_PERMISSAO = @TipoPermissao ")
                    ' The permission user is bound here, before MontaFiltros runs, so the filter
                    ' parameters must use other names.
                    .Parameters.AddWithValue("@CodUsuario", CodUsuario)
                    .Parameters.AddWithValue("@TipoPermissao", TipoPermissao)

                    ' The WHERE clause is already open with the permission type, so every filter
                    ' added from here on is joined with AND.
                    Dim bWhere As Boolean = True

                    ' MontaFiltros appends both SQL text and parameters to the same builder and
                    ' command. It must run before CommandText is read from the builder.
                    MontaFiltros(Filtro, sfb, cmd, bWhere)

                    .CommandText = sfb.ToString()
                    .Connection = connection
                    ' The transaction is attached only when one was given. It has to be the one
                    ' that owns the borrowed connection.
                    If Trans IsNot Nothing Then .Transaction = Trans

                    dr = .ExecuteReader()

                    ' Each row becomes a new object, and rows keep the order the server returns,
                    ' since no ORDER BY is applied.
                    Do While dr.Read()
                        obj = New BOChecklistItemConsulta()
                        CarregaDR(dr, obj)
                        list.Add(obj)
                    Loop

                    ' Closing here, and setting dr to Nothing, happens before the command is
                    ' disposed. The Catch then only acts on a reader that was still open.
                    dr.Close() : dr = Nothing
                End With
            End Using

        Catch ex As Exception
            ' The reader is closed before the error is wrapped, so an owned connection is not left
            ' with an open reader when it is released.
            DBControl.FechaDataReader(dr)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_AVALIACOESSingular")), ex)
        End Try

        ' A borrowed connection stays open for the caller's transaction to continue.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(connection)

        If e IsNot Nothing Then Throw e

        ' When no rows match, the result is an empty list, never Nothing.
        Return list
    End Function

#Region "Metodos de Apoio"

    ''' <summary>
    ''' Each set property of Filtro adds one condition. A condition is prefixed with WHERE if bWhere
    ''' is False, and with AND otherwise, and bWhere is then set to True so later conditions chain
    ''' with AND. A Filtro of Nothing adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroChecklistItemConsulta, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            ' The start bound is inclusive (>=), and it pairs with the exclusive end bound below.
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	A.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The end date is exclusive. For a single day, pass that day's midnight as
                ' DatahoraI and the next midnight as DatahoraF.
                sb.Append("	A.DATAHORA < @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            ' Team type and base are resolved to team codes before the query. Either one alone is
            ' enough, and when both are given a team must match both.
            If Filtro.CodTipoEquipe.HasValue Or Filtro.CodBase.HasValue Then
                ' The team list is loaded by a separate call while the query text is still being
                ' built. Its result decides which literal codes go into the IN list.
                Dim _equipes = BOEquipe.CarregaArray(New FiltroEquipe With {.CodTipoEquipe = Filtro.CodTipoEquipe, .CodBase = Filtro.CodBase}, 0, Nothing).ToList

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The team codes are written into the SQL as integer literals, not as parameters.
                ' The list has one entry per team returned.
                If _equipes.Count > 0 Then
                    sb.Append(" A.COD_EQUIPE IN ( ")
                    ' Reading .Value throws if a returned team has no CodEquipe.
                    For Each nCodEquipe As Integer In _equipes.Select(Function(x) x.CodEquipe.Value)
                        sb.AppendFormat(" {0}, ", nCodEquipe.ToString)
                    Next
                    ' Drops the trailing ", ". Teams 3 and 7 produce " A.COD_EQUIPE IN (  3,  7 )
                    ' ".
                    sb.Remove(sb.Length - 2, 2)
                    sb.Append(" ) ")
                Else
                    ' When no team matches, the filter yields no rows instead of being skipped.
                    sb.Append(" 1=0 ")
                End If
            End If

            ' The filters that follow each compare a single column with its own parameter. When
            ' several are set, they narrow the result together.
            If Filtro.CodChecklistResposta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	R.COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                oCmd.Parameters.AddWithValue("@CodChecklistResposta", Filtro.CodChecklistResposta.Value)
            End If

            ' This can combine with the team type and base filter, and a row must then satisfy
            ' both.
            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	A.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' This parameter filters on who performed the evaluation. It is named apart from
                ' @CodUsuario, which is the user whose permissions decide visibility, so the two
                ' can differ.
                sb.Append("	A.COD_USUARIO = @CodUsuarioAvaliacao ")
                oCmd.Parameters.AddWithValue("@CodUsuarioAvaliacao", Filtro.CodUsuario.Value)
            End If

            ' Text made only of whitespace is treated as no filter.
            If Not String.IsNullOrWhiteSpace(Filtro.Grupo) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	G.NOME like @FiltroGrupo ")
                ' Wraps the text in % for a contains match, and the Replace collapses a % the user
                ' typed at either end. For example, "%freio" becomes "%%freio%" and then
                ' "%freio%".
                Dim nome = String.Format("%{0}%", Filtro.Grupo).Replace("%%", "%")
                oCmd.Parameters.AddWithValue("@FiltroGrupo", nome)
            End If

            If Not String.IsNullOrWhiteSpace(Filtro.Questao) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	Q.NOME like @FiltroQuestao ")
                ' The question filter builds its LIKE pattern exactly as the group filter above
                ' does.
                Dim nome = String.Format("%{0}%", Filtro.Questao).Replace("%%", "%")
                oCmd.Parameters.AddWithValue("@FiltroQuestao", nome)
            End If

            ' A value of Nothing counts as False, so the conformity filter applies only when it is
            ' explicitly True.
            If Filtro.SomenteNaoConformes.GetValueOrDefault(False) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' IncluirSolucionados only matters together with SomenteNaoConformes. Without it,
                ' a non-conforming answer that already has a corrective action is left out.
                If Filtro.IncluirSolucionados.GetValueOrDefault(False) Then
                    sb.Append(" R.CONFORME = 0 ")
                Else
                    ' AC.COD_CHECKLIST_ACAO IS NULL relies on the LEFT JOIN to CHECKLIST_ACOES. It
                    ' keeps only answers that have no action recorded.
                    sb.Append(" (R.CONFORME = 0 AND AC.COD_CHECKLIST_ACAO IS NULL) ")
                End If
            End If

            If Filtro.CodChecklistPermissao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Restricts results to evaluations made by any user listed under that permission.
                ' This is separate from the @CodUsuario permission join above.
                sb.AppendLine(" A.COD_USUARIO in (")
                sb.AppendLine("	SELECT DISTINCT COD_USUARIO FROM CHECKLIST_PERMISSOES_USUARIOS")
                sb.AppendLine("	WHERE COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao) ")

                oCmd.Parameters.AddWithValue("@CodChecklistPermissao", Filtro.CodChecklistPermissao)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies one reader row into obj. A NULL column becomes a fixed default: String.Empty for
    ''' text, Nothing for nullable codes and flags, Date.MinValue for DATAHORA, and 0 for
    ''' COD_CHECKLIST_RESPOSTA.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistItemConsulta)

        ' NOME_ITEM is the alias of Q.NOME given in the SELECT list.
        If oDR.Item("NOME_ITEM") IsNot DBNull.Value Then
            obj.NomeItem = CStr(oDR.Item("NOME_ITEM"))
        Else
            obj.NomeItem = String.Empty
        End If

        If oDR.Item("RESPOSTA_TEXTO") IsNot DBNull.Value Then
            ' Text answers take precedence over date answers, and date answers over number
            ' answers. Semicolons in a text answer become line breaks, one value per line.
            obj.Valor = CStr(oDR.Item("RESPOSTA_TEXTO").replace(";", vbCrLf))
        ElseIf oDR.Item("RESPOSTA_DATA") IsNot DBNull.Value Then
            ' ToShortDateString formats the date using the current thread culture.
            obj.Valor = CDate(oDR.Item("RESPOSTA_DATA")).ToShortDateString
        ElseIf oDR.Item("RESPOSTA_NUMERO") IsNot DBNull.Value Then
            obj.Valor = BOMisc.Texto(CDec(oDR.Item("RESPOSTA_NUMERO")))
        Else
            obj.Valor = String.Empty
        End If

        If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then
            ' DirectCast to Integer? succeeds only when the column comes back as a boxed Integer.
            ' Any other numeric type throws InvalidCastException.
            obj.CodUsuario = DirectCast(oDR.Item("COD_USUARIO"), Integer?)
        Else
            obj.CodUsuario = Nothing
        End If

        If oDR.Item("DATAHORA") IsNot DBNull.Value Then
            obj.Datahora = CDate(oDR.Item("DATAHORA"))
        Else
            ' Date.MinValue stands in for a missing evaluation time, so callers must test for it
            ' instead of Nothing.
            obj.Datahora = Date.MinValue
        End If

        If oDR.Item("COD_EQUIPE") IsNot DBNull.Value Then
            obj.CodEquipe = DirectCast(oDR.Item("COD_EQUIPE"), Integer?)
        Else
            obj.CodEquipe = Nothing
        End If

        If oDR.Item("COD_VEICULO") IsNot DBNull.Value Then
            obj.CodVeiculo = DirectCast(oDR.Item("COD_VEICULO"), Integer?)
        Else
            obj.CodVeiculo = Nothing
        End If

        If oDR.Item("COMENTARIO") IsNot DBNull.Value Then
            obj.Comentario = CStr(oDR.Item("COMENTARIO"))
        Else
            obj.Comentario = String.Empty
        End If

        If oDR.Item("CONFORME") IsNot DBNull.Value Then
            ' CONFORME must come back as a Boolean for this DirectCast to succeed.
            obj.Conforme = DirectCast(oDR.Item("CONFORME"), Boolean?)
        Else
            obj.Conforme = Nothing
        End If

        If oDR.Item("COD_CHECKLIST_RESPOSTA") IsNot DBNull.Value Then
            ' CInt converts whatever numeric type the column has, unlike the DirectCast reads
            ' above.
            obj.CodCheckListResposta = CInt(oDR.Item("COD_CHECKLIST_RESPOSTA"))
        Else
            obj.CodCheckListResposta = 0
        End If

        If oDR.Item("COD_CHECKLIST_ACAO") IsNot DBNull.Value Then
            ' A NULL action code here is exactly the case the unresolved non-conforming filter
            ' selects.
            obj.CodChecklistAcao = DirectCast(oDR.Item("COD_CHECKLIST_ACAO"), Integer?)
        Else
            obj.CodChecklistAcao = Nothing
        End If

        If oDR.Item("REGRA_NAO_CONFORME") IsNot DBNull.Value Then
            ' REGRA_NAO_CONFORME is copied as text without any transformation.
            obj.Regra = CStr(oDR.Item("REGRA_NAO_CONFORME"))
        Else
            obj.Regra = String.Empty
        End If
    End Sub
#End Region

End Class
End Namespace
