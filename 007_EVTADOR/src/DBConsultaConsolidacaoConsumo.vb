' Totals material consumption from MATERIAIS_CONSUMO and, when grouping by patient, attaches each
' patient's COD_CHAMADO. Consulta builds one SELECT whose column list and GROUP BY grow together
' from the Agrupamentos flags, adds the Filtro conditions from MontaFiltros and maps rows with
' CarregaDR. For each row BuscaCodChamadoPaciente opens its own connection to the Producao
' database, and to DataWarehouse when that gives 0. Errors are converted by ExceptionInConsulta
' and rethrown after the connection is finalized.
Imports System.Text
Imports TeldeRex

Public Class DBConsultaConsolidacaoConsumo

#Region "MONTA FILTROS"
    ''' <summary>
    ''' Consulta passes bWhere as True because its text already ends in a WHERE clause, so every
    ''' condition here is joined with AND. The registration window includes its start and excludes
    ''' its end: HorarioRegistroI = day 1 00:00 with HorarioRegistroF = day 2 00:00 selects exactly
    ''' day 1.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaConsolidacaoConsumo,
                                      ByRef sb As StringBuilder,
                                      ByRef oCmd As System.Data.SqlClient.SqlCommand,
                                      ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then

            If Filtro.CodEquipe.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @COD_EQUIPE ")
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", Filtro.CodEquipe)
            End If

            If Filtro.CodMT.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT = @COD_MT ")
                oCmd.Parameters.AddWithValue("@COD_MT", Filtro.CodMT)
            End If

            If Filtro.HorarioRegistroI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_REGISTRO >= @HorarioRegistroI ")
                oCmd.Parameters.AddWithValue("@HorarioRegistroI", Filtro.HorarioRegistroI)
            End If
            If Filtro.HorarioRegistroF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_REGISTRO < @HorarioRegistroF ")
                oCmd.Parameters.AddWithValue("@HorarioRegistroF", Filtro.HorarioRegistroF)
            End If

            ' Lote and Codigo are skipped when Nothing or empty, so an empty string never filters
            ' for blank values.
            If Not String.IsNullOrEmpty(Filtro.Lote) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LOTE = @Lote ")
                oCmd.Parameters.AddWithValue("@Lote", Filtro.Lote)
            End If
            If Not String.IsNullOrEmpty(Filtro.Codigo) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Codigo is turned, through MATERIAIS_TIPOS.CODIGO, into the set of COD_MT values
                ' carrying that code, and every one of them is included.
                sb.Append("	P.COD_MT IN (SELECT MT.COD_MT FROM MATERIAIS_TIPOS MT WHERE MT.CODIGO = @Codigo) ")
                oCmd.Parameters.AddWithValue("@Codigo", Filtro.Codigo)
            End If

        End If
    End Sub
#End Region ' MONTA FILTROS

#Region "CARREGA DR"
    ''' <summary>
    ''' Assigns only columns that are not DBNull, so groupings that were not asked for leave their
    ''' properties at the object's defaults. Every column read here must exist in the reader, so
    ''' Consulta always selects them, as typed NULLs when not grouped.
    ''' </summary>
    Public Shared Function CarregaDR(dr As SqlClient.SqlDataReader) As BOConsultaConsolidacaoConsumo
        Dim bo As New BOConsultaConsolidacaoConsumo
        If dr("COD_EQUIPE") IsNot DBNull.Value Then
            bo.CodEquipe = CType(dr("COD_EQUIPE"), Integer?)
        End If
        If dr("COD_FABRICANTE") IsNot DBNull.Value Then
            bo.CodFabricante = CType(dr("COD_FABRICANTE"), Integer?)
        End If
        If dr("COD_MT") IsNot DBNull.Value Then
            bo.CodMT = dr("COD_MT")
        End If
        If dr("COD_UM") IsNot DBNull.Value Then
            bo.CodUM = CType(dr("COD_UM"), Integer?)
        End If
        If dr("QUANTIDADE") IsNot DBNull.Value Then
            bo.Quantidade = dr("QUANTIDADE")
        End If
        If dr("LOTE") IsNot DBNull.Value Then
            bo.Lote = dr("LOTE")
        End If
        If dr("DATA_VALIDADE") IsNot DBNull.Value Then
            bo.Validade = CType(dr("DATA_VALIDADE"), Date?)
        End If
        Return bo
    End Function
#End Region ' CARREGA DR

