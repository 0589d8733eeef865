' Builds and runs one report query over patients' latest emergency-type decisions, filtered by
' three checkbox trees: locations (region, city, neighbourhood), dates (year, month, day) and
' emergency types (parent, child). The single shared function first walks the location and type
' trees, turning checked nodes into comma-separated code lists. It then assembles the SQL text in
' a fixed order: joins and base WHERE, optional TsCod filter, location group, date group, type
' group, then GROUP BY and ORDER BY. With Tipo 0 it returns counts per type code; otherwise it
' returns one row per decision, with the JSON GPS column replaced by latitude and longitude
' columns. It runs on a caller's transaction when one is given, else on its own data-warehouse
' connection, which it releases before any load error is rethrown.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.DBControl
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports EVTADOR.BOInfoGPS
Imports TeldeRex

Partial Public Class DBDecisao

#Region "Ambulâncias / Tipo de Socorro"

    ''' <summary>
    ''' Trees are passed as Object and cast to TreeNode; a Nothing tree adds no filter. Only the
    ''' root's descendants are read, and each Tag must convert with CLng or CDate. A TsCod above
    ''' zero narrows results to one parent type and makes the type tree ignored. Tipo chooses counts
    ''' (0) or detail rows (greater than 0).
    ''' </summary>
    Public Shared Function CarregaDTReport203(ByVal oNodoData As Object, ByVal oNodoLocal As Object, ByVal oNodoTipoSocorro As Object, _
                                               Optional ByVal TsCod As Int32 = 0, Optional ByVal Tipo As Int32 = 0, _
                                               Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim orConn As SqlConnection = Nothing
        Dim orCmd As SqlCommand
        Dim strSQL As StringBuilder
        Dim oTree As TreeNode
        Dim blnWhere As Boolean = False
        Dim blnAnd As Boolean = False
        Dim ap As ApplicationException = Nothing
        Dim dtHorario As DataTable = New DataTable

        ' Comma-separated code lists where empty means no filter at that level; they are spliced
        ' into IN ( ) clauses later.
        Dim orCidades As String = String.Empty
        Dim orBairros As String = String.Empty
        Dim orRegiao As String = String.Empty
        Dim orTipoPai As String = String.Empty
        Dim orTipo As String = String.Empty

        ' Without a transaction the function opens and later releases its own connection; a
        ' connection failure is wrapped with a localized message and never reaches the query step.
        If Trans Is Nothing Then
            Try
                orConn = GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so only its Connection is read here, but it is later cast to
            ' SqlTransaction for the command.
            orConn = CType(Trans.Connection, SqlConnection)
        End If

        ' montagem do codigo de cada nodo para levar pra query
        Try
            ' A checked node stands for its whole subtree, so its children are not visited; lower
            ' levels are read only under an unchecked parent. Example: region tag 5 checked, plus
            ' cities 12 and 14 checked under another, unchecked region, gives orRegiao "5" and
            ' orCidades "12,14".
            If Not oNodoLocal Is Nothing Then
                oTree = CType(oNodoLocal, TreeNode)

                For intNivel1 As Integer = 0 To oTree.Nodes.Count - 1
                    If oTree.Nodes(intNivel1).Checked Then

                        If orRegiao = String.Empty Then
                            orRegiao = String.Format("{0}{1}", orRegiao, CLng(oTree.Nodes(intNivel1).Tag))
                        Else
                            orRegiao = String.Format("{0},{1}", orRegiao, CLng(oTree.Nodes(intNivel1).Tag))
                        End If
                    Else

                        For intNivel2 As Integer = 0 To oTree.Nodes(intNivel1).Nodes.Count - 1
                            If oTree.Nodes(intNivel1).Nodes(intNivel2).Checked Then

                                If orCidades = String.Empty Then
                                    orCidades = String.Format("{0}{1}", orCidades, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Tag))
                                Else
                                    orCidades = String.Format("{0},{1}", orCidades, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Tag))
                                End If
                            Else

                                For intNivel3 As Integer = 0 To oTree.Nodes(intNivel1).Nodes(intNivel2).Nodes.Count - 1
                                    If oTree.Nodes(intNivel1).Nodes(intNivel2).Nodes(intNivel3).Checked Then

                                        If orBairros = String.Empty Then
                                            orBairros = String.Format("{0}{1}", orBairros, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Nodes(intNivel3).Tag))
                                        Else
                                            orBairros = String.Format("{0},{1}", orBairros, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Nodes(intNivel3).Tag))
                                        End If
                                    End If
                                Next

                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure in the walk, such as a Tag that CLng cannot convert, surfaces as this
            ' plain message without the inner exception.
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try


        Try
            ' Same pattern with two levels: a checked parent type goes to orTipoPai, and checked
            ' child types under an unchecked parent go to orTipo.
            If Not oNodoTipoSocorro Is Nothing Then
                oTree = CType(oNodoTipoSocorro, TreeNode)

                For intNivel1 As Integer = 0 To oTree.Nodes.Count - 1
                    If oTree.Nodes(intNivel1).Checked Then

                        If orTipoPai = String.Empty Then
                            orTipoPai = String.Format("{0}{1}", orTipoPai, CLng(oTree.Nodes(intNivel1).Tag))
                        Else
                            orTipoPai = String.Format("{0},{1}", orTipoPai, CLng(oTree.Nodes(intNivel1).Tag))
                        End If
                    Else

                        For intNivel2 As Integer = 0 To oTree.Nodes(intNivel1).Nodes.Count - 1
                            If oTree.Nodes(intNivel1).Nodes(intNivel2).Checked Then

                                If orTipo = String.Empty Then
                                    orTipo = String.Format("{0}{1}", orTipo, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Tag))
                                Else
                                    orTipo = String.Format("{0},{1}", orTipo, CLng(oTree.Nodes(intNivel1).Nodes(intNivel2).Tag))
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

            orCmd = New SqlCommand

            Try
                strSQL = New StringBuilder


                strSQL.Append(" SELECT   ")

                ' Detail mode puts the date, call, decision and raw GPS text first; the presence
                ' of the GPS column is what triggers the conversion after the fill.
                If (Tipo > 0) Then

                    strSQL.Append(" D.DATAHORA, CH.COD_CHAMADO,	D.COD_DECISAO, L.INFO_GPS, ")
                End If

                ' Codes are reported per child type when a single parent is requested or only
                ' child types were ticked; otherwise they roll up to the parent, with a null
                ' parent shown as code 0 and 'Não Registrado'.
                If TsCod > 0 Or (orTipoPai = String.Empty And orTipo <> String.Empty) Then

                    strSQL.Append(" TS.COD_TS AS CODIGO,  ")
                    strSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_TS), 'Não Registrado') AS DESCRICAO, ")

                Else

                    strSQL.Append(" ISNULL(TS.COD_PAI, 0) AS CODIGO, ")
                    strSQL.Append(" ISNULL( (SELECT TS1.DESCRICAO FROM TIPOS_SOCORRO TS1 WHERE TS1.COD_TS = TS.COD_PAI), 'Não Registrado') AS DESCRICAO, ")

                End If

                ' In count mode the third column is VALOR, which the ORDER BY 3 further down
                ' relies on.
                If Tipo = 0 Then
                    strSQL.Append(" COUNT(*) AS VALOR	")
                Else
                    strSQL.Append(" P.NOME AS PACIENTE, D.GRAVIDADE, D.DECISAO, D.COD_INCIDENTE, D.COD_INCIDENTE_LOCAL, D.COD_EQUIPE, R.NOME AS REGIAO, C.NOME AS CIDADE, B.NOME AS BAIRRO ")
                End If

                strSQL.Append(" FROM PACIENTES P   	")
                ' The correlated subquery keeps only each patient's highest-numbered decision that
                ' has a type, so a patient counts once however many decisions they have.
                strSQL.Append(" INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO) " & _
                                " FROM DECISOES D WHERE D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_TS IS NOT NULL) " & _
                                " 	")
                strSQL.Append(" INNER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = D.COD_TS  	")
                strSQL.Append(" INNER JOIN LOCAIS L ON L.COD_LOCAL = D.COD_LOCAL  	")
                strSQL.Append(" INNER JOIN BAIRROS B ON B.COD_BAIRRO = L.COD_BAIRRO  	")
                strSQL.Append(" INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE  	")
                strSQL.Append(" INNER JOIN REGIOES_LOCAIS RL ON RL.COD_BAIRRO = B.COD_BAIRRO  	")
                strSQL.Append(" INNER JOIN REGIOES R ON R.COD_REGIAO = RL.COD_REGIAO  	")
                strSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO  	")

                ' WHERE is written unconditionally here, so every later filter enters through the
                ' AND/OR branches; blnAnd tracks whether a parenthesised OR group has been opened.
                strSQL.Append(" WHERE (CH.MOTIVO = 0 OR CH.MOTIVO = 1) ")
                blnWhere = True

                ' Restricting to locations with GPS text also means CStr on INFO_GPS after the
                ' fill does not meet a database null.
                strSQL.Append("  AND L.INFO_GPS IS NOT NULL ")
                blnAnd = False

                ' The TsCod filter is a plain AND before the location group and matches the parent
                ' code, so TsCod names a parent type.
                If TsCod > 0 Then
                    strSQL.Append(" AND TS.COD_PAI = @COD_TS ")
                    orCmd.Parameters.AddWithValue("@COD_TS ", TsCod)
                End If

                ' Location lists are ORed inside one AND ( ... ) group, so a row passes if it
                ' matches any checked region, city or neighbourhood. With the example above the
                ' text becomes AND ( R.COD_REGIAO IN ( 5 ) OR C.COD_CIDADE IN ( 12,14 ) ).
                If orRegiao <> String.Empty Then
                    If Not blnWhere Then
                        strSQL.Append(" WHERE ")
                        blnWhere = True
                    Else
                        If Not blnAnd Then
                            strSQL.Append(" AND ( ")
                            blnAnd = True
                        Else
                            strSQL.Append(" OR ")
                        End If
                    End If

                    strSQL.AppendFormat(" R.COD_REGIAO IN ( {0} )	", orRegiao)
                End If


                If orCidades <> String.Empty Then
                    If Not blnWhere Then
                        strSQL.Append(" WHERE ")
                        blnWhere = True
                    Else
                        If Not blnAnd Then
                            strSQL.Append(" AND ( ")
                            blnAnd = True
                        Else
                            strSQL.Append(" OR ")
                        End If
                    End If

                    strSQL.AppendFormat(" C.COD_CIDADE IN ( {0} )	", orCidades)
                End If

                If orBairros <> String.Empty Then
                    If Not blnWhere Then
                        strSQL.Append(" WHERE ")
                        blnWhere = True
                    Else
                        If Not blnAnd Then
                            strSQL.Append(" AND ( ")
                            blnAnd = True
                        Else
                            strSQL.Append(" OR ")
                        End If
                    End If

                    strSQL.AppendFormat(" B.COD_BAIRRO IN ( {0} )	", orBairros)
                End If


                ' Closes the group only when one was opened; blnAnd is still false if no location
                ' was checked.
                If blnAnd Then
                    strSQL.Append(" ) ")
                End If

                'Cria query montando com o que foi selecionado
                Try
                    If Not oNodoData Is Nothing Then
                        oTree = CType(oNodoData, TreeNode)
                        If oTree.Nodes.Count > 0 Then

                            ' Reset so the dates form their own AND ( ... ) group of ORed ranges,
                            ' separate from the location group.
                            blnAnd = False ' para data entre o de min e max  para data 

                            For Ano As Integer = 0 To oTree.Nodes.Count - 1
                                If oTree.Nodes(Ano).Checked Then
                                    If Not blnWhere Then
                                        strSQL.Append(" WHERE ")
                                        blnWhere = True
                                    Else
                                        If Not blnAnd Then
                                            strSQL.Append(" AND ( ")
                                            blnAnd = True
                                        Else
                                            strSQL.Append(" OR ")
                                        End If
                                    End If

                                    ' A checked year covers from January 1 of its Tag's year up
                                    ' to, but excluding, January 1 of the following year; its
                                    ' months and days are skipped.
                                    strSQL.AppendFormat(" ( D.DATAHORA >= '{0}-01-01' AND D.DATAHORA < '{1}-01-01' )", CDate(oTree.Nodes(Ano).Tag).Year, CDate(oTree.Nodes(Ano).Tag).AddYears(1).Year)
                                Else
                                    For nivel1 As Integer = 0 To oTree.Nodes(Ano).Nodes.Count - 1
                                        If oTree.Nodes(Ano).Nodes(nivel1).Checked Then
                                            If Not blnWhere Then
                                                strSQL.Append(" WHERE ")
                                                blnWhere = True
                                            Else
                                                If Not blnAnd Then
                                                    strSQL.Append(" AND ( ")
                                                    blnAnd = True
                                                Else
                                                    strSQL.Append(" OR ")
                                                End If
                                            End If

                                            ' A month range runs up to the first day of the next
                                            ' month, and AddMonths carries December into January
                                            ' of the next year.
                                            strSQL.AppendFormat(" ( D.DATAHORA >= '{0}-{1}-01' AND D.DATAHORA < '{2}-{3}-01' )",
                                                                CDate(oTree.Nodes(Ano).Nodes(nivel1).Tag).Year, CDate(oTree.Nodes(Ano).Nodes(nivel1).Tag).Month,
                                                                CDate(oTree.Nodes(Ano).Nodes(nivel1).Tag).AddMonths(1).Year, CDate(oTree.Nodes(Ano).Nodes(nivel1).Tag).AddMonths(1).Month)
                                        Else
                                            For nivel2 As Integer = 0 To oTree.Nodes(Ano).Nodes(nivel1).Nodes.Count - 1
                                                If oTree.Nodes(Ano).Nodes(nivel1).Nodes(nivel2).Checked Then
                                                    If Not blnWhere Then
                                                        strSQL.Append(" WHERE ")
                                                        blnWhere = True
                                                    Else
                                                        If Not blnAnd Then
                                                            strSQL.Append(" AND ( ")
                                                            blnAnd = True
                                                        Else
                                                            strSQL.Append(" OR ")
                                                        End If
                                                    End If

                                                    ' A single checked day compares only the date part
                                                    ' of DATAHORA, so any time within that day matches.
                                                    strSQL.AppendFormat(" CONVERT(DATE, D.DATAHORA) = '{0}-{1}-{2}'", CDate(oTree.Nodes(Ano).Nodes(nivel1).Nodes(nivel2).Tag).Year, CDate(oTree.Nodes(Ano).Nodes(nivel1).Nodes(nivel2).Tag).Month, CDate(oTree.Nodes(Ano).Nodes(nivel1).Nodes(nivel2).Tag).Day)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            If blnAnd Then
                                strSQL.Append(" ) ")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A Tag that CDate cannot convert ends up as this message; it is raised inside
                    ' the outer Try and so is wrapped again there.
                    Throw New Exception(String.Format("{0}, Problemas com a seleção das Datas.", ML.Valor("TabDECISOESSingular")))
                End Try

                blnAnd = False
                ' Type filters apply only when no TsCod was given, and form a third ORed group: a
                ' row passes if its parent is among the checked parents or its own code is among
                ' the checked children.
                If TsCod = 0 AndAlso orTipoPai <> String.Empty Then
                    If Not blnWhere Then
                        strSQL.Append(" WHERE ")
                        blnWhere = True
                    Else
                        If Not blnAnd Then
                            strSQL.Append(" AND ( ")
                            blnAnd = True
                        Else
                            strSQL.Append(" OR ")
                        End If
                    End If

                    strSQL.AppendFormat(" TS.COD_PAI IN ( {0} )	", orTipoPai)
                End If
                If TsCod = 0 AndAlso orTipo <> String.Empty Then
                    If Not blnWhere Then
                        strSQL.Append(" WHERE ")
                        blnWhere = True
                    Else
                        If Not blnAnd Then
                            strSQL.Append(" AND ( ")
                            blnAnd = True
                        Else
                            strSQL.Append(" OR ")
                        End If
                    End If

                    strSQL.AppendFormat(" TS.COD_TS IN ( {0} )	", orTipo)
                End If

                If blnAnd Then
                    strSQL.Append(" ) ")
                End If

                ' The grouping condition mirrors the one that chose CODIGO and DESCRICAO, since
                ' And binds tighter than Or in Visual Basic; the two must stay in step or the
                ' SELECT would name ungrouped columns.
                If Tipo = 0 Then
                    If TsCod > 0 Or orTipoPai = String.Empty And orTipo <> String.Empty Then
                        strSQL.Append(" GROUP BY TS.COD_TS, TS.DESCRICAO	")
                    Else
                        strSQL.Append(" GROUP BY TS.COD_PAI	")
                    End If

                    ' Counts come out largest first; detail rows come out newest decision first.
                    strSQL.Append(" ORDER BY 3 DESC	")
                Else
                    strSQL.Append(" ORDER BY D.COD_DECISAO DESC	")
                End If

                orCmd.CommandText = strSQL.ToString


                ' When a transaction is supplied the command must be enlisted in it, because
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command carries that transaction.
                orCmd.Connection = orConn
                If Trans IsNot Nothing Then
                    orCmd.Transaction = CType(Trans, SqlTransaction)
                End If


                dtHorario = New DataTable()
                ' SqlDataAdapter.Fill opens the connection if it is closed and returns it to that
                ' state afterwards.
                Dim adapter = New SqlDataAdapter(orCmd)
                adapter.Fill(dtHorario)
                adapter.Dispose()

                ' Pega somente os chamados que contém posições por GPS
                If dtHorario.Columns.Contains("INFO_GPS") Then
                    ' Only detail mode has INFO_GPS. The two new columns are string-typed by
                    ' default; each row's JSON text is deserialized and its marker coordinates
                    ' copied, rows with empty text keep nulls, and the raw column is dropped so
                    ' callers see only latitude and longitude.
                    dtHorario.Columns.Add("GPS_LAT")
                    dtHorario.Columns.Add("GPS_LONG")

                    For Each dataRow As DataRow In dtHorario.Rows
                        Dim iGps As String = CStr(dataRow("INFO_GPS"))
                        If Not String.IsNullOrEmpty(iGps) Then

                            Dim itemGps As BOInfoGPS = BOInfoGPS.Deserialize(iGps)

                            dataRow("GPS_LAT") = itemGps.Marcador.GpsLat
                            dataRow("GPS_LONG") = itemGps.Marcador.GpsLong
                        End If
                    Next
                    dtHorario.Columns.Remove("INFO_GPS")
                End If

            Finally
                If Not orCmd Is Nothing Then
                    orCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' Load errors are held rather than thrown so the connection is released first; the
            ' original exception is kept as the inner one.
            ap = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        ' A caller's connection is left open because it belongs to the caller's transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(orConn)
        End If

        If Not ap Is Nothing Then
            Throw ap
        End If

        ' In count mode each row is one type code with its description and count; in detail mode
        ' each row is one decision.
        Return dtHorario
    End Function



#End Region

End Class
