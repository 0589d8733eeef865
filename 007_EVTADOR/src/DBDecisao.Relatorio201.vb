' Builds and runs the query behind report 201: a count of patients per assistance type, or a
' detail list of them, taken from each patient's latest decision that has a type set. The single
' shared function reads the checked nodes of three WinForms trees (location, assistance type and
' date). Location and type choices become numbered SQL parameters, and date choices become literal
' date ranges. The SELECT, joins, filters, grouping and order are then appended in that sequence.
' With a caller's transaction it runs on that transaction's connection; otherwise it opens its own
' connection and releases it at the end.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Partial Public Class DBDecisao


    ''' <summary>
    ''' The three node arguments are tree roots whose checked descendants become filters, and
    ''' Nothing skips that filter. TsCod &gt; 0 limits rows to one parent type and switches to
    ''' per-type grouping. Tipo 0 returns counts per type, while any other value returns one detail
    ''' row per decision.
    ''' </summary>
    Public Shared Function CarregaDTReport201(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, Optional ByVal TsCod As Integer = 0, Optional ByVal Tipo As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oSQLComm As SqlCommand
        Dim oAdapter As SqlDataAdapter
        Dim oApplyEx As ApplicationException = Nothing
        Dim Listado As DataTable = New DataTable
        ' bFirst records that a WHERE has already been written. bFirstAnd records that an "AND ("
        ' group is open, so the next condition in that group is joined with OR.
        Dim bFirst As Boolean = False
        Dim bFirstAnd As Boolean = False
        Dim nodo As Windows.Forms.TreeNode
        ' Each list holds comma-separated parameter names, for example "@P0,@P3", and is later
        ' placed inside an IN ( ) clause.
        Dim sRegList As String = String.Empty
        Dim sCidadeList As String = String.Empty
        Dim sBairroList As String = String.Empty
        Dim sTuPaiList As String = String.Empty
        Dim sTuList As String = String.Empty
        ' Parameters from both trees go into this one list, and its current count names the next
        ' parameter, so the names stay unique across the location and type trees.
        Dim oParams As New List(Of SqlParameter)
        Dim sParam As String

        If Trans Is Nothing Then
            Try
                ' Without a transaction this function owns the connection and returns it through
                ' ReleaseDBConnection near the end.
                oConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ApEx As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ApEx)
            End Try
        Else
            ' Trans is typed Object, so Connection is read by late binding; the value is expected
            ' to be a SqlTransaction, as the cast further down assumes.
            oConn = Trans.Connection
        End If

        Try
            '============================================================================================================================================
            '= Filtra Local
            '============================================================================================================================================
            If Not oNodoLocal Is Nothing Then
                nodo = CType(oNodoLocal, Windows.Forms.TreeNode)
                ' The tree has three levels: region, then city, then neighbourhood. A checked node
                ' stands for its whole branch, so the code descends only into unchecked nodes.
                For i = 0 To nodo.Nodes.Count - 1
                    If nodo.Nodes(i).Checked Then
                        ' Example: if two regions are already listed, the next checked node
                        ' becomes @P2 with its Tag as the value.
                        sParam = "@P" & oParams.Count
                        oParams.Add(New SqlParameter(sParam, nodo.Nodes(i).Tag))
                        ' The first entry is written without a leading comma and later entries
                        ' with one.
                        If sRegList = String.Empty Then
                            sRegList = String.Format("{0}{1}", sRegList, sParam)
                        Else
                            sRegList = String.Format("{0},{1}", sRegList, sParam)
                        End If
                    Else
                        For a = 0 To nodo.Nodes(i).Nodes.Count - 1
                            If nodo.Nodes(i).Nodes(a).Checked Then
                                sParam = "@P" & oParams.Count
                                oParams.Add(New SqlParameter(sParam, nodo.Nodes(i).Nodes(a).Tag))
                                If sCidadeList = String.Empty Then
                                    sCidadeList = String.Format("{0}{1}", sCidadeList, sParam)
                                Else
                                    sCidadeList = String.Format("{0},{1}", sCidadeList, sParam)
                                End If
                            Else
                                For b = 0 To nodo.Nodes(i).Nodes(a).Nodes.Count - 1
                                    If nodo.Nodes(i).Nodes(a).Nodes(b).Checked Then
                                        sParam = "@P" & oParams.Count
                                        oParams.Add(New SqlParameter(sParam, nodo.Nodes(i).Nodes(a).Nodes(b).Tag))
                                        If sBairroList = String.Empty Then
                                            sBairroList = String.Format("{0}{1}", sBairroList, sParam)
                                        Else
                                            sBairroList = String.Format("{0},{1}", sBairroList, sParam)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while reading the location tree, such as an invalid cast of the root,
            ' leaves this function here with a plain Exception.
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        '============================================================================================================================================
        '= Filtra Tipo de Socorro
        '============================================================================================================================================
        Try
            If Not oNodoTipoSocorro Is Nothing Then
                nodo = CType(oNodoTipoSocorro, Windows.Forms.TreeNode)
                ' The type tree has two levels: a checked parent type goes to the parent list, and
                ' otherwise its checked child types go to the child list.
                For i = 0 To nodo.Nodes.Count - 1
                    If nodo.Nodes(i).Checked Then
                        sParam = "@P" & oParams.Count
                        oParams.Add(New SqlParameter(sParam, nodo.Nodes(i).Tag))
                        If sTuPaiList = String.Empty Then
                            sTuPaiList = String.Format("{0}{1}", sTuPaiList, sParam)
                        Else
                            sTuPaiList = String.Format("{0},{1}", sTuPaiList, sParam)
                        End If
                    Else
                        For j = 0 To nodo.Nodes(i).Nodes.Count - 1
                            If nodo.Nodes(i).Nodes(j).Checked Then
                                sParam = "@P" & oParams.Count
                                oParams.Add(New SqlParameter(sParam, nodo.Nodes(i).Nodes(j).Tag))
                                If sTuList = String.Empty Then
                                    sTuList = String.Format("{0}{1}", sTuList, sParam)
                                Else
                                    sTuList = String.Format("{0},{1}", sTuList, sParam)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        Try
            oSQLComm = New SqlCommand
            ' The parameters are attached before the text exists; the text refers to them by the
            ' same @P names.
            oSQLComm.Parameters.AddRange(oParams.ToArray())

            Try
                sSQL = New StringBuilder

                sSQL.Append(" SELECT   ")
                ' With Tipo > 0 the identifying columns come first, which shifts the column
                ' positions used by the ordinal ORDER BY.
                If Tipo > 0 Then
                    sSQL.Append(" D.DATAHORA, CH.COD_CHAMADO,	D.COD_DECISAO, ")
                End If

                ' Rows are keyed by the exact type when TsCod is given or when only child types
                ' were checked. Otherwise they are keyed by parent type. Example: checking one
                ' parent gives one row per parent, while checking two children of an unchecked
                ' parent gives one row per child.
                If TsCod > 0 Or (sTuPaiList = String.Empty And sTuList <> String.Empty) Then
                    sSQL.Append(" TS.COD_TS AS CODIGO,  ")
                    sSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS DESCRICAO, ")
                Else
                    ' A type with no parent falls under code 0, and the description subquery then
                    ' finds no row, so 'Não Registrado' is shown.
                    sSQL.Append(" ISNULL(TS.COD_PAI, 0) AS CODIGO, ")
                    sSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS DESCRICAO, ")
                End If

                If Tipo = 0 Then
                    sSQL.Append(" COUNT(*) AS VALOR	")
                Else
                    sSQL.Append(" P.NOME AS PACIENTE, P.IDADE, P.MESES, D.GRAVIDADE, D.DECISAO, D.COD_INCIDENTE, D.COD_INCIDENTE_LOCAL, D.COD_EQUIPE, R.NOME AS REGIAO, C.NOME AS CIDADE, B.NOME AS BAIRRO ")
                End If

                sSQL.Append(" FROM PACIENTES P   	")
                ' Only the highest COD_DECISAO per patient among decisions that have a COD_TS is
                ' joined, so each patient counts once per the remaining joins.
                sSQL.Append(" INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO)  FROM DECISOES D WHERE D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_TS IS NOT NULL)  	")
                sSQL.Append(" INNER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = D.COD_TS  	")
                sSQL.Append(" INNER JOIN LOCAIS L ON L.COD_LOCAL = D.COD_LOCAL  	")
                sSQL.Append(" INNER JOIN BAIRROS B ON B.COD_BAIRRO = L.COD_BAIRRO  	")
                sSQL.Append(" INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE  	")
                ' A neighbourhood linked to more than one region produces one row per region
                ' through this join, and each of those rows is counted.
                sSQL.Append(" INNER JOIN REGIOES_LOCAIS RL ON RL.COD_BAIRRO = B.COD_BAIRRO  	")
                sSQL.Append(" INNER JOIN REGIOES R ON R.COD_REGIAO = RL.COD_REGIAO  	")
                sSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO  	")
                sSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                ' The WHERE is already in place, so every later filter starts with AND or OR
                ' rather than WHERE.
                bFirst = True

                'Filtro do Tipo de Socorro (Padrão - DashBoard)
                If TsCod > 0 Then
                    ' This matches on the parent code, so all child types under TsCod are
                    ' included.
                    sSQL.Append(" AND TS.COD_PAI = @COD_TS ")
                    oSQLComm.Parameters.AddWithValue("@COD_TS ", TsCod)
                End If

                ' The first location list opens with "AND (". Any later city or neighbourhood
                ' list is joined with OR inside that parenthesis.
                If sRegList <> String.Empty Then
                    If bFirst = False Then
                        sSQL.Append(" WHERE ")
                        bFirst = True
                    ElseIf bFirstAnd = False Then
                        sSQL.Append(" AND ( ")
                        bFirstAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If
                    sSQL.AppendFormat(" R.COD_REGIAO IN ( {0} )	", sRegList)
                End If

                If sCidadeList <> String.Empty Then
                    If bFirst = False Then
                        sSQL.Append(" WHERE ")
                        bFirst = True
                    ElseIf bFirstAnd = False Then
                        sSQL.Append(" AND ( ")
                        bFirstAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If
                    sSQL.AppendFormat(" C.COD_CIDADE IN ( {0} )	", sCidadeList)
                End If

                If sBairroList <> String.Empty Then
                    If bFirst = False Then
                        sSQL.Append(" WHERE ")
                        bFirst = True
                    ElseIf bFirstAnd = False Then
                        sSQL.Append(" AND ( ")
                        bFirstAnd = True
                    Else
                        sSQL.Append(" OR ")
                    End If
                    sSQL.AppendFormat(" B.COD_BAIRRO IN ( {0} )	", sBairroList)
                End If

                ' This closes the location group, for example giving AND ( R.COD_REGIAO IN ( @P0 )
                ' OR C.COD_CIDADE IN ( @P1 ) ).
                If bFirstAnd = True Then
                    sSQL.Append(" ) ")
                End If

                '============================================================================================================================================
                '= Filtra Data
                '============================================================================================================================================
                Try
                    If Not oNodoData Is Nothing Then
                        nodo = CType(oNodoData, Windows.Forms.TreeNode)
                        If nodo.Nodes.Count > 0 Then
                            ' The flag is reset so the dates form their own OR group, which is
                            ' ANDed with the location group.
                            bFirstAnd = False
                            For a = 0 To nodo.Nodes.Count - 1
                                If nodo.Nodes(a).Checked Then
                                    If bFirst = False Then
                                        sSQL.Append(" WHERE ")
                                        bFirst = True
                                    ElseIf bFirstAnd = False Then
                                        sSQL.Append(" AND ( ")
                                        bFirstAnd = True
                                    Else
                                        sSQL.Append(" OR ")
                                    End If
                                    ' Only the year of the Tag is used, so a year node covers
                                    ' January 1 of that year up to January 1 of the next year.
                                    sSQL.AppendFormat(" ( D.DATAHORA >= '{0}-01-01' AND D.DATAHORA < '{1}-01-01' )", _
                                        CDate(nodo.Nodes(a).Tag).Year, _
                                        CDate(nodo.Nodes(a).Tag).AddYears(1).Year)
                                Else
                                    For b = 0 To nodo.Nodes(a).Nodes.Count - 1
                                        If nodo.Nodes(a).Nodes(b).Checked Then
                                            If bFirst = False Then
                                                sSQL.Append(" WHERE ")
                                                bFirst = True
                                            ElseIf bFirstAnd = False Then
                                                sSQL.Append(" AND ( ")
                                                bFirstAnd = True
                                            Else
                                                sSQL.Append(" OR ")
                                            End If
                                            ' Month numbers are not zero-padded, so a December
                                            ' node gives a range from '{Y}-12-01' to '{Y+1}-1-01',
                                            ' and AddMonths handles the year rollover.
                                            sSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-01' AND D.DATAHORA < '{2}-{3}-01' )", _
                                                CDate(nodo.Nodes(a).Nodes(b).Tag).Year, CDate(nodo.Nodes(a).Nodes(b).Tag).Month, _
                                                CDate(nodo.Nodes(a).Nodes(b).Tag).AddMonths(1).Year, CDate(nodo.Nodes(a).Nodes(b).Tag).AddMonths(1).Month)
                                        Else
                                            For c = 0 To nodo.Nodes(a).Nodes(b).Nodes.Count - 1
                                                If nodo.Nodes(a).Nodes(b).Nodes(c).Checked Then
                                                    If bFirst = False Then
                                                        sSQL.Append(" WHERE ")
                                                        bFirst = True
                                                    ElseIf bFirstAnd = False Then
                                                        sSQL.Append(" AND ( ")
                                                        bFirstAnd = True
                                                    Else
                                                        sSQL.Append(" OR ")
                                                    End If
                                                    ' AddDays gives the next calendar day, crossing
                                                    ' month and year ends, so the range covers exactly
                                                    ' one day.
                                                    sSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-{2}' AND D.DATAHORA < '{3}-{4}-{5}' )", _
                                                                      CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).Year, CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).Month, CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).Day, _
                                                                      CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).AddDays(1).Year, CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).AddDays(1).Month, CDate(nodo.Nodes(a).Nodes(b).Nodes(c).Tag).AddDays(1).Day)

                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            If bFirstAnd = True Then  'Contem pelo menos 1 select
                                sSQL.Append(" ) ")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' This exception is caught by the enclosing handler and wrapped in the
                    ' ApplicationException that is thrown at the end.
                    Throw New Exception(String.Format("{0}, Problemas com a seleção das Datas.", ML.Valor("TabDECISOESSingular")))
                End Try

                ' With TsCod set, the query is already limited to one parent type, so any
                ' selections in the type tree are ignored.
                If TsCod = 0 Then

                    ' The flag is cleared so the first type list opens with "AND (" and the
                    ' other joins with OR inside it.
                    bFirstAnd = False
                    If sTuPaiList <> String.Empty Then
                        If bFirst = False Then
                            sSQL.Append(" WHERE ")
                            bFirst = True
                        ElseIf bFirstAnd = False Then
                            sSQL.Append(" AND ( ")
                            bFirstAnd = True
                        Else
                            sSQL.Append(" OR ")
                        End If
                        sSQL.AppendFormat(" TS.COD_PAI IN ( {0} )	", sTuPaiList)
                    End If

                    If sTuList <> String.Empty Then
                        If bFirst = False Then
                            sSQL.Append(" WHERE ")
                            bFirst = True
                        ElseIf bFirstAnd = False Then
                            sSQL.Append(" AND ( ")
                            bFirstAnd = True
                        Else
                            sSQL.Append(" OR ")
                        End If
                        sSQL.AppendFormat(" TS.COD_TS IN ( {0} )	", sTuList)
                    End If

                    ' This closes the type group, giving for example AND ( TS.COD_PAI IN ( @P4 )
                    ' OR TS.COD_TS IN ( @P5 ) ).
                    If bFirstAnd = True Then
                        sSQL.Append(" ) ")
                    End If

                End If

                If Tipo = 0 Then
                    ' The same condition as in the SELECT is used here, so the grouped columns
                    ' match the CODIGO and DESCRICAO that were chosen there.
                    If TsCod > 0 Or (sTuPaiList = String.Empty And sTuList <> String.Empty) Then
                        sSQL.Append(" GROUP BY TS.COD_TS, TS.DESCRICAO	")
                    Else
                        sSQL.Append(" GROUP BY TS.COD_PAI	")
                    End If
                    ' With Tipo = 0 the columns are CODIGO, DESCRICAO and VALOR, so ordinal 3
                    ' sorts by the count, largest first.
                    sSQL.Append(" ORDER BY 3 DESC	")
                Else
                    ' Detail rows are not grouped and are listed from the newest decision to the
                    ' oldest.
                    sSQL.Append(" ORDER BY D.COD_DECISAO DESC	")
                End If

                oSQLComm.CommandText = sSQL.ToString
                oSQLComm.Connection = oConn

                ' When the caller passes a transaction, the command must be enlisted in it to run
                ' on that transaction's connection.
                If Not Trans Is Nothing Then
                    oSQLComm.Transaction = CType(Trans, SqlTransaction)
                End If

                Listado = New DataTable
                oAdapter = New SqlDataAdapter(oSQLComm)
                ' Fill opens and closes the connection itself if it is closed and creates columns
                ' from the result set.
                oAdapter.Fill(Listado)
                oAdapter.Dispose()

            Finally
                If Not oSQLComm Is Nothing Then
                    ' The command is disposed whether the query succeeds or fails.
                    oSQLComm.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' The exception is held rather than thrown here so that an owned connection is
            ' released first.
            oApplyEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' A connection that belongs to the caller's transaction is left open for the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oApplyEx Is Nothing Then
            Throw oApplyEx
        End If

        ' The table is returned only when no exception was held; on failure the caller gets the
        ' exception instead of a partial table.
        CarregaDTReport201 = Listado

    End Function

End Class
