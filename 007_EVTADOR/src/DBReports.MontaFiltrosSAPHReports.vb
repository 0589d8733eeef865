' Turns a report filter object into SQL conditions appended to a StringBuilder, binding most
' user-supplied values as parameters on the same SqlCommand. MontaFiltrosSAPHReports walks each
' filter in a fixed order and checks the matching Relatorio flag. It throws ApplicationException
' when a filter is set but the report does not allow it. Each condition is prefixed by
' DBUtil.WhereAnd(bWhere), so the caller's builder, command and bWhere flag carry state across
' every step. ParametrosLista turns comma-separated filter lists into uniquely named parameters,
' and CalculaDiasEntreDatas separately turns a checked date tree into a DATEDIFF expression.
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports SAPHPBO.Util
Imports SAPHPBO.Constantes

Partial Public Class DBReports

    ''' <summary>
    ''' The generated SQL refers to fixed aliases (CH, D or D1, P, TC, LI, LT, LMR) and to the
    ''' report's NomeAliasTabelaLigacaoouChamado alias. The caller's FROM clause must therefore
    ''' define whichever of these the active filters use. sb, oCmd and bWhere come by reference so
    ''' the caller sees the updated text, flag and parameters.
    ''' </summary>
    Protected Shared Sub MontaFiltrosSAPHReports(ByVal Filtro As FiltroReports, _
                                                 ByVal oRelatorio As Relatorio, _
                                                 ByRef sb As System.Text.StringBuilder, _
                                                 ByRef oCmd As SqlClient.SqlCommand, _
                                                 ByRef bWhere As Boolean)


        Dim where As String = String.Empty

        ' A null filter adds nothing and leaves sb, oCmd and bWhere as they were.
        If Filtro Is Nothing Then
            Exit Sub
        End If

        ' Each DataReports entry becomes one range on HORA_INICIO, and the entries are joined with
        ' OR inside one pair of parentheses, so a row matches if it falls in any of them. This
        ' block runs before the CarregaDTVerificaMigracao check, so it applies in both modes.
        If Filtro.FiltroDatas IsNot Nothing AndAlso Filtro.FiltroDatas.Count > 0 Then

            sb.Append(DBUtil.WhereAnd(bWhere))

            sb.Append("( ")

            ' bP marks the first entry, which gets no leading OR.
            Dim bP As Boolean = True

            For Each fData As EVTADOR.DataReports In Filtro.FiltroDatas
                If bP Then
                    bP = False
                Else
                    sb.Append(" OR ")
                End If

                ' With both bounds the range is half-open, start inclusive and end exclusive:
                ' 2010-01-01 to 2010-02-01 covers all of January. Continue For skips the
                ' single-bound checks below.
                If fData.DataInicio.HasValue Then
                    If fData.DataFim.HasValue Then
                        sb.AppendFormat(" ( {0}.HORA_INICIO >= '{1}' AND {0}.HORA_INICIO < '{2}' )", oRelatorio.NomeAliasTabelaLigacaoouChamado, DataFormatoSqlServer(fData.DataInicio.Value), DataFormatoSqlServer(fData.DataFim.Value))
                        Continue For
                    End If
                End If

                ' With only one bound the range is open on the other side; an entry with neither
                ' bound appends no range.
                If fData.DataInicio.HasValue Then
                    sb.AppendFormat(" ( {0}.HORA_INICIO >= '{1}' )", oRelatorio.NomeAliasTabelaLigacaoouChamado, DataFormatoSqlServer(fData.DataInicio.Value))
                ElseIf fData.DataFim.HasValue Then
                    sb.AppendFormat(" ( {0}.HORA_INICIO < '{1}' )", oRelatorio.NomeAliasTabelaLigacaoouChamado, DataFormatoSqlServer(fData.DataFim.Value))
                End If
            Next

            sb.Append(") ")
        End If

        ' When CarregaDTVerificaMigracao is set, every filter below is skipped and only the
        ' FiltroDatas ranges above apply.
        If Not Filtro.CarregaDTVerificaMigracao Then

            ' This interval is applied only when both DataInicio and DataFim are set; a single
            ' bound is ignored here.
            If Filtro.DataInicio.HasValue Then

                If Filtro.DataFim.HasValue Then
                    'Filtra por Intervalo de Datas DataInicio - DataFim
                    If oRelatorio.FiltrarIntervaloDatas Then

                        ' Reports whose FiltrarIntervaloDatas is false reject the interval with
                        ' the exception below.
                        sb.Append(DBUtil.WhereAnd(bWhere))

                        ' Chamados reports compare against parameters with BETWEEN, so both ends
                        ' are inclusive and keep their time of day.
                        If oRelatorio.Tipo = eTipoRelatorio.RelatorioChamados Then
                            sb.AppendFormat("  ({0}.HORA_INICIO BETWEEN @DataInicio and @DataFim) ", _
                                                        oRelatorio.NomeAliasTabelaLigacaoouChamado)

                            ' Clears whatever parameters oCmd already held before adding the two
                            ' dates; parameters added by later filters come after these, and their
                            ' generated names restart from the count left here.
                            oCmd.Parameters.Clear()
                            oCmd.Parameters.AddWithValue("@DataInicio", Filtro.DataInicio.Value)
                            oCmd.Parameters.AddWithValue("@DataFim", Filtro.DataFim.Value)

                        ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioClientesAtendidos Then
                            ' Clientes atendidos reports use only the year, month and day of each
                            ' bound and exclude the end day: 2010-03-05 14:00 to 2010-03-10 gives
                            ' HORA_INICIO >= 2010-3-5 and < 2010-3-10, so the 10th itself is not
                            ' included.
                            sb.AppendFormat(" (  ( {0}.HORA_INICIO >= CONVERT(DATETIME, '{1}-{2}-{3}', 101) AND {0}.HORA_INICIO < CONVERT(DATETIME, '{4}-{5}-{6}', 101) ) ) ", _
                                                        oRelatorio.NomeAliasTabelaLigacaoouChamado, _
                                                        Filtro.DataInicio.Value.Year, Filtro.DataInicio.Value.Month, Filtro.DataInicio.Value.Day, _
                                                        Filtro.DataFim.Value.Year, Filtro.DataFim.Value.Month, Filtro.DataFim.Value.Day)

                        End If
                    Else
                        Throw New ApplicationException("Filtro Intervalo de Datas não disponível para esse relatório.")
                    End If
                End If

            End If


            'Filtra por Equipes
            If Not String.IsNullOrEmpty(Filtro.FiltroEquipes) Then
                ' The team list is comma-separated text turned into Equipes_n parameters by
                ' ParametrosLista.
                If oRelatorio.FiltrarEquipes Then

                    sb.Append(DBUtil.WhereAnd(bWhere))

                    sb.Append("( ")

                    ' The six ambulance time and distance reports read team codes from alias D1,
                    ' and all other reports use D. The same split is repeated for team type and
                    ' rescue type below.
                    If {eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasSOS, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasNSOS}.Contains(oRelatorio.Tipo) Then
                        sb.AppendFormat("   D1.COD_EQUIPE IN ({0}) ) ", ParametrosLista(Filtro.FiltroEquipes, "Equipes_", oCmd))
                    Else
                        sb.AppendFormat("   D.COD_EQUIPE IN ({0}) ) ", ParametrosLista(Filtro.FiltroEquipes, "Equipes_", oCmd))
                    End If

                Else
                    Throw New ApplicationException("Filtro Equipes não disponível para esse relatório.")
                End If
            End If


            'Filtro por TipoEquipe
            If Filtro.TipoEquipe.HasValue AndAlso Filtro.TipoEquipe.Value > 0 Then

                If oRelatorio.FiltrarTipoEquipe Then

                    sb.Append(DBUtil.WhereAnd(bWhere))

                    Dim CodEquipe As String = String.Empty

                    If {eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasSOS, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasNSOS}.Contains(oRelatorio.Tipo) Then
                        CodEquipe = "   D1.COD_EQUIPE "
                    Else
                        CodEquipe = "   D.COD_EQUIPE "
                    End If

                    ' The subquery correlates EQUIPES with the outer team column and keeps teams
                    ' whose COD_TIPO_EQUIPE equals the parameter, so the outer row passes only if
                    ' its own team has the requested type.
                    sb.AppendFormat(String.Format("{0} IN (", CodEquipe))
                    sb.AppendFormat("                      SELECT E.COD_EQUIPE ")
                    sb.AppendFormat("                      FROM  EQUIPES E ")
                    sb.AppendFormat(String.Format("                      WHERE E.COD_EQUIPE = {0}", CodEquipe))
                    sb.AppendFormat("                        AND E.COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                    sb.AppendFormat("                   ) ")
                    ' TipoEquipe is known here to hold a value greater than zero.
                    oCmd.Parameters.AddWithValue("@COD_TIPO_EQUIPE", Filtro.TipoEquipe)
                Else
                    Throw New ApplicationException("Filtro Tipo Equipe não disponível para esse relatório.")
                End If

            End If

            If Not String.IsNullOrEmpty(Filtro.Servicos) Then
                If oRelatorio.FiltrarServicos Then

                    sb.Append(DBUtil.WhereAnd(bWhere))

                    ' Services match on COD_SERVICO of the report's main alias, which fills {1},
                    ' while {0} receives the parameter list.
                    sb.AppendFormat(" {1}.COD_SERVICO IN ({0}) ", ParametrosLista(Filtro.Servicos, "Servicos_", oCmd), oRelatorio.NomeAliasTabelaLigacaoouChamado)
                Else
                    Throw New ApplicationException("Filtro Serviços não disponível para esse relatório.")
                End If
            End If

            ' The rescue filter is entered only when the report's mode has matching input: CID
            ' mode needs FiltroCID10, and TipoSocorro mode needs a parent or child list. Input
            ' meant for the other mode is ignored.
            If (oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.CID AndAlso Not String.IsNullOrEmpty(Filtro.FiltroCID10)) OrElse
                    (oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro AndAlso (Not String.IsNullOrEmpty(Filtro.FiltroTipoSocorroPai) Or Not String.IsNullOrEmpty(Filtro.FiltroTipoSocorroFilho))) Then


                'Filtra por Tipo de Socorro CID
                If oRelatorio.FiltrarTiposSocorro Then

                    Dim aliasTabela As String = String.Empty

                    If {eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_Equipe, _
                        eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_FTT, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasSOS, _
                        eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasNSOS}.Contains(oRelatorio.Tipo) Then
                        aliasTabela = " D1 "
                    Else
                        aliasTabela = " D "
                    End If

                    If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.TipoSocorro Then

                        ' The parent and child lists each add their own condition joined by AND,
                        ' so with both set a row must satisfy both. The parent list matches every
                        ' rescue type whose COD_PAI is in the list.
                        If Not String.IsNullOrEmpty(Filtro.FiltroTipoSocorroPai) Then

                            sb.Append(DBUtil.WhereAnd(bWhere))
                            sb.Append("( ")
                            sb.AppendFormat(" {0}.COD_TS IN ( ", aliasTabela)
                            sb.AppendFormat("               SELECT TS.COD_TS ")
                            sb.AppendFormat("               FROM TIPOS_SOCORRO TS WITH (NOLOCK) ")
                            sb.AppendFormat("               WHERE TS.COD_PAI IN ({0})	", ParametrosLista(Filtro.FiltroTipoSocorroPai, "TSPai_", oCmd))
                            sb.AppendFormat("             ))")

                        End If

                        ' The child list matches rescue types by their own COD_TS.
                        If Not String.IsNullOrEmpty(Filtro.FiltroTipoSocorroFilho) Then

                            sb.Append(DBUtil.WhereAnd(bWhere))
                            sb.Append("( ")
                            sb.AppendFormat(" {0}.COD_TS IN ( ", aliasTabela)
                            sb.AppendFormat("               SELECT TS.COD_TS ")
                            sb.AppendFormat("               FROM TIPOS_SOCORRO TS WITH (NOLOCK) ")
                            sb.AppendFormat("               WHERE TS.COD_TS IN ({0})	", ParametrosLista(Filtro.FiltroTipoSocorroFilho, "TSFilho_", oCmd))
                            sb.AppendFormat("             ))")

                        End If

                    ElseIf Not String.IsNullOrEmpty(Filtro.FiltroCID10) Then
                        sb.Append(DBUtil.WhereAnd(bWhere))
                        ' The parameter list is built once and reused in both IN clauses, so the
                        ' same parameters serve all three levels below.
                        Dim listaCID10 As String = ParametrosLista(Filtro.FiltroCID10, "CID10_", oCmd)
                        ' The union matches codes in the list, their direct children (COD_PAI in
                        ' the list) and their grandchildren (parent's COD_PAI in the list). If the
                        ' list holds X, a code whose parent's parent is X also matches.
                        sb.AppendFormat(" {0}.COD_CID10 IN  ( ", aliasTabela)
                        sb.AppendLine("			SELECT COD_CID10 FROM CID10 WITH (NOLOCK) ")
                        sb.AppendFormat("			WHERE COD_CID10 in ({0}) OR COD_PAI in ({0}) ", listaCID10)
                        sb.AppendLine("		UNION ")
                        sb.AppendLine("		SELECT FILHO.COD_CID10 FROM CID10 FILHO  WITH (NOLOCK) ")
                        sb.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")
                        sb.AppendFormat("		WHERE PAI.COD_PAI in ({0}) ) ", listaCID10)
                    End If
                Else
                    Throw New ApplicationException("Filtro Tipo de socorros não disponível para esse relatório.")
                End If

            End If


            ' Each LocaisReports entry adds one subquery on CH.COD_ORIGEM, and the entries are
            ' OR-joined inside one pair of parentheses. Entries whose TipoLocais is not Regioes,
            ' Cidades or Bairros add nothing.
            If Filtro.FiltroLocais IsNot Nothing AndAlso Filtro.FiltroLocais.Count > 0 Then

                If oRelatorio.FiltrarLocais Then

                    sb.Append(DBUtil.WhereAnd(bWhere))
                    sb.Append("( ")


                    ' Here bP starts False and flips on the first appended entry, so each OR
                    ' follows the entries actually written rather than the loop position.
                    Dim bP As Boolean = False
                    For Each local As EVTADOR.LocaisReports In Filtro.FiltroLocais

                        If local.TipoLocais = eTipoLocais.Regioes Then
                            If Not bP Then
                                bP = True
                            Else
                                sb.Append(" OR ")
                            End If

                            ' Regions reach origin locations through the neighbourhood and the
                            ' region link table.
                            sb.Append(" CH.COD_ORIGEM IN  ")
                            sb.Append("        (SELECT L.COD_LOCAL ")
                            sb.Append("         FROM LOCAIS L WITH (NOLOCK) 	")
                            sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                            sb.Append("         INNER JOIN REGIOES_LOCAIS RL WITH (NOLOCK) ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                            sb.Append("         INNER JOIN REGIOES R WITH (NOLOCK) ON R.COD_REGIAO = RL.COD_REGIAO ")
                            ' Every entry shares the prefix Locais_, but the names stay distinct
                            ' because ParametrosLista numbers them by the command's current
                            ' parameter count.
                            sb.AppendFormat("         WHERE R.COD_REGIAO IN ( {0} ))	", ParametrosLista(local.Locais, "Locais_", oCmd))
                        End If

                        If local.TipoLocais = eTipoLocais.Cidades Then
                            If Not bP Then
                                bP = True
                            Else
                                sb.Append(" OR ")
                            End If

                            ' Cities are reached through the location's neighbourhood.
                            sb.Append(" CH.COD_ORIGEM IN  ")
                            sb.Append("        (SELECT L.COD_LOCAL ")
                            sb.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                            sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                            sb.Append("         INNER JOIN CIDADES C WITH (NOLOCK) ON C.COD_CIDADE = B.COD_CIDADE ")
                            sb.AppendFormat("         WHERE C.COD_CIDADE IN ( {0} ) )	", ParametrosLista(local.Locais, "Locais_", oCmd))

                        End If

                        If local.TipoLocais = eTipoLocais.Bairros Then
                            If Not bP Then
                                bP = True
                            Else
                                sb.Append(" OR ")
                            End If

                            ' Neighbourhoods match directly on the location's COD_BAIRRO.
                            sb.Append(" CH.COD_ORIGEM IN  ")
                            sb.Append("        (SELECT L.COD_LOCAL ")
                            sb.Append("         FROM LOCAIS L WITH (NOLOCK) ")
                            sb.Append("         INNER JOIN BAIRROS B WITH (NOLOCK) ON B.COD_BAIRRO = L.COD_BAIRRO ")
                            sb.AppendFormat("         WHERE B.COD_BAIRRO IN ( {0} ) )	", ParametrosLista(local.Locais, "Locais_", oCmd))

                        End If
                    Next
                    sb.Append(" ) ")

                Else
                    Throw New ApplicationException("Filtro Locais não disponível para esse relatório.")
                End If
            End If


            If Not String.IsNullOrEmpty(Filtro.FiltroDiasdaSemana) Then
                If oRelatorio.FiltrarDiaSemana Then
                    sb.Append(DBUtil.WhereAnd(bWhere))
                    sb.Append("( ")
                    ' DATEPART(weekday) numbering follows the SQL Server session's DATEFIRST
                    ' setting, so the day numbers in the list must use that same numbering.
                    sb.AppendFormat(" DATEPART(weekday, {1}.HORA_INICIO) IN ({0}) ) ", ParametrosLista(Filtro.FiltroDiasdaSemana, "DiasSemana_", oCmd), oRelatorio.NomeAliasTabelaLigacaoouChamado)

                Else
                    Throw New ApplicationException("Filtro Dia de Semana não disponível para esse relatório.")
                End If
            End If

            If Not String.IsNullOrEmpty(Filtro.FiltroHoras) Then
                If oRelatorio.FiltrarHoras Then
                    sb.Append(DBUtil.WhereAnd(bWhere))
                    sb.Append("( ")
                    ' CONVERT style 108 renders the time as hh:mi:ss. VARCHAR(5) keeps hh:mi, and
                    ' SUBSTRING takes the two-digit hour, so 09:35 gives '09'.
                    sb.AppendFormat(" SUBSTRING (CONVERT (VARCHAR (5), {1}.HORA_INICIO, 108), 1, 2) IN ({0}) )	", ParametrosLista(Filtro.FiltroHoras, "Horas_", oCmd), oRelatorio.NomeAliasTabelaLigacaoouChamado)
                Else
                    Throw New ApplicationException("Filtro Horas não disponível para esse relatório.")
                End If
            End If

            If Filtro.TurnoList IsNot Nothing AndAlso Filtro.TurnoList.Count > 0 Then
                If oRelatorio.FiltrarTurnos Then
                    ' Turns are delegated to FiltroPorTurno with the main alias and
                    ' eComando.cmdWhere; no WhereAnd is appended here before that call.
                    FiltroPorTurno(Filtro.TurnoList, sb, oCmd, oRelatorio.NomeAliasTabelaLigacaoouChamado, eComando.cmdWhere)
                Else
                    Throw New ApplicationException("Filtro Turnos não disponível para esse relatório.")
                End If
            End If


            'Filtro de Sexo
            If Filtro.Sexo IsNot Nothing AndAlso Not String.IsNullOrEmpty(Filtro.Sexo.Value) Then
                If oRelatorio.FiltrarSexo Then
                    sb.Append(DBUtil.WhereAnd(bWhere))
                    sb.Append(" P.SEXO = @SEXO ")
                    oCmd.Parameters.AddWithValue("@SEXO ", Filtro.Sexo.Value)
                Else
                    Throw New ApplicationException("Filtro Sexo não disponível para esse relatório.")
                End If
            End If


            'FiltroHospitais
            If (Filtro.HospitalOrigem IsNot Nothing AndAlso Filtro.HospitalOrigem.Value > 0) _
                   Or (Filtro.HospitalDestino IsNot Nothing AndAlso Filtro.HospitalDestino.Value > 0) Then

                ' The origin and destination conditions are independent and AND-joined when both
                ' are set. Each subquery looks for locations tied to the same call (L.COD_CHAMADO
                ' = CH.COD_CHAMADO) and to the chosen hospital, whose code is written into the
                ' text as a number.
                If oRelatorio.FiltrarHospitais Then

                    If Filtro.HospitalOrigem IsNot Nothing AndAlso Filtro.HospitalOrigem.Value > 0 Then
                        sb.Append(DBUtil.WhereAnd(bWhere))
                        sb.AppendFormat("   CH.COD_ORIGEM IN ( ")
                        sb.AppendFormat("                      SELECT L.COD_LOCAL ")
                        sb.AppendFormat("                      FROM  LOCAIS L ")
                        sb.AppendFormat("                            INNER JOIN HOSPITAIS HORIGEM ON HORIGEM.COD_HOSPITAL = L.COD_HOSPITAL ")
                        sb.AppendFormat("                      WHERE L.COD_CHAMADO = CH.COD_CHAMADO ")
                        sb.AppendFormat("                        AND HORIGEM.COD_HOSPITAL = {0}", Filtro.HospitalOrigem.Value)
                        sb.AppendFormat("                     ) ")
                    End If

                    If Filtro.HospitalDestino IsNot Nothing AndAlso Filtro.HospitalDestino.Value > 0 Then
                        sb.Append(DBUtil.WhereAnd(bWhere))
                        sb.AppendFormat("   CH.COD_DESTINO IN ( ")
                        sb.AppendFormat("                      SELECT L.COD_LOCAL ")
                        sb.AppendFormat("                      FROM  LOCAIS L ")
                        sb.AppendFormat("                            INNER JOIN HOSPITAIS HDESTINO ON HDESTINO.COD_HOSPITAL = L.COD_HOSPITAL ")
                        sb.AppendFormat("                      WHERE L.COD_CHAMADO = CH.COD_CHAMADO ")
                        sb.AppendFormat("                        AND HDESTINO.COD_HOSPITAL = {0}", Filtro.HospitalDestino.Value)
                        sb.AppendFormat("                     ) ")

                    End If

                Else
                    Throw New ApplicationException("Filtro Hospitais não disponível para esse relatório.")
                End If

            End If

            If Filtro.FaixaEtariaList IsNot Nothing AndAlso Filtro.FaixaEtariaList.Count > 0 Then
                If oRelatorio.FiltrarFaixasEtarias Then
                    ' Age bands are delegated to PreparaFaixasEtarias, which also receives
                    ' TipoDadosConsulta.
                    PreparaFaixasEtarias(Filtro.FaixaEtariaList, sb, oCmd, Filtro.TipoDadosConsulta, eComando.cmdWhere)
                Else
                    Throw New ApplicationException("Filtro Faixa Etária não disponível para esse relatório.")
                End If
            End If

            ' Unlike most filters here, the client type is applied without checking a report flag,
            ' using alias TC.
            If Filtro.TipoClienteCod.HasValue AndAlso Filtro.TipoClienteCod.Value > 0 Then

                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(" TC.COD_TIPO_CL = @TipoClienteCod ")

                oCmd.Parameters.AddWithValue("@TipoClienteCod ", Filtro.TipoClienteCod.Value)

            End If

            'FiltroMargemConfianca
            If Filtro.MargemDeConfianca IsNot Nothing AndAlso Not String.IsNullOrEmpty(Filtro.MargemDeConfianca.Value) Then

                If oRelatorio.FiltrarMargemConfianca Then

                    Dim ValorMargem As String = Filtro.MargemDeConfianca.Value
                    Dim ValorMargem1 As Integer = 0
                    Dim ValorMargem2 As Integer = 0
                    ' The margin is text of the form "low-high", so "30-120" gives 30 and 120; an
                    ' empty value or "0" adds nothing.
                    If ValorMargem <> String.Empty AndAlso ValorMargem <> "0" Then
                        ' The builder length and bWhere are saved before the connector is written,
                        ' so the connector can be undone if no condition follows it.
                        Dim tamanhoSb As Integer = sb.Length
                        Dim bWhereAnterior As Boolean = bWhere
                        sb.Append(DBUtil.WhereAnd(bWhere))
                        Dim tamanhoCondicao As Integer = sb.Length
                        ' The text is split on "-" and both parts go through CInt, so a value
                        ' without a dash, or with non-numeric parts, raises an exception here.
                        Dim slpit() As String = Split(ValorMargem, "-")
                        ValorMargem1 = CInt(slpit(0))
                        ValorMargem2 = CInt(slpit(1))
                        ' A zero on either side, as in "0-60", skips the condition.
                        If ValorMargem1 <> 0 AndAlso ValorMargem2 <> 0 Then


                            ' Each listed report type bounds its own duration strictly between the
                            ' two values; for "30-120" that means 30 < x < 120.
                            If oRelatorio.Tipo = eTipoRelatorio.RelatorioTempoRecepcaoAtendimento Then
                                ' Reception time here is the call's duration in seconds minus its
                                ' wait time.
                                sb.AppendFormat("   ( DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM)-li.tempo_espera > {0} AND DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM)-li.tempo_espera < {1} )  ", ValorMargem1, ValorMargem2)
                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTempoMedioAtendimento Then
                                sb.AppendFormat("   ( DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM) > {0} AND DATEDIFF(SECOND, LI.HORA_INICIO, LI.HORA_FIM) < {1} )  ", ValorMargem1, ValorMargem2)
                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTempoEsperaChamada Or oRelatorio.Tipo = eTipoRelatorio.RelatorioTempoEsperaLocalFTT Then
                                sb.AppendFormat("   ( LI.TEMPO_ESPERA > {0} AND LI.TEMPO_ESPERA < {1} )  ", ValorMargem1, ValorMargem2)


                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_Equipe Then
                                sb.AppendFormat("   ( D1.TEMPO_ACIONAMENTO > {0} AND D1.TEMPO_ACIONAMENTO < {1} )  ", ValorMargem1, ValorMargem2)
                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposPadraoAmbulanciasSOS_FTT Then
                                sb.AppendFormat("   ( D1.TEMPO_PARTIDA > {0} AND D1.TEMPO_PARTIDA < {1} )  ", ValorMargem1, ValorMargem2)
                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_Equipe Or oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposPadraoAmbulanciasNaoSOS_FTT Then
                                sb.AppendFormat("   ( D1.TEMPO_RESPOSTA > {0} AND D1.TEMPO_RESPOSTA < {1} )  ", ValorMargem1, ValorMargem2)
                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasSOS Or oRelatorio.Tipo = eTipoRelatorio.RelatorioTemposDistanciaEntreEquipesAmbulanciasNSOS Then
                                ' Distance reports sum departure, travel and on-site times,
                                ' counting missing parts as zero.
                                sb.AppendFormat("   ( ISNULL(D1.TEMPO_PARTIDA, 0) + ISNULL(D1.TEMPO_DESLOCAMENTO, 0) + ISNULL(D1.TEMPO_ATENDIMENTO_LOCAL, 0) > {0} AND ISNULL(D1.TEMPO_PARTIDA, 0) + ISNULL(D1.TEMPO_DESLOCAMENTO, 0) + ISNULL(D1.TEMPO_ATENDIMENTO_LOCAL, 0) < {1} )  ", ValorMargem1, ValorMargem2)

                            ElseIf oRelatorio.Tipo = eTipoRelatorio.RelatorioTempoRecepcao Then
                                ' The reception-time report sums seven parts from LT, LMR and D,
                                ' each with nulls counted as zero and rounded to int. It uses
                                ' BETWEEN, so here both bounds are inclusive.
                                sb.Append("  ( CAST( ROUND(     ")
                                sb.Append(" CAST(ROUND(ISNULL((LT.TEMPO_ESPERA ), 0), 0) AS INT) +    ")
                                sb.Append(" CAST(ROUND(ISNULL((DATEDIFF(S, LT.HORA_INICIO,LT.HORA_FIM) ), 0), 0) AS INT)  +   ")
                                sb.Append(" CAST(ROUND(ISNULL((LMR.TEMPO_ESPERA ), 0), 0) AS INT) +  ")
                                sb.Append(" CAST(ROUND(ISNULL((D.TEMPO_DECISAO ), 0), 0) AS INT) +   ")
                                sb.Append(" CAST(ROUND(ISNULL((D.TEMPO_ACIONAMENTO ), 0), 0) AS INT) +   ")
                                sb.Append(" CAST(ROUND(ISNULL((D.TEMPO_PARTIDA ), 0), 0) AS INT) +    ")
                                sb.Append(" CAST(ROUND(ISNULL((D.TEMPO_DESLOCAMENTO ), 0), 0) AS INT)   ")

                                sb.AppendFormat("  , 0) AS INT) between {0} and {1} ) ", ValorMargem1, ValorMargem2)

                            End If

                        End If
                        ' If nothing was appended after the connector (a zero bound, or a report
                        ' type not listed above), the builder is cut back to its saved length and
                        ' bWhere is restored, so no dangling connector remains.
                        If sb.Length = tamanhoCondicao Then
                            sb.Length = tamanhoSb
                            bWhere = bWhereAnterior
                        End If
                    End If


                Else
                    Throw New ApplicationException("Filtro Margem de Confiança não disponível para esse relatório.")
                End If

            End If


            ' In CID mode, a single sub-filter code expands to itself, its children and its
            ' grandchildren, as the CID10 list does above. Here it always uses alias D, and the
            ' number is written into the text.
            If oRelatorio.TipoSocorroCID = Relatorio.TipoClientesRelatorio.CID AndAlso Filtro.SubFiltroCodCID10.HasValue Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.AppendLine("		D.COD_CID10 in (")
                sb.AppendLine("			SELECT COD_CID10 FROM CID10 WITH (NOLOCK)")

                sb.AppendFormat("			WHERE COD_CID10 = {0} OR COD_PAI = {0} ", Filtro.SubFiltroCodCID10.Value.ToString)

                sb.AppendLine("		UNION")
                sb.AppendLine("		SELECT FILHO.COD_CID10 FROM CID10 FILHO  WITH (NOLOCK)")
                sb.AppendLine("			INNER JOIN CID10  AS PAI WITH (NOLOCK) ON FILHO.COD_PAI = PAI.COD_CID10 ")

                sb.AppendFormat("		WHERE PAI.COD_PAI = {0} ) ", Filtro.SubFiltroCodCID10.Value.ToString)
            End If


            'Filtra por sexo
            If Not String.IsNullOrWhiteSpace(Filtro.SubFiltroSexo) Then
                ' The sex sub-filter is applied without a report flag check and binds under a
                ' different name from @SEXO, so both can be present on the command.
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(" P.SEXO = @SUBFILTRO_SEXO ")
                oCmd.Parameters.AddWithValue("@SUBFILTRO_SEXO", Filtro.SubFiltroSexo)
            End If

        End If

    End Sub

    Private Shared Function ParametrosLista(ByVal lista As String, ByVal prefixo As String, ByVal oCmd As SqlClient.SqlCommand) As String

        Dim nomes As New System.Collections.Generic.List(Of String)

        For Each item As String In lista.Split(","c)
            Dim valor As String = item.Trim()
            If valor.Length = 0 Then
                Continue For
            End If

            ' Using the live count keeps names unique across calls as long as parameters are only
            ' added, so several lists with the same prefix can share one command.
            Dim nome As String = String.Format("@{0}{1}", prefixo, oCmd.Parameters.Count)
            Dim numero As Long

            ' Single-quoted items are unwrapped and doubled quotes reduced to one, so SQL-literal
            ' style input becomes a plain string value.
            If valor.Length >= 2 AndAlso valor.StartsWith("'") AndAlso valor.EndsWith("'") Then
                oCmd.Parameters.AddWithValue(nome, valor.Substring(1, valor.Length - 2).Replace("''", "'"))
            ElseIf Long.TryParse(valor, numero) Then
                ' Whole numbers that fit in Integer are bound as Integer and larger ones as Long,
                ' so AddWithValue infers int or bigint.
                If numero >= Integer.MinValue AndAlso numero <= Integer.MaxValue Then
                    oCmd.Parameters.AddWithValue(nome, CInt(numero))
                Else
                    oCmd.Parameters.AddWithValue(nome, numero)
                End If
            Else
                ' Any other unquoted text is rejected instead of being bound.
                Throw New ArgumentException("Valor inválido no filtro.")
            End If

            nomes.Add(nome)
        Next

        ' If every item is blank, the result is an empty string.
        Return String.Join(", ", nomes)

    End Function

    ''' <summary>
    ''' Reads a TreeNode of year nodes, each holding month nodes that hold day nodes, with a Date in
    ''' every Tag. It appends one DATEDIFF(DAY, start, end) for the checked span.
    ''' </summary>
    Protected Shared Sub CalculaDiasEntreDatas(ByVal oNodoData As Object, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand)

        '2009-2011 ( Mostra a diferença entre 2009 e 2011, ou seja considera 2010 por inteiro )
        '5/2010 a 6/2010 ( Mostra diferença entre 5/2010 e 6/2010, ou seja considera o 5/2010 por inteiro )
        '1/1/2010 a 20/12/2010 Mostra diferença entre 1/1/2010 e 20/12/2010, ou seja considera os dias por inteiro

        Dim vdtTmp As Date = Nothing
        ' Date.MinValue marks "not yet set". DataMinima takes the first checked node in tree
        ' order, and DataMaxima is overwritten by each later checked node, so the tree must list
        ' dates in ascending order.
        Dim DataMinima As Date = Nothing
        Dim DataMaxima As Date = Nothing
        Dim tmp As TreeNode
        Dim bDiferencaAnos As Boolean = False
        Dim bDiferencaMeses As Boolean = False
        Dim bDiferencaDias As Boolean = False

        Try

            ' With no tree, or nothing checked, nothing is appended.
            If oNodoData IsNot Nothing Then
                tmp = CType(oNodoData, TreeNode)
                ' A checked year covers the whole year, and its children are not examined. Months
                ' are read only under unchecked years, and days only under unchecked months.
                For nAno = 0 To tmp.Nodes.Count - 1
                    If tmp.Nodes(nAno).Checked Then
                        If DataMinima = Date.MinValue Then
                            DataMinima = CType(tmp.Nodes(nAno).Tag, Date)
                        End If
                        ' The end is exclusive: one unit past the last checked node.
                        DataMaxima = CType(tmp.Nodes(nAno).Tag, Date).AddYears(1)
                        bDiferencaAnos = True
                    Else
                        For nMes = 0 To tmp.Nodes(nAno).Nodes.Count - 1
                            If tmp.Nodes(nAno).Nodes(nMes).Checked Then
                                If DataMinima = Date.MinValue Then
                                    DataMinima = CType(tmp.Nodes(nAno).Nodes(nMes).Tag, Date)
                                End If
                                DataMaxima = CType(tmp.Nodes(nAno).Nodes(nMes).Tag, Date).AddMonths(1)
                                bDiferencaMeses = True
                            Else
                                For nDia = 0 To tmp.Nodes(nAno).Nodes(nMes).Nodes.Count - 1
                                    If tmp.Nodes(nAno).Nodes(nMes).Nodes(nDia).Checked Then
                                        If DataMinima = Date.MinValue Then
                                            DataMinima = CType(tmp.Nodes(nAno).Nodes(nMes).Nodes(nDia).Tag, Date)
                                        End If
                                        DataMaxima = CType(tmp.Nodes(nAno).Nodes(nMes).Nodes(nDia).Tag, Date).AddDays(1)
                                        bDiferencaDias = True
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' The coarsest level seen decides the format, so any checked year makes it a year
                ' span even if months or days elsewhere were checked. Example: checked years 2009
                ' and 2011 give DATEDIFF from 2009-01-01 to 2012-01-01.
                If bDiferencaAnos Then
                    sb.AppendFormat(" DATEDIFF(DAY, CONVERT(DATETIME, '{0}-01-01', 101), CONVERT(DATETIME, '{1}-01-01', 101) )  ", DataMinima.Year, DataMaxima.Year)
                ElseIf bDiferencaMeses Then
                    ' Checked months 5/2010 and 6/2010 give 2010-5-01 to 2010-7-01, which is 61
                    ' days.
                    sb.AppendFormat(" DATEDIFF(DAY, CONVERT(DATETIME, '{0}-{1}-01', 101), CONVERT(DATETIME, '{2}-{3}-01', 101) )   ", DataMinima.Year, DataMinima.Month, DataMaxima.Year, DataMaxima.Month)
                ElseIf bDiferencaDias Then
                    ' Checked days 1/1/2010 and 20/12/2010 give 2010-1-1 to 2010-12-21, which is
                    ' 354 days.
                    sb.AppendFormat(" DATEDIFF(DAY, CONVERT(DATETIME, '{0}-{1}-{2}', 101), CONVERT(DATETIME, '{3}-{4}-{5}', 101) ) ", DataMinima.Year, DataMinima.Month, DataMinima.Day, DataMaxima.Year, DataMaxima.Month, DataMaxima.Day)
                End If
            End If

        Catch ex As Exception
            ' Any failure inside, such as a Tag that is not a Date, is replaced by a new Exception
            ' whose message is built from ML.Valor with a fixed key.
            Throw New Exception(String.Format("{0}, Problemas diferença entre Datas.", ML.Valor("TabLIGACOESSingular")))
        End Try

    End Sub

End Class
