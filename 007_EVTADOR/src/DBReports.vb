Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TeldeRex

Partial Public Class DBReports

#Region "Variáveis"
    Friend BOReports As Object
#End Region

#Region "Construtor"

#End Region

#Region "Métodos Públicos"

    ''' <summary>
    ''' Obtém o Pai de um Nó da TreeNode
    ''' </summary>
    Public Shared Function DeterminarNodoPai(oNodoTipoSocorro As TreeNode) As String

        ' Walks up recursively and returns the Text of the top-level ancestor. A node that has no
        ' parent returns its own Text.
        If oNodoTipoSocorro.Parent Is Nothing Then
            Return oNodoTipoSocorro.Text
        Else
            Return DeterminarNodoPai(oNodoTipoSocorro.Parent)
        End If

    End Function

#End Region

#Region "Métodos Protegidos"

    ''' <summary>
    ''' Função responsável por preparar um filtro de Turnos para uma consulta de LOG LIGACOE/ CHAMADAS/ ATENDIMENTOS/ TPACIENTES
    ''' </summary>
    ''' <param name="ListaTurnos">Lista de Turnos</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória) </param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    ''' <param name="sAliasTabela">Apelido da tabela.Campo Chave da tabela: (LogLigacoes, LTel, TP, Chamadas, CH, Atendimentos, A1.</param>
    ''' <param name="comando">Tipo de añteração iWhere ou iSelect</param>
    Protected Shared Sub FiltroPorTurno(ListaTurnos As List(Of String), ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, sAliasTabela As String, Optional comando As eComando = eComando.cmdSelect)

        Dim h_inicio As Integer = 0
        Dim h_fim As Integer = 0
        Dim sNomeTurno As String = String.Empty

        Try

            If ListaTurnos IsNot Nothing AndAlso ListaTurnos.Count > 0 Then

                ' In select mode only WHEN branches are written, so the caller must supply CASE,
                ' ELSE and END around them.
                If comando = eComando.cmdWhere Then
                    sb.Append(" AND ( ")
                End If

                ' Each entry must be "start-end" in whole hours, such as "7-12". An entry with
                ' equal ends is one-sided: "0-0" means up to hour 0, and any other "h-h" means
                ' hour h or later.
                For i As Integer = 0 To ListaTurnos.Count - 1

                    If ListaTurnos(i) <> String.Empty Then

                        sNomeTurno = ListaTurnos(i)

                        Dim Turno() As String = Split(ListaTurnos(i), "-")

                        ' An entry without "-" or with non-numeric parts fails here. It is
                        ' reported only through the message below, and the original exception is
                        ' not attached.
                        h_inicio = CInt(Turno(0))
                        h_fim = CInt(Turno(1))

                        If i > 0 Then
                            If comando = eComando.cmdWhere Then
                                sb.Append(" OR  ")
                            End If
                        End If

                        If h_inicio = h_fim Then

                            If h_inicio = 0 Then

                                If comando = eComando.cmdWhere Then
                                    sb.AppendFormat(" ( DatePart(Hour, {1}.HORA_INICIO) * 60 + DatePart(minute, {1}.HORA_INICIO) <= {0} * 60 + 59 ) ", h_inicio, sAliasTabela)
                                Else
                                    sb.AppendFormat(" WHEN CAST(SUBSTRING (CONVERT (VARCHAR (5), {2}.HORA_INICIO, 108), 1, 2) AS INTEGER) <= {0} THEN '<={1}' ", h_inicio, h_inicio, sAliasTabela)
                                End If

                            ElseIf h_inicio > 0 Then

                                If comando = eComando.cmdWhere Then
                                    sb.AppendFormat(" ( DatePart(Hour, {1}.HORA_INICIO) * 60 + DatePart(minute, {1}.HORA_INICIO) >= {0} * 60 ) ", h_inicio, sAliasTabela)
                                Else
                                    sb.AppendFormat(" WHEN CAST(SUBSTRING (CONVERT (VARCHAR (5), {2}.HORA_INICIO, 108), 1, 2) AS INTEGER) >= {0} THEN '>={1}' ", h_inicio, h_inicio, sAliasTabela)
                                End If

                            End If

                        Else

                            If comando = eComando.cmdWhere Then
                                ' This compares minutes since midnight with whole hours. "7-12"
                                ' gives BETWEEN 420 AND 779, so every time from 07:00 through 12:59 matches.
                                sb.AppendFormat("  DatePart(Hour, {2}.HORA_INICIO) * 60 + DatePart(minute, {2}.HORA_INICIO) between (Select {0} * 60) and (Select {1} * 60 + 59 ) ", h_inicio, h_fim, sAliasTabela)
                            Else
                                ' Only the hour digits are compared here, so "7-12" labels every
                                ' time from 07:00 through 12:59 as '7-12'.
                                sb.AppendFormat(" WHEN CAST(SUBSTRING (CONVERT (VARCHAR (5), {3}.HORA_INICIO, 108), 1, 2) AS INTEGER) >= {0} AND CAST(SUBSTRING (CONVERT (VARCHAR (5), {3}.HORA_INICIO, 108), 1, 2) AS INTEGER) <= {1} THEN '{2}' ", h_inicio, h_fim, sNomeTurno, sAliasTabela)
                            End If

                        End If

                    End If
                Next

                If comando = eComando.cmdWhere Then
                    sb.Append(" ) ")
                End If

            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a Lista de Turnos.", ML.Valor("TabLIGACOESSingular")))
        End Try

    End Sub

    ''' <summary>
    ''' Faz o arranjo do filtro de Horas conforme componentes de TreeNode para Uso em Consultas LOG em Discagem / Chamadas / Atendimentos/ Pacientes
    ''' </summary>
    ''' <param name="oNodoHora">Objeto TreeNode. Mantê-lo como Ped_Mes. Isso para manter funcionamento em todos formulários que chamam este.</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória)</param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    ''' <param name="bWhere">Indicador se SQL vem ou não com WHERE: False: Ainda não tem / True Já tem</param>
    ''' <param name="MontaSQL">Define fluxo True: Apenas montará / False: Apenas informará se devemos ou não montar</param>
    ''' <param name="sAliasTabela">Informe o apelido da Tabela que contem o Campo a se filtrado. Ex: LogLigacoes = LTel, Chamadas = ch, Atendimentos = PED_MES </param>
    ''' <returns>Se True: Devemos Montar / False: Não se desse método</returns>
    Protected Shared Function FiltroPorHoras(oNodoHora As Object, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, MontaSQL As Boolean, sAliasTabela As String) As Boolean

        Dim bRetorno As Boolean = False
        Dim oNodoHour As TreeNode
        Dim sListaHoras As String = String.Empty
        Dim bTemOR As Boolean = False

        Try

            If oNodoHora IsNot Nothing Then
                ' An argument that is not a TreeNode fails this cast and is rethrown below as the
                ' hour-selection message.
                oNodoHour = CType(oNodoHora, TreeNode)
                ' Only direct children are read. Each checked child adds its Tag to the IN list.
                For v = 0 To oNodoHour.Nodes.Count - 1
                    If oNodoHour.Nodes(v).Checked Then
                        bRetorno = True
                        ' With MontaSQL False the method only reports whether any hour is checked.
                        ' It returns True at the first checked hour and writes nothing.
                        If MontaSQL Then
                            If sListaHoras = String.Empty Then
                                sListaHoras = String.Format("{0}{1}", sListaHoras, oNodoHour.Nodes(v).Tag)
                            Else
                                sListaHoras = String.Format("{0},{1}", sListaHoras, oNodoHour.Nodes(v).Tag)
                            End If
                        Else
                            Return (bRetorno)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção das Horas.", ML.Valor("TabDECISOESSingular")))
        End Try

        If MontaSQL Then
            If sListaHoras <> String.Empty Then
                ' bTemOR starts False on every call and only one fragment is written here, so
                ' after an existing WHERE the fragment is always joined with AND.
                If Not bWhere Then
                    sb.Append(" WHERE ( ")
                    bWhere = True
                ElseIf Not bTemOR Then
                    sb.Append(" AND ( ")
                    bTemOR = True
                Else
                    sb.Append(" OR ( ")
                End If
                ' Style 108 renders hh:mi:ss, so the first two characters are the zero-padded
                ' hour, such as '07' for 07:45. The Tags are written unquoted and comma-separated
                ' into the IN list.
                sb.AppendFormat(" SUBSTRING (CONVERT (VARCHAR (5), {1}.HORA_INICIO, 108), 1, 2) IN ( {0} ) )" & vbTab, sListaHoras, sAliasTabela)
            End If
        End If

        Return (bRetorno)
    End Function

    ''' <summary>
    ''' Faz o arranjo do filtro de Locais conforme componentes de TreeNode para Uso em Consultas LOG em Discagem / Chamadas / Atendimentos/ Pacientes
    ''' </summary>
    ''' <param name="oNodoLocal">Objeto TreeNode. Mantê-lo como Ped_Mes. Isso para manter funcionamento em todos formulários que chamam este.</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória)</param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    ''' <param name="bWhere">Indicador se SQL vem ou não com WHERE: False: Ainda não tem / True Já tem</param>
    ''' <param name="MontaSQL">Define fluxo Tru: Apenas montará / False: Apenas informará se devemos ou não montar</param>
    ''' <returns>Se True: Devemos Montar / False: Não se desse método</returns>
    Protected Shared Function FiltroPorLocais(oNodoLocal As Object, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, MontaSQL As Boolean) As Boolean

        Dim bRetorno As Boolean = False
        Dim oNodoPai As TreeNode
        Dim sListaRegioes As String = String.Empty
        Dim sListaCidades As String = String.Empty
        Dim sListaBairros As String = String.Empty
        Dim bTemOR As Boolean = False

        Try

            If oNodoLocal IsNot Nothing Then
                oNodoPai = CType(oNodoLocal, TreeNode)

                ' The tree levels are region, then city, then neighbourhood. A checked region adds
                ' its Tag and skips its cities, because the region subquery already covers every
                ' place in it.
                For a = 0 To oNodoPai.Nodes.Count - 1
                    If oNodoPai.Nodes(a).Checked Then
                        bRetorno = True
                        If MontaSQL Then
                            If sListaRegioes = String.Empty Then
                                sListaRegioes = String.Format("{0}{1}", sListaRegioes, oNodoPai.Nodes(a).Tag)
                            Else
                                sListaRegioes = String.Format("{0},{1}", sListaRegioes, oNodoPai.Nodes(a).Tag)
                            End If
                            Continue For
                        Else
                            ' With MontaSQL False the first checked node at any level returns True
                            ' and nothing is written.
                            Return (bRetorno)
                        End If
                    End If

                    'Buscando as cidades
                    For b = 0 To oNodoPai.Nodes(a).Nodes.Count - 1
                        If oNodoPai.Nodes(a).Nodes(b).Checked Then
                            bRetorno = True
                            If MontaSQL Then
                                If sListaCidades = String.Empty Then
                                    sListaCidades = String.Format("{0}{1}", sListaCidades, oNodoPai.Nodes(a).Nodes(b).Tag)
                                Else
                                    sListaCidades = String.Format("{0},{1}", sListaCidades, oNodoPai.Nodes(a).Nodes(b).Tag)
                                End If
                                ' A checked city works the same way: its neighbourhoods are not
                                ' read.
                                Continue For
                            Else
                                Return (bRetorno)
                            End If
                        End If

                        'Buscando os bairros
                        For c = 0 To oNodoPai.Nodes(a).Nodes(b).Nodes.Count - 1
                            If oNodoPai.Nodes(a).Nodes(b).Nodes(c).Checked Then
                                bRetorno = True
                                If MontaSQL Then
                                    If sListaBairros = String.Empty Then
                                        sListaBairros = String.Format("{0}{1}", sListaBairros, oNodoPai.Nodes(a).Nodes(b).Nodes(c).Tag)
                                    Else
                                        sListaBairros = String.Format("{0},{1}", sListaBairros, oNodoPai.Nodes(a).Nodes(b).Nodes(c).Tag)
                                    End If
                                Else
                                    Return (bRetorno)
                                End If
                            End If
                        Next
                    Next
                Next
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try

        If MontaSQL Then
            ' The three lists share bTemOR. The first list opens one group, with WHERE or, after an
            ' existing WHERE, with AND. Later lists are joined inside that group with OR.
            If sListaRegioes <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ( ( ")
                    bWhere = True
                    bTemOR = True
                ElseIf Not bTemOR Then
                    sb.Append(" AND ( ( ")
                    bTemOR = True
                Else
                    sb.Append(" OR ( ")
                End If
                ' Every level filters on CH.COD_ORIGEM, so the outer query must alias its calls
                ' table as CH.
                sb.Append(" CH.COD_ORIGEM IN  ")
                sb.Append("        (SELECT L.COD_LOCAL ")
                ' NOLOCK reads without taking shared locks and may count uncommitted rows. Every
                ' subquery in these helpers uses it.
                sb.Append("         FROM LOCAIS L WITH (NOLOCK) " & vbTab)
                sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                ' Regions reach places through REGIOES_LOCAIS by neighbourhood, not by city.
                sb.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO" & vbTab)
                sb.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                sb.AppendFormat("         WHERE R.COD_REGIAO IN ( {0} ))" & vbTab, sListaRegioes)
                sb.Append(" ) ")
            End If

            If sListaCidades <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ( ( ")
                    bWhere = True
                    bTemOR = True
                ElseIf Not bTemOR Then
                    sb.Append(" AND ( ( ")
                    bTemOR = True
                Else
                    sb.Append(" OR ( ")
                End If
                sb.Append(" CH.COD_ORIGEM IN  ")
                sb.Append("        (SELECT L.COD_LOCAL ")
                sb.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                sb.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                sb.AppendFormat("         WHERE C.COD_CIDADE IN ( {0} ) )" & vbTab, sListaCidades)
                sb.Append(" ) ")
            End If

            If sListaBairros <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ( (")
                    bWhere = True
                    bTemOR = True
                ElseIf Not bTemOR Then
                    sb.Append(" AND ( ( ")
                    bTemOR = True
                Else
                    sb.Append(" OR ( ")
                End If
                sb.Append(" CH.COD_ORIGEM IN  ")
                sb.Append("        (SELECT L.COD_LOCAL ")
                sb.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                sb.AppendFormat("         WHERE B.COD_BAIRRO IN ( {0} ) )" & vbTab, sListaBairros)
                sb.Append(" ) ")
            End If

            If bTemOR Then
                sb.Append(" ) ")
            End If

        End If

        Return (bRetorno)

    End Function

    ''' <summary>
    ''' Faz o arranjo do filtro de Tipos de Socorro conforme componentes de TreeNode para Uso em Consultas LOG em Discagem / Chamadas / Atendimentos/ Pacientes
    ''' </summary>
    ''' <param name="oNodoTipoSocorro">Objeto TreeNode. Mantê-lo como Ped_Mes. Isso para manter funcionamento em todos formulários que chamam este.</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória)</param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    ''' <param name="bWhere">Indicador se SQL vem ou não com WHERE: False: Ainda não tem / True Já tem</param>
    ''' <param name="MontaSQL">Define fluxo Tru: Apenas montará / False: Apenas informará se devemos ou não montar</param>
    ''' <returns>Se True: Devemos Montar / False: Não se desse método</returns>
    Protected Shared Function FiltroPorTiposSocorro(oNodoTipoSocorro As Object, TsCod As Integer, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, MontaSQL As Boolean, ByRef sSubTipos As String) As Integer

        ' The return value is a type code, not a flag. It is the Tag of the last checked child, or
        ' 0 when no child is checked or the root itself is checked.
        Dim oNodoTipo As TreeNode
        Dim sListaAreas As String = String.Empty
        Dim sListaTipos As String = String.Empty
        Dim iTs As Integer = 0
        Dim iSocorro As Integer = 0

        Try

            If oNodoTipoSocorro IsNot Nothing Then
                oNodoTipo = CType(oNodoTipoSocorro, TreeNode)

                ' A checked root stands for the whole area. Its Tag is used and the children are
                ' not read, so only one of the two IN clauses below is ever written.
                If Not oNodoTipo.Checked Then
                    For a = 0 To oNodoTipo.Nodes.Count - 1
                        If oNodoTipo.Nodes(a).Checked Then
                            iTs = 1
                            ' iSocorro is overwritten on each checked child, so with several
                            ' children checked only the last one's Tag is returned.
                            iSocorro = CInt(oNodoTipo.Nodes(a).Tag)
                            sListaTipos = IIf(sListaTipos = String.Empty, String.Format("{0}{1}", sListaTipos, oNodoTipo.Nodes(a).Tag), String.Format("{0},{1}", sListaTipos, oNodoTipo.Nodes(a).Tag))
                        End If
                    Next
                Else
                    sListaAreas = String.Format("{0}{1}", sListaAreas, oNodoTipo.Tag)
                End If

            End If

            ' sSubTipos is set before the MontaSQL check, so callers get the child list even when
            ' no SQL is written.
            sSubTipos = sListaTipos

            If Not MontaSQL Then
                If iTs = 1 Then
                    Return (iSocorro)
                Else
                    Return (0)
                End If
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Tipos de Socorro.", ML.Valor("TabDECISOESSingular")))
        End Try

        ' The opening keyword and parenthesis are written for the area list only when TsCod is 0.
        ' The closing parenthesis below follows the same rule.
        If TsCod = 0 AndAlso sListaAreas <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ( ")
                bWhere = True
            Else
                sb.Append(" AND ( ")
            End If
        ElseIf sListaTipos <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ( ")
                bWhere = True
            Else
                sb.Append(" AND ( ")
            End If
        End If

        If sListaAreas <> String.Empty Then
            ' An area matches every type whose COD_PAI equals its Tag. The filter is on D.COD_TS,
            ' so the outer query needs the alias D.
            sb.AppendFormat(" D.COD_TS IN ( ")
            sb.AppendFormat("               SELECT TS.COD_TS ")
            sb.AppendFormat("               FROM TIPOS_SOCORRO TS WITH (NOLOCK) ")
            sb.AppendFormat("               WHERE TS.COD_PAI IN ({0})" & vbTab, sListaAreas)
            sb.AppendFormat("             )")
        End If

        If sListaTipos <> String.Empty Then
            sb.AppendFormat(" D.COD_TS IN ( ")
            sb.AppendFormat("               SELECT TS.COD_TS ")
            sb.AppendFormat("               FROM TIPOS_SOCORRO TS WITH (NOLOCK) ")
            sb.AppendFormat("               WHERE TS.COD_TS IN ({0})" & vbTab, sListaTipos)
            sb.AppendFormat("             )")
        End If

        If TsCod = 0 AndAlso sListaAreas <> String.Empty Then
            sb.Append(" ) ")
        ElseIf sListaTipos <> String.Empty Then
            sb.Append(" ) ")
        End If

        If iTs = 1 Then
            Return (iSocorro)
        Else
            Return (0)
        End If

    End Function

    ''' <summary>
    ''' Faz o arranjo do filtro de CID10 conforme componentes de TreeNode para Uso em Consultas LOG em Discagem / Chamadas / Atendimentos/ Pacientes
    ''' </summary>
    ''' <param name="oNodoCID10">Objeto TreeNode.</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória)</param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    ''' <param name="bWhere">Indicador se SQL vem ou não com WHERE: False: Ainda não tem / True Já tem</param>
    ''' <param name="MontaSQL">Define fluxo Tru: Apenas montará / False: Apenas informará se devemos ou não montar</param>
    ''' <returns>Se True: Devemos Montar / False: Não se desse método</returns>
    Protected Shared Function FiltroPorCID10(oNodoCID10 As Object, CidCod As Integer, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean, MontaSQL As Boolean, ByRef sSubTipos As String) As Integer

        Dim oNodoCid As TreeNode
        Dim sListaCategorias As String = String.Empty
        Dim sListaCid As String = String.Empty
        Dim bTemOR As Boolean = False
        Dim iCont As Integer = 0
        Dim iCid As Integer = 0

        Try

            If oNodoCID10 IsNot Nothing Then
                oNodoCid = CType(oNodoCID10, TreeNode)

                ' Direct children are categories. Their checked descendants at any depth come from
                ' CheckAllChildNodes, which is called even when the category itself is checked, so
                ' a category and its codes can both appear in the IN list.
                For a = 0 To oNodoCid.Nodes.Count - 1
                    If oNodoCid.Nodes(a).Checked Then
                        iCont += 1
                        iCid = CInt(oNodoCid.Nodes(a).Tag)
                        sListaCategorias = IIf(sListaCategorias = String.Empty, String.Format("{0}{1}", sListaCategorias, oNodoCid.Nodes(a).Tag), String.Format("{0},{1}", sListaCategorias, oNodoCid.Nodes(a).Tag))

                    End If
                    Dim Nodes As String = CheckAllChildNodes(oNodoCid.Nodes(a).Nodes)
                    If Not String.IsNullOrEmpty(Nodes) Then
                        sListaCid = IIf(sListaCid = String.Empty, String.Format("{0}{1}", sListaCid, Nodes), String.Format("{0},{1}", sListaCid, Nodes))
                    End If
                Next

            End If

            ' As with emergency types, sSubTipos receives the code list before the MontaSQL check.
            sSubTipos = sListaCid

            If Not MontaSQL Then
                ' A category code is returned only when exactly one category is checked. Two or
                ' more give 0, as does none.
                If iCont = 1 Then
                    Return (iCid)
                Else
                    Return (0)
                End If
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Tipos de Socorro.", ML.Valor("TabDECISOESSingular")))
        End Try

        ' bTemOR is local and still False here, so after an existing WHERE this fragment always
        ' joins with AND.
        If (sListaCategorias <> String.Empty Or sListaCid <> String.Empty) Then
            If Not bWhere Then
                sb.Append(" WHERE ( ")
                bWhere = True
            ElseIf Not bTemOR Then
                sb.Append(" AND ( ")
                bTemOR = True
            Else
                sb.Append(" OR ( ")
            End If
            If sListaCategorias <> String.Empty AndAlso sListaCid <> String.Empty Then
                ' Categories and codes go into one IN list on CID10.COD_CID10, so both kinds of
                ' Tag must be keys of that column, and the outer query needs the alias CID10. A
                ' code listed twice does not change an IN match.
                sb.AppendFormat(" CID10.COD_CID10 IN  ( {0},{1} ) ", sListaCategorias, sListaCid)
            Else
                If sListaCategorias <> String.Empty AndAlso sListaCid = String.Empty Then
                    sb.AppendFormat(" CID10.COD_CID10 IN  ( {0} ) ", sListaCategorias)
                ElseIf sListaCategorias = String.Empty AndAlso sListaCid <> String.Empty Then
                    sb.AppendFormat(" CID10.COD_CID10 IN  ( {0} ) ", sListaCid)
                End If
            End If
            sb.Append(" )  ")
        End If

        If iCont = 1 Then
            Return (iCid)
        Else
            Return (0)
        End If

    End Function

    ''' <summary>
    ''' Works depth-first, with a node's own Tag before its descendants'. A checked A with a checked
    ''' child A1 gives "A,A1". Returns an empty string when nothing is checked.
    ''' </summary>
    Private Shared Function CheckAllChildNodes(treeNode As TreeNodeCollection) As String
        Dim strNodesList As String = String.Empty
        For Each n As TreeNode In treeNode
            If n.Checked Then
                strNodesList = IIf(strNodesList = String.Empty, String.Format("{0}{1}", strNodesList, n.Tag), String.Format("{0},{1}", strNodesList, n.Tag))
            End If

            If n.Nodes.Count > 0 Then

                Dim Nodes As String = (CheckAllChildNodes(n.Nodes))
                If Not String.IsNullOrEmpty(Nodes) Then
                    strNodesList = IIf(strNodesList = String.Empty, String.Format("{0}{1}", strNodesList, Nodes), String.Format("{0},{1}", strNodesList, Nodes))
                End If
            End If
        Next
        Return strNodesList
    End Function
    ''' <summary>
    ''' Função responsável por preparar um filtro de Faixas Etárias para uma consulta de LOG LIGACOE/ CHAMADAS/ ATENDIMENTOS/ TPACIENTES
    ''' </summary>
    ''' <param name="ListaFaixasEtarias">Lista de Faixas Etárias</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória) </param>
    ''' <param name="oCmd">Objeto Comando com parametros</param>
    Protected Shared Sub PreparaFaixasEtarias(ListaFaixasEtarias As List(Of String), ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, TipoConsulta As eTipoDadosConsultaSaphReports, Optional comando As eComando = eComando.cmdSelect)

        Dim i_idade_inicio As Integer = 0
        Dim ifim As Integer = 0
        Dim sNomeFaixa As String = String.Empty

        Try

            ' Unlike FiltroPorTurno, this writes its own CASE header and ELSE/END footer in select
            ' mode. In where mode it opens with AND, so the SQL must already have a WHERE.
            If ListaFaixasEtarias IsNot Nothing AndAlso ListaFaixasEtarias.Count > 0 Then

                'cabeçalho do case
                If comando = eComando.cmdWhere Then
                    sb.Append(" AND ( ")
                Else
                    sb.Append(" CASE  ")
                End If

                'montando o case ou a clausula where
                For i As Integer = 0 To ListaFaixasEtarias.Count - 1

                    If ListaFaixasEtarias(i) <> String.Empty Then

                        sNomeFaixa = ListaFaixasEtarias(i)

                        ' Entries are "start-end" ages. "18-30" matches P.IDADE from 18 to 30
                        ' inclusive, labelled '18-30'. "0-0" means 0 or less, and "65-65" means 65
                        ' or more, labelled '>=65'. The outer query needs the alias P.
                        Dim Faixa() As String = Split(ListaFaixasEtarias(i), "-")

                        i_idade_inicio = CInt(Faixa(0))
                        ifim = CInt(Faixa(1))

                        'se não é o primeiro deixo o OR
                        If i > 0 Then
                            If comando = eComando.cmdWhere Then
                                sb.Append(" OR  ")
                            End If
                        End If

                        'montando o sql
                        If i_idade_inicio = ifim Then

                            If i_idade_inicio = 0 Then

                                If comando = eComando.cmdWhere Then
                                    sb.AppendFormat(" P.IDADE <= {0} ", i_idade_inicio, i_idade_inicio)
                                Else
                                    sb.AppendFormat(" WHEN P.IDADE <= {0} THEN '<={1}' ", i_idade_inicio, i_idade_inicio)
                                End If

                            ElseIf i_idade_inicio > 0 Then

                                If comando = eComando.cmdWhere Then
                                    sb.AppendFormat(" P.IDADE >= {0} ", i_idade_inicio, i_idade_inicio)
                                Else
                                    sb.AppendFormat(" WHEN P.IDADE >= {0} THEN '>={1}' ", i_idade_inicio, i_idade_inicio)
                                End If

                            End If

                        Else

                            If comando = eComando.cmdWhere Then
                                sb.AppendFormat(" (P.IDADE >= {0} AND P.IDADE <= {1}) ", i_idade_inicio, ifim)
                            Else
                                sb.AppendFormat(" WHEN P.IDADE >= {0} AND P.IDADE <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)
                            End If

                        End If

                    End If
                Next

                'rodapé do case ou a clausula where
                If comando = eComando.cmdSelect Then      'case
                    ' Both footers end with a comma, so the caller must append another select
                    ' column after this.
                    If TipoConsulta = eTipoDadosConsultaSaphReports.SubTabBaseLogsDistinct Then
                        sb.Append(" ELSE 'fora faixa'  END AS Fx_Etaria, ")     'nome simplificado(sem o acento - essa maldita!) pois está com o select distinct em campos calculados    
                    Else
                        sb.Append(" ELSE 'fora faixa'  END AS ""Faixa Etária"", ")     'nome normal     
                    End If

                Else                                                        ' clausula where
                    sb.Append(" ) ")
                End If

            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a Lista das Faixas Etárias.", ML.Valor("TabLIGACOESSingular")))
        End Try

    End Sub

    ''' <summary>
    ''' Função responsável por preparar um filtro de Faixas Tempo para uma consulta de RELATÓRIO ESTATÍSTICO DE TEMPOS RESPOSTAS
    ''' </summary>
    ''' <param name="ListaFaixasTempos">Lista de Faixas Etárias</param>
    ''' <param name="sb">Objeto constuitor de SQL está ocorrendo. Colocar ByRef (referencia de memória) </param>
    Protected Shared Sub PreparaFaixasTempos(ListaFaixasTempos As List(Of String), oRelatorio As Relatorio, ByRef sb As Text.StringBuilder, TipoConsulta As eTipoDadosConsultaSaphReports)

        Dim i_idade_inicio As Integer = 0
        Dim ifim As Integer = 0
        Dim h_inicio As Decimal = 0.00
        Dim h_fim As Decimal = 0.00
        Dim sNomeFaixa As String = String.Empty

        Try

            ' This always builds a select-list CASE; there is no WHERE form. Its footer also ends
            ' with a comma.
            If ListaFaixasTempos IsNot Nothing AndAlso ListaFaixasTempos.Count > 0 Then

                'cabeçalho do case
                sb.Append(" CASE  ")

                'montando o case ou a clausula where
                For i As Integer = 0 To ListaFaixasTempos.Count - 1

                    If ListaFaixasTempos(i) <> String.Empty Then

                        sNomeFaixa = ListaFaixasTempos(i)

                        ' Bounds are in the stored unit of the D1 time columns. The label divides
                        ' each bound by 60 and rounds to one decimal, so "90-120" becomes '1.5-2'
                        ' and "5-5" becomes '0.1'.
                        Dim Faixa() As String = Split(ListaFaixasTempos(i), "-")

                        i_idade_inicio = CInt(Faixa(0))
                        ifim = CInt(Faixa(1))

                        h_inicio = Math.Round(i_idade_inicio / 60, 1)
                        h_fim = Math.Round(ifim / 60, 1)

                        ' The label uses the current culture's decimal separator, so under a comma
                        ' culture "90-120" reads '1,5-2'.
                        sNomeFaixa = String.Format("{0}-{1}", h_inicio, h_fim)

                        'montando o sql
                        If i_idade_inicio = ifim Then

                            If i = 0 Then

                                ' A Tipo outside these five cases adds no WHEN for this band.
                                Select Case oRelatorio.Tipo

                                    Case eTipoRelatorioEstatistica.PorTempoAcionamento

                                        sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO <= {0} THEN '<={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoPartida

                                        sb.AppendFormat(" WHEN D1.TEMPO_PARTIDA <= {0} THEN '<={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoResposta

                                        sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA <= {0} THEN '<={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoExecucao

                                        sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA <= {0} THEN '<={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoChegada

                                        sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO <= {0} THEN '<={1}' ", i_idade_inicio, h_inicio)

                                End Select

                            ElseIf i > 0 Then

                                Select Case oRelatorio.Tipo

                                    Case eTipoRelatorioEstatistica.PorTempoAcionamento

                                        sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO >= {0} THEN '>={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoPartida

                                        sb.AppendFormat(" WHEN D1.TEMPO_PARTIDA >= {0} THEN '>={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoResposta

                                        sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA >= {0} THEN '>={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoExecucao

                                        sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA >= {0} THEN '>={1}' ", i_idade_inicio, h_inicio)

                                    Case eTipoRelatorioEstatistica.PorTempoChegada

                                        sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO >= {0} THEN '>={1}' ", i_idade_inicio, h_inicio)

                                End Select

                            End If

                        Else

                            Select Case oRelatorio.Tipo

                                Case eTipoRelatorioEstatistica.PorTempoAcionamento

                                    sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO >= {0} AND D1.TEMPO_ACIONAMENTO <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)

                                Case eTipoRelatorioEstatistica.PorTempoPartida

                                    sb.AppendFormat(" WHEN D1.TEMPO_PARTIDA >= {0} AND D1.TEMPO_PARTIDA <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)

                                Case eTipoRelatorioEstatistica.PorTempoResposta

                                    sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA >= {0} AND D1.TEMPO_RESPOSTA <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)

                                Case eTipoRelatorioEstatistica.PorTempoExecucao

                                    sb.AppendFormat(" WHEN D1.TEMPO_RESPOSTA >= {0} AND D1.TEMPO_RESPOSTA <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)

                                Case eTipoRelatorioEstatistica.PorTempoChegada

                                    sb.AppendFormat(" WHEN D1.TEMPO_ACIONAMENTO >= {0} AND D1.TEMPO_ACIONAMENTO <= {1} THEN '{2}' ", i_idade_inicio, ifim, sNomeFaixa)

                            End Select

                        End If

                    End If

                Next

                'rodapé do case ou a clausula where

                If TipoConsulta = eTipoDadosConsultaSaphReports.SubTabBaseLogsDistinct Then
                    sb.Append(" ELSE 'fora faixa'  END AS FX_TEMPO, ")     'nome simplificado(sem o acento - essa maldita!) pois está com o select distinct em campos calculados
                Else
                    sb.Append(" ELSE 'fora faixa'  END AS ""Faixa Tempo"", ")     'nome normal     
                End If


            End If

        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a Lista das Faixas Tempo.", ML.Valor("TabLIGACOESSingular")))
        End Try

    End Sub

#End Region

End Class
