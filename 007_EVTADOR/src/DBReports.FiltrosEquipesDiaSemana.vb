' Builds SQL filter fragments for report queries from the checked child nodes of tree nodes, and
' loads a DataTable of record codes through those filters. Both filter functions follow the same
' pattern. They gather the Tag of each checked child into a comma list, then append a
' parenthesised IN clause to the shared StringBuilder, opening with WHERE the first time and AND
' afterwards. When MontaSQL is False, they only report whether anything is checked.
' CarregaDTVerificaMigracao chooses a base SELECT, hands it to MontaFiltrosSAPHReports, and runs
' it either on its own connection or inside the caller's transaction.
Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.Enumeracoes
Imports TeldeRex

Partial Public Class DBReports

    ''' <summary>
    ''' Returns True when at least one team child is checked. For example, checked children tagged 3
    ''' and 7 give "3,7" and append " WHERE (   E.COD_EQUIPE IN ( 3,7 ) )".
    ''' </summary>
    Protected Shared Function FiltroPorEquipes(ByVal oNodoEquipe As Object, ByRef sb As System.Text.StringBuilder, _
                                ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, ByVal MontaSQL As Boolean) As Boolean

        Dim bCheck As Boolean = False
        Dim oEquipe As TreeNode
        Dim sEquipes As String = String.Empty
        Dim bParentesisAberto As Boolean = False

        Try
            If oNodoEquipe IsNot Nothing Then

                oEquipe = (CType(oNodoEquipe, TreeNode))

                Dim iCont As Integer

                For iCont = 0 To oEquipe.Nodes.Count - 1
                    If oEquipe.Nodes(iCont).Checked Then
                        bCheck = True
                        If MontaSQL Then
                            If sEquipes = String.Empty Then
                                sEquipes = String.Format("{0}{1}", sEquipes, oEquipe.Nodes(iCont).Tag)
                            Else
                                sEquipes = String.Format("{0},{1}", sEquipes, oEquipe.Nodes(iCont).Tag)
                            End If
                        Else
                            ' Without SQL building only presence matters, so the loop stops at the
                            ' first checked child.
                            Return bCheck
                        End If
                    End If
                Next

            End If

        Catch Ap As System.Exception
            ' Any failure, including a node that cannot be cast to TreeNode, surfaces as a new
            ' Exception with a localized message.
            Throw New System.Exception(String.Format("{0}, Problemas com a seleção das Equipes.", ML.Valor("TabDECISOESSingular")))
        End Try

        ' The clause refers to alias E, so it is added only if the query already joins EQUIPES as
        ' E. Otherwise the checked teams still return True but add nothing.
        If MontaSQL AndAlso sEquipes <> String.Empty AndAlso sb.ToString().Contains("JOIN EQUIPES E") Then
            ' bWhere is ByRef, so filters appended later see that a WHERE already exists and
            ' continue with AND.
            If Not bWhere Then
                sb.Append(" WHERE ( ")
                bWhere = True
            ElseIf Not bParentesisAberto Then
                sb.Append(" AND ( ")
                bParentesisAberto = True
            Else
                sb.Append(" OR ( ")
            End If
            sb.AppendFormat("   E.COD_EQUIPE IN ( {0} ) )" & vbTab, sEquipes)
        End If
        Return bCheck

    End Function

    ''' <summary>
    ''' Returns True when any weekday child is checked. The Tags are matched against
    ''' DATEPART(weekday, ...), whose numbering follows the server's DATEFIRST setting.
    ''' </summary>
    Protected Shared Function FiltroPorDiaSemana(ByVal oNodoSemana As Object, ByRef sb As System.Text.StringBuilder, _
                                      ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, ByVal MontaSQL As Boolean, _
                                      ByVal sAliasTabela As String) As Boolean

        Dim bCheck As Boolean = False
        Dim oDiaSemana As TreeNode
        Dim sDiasDaSemana As String = String.Empty
        Dim bParentesisAberto As Boolean = False

        Try
            If oNodoSemana IsNot Nothing Then

                oDiaSemana = (CType(oNodoSemana, TreeNode))

                Dim iCont As Integer

                For iCont = 0 To oDiaSemana.Nodes.Count - 1
                    If oDiaSemana.Nodes(iCont).Checked Then
                        bCheck = True
                        If MontaSQL Then
                            If sDiasDaSemana = String.Empty Then
                                sDiasDaSemana = String.Format("{0}{1}", sDiasDaSemana, oDiaSemana.Nodes(iCont).Tag)
                            Else
                                sDiasDaSemana = String.Format("{0},{1}", sDiasDaSemana, oDiaSemana.Nodes(iCont).Tag)
                            End If
                        Else
                            Return bCheck
                        End If
                    End If
                Next

            End If

        Catch Ap As System.Exception
            Throw New System.Exception(String.Format("{0}, Problemas com a seleção dos dias da semana.", ML.Valor("TabDECISOESSingular")))
        End Try

        ' Unlike the team filter, there is no join check here, so the caller must pass an alias
        ' that exists in the query.
        If MontaSQL AndAlso sDiasDaSemana <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ( ")
                bWhere = True
            ElseIf Not bParentesisAberto Then
                sb.Append(" AND ( ")
                bParentesisAberto = True
            Else
                sb.Append(" OR ( ")
            End If
            ' With alias LI and tags 2 and 6, this appends " DATEPART(weekday, LI.HORA_INICIO) IN
            ' (2,6) ) ".
            sb.AppendFormat(" DATEPART(weekday, {1}.HORA_INICIO) IN ({0}) ) ", sDiasDaSemana, sAliasTabela)
        End If
        Return bCheck

    End Function

    Public Shared Function CarregaDTVerificaMigracao(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable

        Dim oConn As SqlConnection = Nothing

        Dim oSQL As StringBuilder
        Dim Ap As ApplicationException = Nothing, bWhere As Boolean = False
        Dim dtReports As New DataTable, sMensagem As String = String.Empty

        If Filtro.Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = Filtro.Trans.Connection
        End If

        Try

            Using oCmd = New SqlCommand

                oSQL = New StringBuilder

                ' Report types below 210 read LIGACOES under alias LI. Higher types read CHAMADOS
                ' joined to PACIENTES, so the appended filters must use the aliases of the chosen
                ' branch.
                If oRelatorio.Tipo < 210 Then
                    oSQL.Append(" SELECT LI.COD_LIGACAO ")
                    oSQL.Append(" FROM LIGACOES LI   " & vbTab)
                Else
                    oSQL.Append(" SELECT CH.COD_CHAMADO ")
                    oSQL.Append(" FROM PACIENTES P ")
                    oSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                End If

                ' Appends the WHERE and AND clauses to oSQL and may set bWhere.
                MontaFiltrosSAPHReports(Filtro, oRelatorio, oSQL, oCmd, bWhere)

                oCmd.CommandText = oSQL.ToString
                oCmd.Connection = oConn
                If Filtro.Trans IsNot Nothing Then oCmd.Transaction = Filtro.Trans

                dtReports = New DataTable

                Dim da As New SqlDataAdapter(oCmd)
                da.Fill(dtReports)
                da.Dispose()

            End Using

        Catch ex As Exception
            Ap = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try

        If Filtro.Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Ap IsNot Nothing Then Throw Ap

        Return dtReports

    End Function

    ''' <summary>
    ''' Produces year-month-dayThour:minute:second with two-digit parts. For example, month 3, day 5
    ''' and hour 9 become "03", "05" and "09". Milliseconds are dropped.
    ''' </summary>
    Public Shared Function DataFormatoSqlServer(ByVal data As DateTime) As String
        Return String.Format("{0}-{1:00}-{2:00}T{3:00}:{4:00}:{5:00}", data.Year, data.Month, data.Day, data.Hour, data.Minute, data.Second)
    End Function

End Class
