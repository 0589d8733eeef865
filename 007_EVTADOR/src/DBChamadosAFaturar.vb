' Loads calls whose CHAMADOS.SITUACAO is 5 as BOChamadosAFaturar objects, from either the
' production database or the data warehouse. CarregaChamadoFaturar picks the source and gets a
' base query from ConsultaChamadosAFatura. MontaFiltrosChamadosAFaturar then adds WHERE/AND
' clauses and parameters to the StringBuilder and SqlCommand held in a ChamadosAFaturar, and
' ExecutaConsulta runs the query and maps each row with CarregaDR. For the warehouse, each call
' found is queried again in production through ConsultaChamadosAFaturarDW to get its invoice
' number and date, and the two results are merged. Both query texts return the same sixteen column
' names, because CarregaDR reads every one of them by name.
Imports System.Data.SqlClient
Imports TeldeRex
Public Class DBChamadosAFaturar
    Friend BOChamadosAFaturar As Object

    ''' <summary>
    ''' Carries one query under construction between CarregaChamadoFaturar,
    ''' MontaFiltrosChamadosAFaturar and ExecutaConsulta. The StringBuilder and SqlCommand are
    ''' reference types, so text and parameters added by the filter method land in the caller's
    ''' objects. bWhere records whether the text already has a WHERE. The two flags turn on the
    ''' filters that need the C or P alias to exist in the query.
    ''' </summary>
    Class ChamadosAFaturar
        Public sb As System.Text.StringBuilder
        Public Filtro As FiltroFatura
        Public oCmd As SqlCommand
        ''' <summary>
        ''' Must be True when the base query already ends in a WHERE clause, so that the first
        ''' filter is joined with AND instead of a second WHERE.
        ''' </summary>
        Public bWhere As Boolean
        Public UseDB As eDatabases
        Public AplicarFiltroChamado As Boolean = False
        Public AplicarFiltroFatura As Boolean = False

        Public Sub New(ByVal _sb As System.Text.StringBuilder, ByVal _Filtro As FiltroFatura, ByVal _oCmd As SqlCommand, ByVal _bWhere As Boolean, ByVal _UseDB As eDatabases, ByVal _AplicarFiltroChamado As Boolean, ByVal _AplicarFiltroFatura As Boolean)
            sb = _sb
            Filtro = _Filtro
            oCmd = _oCmd
            bWhere = _bWhere
            UseDB = _UseDB
            AplicarFiltroChamado = _AplicarFiltroChamado
            AplicarFiltroFatura = _AplicarFiltroFatura
        End Sub
    End Class

    ''' <summary>
    ''' Returns Nothing when the main query finds no rows. With a transaction in oConfigConsulta,
    ''' the query runs on that transaction's connection and the connection is left open. Otherwise a
    ''' connection is opened here and released before the method returns or throws.
    ''' </summary>
    Public Shared Function CarregaChamadoFaturar(ByVal Filtro As FiltroFatura, ByVal oConfigConsulta As BOConfigConsulta) As List(Of BOChamadosAFaturar)
        Dim cn As SqlConnection = Nothing
        Dim sb As New System.Text.StringBuilder
        Dim oFault As ApplicationException = Nothing
        Dim lstChamados As List(Of BOChamadosAFaturar) = Nothing

        If oConfigConsulta.Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(oConfigConsulta.UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else
            cn = oConfigConsulta.Trans.Connection
        End If

        ' Any failure from here on is wrapped and held in oFault rather than thrown at once, so
        ' that the connection opened above is released first.
        Try
            Dim oCmd As New SqlCommand
            If oConfigConsulta.UseDB = eDatabases.DataWarehouse Then

                sb.Append(ConsultaChamadosAFatura(oConfigConsulta.nMaxReg, oConfigConsulta.UseDB))
                ' The call filters are on, but the invoice filter is off, because the warehouse
                ' query has no FATURAS join and so no P alias. bWhere is True because the text
                ' already ends with WHERE C.SITUACAO = 5.
                Dim ChamAFaturar As New ChamadosAFaturar(sb, Filtro, oCmd, True, oConfigConsulta.UseDB, True, False)
                MontaFiltrosChamadosAFaturar(ChamAFaturar)
                ' Ordinal 13 in the select list of ConsultaChamadosAFatura is C.COD_CHAMADO, so
                ' warehouse rows come back grouped by call.
                ChamAFaturar.sb.Append("ORDER BY 13 ")
                Dim oListChamadosDW = ExecutaConsulta(ChamAFaturar, cn, oConfigConsulta.Trans)

                If Not oListChamadosDW Is Nothing Then
                    lstChamados = New List(Of BOChamadosAFaturar)
                    ' The invoices are in production, not in the warehouse that cn reaches.
                    Dim cnProducao As SqlConnection = DBControl.GetDBConnection(eDatabases.Producao)
                    ' Each warehouse row triggers one production query. A main query with 50 rows
                    ' therefore costs 50 further round trips on cnProducao.
                    For Each oChamado In oListChamadosDW
                        ' This writes into the caller's FiltroFatura object, which keeps the
                        ' client code of the last call processed after the method returns.
                        Filtro.CodCliente = oChamado.CodCliente
                        ' The same SqlCommand is reused for every query. The filter method adds
                        ' the same parameter names again each time, so the previous set must be
                        ' removed first.
                        oCmd.Parameters.Clear()
                        sb = New Text.StringBuilder
                        ' The invoice data for each warehouse call is read from production. This
                        ' query has no C alias, so the call filters stay off, and the invoiced
                        ' filter is applied below: a call with invoice rows is invoiced.
                        sb.Append(ConsultaChamadosAFaturarDW(oChamado.CodChamado.Value, oConfigConsulta.nMaxReg, eDatabases.Producao))
                        Dim ChamFatDW As New ChamadosAFaturar(sb, Filtro, oCmd, True, eDatabases.Producao, False, False)
                        MontaFiltrosChamadosAFaturar(ChamFatDW)
                        ' The call runs with no transaction, because cnProducao is a separate
                        ' connection from any transaction passed in.
                        Dim oListChamadosDW2 = ExecutaConsulta(ChamFatDW, cnProducao, Nothing)
                        ' Worked example: Faturado = True and no invoice rows (list is Nothing)
                        ' gives True = True, so the call is skipped. Faturado = False with invoice
                        ' rows gives False = False, so it is skipped too. With Faturado unset,
                        ' every call is kept.
                        If Filtro.Faturado.HasValue AndAlso Filtro.Faturado.Value = (oListChamadosDW2 Is Nothing) Then Continue For

                        If Not oListChamadosDW2 Is Nothing Then

                            ' The production rows all carry the current call's code. So every
                            ' warehouse row with that code is paired with every invoice row, and a
                            ' call billed on two invoice items yields two result rows. The invoice
                            ' number, invoice date and CurrentDB come from production, and every
                            ' other field comes from the warehouse row.
                            Dim oTabTemp = (From oResult1 In oListChamadosDW
                            Join oResult2 In oListChamadosDW2
                            On oResult1.CodChamado Equals oResult2.CodChamado
                            Select New BOChamadosAFaturar With {.NomeCliente = oResult1.NomeCliente, .TipoCliente = oResult1.TipoCliente,
                                .CodCliente = oResult1.CodCliente, .CodChamado = oResult1.CodChamado,
                                .Motivo = oResult1.Motivo, .DataFatura = oResult2.DataFatura, .Origem = oResult1.Origem,
                                .Destino = oResult1.Destino, ._NF = oResult2._NF, .TipoAtendimento = oResult1.TipoAtendimento,
                                .Paciente = oResult1.Paciente, .Valor = oResult1.Valor, .HoraInicio = oResult1.HoraInicio,
                                .TipoEquipe = oResult1.TipoEquipe, .Decisao = oResult1.Decisao, .Remocao = oResult1.Remocao,
                                .CurrentDB = oResult2.CurrentDB}).ToList()

                            If Not oTabTemp Is Nothing Then

                                lstChamados.AddRange(oTabTemp)

                            End If
                        Else
                            ' The call has no invoice item, so the warehouse row is kept as it was
                            ' loaded, with its NF and DataFatura set to String.Empty by CarregaDR.
                            lstChamados.Add(oChamado)
                        End If
                    Next
                    ' The production connection is released only after every call has been
                    ' processed.
                    DBControl.ReleaseDBConnection(cnProducao)
                End If
            Else

                sb.Append(ConsultaChamadosAFatura(oConfigConsulta.nMaxReg, eDatabases.Producao))
                ' Production has the FATURAS join, so both the call filters and the invoiced
                ' filter can be applied directly in SQL here.
                Dim ChamAFaturar As New ChamadosAFaturar(sb, Filtro, oCmd, True, oConfigConsulta.UseDB, True, True)
                MontaFiltrosChamadosAFaturar(ChamAFaturar)
                ' Ordinal 6 in the select list is the Origem column.
                ChamAFaturar.sb.Append("ORDER BY 6 ")
                lstChamados = ExecutaConsulta(ChamAFaturar, cn, oConfigConsulta.Trans)
            End If
            ' The command is disposed here only after both branches have finished with it, because
            ' the warehouse branch reuses it inside its loop.
            oCmd.Dispose()
            oCmd = Nothing
        Catch ex As Exception
            oFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        ' A connection that belongs to the caller's transaction is not released here, because the
        ' transaction still needs it.
        If oConfigConsulta.Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not oFault Is Nothing Then
            Throw oFault
        End If
        Return lstChamados
    End Function
    ''' <summary>
    ''' Always ends with WHERE C.SITUACAO = 5 and no ORDER BY, so callers append filters with AND
    ''' and then their own ordering. In production the ITENS_FATURAS and FATURAS joins are left
    ''' outer joins. A call with no invoice item therefore gives one row with empty NF, and a call
    ''' with several items gives one row per item.
    ''' </summary>
    Protected Shared Function ConsultaChamadosAFatura(nMaxReg As Integer, Optional UseDB As eDatabases = eDatabases.Producao) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT	")

        ' Zero or a negative nMaxReg means no row limit.
        If nMaxReg > 0 Then
            sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        Dim BaseDW As String = String.Empty
        ' For the warehouse, every table gets a prefix: SAPH_Historico.<UserDW>.dbo. through the
        ' linked server, otherwise <UserDW>.dbo. In production the prefix stays empty, so table
        ' names resolve in the connection's own database.
        If UseDB = eDatabases.DataWarehouse Then
            If DBControl.UtilizarLinkServer Then
                BaseDW = String.Format("SAPH_Historico.{0}.dbo.", DBControl.UserDW)
            Else
                BaseDW = String.Format("{0}.dbo.", DBControl.UserDW)
            End If
        End If

        If UseDB = eDatabases.Producao Then
            sb.Append(" ISNULL(P.NF, '') AS NF, ")
            ' Style 103 formats the date as dd/mm/yyyy text, so DATA_FATURA reaches CarregaDR as a
            ' string.
            sb.Append(" ISNULL(CONVERT(VARCHAR, P.DATA, 103), '') AS DATA_FATURA, ")
        Else
            sb.Append(" NULL AS NF, ")
            sb.Append(" NULL AS DATA_FATURA, ")
        End If
        sb.Append(" ISNULL(PC.NOME_CLIENTE, '') AS NOME_CLIENTE, ")
        sb.Append(" TC.NOME AS TIPO_CLIENTE, ")
        ' With MOTIVO 2 the text is transport type/transport motive. Otherwise it is the parent
        ' description of the type-2 decision's TIPOS_SOCORRO row. If that is null, it becomes
        ' parent description/description of the type-1 decision's row, and it is empty when all of
        ' these are missing.
        sb.Append(String.Format(" CASE C.MOTIVO WHEN 2 THEN ISNULL(   (TP.NOME+'/'+MT.NOME), '') ELSE ISNULL((SELECT DESCRICAO FROM {0}TIPOS_SOCORRO WHERE COD_TS = TS2.COD_PAI), ISNULL(((SELECT DESCRICAO FROM {0}TIPOS_SOCORRO WHERE COD_TS = TS3.COD_PAI)+'/'+TS3.DESCRICAO), '')) END AS TIPO_ATENDIMENTO, ", BaseDW))
        sb.Append(" CASE C.MOTIVO WHEN 2 THEN ISNULL(HO.NOME, '') ELSE '' END  AS 'Origem', ")
        ' With MOTIVO 0 or 1 the destination is the hospital chosen in the latest type-2 decision.
        ' With MOTIVO 2 it is the hospital of the call's destination location, and with any other
        ' MOTIVO it is empty.
        sb.Append(" ISNULL(CASE C.MOTIVO WHEN 0 THEN H.NOME WHEN 1 THEN H.NOME WHEN 2 THEN HD.NOME ELSE '' END, '') AS 'Destino', ")
        sb.Append(" C.MOTIVO, ")
        sb.Append(" PC.COD_CLIENTE, ")
        sb.Append(" PC.NOME AS Paciente, ")
        sb.Append(" ISNULL(C.VALOR, '') AS VALOR, ")
        sb.Append(" CONVERT(VARCHAR, C.HORA_INICIO,103) AS HORA_INICIO, ")
        sb.Append(" C.COD_CHAMADO, ")
        sb.Append(" ISNULL(TE.NOME, '') AS TIPO_EQUIPE, ")
        sb.Append(" D.DECISAO, ")
        sb.Append(" D2.DECISAO as REMOCAO ")
        sb.Append(String.Format("FROM	{0}CHAMADOS C ", BaseDW))
        sb.Append(String.Format("     INNER JOIN {0}PACIENTES PC ON C.COD_CHAMADO = PC.COD_CHAMADO ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_CLIENTES TC ON PC.TIPO_CLIENTE = TC.COD_TIPO_CL ", BaseDW))
        If UseDB = eDatabases.Producao Then
            sb.Append(String.Format("     LEFT OUTER JOIN {0}CLIENTES CL ON CL.COD_CLIENTE = PC.COD_CLIENTE ", BaseDW))
        End If
        ' D2 is the patient's type-2 decision with the highest COD_DECISAO, so each patient row
        ' joins to at most that one decision.
        sb.Append(String.Format("     LEFT OUTER JOIN {0}DECISOES D2 ON D2.COD_PACIENTE = PC.COD_PACIENTE AND D2.COD_DECISAO IN " &
                            " (SELECT MAX(D3.COD_DECISAO) " &
                            " FROM {0}DECISOES D3 WHERE D3.COD_PACIENTE = PC.COD_PACIENTE AND D3.TIPO_DECISAO = 2 ) ", BaseDW))
        ' D is likewise the patient's single type-1 decision with the highest COD_DECISAO.
        sb.Append(String.Format("     LEFT OUTER JOIN {0}DECISOES D ON D.COD_PACIENTE = PC.COD_PACIENTE AND D.COD_DECISAO IN " &
                            " (SELECT MAX(D3.COD_DECISAO) " &
                            " FROM {0}DECISOES D3 WHERE D3.COD_PACIENTE = PC.COD_PACIENTE AND D3.TIPO_DECISAO = 1 ) ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}HOSPITAIS H ON H.COD_HOSPITAL = D2.COD_HOSPITAL_DESTINO ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}LOCAIS LD ON LD.COD_LOCAL = C.COD_DESTINO ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}HOSPITAIS HD ON HD.COD_HOSPITAL = LD.COD_HOSPITAL ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}LOCAIS LO ON LO.COD_LOCAL = C.COD_ORIGEM ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}HOSPITAIS HO ON HO.COD_HOSPITAL = LO.COD_HOSPITAL ", BaseDW))
        If UseDB = eDatabases.Producao Then
            sb.Append(String.Format("     LEFT OUTER JOIN {0}ITENS_FATURAS ITF ON C.COD_CHAMADO = ITF.COD_CHAMADO ", BaseDW))
            sb.Append(String.Format("     LEFT OUTER JOIN {0}FATURAS P ON ITF.COD_FATURA = P.COD_FATURA ", BaseDW))
        End If
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_TRANSPORTE TP WITH (NOLOCK) ON TP.COD_TPTRAN = D.COD_TPTRAN ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}MOTIVOS_TRANSPORTE MT WITH (NOLOCK) ON MT.COD_MOTRAN  = D.COD_MOTIVO_TRANSPORTE ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_SOCORRO TS2 ON TS2.COD_TS = D2.COD_TS ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_SOCORRO TS3 ON TS3.COD_TS = D.COD_TS ", BaseDW))
        ' One team per row: the type-2 decision's, else the type-1 decision's.
        sb.Append(String.Format("     LEFT OUTER JOIN {0}EQUIPES EQ ON EQ.COD_EQUIPE = ISNULL(D2.COD_EQUIPE, D.COD_EQUIPE) ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE ", BaseDW))

        sb.Append("WHERE C.SITUACAO = 5 ")

        Return sb.ToString

    End Function
    ''' <summary>
    ''' Builds a per-call query that returns only invoice data, meaning the call code, client name
    ''' and type, NF and invoice date. The other columns are NULL so that CarregaDR finds every name
    ''' it reads. CarregaChamadoFaturar calls it with Producao, which leaves BaseDW empty. The inner
    ''' join on ITENS_FATURAS means a call with no invoice item returns no rows.
    ''' </summary>
    Protected Shared Function ConsultaChamadosAFaturarDW(CodChamado As Integer, nMaxReg As Integer, Optional UseDB As eDatabases = eDatabases.Producao) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT	")

        If nMaxReg > 0 Then
            sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        Dim BaseDW As String = String.Empty
        If UseDB = eDatabases.DataWarehouse Then
            If DBControl.UtilizarLinkServer Then
                BaseDW = String.Format("SAPH_Historico.{0}.dbo.", DBControl.UserDW)
            Else
                BaseDW = String.Format("{0}.dbo.", DBControl.UserDW)
            End If
        End If
        sb.Append(" ITF.COD_CHAMADO, ")
        sb.Append(" ISNULL(PC.NOME_CLIENTE, '') AS NOME_CLIENTE, ")
        sb.Append(" TC.NOME AS TIPO_CLIENTE, ")
        ' There is no ISNULL fallback on the joined values here. A matching ITENS_FATURAS row with
        ' no FATURAS row still gives '' for NF and the date.
        sb.Append(" ISNULL(P.NF, '') AS NF, ")
        sb.Append(" ISNULL(CONVERT(VARCHAR, P.DATA, 103), '') AS DATA_FATURA, ")
        sb.Append(" NULL AS TIPO_ATENDIMENTO, ")
        sb.Append(" NULL AS Origem, ")
        sb.Append(" NULL AS Destino, ")
        sb.Append(" NULL AS MOTIVO, ")
        sb.Append(" NULL AS COD_CLIENTE, ")
        sb.Append(" NULL AS Paciente, ")
        sb.Append(" NULL AS VALOR, ")
        sb.Append(" NULL AS HORA_INICIO, ")
        sb.Append(" NULL AS TIPO_EQUIPE, ")
        sb.Append(" NULL AS DECISAO, ")
        sb.Append(" NULL AS REMOCAO ")
        sb.Append(String.Format("FROM	{0}ITENS_FATURAS ITF ", BaseDW))
        ' A migrated call's patients are only in the warehouse, so PACIENTES is read there.
        sb.Append(String.Format("     INNER JOIN {0}.dbo.PACIENTES PC ON ITF.COD_CHAMADO = PC.COD_CHAMADO ", DBControl.DatabaseFrom))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}FATURAS P ON ITF.COD_FATURA = P.COD_FATURA ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}CLIENTES CL ON CL.COD_CLIENTE = PC.COD_CLIENTE ", BaseDW))
        sb.Append(String.Format("     LEFT OUTER JOIN {0}TIPOS_CLIENTES TC ON PC.TIPO_CLIENTE = TC.COD_TIPO_CL ", BaseDW))
        ' CodChamado is an Integer, so only digits are formatted into the text. The trailing WHERE
        ' lets the filter method continue with AND.
        sb.Append(String.Format("WHERE ITF.COD_CHAMADO = {0} ", CodChamado))
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Each filter that is set adds one condition and one parameter, preceded by WHERE the first
    ''' time and AND after that, and bWhere is updated along the way. A Nothing Filtro adds nothing.
    ''' VB compares a Nothing string equal to String.Empty, so unset text filters are skipped as
    ''' well.
    ''' </summary>
    Protected Shared Sub MontaFiltrosChamadosAFaturar(ByVal oChamadosAFaturar As ChamadosAFaturar)
        If Not oChamadosAFaturar.Filtro Is Nothing Then
            If oChamadosAFaturar.Filtro.CodClienteChamado <> String.Empty Then
                If Not oChamadosAFaturar.bWhere Then
                    oChamadosAFaturar.sb.Append(" WHERE ")
                    oChamadosAFaturar.bWhere = True
                Else
                    oChamadosAFaturar.sb.Append(" AND ")
                End If
                ' No wildcards are added here, so LIKE matches exactly unless the caller's value
                ' already contains % or _.
                oChamadosAFaturar.sb.Append("	PC.COD_CLIENTE LIKE @CodClienteChamado ")
                oChamadosAFaturar.oCmd.Parameters.AddWithValue("@CodClienteChamado", oChamadosAFaturar.Filtro.CodClienteChamado)
            End If
            If oChamadosAFaturar.Filtro.NomeCliente <> String.Empty Then
                If Not oChamadosAFaturar.bWhere Then
                    oChamadosAFaturar.sb.Append(" WHERE ")
                    oChamadosAFaturar.bWhere = True
                Else
                    oChamadosAFaturar.sb.Append(" AND ")
                End If
                oChamadosAFaturar.sb.Append("	PC.NOME_CLIENTE LIKE @NomeCliente ")
                oChamadosAFaturar.oCmd.Parameters.AddWithValue("@NomeCliente", oChamadosAFaturar.Filtro.NomeCliente)
            End If
            If oChamadosAFaturar.Filtro.NomePaciente <> String.Empty Then
                If Not oChamadosAFaturar.bWhere Then
                    oChamadosAFaturar.sb.Append(" WHERE ")
                    oChamadosAFaturar.bWhere = True
                Else
                    oChamadosAFaturar.sb.Append(" AND ")
                End If
                oChamadosAFaturar.sb.Append("	PC.NOME LIKE @NomePaciente ")
                oChamadosAFaturar.oCmd.Parameters.AddWithValue("@NomePaciente", oChamadosAFaturar.Filtro.NomePaciente)
            End If
            If Not oChamadosAFaturar.Filtro.TipoCliente Is Nothing Then
                If Not oChamadosAFaturar.bWhere Then
                    oChamadosAFaturar.sb.Append(" WHERE ")
                    oChamadosAFaturar.bWhere = True
                Else
                    oChamadosAFaturar.sb.Append(" AND ")
                End If
                oChamadosAFaturar.sb.Append("	TC.COD_TIPO_CL = @TipoCliente ")
                oChamadosAFaturar.oCmd.Parameters.AddWithValue("@TipoCliente", oChamadosAFaturar.Filtro.TipoCliente.Value)
            End If
            ' These conditions use the C alias, which only ConsultaChamadosAFatura defines. That
            ' is why CarregaChamadoFaturar turns them off for the per-call production query.
            If oChamadosAFaturar.AplicarFiltroChamado Then
                If Not oChamadosAFaturar.Filtro.CodChamado Is Nothing Then
                    If Not oChamadosAFaturar.bWhere Then
                        oChamadosAFaturar.sb.Append(" WHERE ")
                        oChamadosAFaturar.bWhere = True
                    Else
                        oChamadosAFaturar.sb.Append(" AND ")
                    End If
                    oChamadosAFaturar.sb.Append("	C.COD_CHAMADO = @CodChamado ")
                    oChamadosAFaturar.oCmd.Parameters.AddWithValue("@CodChamado", oChamadosAFaturar.Filtro.CodChamado.Value)
                End If
                If Not oChamadosAFaturar.Filtro.Situacao Is Nothing Then
                    If Not oChamadosAFaturar.bWhere Then
                        oChamadosAFaturar.sb.Append(" WHERE ")
                        oChamadosAFaturar.bWhere = True
                    Else
                        oChamadosAFaturar.sb.Append(" AND ")
                    End If
                    oChamadosAFaturar.sb.Append("	C.SITUACAO = @Situacao ")
                    oChamadosAFaturar.oCmd.Parameters.AddWithValue("@Situacao", oChamadosAFaturar.Filtro.Situacao.Value)
                End If
                If Not oChamadosAFaturar.Filtro.DataChamadoI Is Nothing Then
                    If Not oChamadosAFaturar.bWhere Then
                        oChamadosAFaturar.sb.Append(" WHERE ")
                        oChamadosAFaturar.bWhere = True
                    Else
                        oChamadosAFaturar.sb.Append(" AND ")
                    End If
                    ' Both date bounds are inclusive. With only DataChamadoI set, every call from
                    ' that moment on matches.
                    oChamadosAFaturar.sb.Append("	C.HORA_INICIO >= @DataChamadoI ")
                    oChamadosAFaturar.oCmd.Parameters.AddWithValue("@DataChamadoI", oChamadosAFaturar.Filtro.DataChamadoI.Value)
                End If
                If Not oChamadosAFaturar.Filtro.DataChamadoF Is Nothing Then
                    If Not oChamadosAFaturar.bWhere Then
                        oChamadosAFaturar.sb.Append(" WHERE ")
                        oChamadosAFaturar.bWhere = True
                    Else
                        oChamadosAFaturar.sb.Append(" AND ")
                    End If
                    oChamadosAFaturar.sb.Append("	C.HORA_INICIO <= @DataChamadoF ")
                    oChamadosAFaturar.oCmd.Parameters.AddWithValue("@DataChamadoF", oChamadosAFaturar.Filtro.DataChamadoF.Value)
                End If
            End If
            ' This condition uses the P alias, which exists only in the production version of
            ' ConsultaChamadosAFatura and in ConsultaChamadosAFaturarDW.
            If oChamadosAFaturar.AplicarFiltroFatura Then
                If Not oChamadosAFaturar.Filtro.Faturado Is Nothing Then
                    If Not oChamadosAFaturar.bWhere Then
                        oChamadosAFaturar.sb.Append(" WHERE ")
                        oChamadosAFaturar.bWhere = True
                    Else
                        oChamadosAFaturar.sb.Append(" AND ")
                    End If
                    ' Faturado = True keeps rows joined to an invoice, and False keeps rows
                    ' without one.
                    If oChamadosAFaturar.Filtro.Faturado.Value Then
                        oChamadosAFaturar.sb.Append("	P.COD_FATURA IS NOT NULL ")
                    Else
                        oChamadosAFaturar.sb.Append("	P.COD_FATURA IS NULL ")
                    End If
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Runs the query held in oChamadosAFaturar on its own SqlCommand, so the parameters added by
    ''' the filter method go with it. The list is created only when the first row is read, so a
    ''' query with no rows returns Nothing rather than an empty list. Trans is cast to
    ''' SqlTransaction and must belong to oConn.
    ''' </summary>
    Protected Shared Function ExecutaConsulta(ByVal oChamadosAFaturar As ChamadosAFaturar, ByVal oConn As SqlConnection, ByVal Trans As Object) As List(Of BOChamadosAFaturar)

        Dim oCmd As New SqlCommand
        Dim oDR As SqlDataReader = Nothing
        Dim lst As List(Of BOChamadosAFaturar) = Nothing
        Try
            ' The command created on the declaration line is replaced here by the one carrying the
            ' filter parameters.
            oCmd = oChamadosAFaturar.oCmd
            oCmd.CommandText = oChamadosAFaturar.sb.ToString
            oCmd.Connection = oConn
            If Not Trans Is Nothing Then
                oCmd.Transaction = CType(Trans, SqlTransaction)
            End If
            oDR = oCmd.ExecuteReader

            While oDR.Read

                Dim obj As New BOChamadosAFaturar
                ' Each object records the database it was read from. In the warehouse flow that is
                ' Producao for the per-call invoice rows.
                obj._DefaultDB = oChamadosAFaturar.UseDB

                If lst Is Nothing Then
                    lst = New List(Of BOChamadosAFaturar)
                End If

                CarregaDR(oDR, obj)
                lst.Add(obj)

            End While

            oDR.Close()

            Return lst
        Catch ex As Exception
            ' On failure the reader is closed before the exception is rethrown, so the connection
            ' can still be released by the caller.
            DBControl.FechaDataReader(oDR)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Maps one row into obj by column name. Text columns turn DBNull into String.Empty, while
    ''' numeric columns turn DBNull into Nothing. SqlDataReader falls back to a case-insensitive
    ''' name match, which is how ORIGEM and PACIENTE find the Origem and Paciente aliases.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChamadosAFaturar)

        If oDR("NOME_CLIENTE") IsNot DBNull.Value Then
            obj._NomeCliente = CStr(oDR("NOME_CLIENTE"))
        Else
            obj._NomeCliente = String.Empty
        End If
        If oDR("TIPO_CLIENTE") IsNot DBNull.Value Then
            obj._TipoCliente = CStr(oDR("TIPO_CLIENTE"))
        Else
            obj._TipoCliente = String.Empty
        End If
        If oDR("NF") IsNot DBNull.Value Then
            obj._NF = CStr(oDR("NF"))
        Else
            obj._NF = String.Empty
        End If
        If oDR("DATA_FATURA") IsNot DBNull.Value Then
            obj.DataFatura = CStr(oDR("DATA_FATURA"))
        Else
            obj.DataFatura = String.Empty
        End If
        If oDR("TIPO_ATENDIMENTO") IsNot DBNull.Value Then
            obj._TipoAtendimento = CStr(oDR("TIPO_ATENDIMENTO"))
        Else
            obj._TipoAtendimento = String.Empty
        End If
        If oDR("ORIGEM") IsNot DBNull.Value Then
            obj._Origem = CStr(oDR("ORIGEM"))
        Else
            obj._Origem = String.Empty
        End If
        If oDR("DESTINO") IsNot DBNull.Value Then
            obj._Destino = CStr(oDR("DESTINO"))
        Else
            obj._Destino = String.Empty
        End If
        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj._Motivo = CType(oDR("MOTIVO"), Integer?)
        Else
            obj._Motivo = Nothing
        End If
        If oDR("COD_CLIENTE") IsNot DBNull.Value Then
            obj._CodCliente = CStr(oDR("COD_CLIENTE"))
        Else
            obj._CodCliente = String.Empty
        End If
        If oDR("PACIENTE") IsNot DBNull.Value Then
            obj._Paciente = CStr(oDR("PACIENTE"))
        Else
            obj._Paciente = String.Empty
        End If
        If oDR("VALOR") IsNot DBNull.Value Then
            ' CType here unboxes the value from the reader, so the VALOR column must come back as
            ' a type that converts to Decimal.
            obj._Valor = CType(oDR("VALOR"), Decimal?)
        Else
            obj._Valor = Nothing
        End If
        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            obj._HoraInicio = CStr(oDR("HORA_INICIO"))
        Else
            obj._HoraInicio = String.Empty
        End If
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            ' The value is assigned without any conversion, unlike the other numeric columns.
            obj._CodChamado = (oDR("COD_CHAMADO"))
        Else
            obj._CodChamado = Nothing
        End If
        If oDR("TIPO_EQUIPE") IsNot DBNull.Value Then
            obj._TipoEquipe = CStr(oDR("TIPO_EQUIPE"))
        Else
            obj._TipoEquipe = String.Empty
        End If
        If oDR("DECISAO") IsNot DBNull.Value Then
            obj._Decisao = CType(oDR("DECISAO"), Integer?)
        Else
            obj._Decisao = Nothing
        End If
        If oDR("REMOCAO") IsNot DBNull.Value Then
            ' REMOCAO is the DECISAO value of the type-2 decision (D2), while DECISAO above comes
            ' from the type-1 decision (D).
            obj._Remocao = CType(oDR("REMOCAO"), Integer?)
        Else
            obj._Remocao = Nothing
        End If

    End Sub
End Class
