' Builds and runs the decision report query and returns a DataTable holding either one count per
' decision code or one row per decision with patient, team and location detail. The checked nodes
' of three trees are first walked: locations by region, city and neighbourhood, then aid types by
' parent and child. Each kept tag becomes a SqlParameter in one shared list, so the names @P0, @P1
' and onward stay unique across both trees. The SQL text is then assembled with fixed base
' filters, and each selection group is appended as a parenthesised OR list ANDed onto them, with
' date ranges written inline. When no transaction is passed, DBControl supplies the connection and
' takes it back at the end; otherwise the transaction's own connection is used and left open.
Imports System.Text
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports TeldeRex

Partial Public Class DBDecisao

#Region " Relatórios "

    ''' <summary>
    ''' Tipo = 0 returns CODIGO, DESCRICAO and VALOR, with VALOR holding the count per decision
    ''' code. Tipo &gt; 0 returns one row per decision with VALOR = 1 and the detail columns. A
    ''' negative Tipo runs the detail inner query but keeps only the three summary columns in the
    ''' outer select. The three node arguments are expected to be TreeNode roots, or Nothing to skip
    ''' that filter.
    ''' </summary>
    Public Shared Function CarregaDTReport202(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, _
                                              Optional ByVal Codigo As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, _
                                              Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim cnn As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        ' Errors raised while building or running the query are kept here instead of being thrown
        ' at once, so the connection release below still runs before the error surfaces.
        Dim Excessao As ApplicationException = Nothing
        ' Set to True once the statement has a WHERE. Because the base WHERE is always written,
        ' every later group opens with " AND ( " and never with " WHERE ".
        Dim bExisteClausula As Boolean = False
        ' True after the current filter group has opened its " AND ( ". Later members of the same
        ' group join with " OR ", and the group closes with " ) " when this flag is set.
        Dim bNovaClausula As Boolean = False
        Dim dtReturn As New DataTable
        Dim oNode As TreeNode
        Dim sLocal As String = String.Empty
        Dim sCidade As String = String.Empty
        Dim sBairro As String = String.Empty
        Dim sTipoSocorro As String = String.Empty
        Dim sTipoSocorroPai As String = String.Empty
        ' Shared by the location and aid-type walks, so each parameter name is "@P" plus the list
        ' count at the moment it is added.
        Dim lstParametros As New List(Of SqlParameter)

        ' Without a transaction the connection comes from DBControl and must be handed back
        ' through ReleaseDBConnection. With a transaction, its Connection is read late-bound and
        ' stays owned by the caller.
        If Trans Is Nothing Then
            Try
                cnn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            cnn = DirectCast(Trans.Connection, SqlConnection)
        End If

        '
        ' Trata o nodo dos locais
        '
        Try
            ' Loop nas Regioes
            If Not (oNodoLocal Is Nothing) Then
                ' Each child of the root is a region. A checked region is taken whole and its
                ' cities are skipped. Only an unchecked region is searched for checked cities, and
                ' only an unchecked city for checked neighbourhoods, so the broadest checked level
                ' wins.
                oNode = DirectCast(oNodoLocal, TreeNode)
                For i As Integer = 0 To oNode.Nodes.Count - 1
                    If Not (oNode.Nodes(i).Checked) Then
                        ' Loop nas Cidades
                        For i2 As Integer = 0 To oNode.Nodes(i).Nodes.Count - 1
                            If Not (oNode.Nodes(i).Nodes(i2).Checked) Then
                                ' Loop nos Bairros
                                For i3 As Integer = 0 To oNode.Nodes(i).Nodes(i2).Nodes.Count - 1
                                    ' A neighbourhood's Tag, converted to string, becomes the
                                    ' parameter value. Only its parameter name goes into the SQL
                                    ' text.
                                    If (oNode.Nodes(i).Nodes(i2).Nodes(i3).Checked) Then
                                        '
                                        ' Trata os locais Selecionados (Bairros)
                                        '
                                        lstParametros.Add(New SqlParameter(String.Format("@P{0}", lstParametros.Count), Convert.ToString(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag)))
                                        ' Builds a comma-separated list of parameter names. For
                                        ' example, two neighbourhoods checked after one region was
                                        ' added give "@P1,@P2", because the region already took
                                        ' @P0.
                                        If (sBairro = String.Empty) Then
                                            sBairro = String.Format("{0}{1}", sBairro, lstParametros(lstParametros.Count - 1).ParameterName)
                                        Else
                                            sBairro = String.Format("{0},{1}", sBairro, lstParametros(lstParametros.Count - 1).ParameterName)
                                        End If
                                    End If
                                Next
                            Else
                                '
                                ' Trata os locais Selecionados (Cidades)
                                '
                                lstParametros.Add(New SqlParameter(String.Format("@P{0}", lstParametros.Count), Convert.ToString(oNode.Nodes(i).Nodes(i2).Tag)))
                                ' Same name-list building as for neighbourhoods, here for cities
                                ' whose node is checked.
                                If (sCidade = String.Empty) Then
                                    sCidade = String.Format("{0}{1}", sCidade, lstParametros(lstParametros.Count - 1).ParameterName)
                                Else
                                    sCidade = String.Format("{0},{1}", sCidade, lstParametros(lstParametros.Count - 1).ParameterName)
                                End If
                            End If
                        Next
                    Else
                        '
                        ' Trata os locais Selecionados (Regioes)
                        '
                        lstParametros.Add(New SqlParameter(String.Format("@P{0}", lstParametros.Count), Convert.ToString(oNode.Nodes(i).Tag)))
                        ' A checked region adds one name to sLocal, and none of its descendants
                        ' add anything.
                        If (sLocal = String.Empty) Then
                            sLocal = String.Format("{0}{1}", sLocal, lstParametros(lstParametros.Count - 1).ParameterName)
                        Else
                            sLocal = String.Format("{0},{1}", sLocal, lstParametros(lstParametros.Count - 1).ParameterName)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        '
        ' Trata o nodo dos tipos de socorro
        '
        Try
            ' Loop no Nodo Pai 
            If Not (oNodoTipoSocorro Is Nothing) Then
                ' Children of this root are parent aid types and their children are specific aid
                ' types. A checked parent goes to the TS.COD_PAI list, and checked children are
                ' looked at only under an unchecked parent.
                oNode = DirectCast(oNodoTipoSocorro, TreeNode)
                For i As Integer = 0 To oNode.Nodes.Count - 1
                    If Not (oNode.Nodes(i).Checked) Then
                        ' Loop no Nodo Filho 
                        For i2 As Integer = 0 To oNode.Nodes(i).Nodes.Count - 1
                            If (oNode.Nodes(i).Nodes(i2).Checked) Then
                                ' Parameter numbering continues from the location walk, so with
                                ' three location parameters the first aid type gets @P3.
                                lstParametros.Add(New SqlParameter(String.Format("@P{0}", lstParametros.Count), Convert.ToString(oNode.Nodes(i).Nodes(i2).Tag)))
                                If (sTipoSocorro = String.Empty) Then
                                    sTipoSocorro = String.Format("{0}{1}", sTipoSocorro, lstParametros(lstParametros.Count - 1).ParameterName)
                                Else
                                    sTipoSocorro = String.Format("{0},{1}", sTipoSocorro, lstParametros(lstParametros.Count - 1).ParameterName)
                                End If
                            End If
                        Next
                    Else
                        lstParametros.Add(New SqlParameter(String.Format("@P{0}", lstParametros.Count), Convert.ToString(oNode.Nodes(i).Tag)))
                        If (sTipoSocorroPai = String.Empty) Then
                            sTipoSocorroPai = String.Format("{0}{1}", sTipoSocorroPai, lstParametros(lstParametros.Count - 1).ParameterName)
                        Else
                            sTipoSocorroPai = String.Format("{0},{1}", sTipoSocorroPai, lstParametros(lstParametros.Count - 1).ParameterName)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        Try

            ' The outer SELECT wraps a derived table X, and the CASE maps the numeric decision
            ' code to a label. Only codes 1 to 4 pass the inner filter, so only those labels can
            ' appear.
            Using cmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(" SELECT   ")
                ' Detail columns are listed only for a positive Tipo. They match the aliases
                ' produced by the inner detail SELECT further down.
                If (Tipo > 0) Then
                    sbSQL.Append(" DATA_HORA, COD_CHAMADO,	COD_DECISAO,")
                    sbSQL.Append(" PACIENTE, GRAVIDADE, INCIDENTE, INCIDENTE_LOCAL, ")
                    sbSQL.Append(" EQUIPE, REGIAO, CIDADE, BAIRRO, ")
                End If
                sbSQL.Append(" CODIGO, ")
                sbSQL.Append(" CASE CODIGO  ")
                sbSQL.Append("      WHEN 1 THEN 'Intervenção Necessária e Possível' ")
                sbSQL.Append("      WHEN 2 THEN 'Intervenção Necessária e Sem Meios'  ")
                sbSQL.Append("      WHEN 3 THEN 'Intervenção Não Pertinente'  ")
                sbSQL.Append("      WHEN 4 THEN 'Sem Dados Para Decidir'  ")
                sbSQL.Append("      WHEN 5 THEN 'Não Atribuída'  ")
                sbSQL.Append("      WHEN 6 THEN 'Remoção Necessária e Possível'  ")
                sbSQL.Append("      WHEN 7 THEN 'Remoção Não Necessária'  ")
                sbSQL.Append("      WHEN 8 THEN 'APH Não Realizado'  ")
                sbSQL.Append("      WHEN 9 THEN 'Cancelado'  ")
                sbSQL.Append("      WHEN 10 THEN 'Mantido em Regulação'  ")
                sbSQL.Append("      WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                sbSQL.Append("      ELSE 'Decisão Não Definida'   ")
                sbSQL.Append(" END AS DESCRICAO,  VALOR ")
                sbSQL.Append(" FROM ( ")
                ' The summary form counts rows per D.DECISAO and is closed later by GROUP BY. The
                ' detail form emits a constant 1 per row, so summing VALOR over detail rows gives
                ' the same totals as the summary.
                If (Tipo = 0) Then
                    sbSQL.Append("         SELECT D.DECISAO AS CODIGO,  ")
                    sbSQL.Append("         COUNT(*) AS VALOR	")
                Else
                    sbSQL.Append("         SELECT D.DECISAO AS CODIGO,  ")
                    sbSQL.Append("         1 AS VALOR,	")
                    sbSQL.Append("         P.NOME AS PACIENTE, D.GRAVIDADE AS GRAVIDADE, D.COD_INCIDENTE AS INCIDENTE, D.COD_INCIDENTE_LOCAL AS INCIDENTE_LOCAL, ")
                    sbSQL.Append("         D.COD_EQUIPE AS EQUIPE, R.NOME AS REGIAO, C.NOME AS CIDADE, B.NOME AS BAIRRO, ")
                    sbSQL.Append("         D.DATAHORA AS DATA_HORA, CH.COD_CHAMADO AS COD_CHAMADO,	D.COD_DECISAO AS COD_DECISAO")
                End If
                sbSQL.Append("         FROM PACIENTES P   	")
                ' Joins each patient to exactly one decision, the one with the lowest COD_DECISAO
                ' among that patient's decisions that have a COD_TS, so a patient with several
                ' decisions is counted once.
                sbSQL.Append("         INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MIN(COD_DECISAO)  FROM DECISOES D WHERE D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_TS IS NOT NULL)  	")
                sbSQL.Append("         INNER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = D.COD_TS  	")
                sbSQL.Append("         INNER JOIN LOCAIS L ON L.COD_LOCAL = D.COD_LOCAL  	")
                sbSQL.Append("         INNER JOIN BAIRROS B ON B.COD_BAIRRO = L.COD_BAIRRO  	")
                sbSQL.Append("         INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE  	")
                ' A neighbourhood linked to more than one region through REGIOES_LOCAIS produces
                ' one row per link, which repeats its decisions in the count.
                sbSQL.Append("         INNER JOIN REGIOES_LOCAIS RL ON RL.COD_BAIRRO = B.COD_BAIRRO  	")
                sbSQL.Append("         INNER JOIN REGIOES R ON R.COD_REGIAO = RL.COD_REGIAO  	")
                sbSQL.Append("         INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO  	")
                ' Base filters: call MOTIVO 0 or 1 and decision codes 1 to 4. Every optional group
                ' below is ANDed onto them.
                sbSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")

                bExisteClausula = True
                sbSQL.Append(" AND (D.DECISAO = 1 OR D.DECISAO = 2 OR D.DECISAO = 3 OR D.DECISAO = 4)  ")

                '
                ' Adicão do critério de seleção por Local
                '
                If (sLocal <> String.Empty) Then
                    ' Resets the group flag so the location filters form one group. For example, a
                    ' region @P0 and a city @P1 produce " AND ( R.COD_REGIAO IN ( @P0 ) OR
                    ' C.COD_CIDADE IN ( @P1 ) ) ".
                    bNovaClausula = False
                    If Not (bExisteClausula) Then
                        sbSQL.Append(" WHERE ")
                        bExisteClausula = True
                    ElseIf Not (bNovaClausula) Then
                        sbSQL.Append(" AND ( ")
                        bNovaClausula = True
                    Else
                        sbSQL.Append(" OR ")
                    End If
                    sbSQL.AppendFormat(" R.COD_REGIAO IN ( {0} )	", sLocal)
                End If

                If (sCidade <> String.Empty) Then
                    If Not (bExisteClausula) Then
                        sbSQL.Append(" WHERE ")
                        bExisteClausula = True
                    ElseIf Not (bNovaClausula) Then
                        sbSQL.Append(" AND ( ")
                        bNovaClausula = True
                    Else
                        ' Reached when a region list has already opened the group, so the cities
                        ' are ORed with it instead of narrowing the result.
                        sbSQL.Append(" OR ")
                    End If
                    sbSQL.AppendFormat(" C.COD_CIDADE IN ( {0} )	", sCidade)
                End If

                If (sBairro <> String.Empty) Then
                    If Not (bExisteClausula) Then
                        sbSQL.Append(" WHERE ")
                        bExisteClausula = True
                    ElseIf Not (bNovaClausula) Then
                        sbSQL.Append(" AND ( ")
                        bNovaClausula = True
                    Else
                        sbSQL.Append(" OR ")
                    End If
                    sbSQL.AppendFormat(" B.COD_BAIRRO IN ( {0} )	", sBairro)
                End If
                ' Closes the location group only if one was opened. With no location checked,
                ' nothing is added.
                If bNovaClausula Then
                    sbSQL.Append(" ) ")
                End If

                '
                ' Adicão do critério de seleção por Data
                '
                Try
                    ' oNodoData is assigned to a TreeNode by implicit conversion. Year, month and
                    ' day selections form a single OR group, and each selection becomes a
                    ' half-open range on D.DATAHORA.
                    If Not oNodoData Is Nothing Then
                        oNode = oNodoData
                        If oNode.Nodes.Count > 0 Then
                            ' Resetting the flag starts a fresh " AND ( " for dates, independent
                            ' of the location group that has already closed.
                            bNovaClausula = False
                            For i As Integer = 0 To oNode.Nodes.Count - 1
                                If oNode.Nodes(i).Checked Then
                                    '
                                    ' Ano
                                    '
                                    If Not bExisteClausula Then
                                        sbSQL.Append(" WHERE ")
                                        bExisteClausula = True
                                    ElseIf Not bNovaClausula Then
                                        sbSQL.Append(" AND ( ")
                                        bNovaClausula = True
                                    Else
                                        sbSQL.Append(" OR ")
                                    End If
                                    ' A checked year takes its Year from the node's Tag as a date
                                    ' and covers the range from January 1 of that year up to
                                    ' January 1 of the next year. Its months and days are then not
                                    ' examined.
                                    sbSQL.AppendFormat(" ( D.DATAHORA >= '{0}-01-01' AND D.DATAHORA < '{1}-01-01' )", CDate(oNode.Nodes(i).Tag).Year, CDate(oNode.Nodes(i).Tag).AddYears(1).Year)
                                Else
                                    For i2 As Integer = 0 To oNode.Nodes(i).Nodes.Count - 1
                                        If oNode.Nodes(i).Nodes(i2).Checked Then
                                            '
                                            ' Mês
                                            '
                                            If Not bExisteClausula Then
                                                sbSQL.Append(" WHERE ")
                                                bExisteClausula = True
                                            ElseIf Not bNovaClausula Then
                                                sbSQL.Append(" AND ( ")
                                                bNovaClausula = True
                                            Else
                                                sbSQL.Append(" OR ")
                                            End If
                                            ' A checked month runs from its first day up to the
                                            ' first day of the next month. AddMonths(1) rolls a
                                            ' December tag into January of the following year for
                                            ' the upper bound.
                                            sbSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-01' AND D.DATAHORA < '{2}-{3}-01' )", _
                                                                CDate(oNode.Nodes(i).Nodes(i2).Tag).Year, _
                                                                CDate(oNode.Nodes(i).Nodes(i2).Tag).Month, _
                                                                CDate(oNode.Nodes(i).Nodes(i2).Tag).AddMonths(1).Year, _
                                                                CDate(oNode.Nodes(i).Nodes(i2).Tag).AddMonths(1).Month)
                                        Else
                                            For i3 As Integer = 0 To oNode.Nodes(i).Nodes(i2).Nodes.Count - 1
                                                If oNode.Nodes(i).Nodes(i2).Nodes(i3).Checked Then
                                                    '
                                                    ' Dia
                                                    '
                                                    If Not bExisteClausula Then
                                                        sbSQL.Append(" WHERE ")
                                                        bExisteClausula = True
                                                    ElseIf Not bNovaClausula Then
                                                        sbSQL.Append(" AND ( ")
                                                        bNovaClausula = True
                                                    Else
                                                        sbSQL.Append(" OR ")
                                                    End If
                                                    ' A checked day covers that day up to the next one.
                                                    ' AddDays(1) carries the upper bound into the next
                                                    ' month or year at month and year end.
                                                    sbSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-{2}' AND D.DATAHORA < '{3}-{4}-{5}' )",
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).Year,
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).Month,
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).Day,
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).AddDays(1).Year,
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).AddDays(1).Month,
                                                                                                                CDate(oNode.Nodes(i).Nodes(i2).Nodes(i3).Tag).AddDays(1).Day)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            ' Closes the date group only if at least one checked node opened it.
                            If bNovaClausula Then
                                sbSQL.Append(" ) ")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' This exception comes from inside the outer Try, so it reaches the caller
                    ' wrapped as the inner exception of the load error built below.
                    Throw New Exception(String.Format("{0}, Problemas com a seleção das Datas.", ML.Valor("TabDECISOESSingular")))
                End Try

                ' Starts the aid-type group. Parent codes and specific codes are ORed inside it,
                ' so a row passes if it matches either list.
                bNovaClausula = False
                If (sTipoSocorroPai <> String.Empty) Then
                    If Not (bExisteClausula) Then
                        sbSQL.Append(" WHERE ")
                        bExisteClausula = True
                    ElseIf Not (bNovaClausula) Then
                        sbSQL.Append(" AND ( ")
                        bNovaClausula = True
                    Else
                        sbSQL.Append(" OR ")
                    End If
                    ' Matches rows whose aid type's parent is one of the checked parents, which
                    ' covers every child of that parent.
                    sbSQL.AppendFormat(" TS.COD_PAI IN ( {0} )	", sTipoSocorroPai)
                End If

                If (sTipoSocorro <> String.Empty) Then
                    If Not (bExisteClausula) Then
                        sbSQL.Append(" WHERE ")
                        bExisteClausula = True
                    ElseIf Not (bNovaClausula) Then
                        sbSQL.Append(" AND ( ")
                        bNovaClausula = True
                    Else
                        sbSQL.Append(" OR ")
                    End If
                    sbSQL.AppendFormat(" D.COD_TS IN ( {0} )	", sTipoSocorro)
                End If
                ' Closes the aid-type group if one was opened, which leaves the derived table's
                ' WHERE complete.
                If bNovaClausula Then
                    sbSQL.Append(" ) ")
                End If

                ' The summary closes the derived table after GROUP BY. ORDER BY 3 refers to the
                ' third outer column, VALOR, so the most frequent decision comes first.
                If (Tipo = 0) Then
                    sbSQL.Append("         GROUP BY D.DECISAO	) AS X ")
                    sbSQL.Append(" ORDER BY 3 DESC	")
                Else
                    ' Detail rows are sorted newest decision code first. COD_DECISAO is in the
                    ' outer select only when Tipo > 0.
                    sbSQL.Append(" ) AS X ORDER BY COD_DECISAO DESC	")
                End If

                cmd.CommandText = sbSQL.ToString()
                cmd.Connection = cnn
                ' The parameters are added under the same @Pn names that were written into the IN
                ' lists, so the text and the collection have to come from the same lstParametros.
                cmd.Parameters.AddRange(lstParametros.ToArray())
                If Not Trans Is Nothing Then
                    ' When the caller passes a transaction, the command must be enlisted in it,
                    ' because it runs on that transaction's connection.
                    cmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If
                dtReturn = New DataTable
                Dim da As New SqlDataAdapter(cmd)
                ' Fill opens and closes the connection itself only if it is not already open. It
                ' loads every row of the result into dtReturn.
                da.Fill(dtReturn)
                da.Dispose()

            End Using
        Catch ex As Exception
            ' Every failure inside the query block, date errors included, is wrapped with a
            ' localized load message and kept until the connection is handled.
            Excessao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Only a connection that was obtained from DBControl here is released. A transaction's
        ' connection stays with the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cnn)
        End If
        '
        ' Caso algum erro de execução tenha ocorrido
        '
        If Not (Excessao Is Nothing) Then
            ' Rethrown after cleanup, so the caller sees either the full table or this exception,
            ' never a partial result.
            Throw Excessao
        End If

        Return dtReturn

    End Function

#End Region

End Class
