' Builds and runs report 204 over the DECISOES table, plus a check for whether that table has the
' EM_VAGA_ZERO column. CarregaDTReport204 walks three TreeNode hierarchies (locations, dates, help
' types) and turns their checked nodes into SQL filters. Location and type codes become numbered
' parameters through NovoParametroRelatorio, while dates are written into the SQL as literal
' ranges. The query returns either a count of decisions per team or one row per decision. Both
' public methods either use the connection of a given transaction or borrow one and release it
' themselves, holding query errors in Excp until after the release.
Imports System.Data.SqlClient
Imports TeldeRex
Imports EVTADOR.DBCase
Imports EVTADOR.DBControl

Partial Public Class DBDecisao

    ''' <summary>
    ''' Returns a DataTable for report 204, restricted to decisions with DECISAO = 1. Tipo = 0 gives
    ''' one row per team (CODIGO, DESCRICAO, VALOR = count), sorted by count descending. Tipo &gt; 0
    ''' gives one row per decision with readable text for motive, severity and decision. The tree
    ''' arguments are expected to be TreeNode objects whose Tag values hold codes or dates.
    ''' </summary>
    Public Shared Function CarregaDTReport204(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal Codigo As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable


        Dim db As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim Excp As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim bAnd As Boolean = False
        Dim Resultados As DataTable = New DataTable()
        Dim NODO As Windows.Forms.TreeNode
        Dim Parametros As New List(Of SqlParameter)

        Dim sRegioes As String = String.Empty
        Dim sCidades As String = String.Empty
        Dim sBairros As String = String.Empty

        Dim sPai As String = String.Empty
        Dim sTipoSocorro As String = String.Empty

        ' Without a transaction a DataWarehouse connection is borrowed here and released at the
        ' end. With a transaction its connection is reused and left open for the caller.
        If Trans Is Nothing Then
            Try
                db = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            db = Trans.Connection
        End If

        'Tratando o Locais
        Try
            If oNodoLocal IsNot Nothing Then

                NODO = DirectCast(oNodoLocal, System.Windows.Forms.TreeNode) 'oNodoLocais

                ' Node levels are region, city and neighborhood. A checked node already covers
                ' everything below it, so Continue For skips its children, and only the highest
                ' checked node of each branch adds a filter value.
                For iY As Integer = 0 To NODO.Nodes.Count - 1

                    If NODO.Nodes(iY).Checked Then

                        ' The first value is written without a leading comma, so each list reads
                        ' like "@0,@1" and can go straight into an IN ( ... ) clause.
                        If (sRegioes = String.Empty) Then
                            sRegioes = String.Format("{0}{1}", sRegioes, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Tag))
                        Else
                            sRegioes = String.Format("{0},{1}", sRegioes, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Tag))
                        End If
                        Continue For
                    End If

                    ' Reached only when the region itself is unchecked. The Continue For inside
                    ' this loop skips just the neighborhoods of a checked city and moves on to the
                    ' next city.
                    For iY1 As Integer = 0 To NODO.Nodes(iY).Nodes.Count - 1
                        If NODO.Nodes(iY).Nodes(iY1).Checked Then

                            If (sCidades = String.Empty) Then
                                sCidades = String.Format("{0}{1}", sCidades, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Tag))
                            Else
                                sCidades = String.Format("{0},{1}", sCidades, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Tag))
                            End If
                            Continue For
                        End If

                        For iY2 As Integer = 0 To NODO.Nodes(iY).Nodes(iY1).Nodes.Count - 1

                            If NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Checked Then

                                If (sBairros = String.Empty) Then
                                    sBairros = String.Format("{0}{1}", sBairros, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Tag))
                                Else
                                    sBairros = String.Format("{0},{1}", sBairros, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Tag))
                                End If

                            End If

                        Next iY2

                    Next iY1
                Next iY

            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        'Tratando Pais e Tipo de Socorro
        Try
            ' The help-type tree has two levels. Checked parents go into sPai and are matched on
            ' TS.COD_PAI; checked children under unchecked parents go into sTipoSocorro and are
            ' matched on D.COD_TS. Their parameters continue the same numbering used for the
            ' locations.
            If oNodoTipoSocorro IsNot Nothing Then

                NODO = DirectCast(oNodoTipoSocorro, System.Windows.Forms.TreeNode)

                For iY As Integer = 0 To NODO.Nodes.Count - 1

                    If NODO.Nodes(iY).Checked Then

                        If (sPai = String.Empty) Then
                            sPai = String.Format("{0}{1}", sPai, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Tag))
                        Else
                            sPai = String.Format("{0},{1}", sPai, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Tag))
                        End If
                        Continue For
                    End If

                    For iY1 As Integer = 0 To NODO.Nodes(iY).Nodes.Count - 1
                        If NODO.Nodes(iY).Nodes(iY1).Checked Then

                            If (sTipoSocorro = String.Empty) Then
                                sTipoSocorro = String.Format("{0}{1}", sTipoSocorro, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Tag))
                            Else
                                sTipoSocorro = String.Format("{0},{1}", sTipoSocorro, NovoParametroRelatorio(Parametros, NODO.Nodes(iY).Nodes(iY1).Tag))
                            End If
                            Continue For
                        End If
                    Next iY1
                Next iY

            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try


        Try
            Using com As New System.Data.SqlClient.SqlCommand

                sSQL = New Text.StringBuilder


                sSQL.Append(" SELECT   ")

                ' The outer SELECT and the inner SELECT (chosen by Tipo = 0) must agree: the
                ' detail columns here read the inner aliases MOTIVO, GRAVIDADE, DATA_HORA and so
                ' on, while the summary branch reads CODIGO, EQUIPE and VALOR.
                If Tipo > 0 Then

                    sSQL.Append(" CONVERT(DATE, DATA_HORA) AS DATA, CONVERT(TIME, DATA_HORA) AS HORA, COD_CHAMADO,	")

                    ' Numeric codes are turned into display text in SQL. Any value not listed
                    ' becomes an empty string, or 'Decisão Não Definida' for the decision.
                    sSQL.Append(" CASE MOTIVO WHEN 0 THEN 'Socorro' WHEN 1 THEN 'Socorro M. Vítimas' WHEN 2 THEN 'Transporte' WHEN 3 THEN 'Evento' ELSE '' END AS MOTIVO, ")
                    sSQL.Append(" PACIENTE,  ")
                    sSQL.Append(" CASE GRAVIDADE WHEN 1 THEN 'Ileso' WHEN 2 THEN 'Pequena' WHEN 3 THEN 'Média' WHEN 4 THEN 'Severa' WHEN 5 THEN 'Indeterminada' WHEN 6 THEN 'Morte' ELSE '' END AS GRAVIDADE, ")
                    sSQL.Append(" ISNULL(INCIDENTE,'') AS INCIDENTE, ISNULL(INCIDENTE_LOCAL,'') AS INCIDENTE_LOCAL, ")
                    sSQL.Append(" EQUIPE, CIDADE, BAIRRO, ENDERECO, NUMERAL, REFERENCIA, ")
                    sSQL.Append(" CASE CODIGO  ")
                    sSQL.Append("      WHEN 1 THEN 'Intervenção Necessária e Possível' ")
                    sSQL.Append("      WHEN 2 THEN 'Intervenção Necessária e Sem Meios'  ")
                    sSQL.Append("      WHEN 3 THEN 'Intervenção Não Pertinente'  ")
                    sSQL.Append("      WHEN 4 THEN 'Sem Dados Para Decidir'  ")
                    sSQL.Append("      WHEN 5 THEN 'Não Atribuída'  ")
                    sSQL.Append("      WHEN 6 THEN 'Remoção Necessária e Possível'  ")
                    sSQL.Append("      WHEN 7 THEN 'Remoção Não Necessária'  ")
                    sSQL.Append("      WHEN 8 THEN 'APH Não Realizado'  ")
                    sSQL.Append("      WHEN 9 THEN 'Cancelado'  ")
                    sSQL.Append("      WHEN 10 THEN 'Mantido em Regulação'  ")
                    sSQL.Append("      WHEN 11 THEN 'Transferido para o Apoio da Regulação'  ")
                    sSQL.Append("      ELSE 'Decisão Não Definida'   ")
                    sSQL.Append(" END AS DECISAO ")

                Else

                    sSQL.Append(" CODIGO, ")
                    sSQL.Append(" EQUIPE AS DESCRICAO, VALOR ")

                End If


                sSQL.Append(" FROM ( ")

                ' Tipo = 0 counts the joined rows per team, and the GROUP BY appended near the end
                ' closes this subquery. The detail branch selects one row per joined decision
                ' record.
                If Tipo = 0 Then
                    sSQL.Append("         SELECT  D.COD_EQUIPE AS CODIGO, EQ.NOME AS EQUIPE, ")
                    sSQL.Append("         COUNT(*) AS VALOR	")
                Else
                    sSQL.Append("         SELECT D.DECISAO AS CODIGO, CH.MOTIVO AS MOTIVO, ")
                    sSQL.Append("         P.NOME AS PACIENTE, D.GRAVIDADE AS GRAVIDADE, D.COD_INCIDENTE AS INCIDENTE, D.COD_INCIDENTE_LOCAL AS INCIDENTE_LOCAL, ")
                    sSQL.Append("         D.COD_EQUIPE AS COD_EQUIPE, EQ.NOME AS EQUIPE, C.NOME AS CIDADE, B.NOME AS BAIRRO, ")
                    sSQL.Append("         D.DATAHORA AS DATA_HORA, CH.COD_CHAMADO AS COD_CHAMADO,	D.COD_DECISAO AS COD_DECISAO, L.ENDERECO AS ENDERECO, L.NUMERAL AS NUMERAL, L.REFERENCIA AS REFERENCIA ")
                End If

                sSQL.Append("         FROM PACIENTES P   	")
                sSQL.Append("         INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE  	")
                sSQL.Append("         INNER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = D.COD_TS  	")
                sSQL.Append("         INNER JOIN LOCAIS L ON L.COD_LOCAL = D.COD_LOCAL  	")
                sSQL.Append("         INNER JOIN BAIRROS B ON B.COD_BAIRRO = L.COD_BAIRRO  	")
                sSQL.Append("         INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE  	")
                sSQL.Append("         INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO  	")
                sSQL.Append("         INNER JOIN EQUIPES EQ ON EQ.COD_EQUIPE = D.COD_EQUIPE  	")
                ' The fixed condition means bWhere is already true, so every later filter group
                ' opens with "AND (" instead of "WHERE".
                sSQL.Append(" WHERE (D.DECISAO = 1 )  ")

                bWhere = True

                If (sRegioes <> String.Empty) Then

                    ' The first filter after bAnd is cleared opens "AND ("; later ones are
                    ' joined with OR inside it until it is closed. Clearing it here and again
                    ' before the dates decides which filters form one OR group.
                    bAnd = False

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    ElseIf Not bAnd Then
                        sSQL.Append(" AND ( ")
                        bAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If

                    sSQL.AppendFormat(" R.COD_REGIAO IN ( {0} )	", sRegioes)

                End If

                If (sCidades <> String.Empty) Then

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    ElseIf Not bAnd Then
                        sSQL.Append(" AND ( ")
                        bAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If

                    sSQL.AppendFormat(" C.COD_CIDADE IN ( {0} )	", sCidades)

                End If

                If (sBairros <> String.Empty) Then

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    ElseIf Not bAnd Then
                        sSQL.Append(" AND ( ")
                        bAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If

                    sSQL.AppendFormat(" B.COD_BAIRRO IN ( {0} )	", sBairros)

                End If
                ' Closes the location group only if one was opened. With a region and a city
                ' checked, the SQL reads "AND ( R.COD_REGIAO IN (@P0) OR C.COD_CIDADE IN (@P1) )",
                ' so a row matching any selected location passes.
                If bAnd Then sSQL.Append(" ) ")
                Try


                    ' oNodoData must be a TreeNode. If it is Nothing, reading NODO.Nodes fails,
                    ' the date error below is raised, and the outer Catch turns it into the load
                    ' error.
                    NODO = DirectCast(oNodoData, System.Windows.Forms.TreeNode)
                    ' Clearing bAnd starts a new group: the first checked date opens "AND (",
                    ' and the other checked dates are joined with OR inside it.
                    bAnd = False

                    For iY As Integer = 0 To NODO.Nodes.Count - 1

                        If NODO.Nodes(iY).Checked Then

                            If Not bWhere Then
                                sSQL.Append(" WHERE ")
                                bWhere = True
                            ElseIf Not bAnd Then
                                sSQL.Append(" AND ( ")
                                bAnd = True
                            Else
                                sSQL.Append(" OR ")
                            End If

                            ' Year node: a Tag of 2019-05-10 gives "D.DATAHORA >= '2019-01-01' AND
                            ' D.DATAHORA < '2020-01-01'", which covers the whole year with a
                            ' half-open range.
                            sSQL.AppendFormat(" ( D.DATAHORA >= '{0}-01-01' AND D.DATAHORA < '{1}-01-01' )",
                                              CDate(NODO.Nodes(iY).Tag).Year,
                                              CDate(NODO.Nodes(iY).Tag).AddYears(1).Year)
                            Continue For
                        End If

                        For iY1 As Integer = 0 To NODO.Nodes(iY).Nodes.Count - 1

                            If NODO.Nodes(iY).Nodes(iY1).Checked Then

                                If Not bWhere Then
                                    sSQL.Append(" WHERE ")
                                    bWhere = True
                                ElseIf Not bAnd Then
                                    sSQL.Append(" AND ( ")
                                    bAnd = True
                                Else
                                    sSQL.Append(" OR ")
                                End If

                                ' Month node: a Tag in December 2019 gives '2019-12-01' to
                                ' '2020-1-01', because AddMonths(1) moves into the next year.
                                ' Month numbers are not zero-padded.
                                sSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-01' AND D.DATAHORA < '{2}-{3}-01' )",
                                                  CDate(NODO.Nodes(iY).Nodes(iY1).Tag).Year,
                                                  CDate(NODO.Nodes(iY).Nodes(iY1).Tag).Month,
                                                  CDate(NODO.Nodes(iY).Nodes(iY1).Tag).AddMonths(1).Year,
                                                  CDate(NODO.Nodes(iY).Nodes(iY1).Tag).AddMonths(1).Month)
                                Continue For
                            End If

                            For iY2 As Integer = 0 To NODO.Nodes(iY).Nodes(iY1).Nodes.Count - 1

                                If NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Checked Then

                                    If Not bWhere Then
                                        sSQL.Append(" WHERE ")
                                        bWhere = True
                                    ElseIf Not bAnd Then
                                        sSQL.Append(" AND ( ")
                                        bAnd = True
                                    Else
                                        sSQL.Append(" OR ")
                                    End If

                                    ' Day node: only the date part is compared. A Tag of 7 March
                                    ' 2019 gives CONVERT(DATE, D.DATAHORA) = '2019-3-7'.
                                    sSQL.AppendFormat(" CONVERT(DATE, D.DATAHORA) = '{0}-{1}-{2}'",
                                                      CDate(NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Tag).Year,
                                                      CDate(NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Tag).Month,
                                                      CDate(NODO.Nodes(iY).Nodes(iY1).Nodes(iY2).Tag).Day)

                                End If
                            Next iY2
                        Next iY1
                    Next iY
                    ' Closes the date OR group and clears bAnd, so the help-type filters that
                    ' follow open their own "AND (" group instead of joining the dates with OR.
                    If bAnd Then sSQL.Append(" ) ")
                    bAnd = False
                Catch ex As Exception
                    Throw New Exception(String.Format("{0}, Problemas com a seleção das Datas.", ML.Valor("TabDECISOESSingular")))
                End Try

                ' Parent types and child types share one OR group. A row passes if its type's
                ' parent or the type itself was selected.
                If (sPai <> String.Empty) Then

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    ElseIf Not bAnd Then
                        sSQL.Append(" AND ( ")
                        bAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If

                    sSQL.AppendFormat(" TS.COD_PAI IN ( {0} )	", sPai)

                End If

                If (sTipoSocorro <> String.Empty) Then

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    ElseIf Not bAnd Then
                        sSQL.Append(" AND ( ")
                        bAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If

                    sSQL.AppendFormat(" D.COD_TS IN ( {0} )	", sTipoSocorro)

                End If
                If bAnd Then sSQL.Append(" ) ")

                ' ORDER BY 3 refers to the third outer column, VALOR, so teams with the most
                ' decisions come first. Detail rows are sorted by date and time ascending, then by
                ' call code descending.
                If Tipo = 0 Then
                    sSQL.Append("         GROUP BY D.COD_EQUIPE, EQ.NOME	) AS X ")
                    sSQL.Append(" ORDER BY 3 DESC	")
                Else
                    sSQL.Append(" ) AS X ORDER BY DATA_HORA, COD_CHAMADO DESC	")
                End If

                com.CommandText = sSQL.ToString
                ' Parameters must be added together with the text, because the names @P0, @P1 and
                ' so on inside the IN lists exist only in Parametros.
                com.Parameters.AddRange(Parametros.ToArray())
                com.Connection = db
                ' Trans is late-bound Object. It is assigned only when one was given, so the
                ' command runs inside the caller's transaction on that transaction's connection.
                If Trans IsNot Nothing Then
                    com.Transaction = Trans
                End If


                Resultados = New DataTable()
                Dim da As New SqlDataAdapter(com)

                ' Fill opens and closes the connection if it is not already open, and loads every
                ' row of the result. No row limit is applied in the SQL.
                da.Fill(Resultados)
                da.Dispose()

            End Using
        Catch ex As Exception
            ' Failures while building or running the query are held here, not thrown, so the
            ' connection is released first. The original exception is kept as the inner exception.
            Excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' Only a connection borrowed by this method is released. A connection that came from the
        ' transaction belongs to the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(db)
        End If
        If Excp IsNot Nothing Then
            Throw Excp
        End If

        ' On success this is the filled table. An empty result gives a table with columns and no
        ' rows.
        Return Resultados
    End Function

    ''' <summary>
    ''' Adds one SqlParameter for Valor to the shared list and returns its name for use in the SQL
    ''' text. Calls must go through the same list so that the names stay unique within one command.
    ''' </summary>
    Private Shared Function NovoParametroRelatorio(ByVal Parametros As List(Of SqlParameter), ByVal Valor As Object) As String
        ' The name comes from the current list size: with two parameters already present the new
        ' one is "@P2". Names run from @P0 without gaps.
        Dim sNome As String = String.Format("@P{0}", Parametros.Count)
        ' A Nothing Tag becomes DBNull.Value, so the parameter still exists and its IN entry
        ' matches no row.
        Parametros.Add(New SqlParameter(sNome, If(Valor, DBNull.Value)))
        Return sNome
    End Function

    ''' <summary>
    ''' Checks whether the DECISOES table has an EM_VAGA_ZERO column of length 1. There is no As
    ''' clause, so callers receive the Boolean boxed as Object. Unlike the report, it connects to
    ''' the database named by UseDB.
    ''' </summary>
    Public Shared Function ExisteAtributoEmVagaZero(Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim bRetorno As Boolean = False
        Dim db As SqlConnection = Nothing
        Dim sSQL As Text.StringBuilder
        Dim Excp As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                db = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            db = Trans.Connection
        End If

        Try
            Using com As New System.Data.SqlClient.SqlCommand
                sSQL = New Text.StringBuilder

                ' COL_LENGTH returns the column's defined length in bytes, or NULL when the table
                ' or column does not exist, so the query always yields one row.
                sSQL.Append("SELECT COL_LENGTH('DECISOES','EM_VAGA_ZERO') AS EXISTE ")

                com.CommandText = sSQL.ToString
                com.Connection = db
                If Trans IsNot Nothing Then
                    com.Transaction = Trans
                End If
                dr = com.ExecuteReader
                If dr.Read Then
                    ' The DBNull test comes first and AndAlso short-circuits, so a missing column
                    ' gives False without parsing. Any length other than 1 also gives False.
                    If dr.Item("EXISTE") IsNot DBNull.Value AndAlso Integer.Parse(dr.Item("EXISTE").ToString) = 1 Then
                        bRetorno = True
                    End If
                End If
                dr.Close()
                ' Clearing dr after closing it leaves the Catch with Nothing if a later step
                ' fails, so an already closed reader is not handled twice.
                dr = Nothing

            End Using
        Catch ex As Exception
            ' If the failure happened while the reader was open, it is passed to FechaDataReader
            ' before the error is recorded. The connection release below still runs.
            DBControl.FechaDataReader(dr)
            Excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(db)
        End If
        If Excp IsNot Nothing Then
            Throw Excp
        End If

        ' False covers a missing column, a column of another length, and an empty reader. Errors
        ' are rethrown instead of being reported as False.
        Return bRetorno
    End Function


End Class