#Region "CONSULTA"
    ''' <summary>
    ''' A Nothing Opcoes is replaced by a new BOOpcoes on the MAT database. A MaxReg above zero
    ''' limits the number of grouped rows returned.
    ''' </summary>
    Public Shared Function Consulta(Filtro As FiltroConsultaConsolidacaoConsumo,
                                    agrupamentos As BOConsultaConsolidacaoConsumo.Agrupamentos,
                                    Opcoes As BOOpcoes,
                                    Optional ByVal MaxReg As Integer = 0) _
                                    As List(Of BOConsultaConsolidacaoConsumo)

        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bWhere As Boolean = True
        Dim al As New List(Of BOConsultaConsolidacaoConsumo)
        If Opcoes Is Nothing Then
            Opcoes = New BOOpcoes
            Opcoes.UseDB = eDatabases.MAT
        End If
        Opcoes.InicializaConnection(ML.Valor("frmConsultaConsolidacaoConsumo_text"), eGenero.Masculino)
        Try

            Using oCmd As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder

                sb.Append("SELECT ")
                If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString)

                ' sempre serão necessários
                sb.Append(" P.COD_MT")
                sb.Append(",P.COD_UM")

                ' consulta por equipe
                If agrupamentos.Equipe Then
                    sb.Append(", P.COD_EQUIPE ")
                Else
                    ' Columns outside the chosen grouping come back as typed NULL constants, which
                    ' keeps the column set fixed for CarregaDR and keeps them out of the GROUP BY.
                    sb.Append(", CAST(NULL AS INT) AS COD_EQUIPE ")
                End If
                ' consulta por fabricante
                If agrupamentos.Fabricante Then
                    ' Under this grouping a NULL lot comes back as an empty string, so Lote is set
                    ' to "" rather than left unassigned, while the grouping still uses the raw
                    ' P.LOTE.
                    sb.Append(",ISNULL(P.LOTE, '') AS LOTE")
                    sb.Append(",P.DATA_VALIDADE")
                    sb.Append(", P.COD_FABRICANTE ")
                Else
                    sb.Append(", CAST(NULL AS VARCHAR) AS LOTE")
                    sb.Append(", CAST(NULL AS DATETIME) AS DATA_VALIDADE")
                    sb.Append(", CAST(NULL AS INT) AS COD_FABRICANTE ")
                End If
                ' consulta por chamado
                If agrupamentos.Chamado Then
                    sb.Append(", P.COD_PACIENTE ")
                Else
                    sb.Append(", CAST(NULL AS INT) AS COD_PACIENTE ")
                End If
                sb.Append(" ,SUM(P.QUANTIDADE) AS QUANTIDADE ")
                sb.Append(" FROM MATERIAIS_CONSUMO P ")
                ' A NULL NAO_UTILIZADO counts as used; only a nonzero flag removes a row from the
                ' totals.
                sb.Append("WHERE ISNULL(P.NAO_UTILIZADO,0) = 0 ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' Lists the same columns as the grouped select entries: with only Equipe set it is
                ' COD_MT, COD_UM, COD_EQUIPE, which gives one summed QUANTIDADE per material, unit
                ' and team.
                sb.Append(" GROUP BY ")
                sb.Append(" P.COD_MT ")
                sb.Append(",P.COD_UM ")
                ' consulta por equipe
                If agrupamentos.Equipe Then
                    sb.Append(", P.COD_EQUIPE ")
                End If
                ' consulta por fabricante
                If agrupamentos.Fabricante Then
                    sb.Append(",P.LOTE ")
                    sb.Append(",P.DATA_VALIDADE ")
                    sb.Append(", P.COD_FABRICANTE ")
                End If
                ' consulta por chamado
                If agrupamentos.Chamado Then
                    sb.Append(", COD_PACIENTE ")
                End If
                Using dr As IDataReader = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                    While dr.Read
                        Dim bo As BOConsultaConsolidacaoConsumo = DBConsultaConsolidacaoConsumo.CarregaDR(dr)
                        If agrupamentos.Chamado AndAlso
                            dr("COD_PACIENTE") IsNot DBNull.Value Then

                            ' Runs once per returned row on a separate connection. A result of 0
                            ' means no patient row, which triggers the DataWarehouse lookup; if
                            ' that also gives 0, CodChamado stays 0.
                            bo.CodChamado = BuscaCodChamadoPaciente(dr("COD_PACIENTE").ToString, eDatabases.Producao)

                            If Not bo.CodChamado Is Nothing AndAlso
                                bo.CodChamado = 0 Then

                                bo.CodChamado = BuscaCodChamadoPaciente(dr("COD_PACIENTE").ToString, eDatabases.DataWarehouse)

                            End If

                        End If

                        al.Add(bo)
                    End While
                End Using
            End Using
            'appl exception tratada
            '18/10/2010
        Catch ex As Exception
            appException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        'Fim do bloco de notificação de erro e limpeza de recursos
        Opcoes.FinalizaConnection(False)

        If Not appException Is Nothing Then
            Throw appException
        End If
        Return al
    End Function
#End Region

    ''' <summary>
    ''' Returns COD_CHAMADO from the first PACIENTES row for CodPaciente in the given database, or 0
    ''' when there is none, using its own BOOpcoes. A DBNull COD_CHAMADO becomes an empty string,
    ''' which Integer.Parse rejects, so that case ends in the converted exception rather than 0.
    ''' </summary>
    Private Shared Function BuscaCodChamadoPaciente(CodPaciente As String, UseDb As eDatabases) As Integer

        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim codChamado As Integer
        Dim Opcoes As BOOpcoes
        Opcoes = New BOOpcoes
        Opcoes.UseDB = UseDb
        Opcoes.InicializaConnection(ML.Valor("TabPACIENTESSingular"), eGenero.Masculino)
        Try

            Using oCmd As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder

                sb.Append("SELECT P.COD_CHAMADO ")
                sb.Append("FROM PACIENTES P ")
                sb.Append("WHERE P.COD_PACIENTE = @COD_PACIENTE ")
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente)
                Using dr As IDataReader = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                    If dr.Read() Then
                        codChamado = Integer.Parse(dr("COD_CHAMADO").ToString)
                    End If
                End Using
            End Using
            'appl exception tratada
            '18/10/2010
        Catch ex As Exception
            appException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        'Fim do bloco de notificação de erro e limpeza de recursos
        Opcoes.FinalizaConnection(False)

        If Not appException Is Nothing Then
            Throw appException
        End If
        Return codChamado

    End Function
End Class
