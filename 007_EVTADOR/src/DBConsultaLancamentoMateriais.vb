' Runs two read-only SQL queries against the materials database: one lists patients with the start
' time of their call, and the other lists consumed material records with a status label. Each
' public Consulta method opens the connection through Opcoes and builds the SELECT text in a
' StringBuilder. It then hands that builder and the same command to a MontaFiltros helper, which
' appends conditions and binds parameters. Each reader row is mapped through the matching Carrega
' method. The ByRef bWhere flag decides whether the next condition opens with WHERE or AND. Errors
' are converted by Opcoes, the connection is finalized, and only then is the converted exception
' rethrown.
Imports TeldeRex

Public Class DBConsultaLancamentoMateriais

    ''' <summary>
    ''' Adds up to three conditions in a fixed order: start date, end date, then the patient list.
    ''' Each is skipped when its filter value is absent. A Nothing filter leaves both the SQL and
    ''' the command untouched. bWhere is ByRef, so once one condition emits WHERE, the later ones
    ''' and the caller see True and use AND.
    ''' </summary>
    Protected Shared Sub MontaFiltrosPacientes(ByVal Filtro As FiltroConsultaLancamentoMateriais, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            If Filtro.DataAtendimentoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The date range is half-open, with the start inclusive here and the end exclusive
                ' below. An end value of the next day at midnight therefore covers the whole last
                ' day without double-counting.
                sb.Append("	C.HORA_INICIO >= @DataAtendimentoI ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoI", Filtro.DataAtendimentoI.Value)
            End If
            If Filtro.DataAtendimentoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_INICIO < @DataAtendimentoF ")
                oCmd.Parameters.AddWithValue("@DataAtendimentoF", Filtro.DataAtendimentoF.Value)
            End If

            If Filtro.ListaCodPaciente IsNot Nothing AndAlso Filtro.ListaCodPaciente.Count > 0 Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                Dim sbCod As New Text.StringBuilder()
                ' Each code gets a leading comma, so a list of 5 and 12 builds ",5,12".
                For Each c As Integer In Filtro.ListaCodPaciente
                    sbCod.AppendFormat(",{0}", c)
                Next
                ' The earlier Count > 0 check guarantees at least one code, so Substring(1) always
                ' has a comma to drop. The ",5,12" example becomes " P.COD_PACIENTE IN ( 5,12 ) ".
                ' Codes are inlined as integers rather than bound as parameters.
                sb.AppendFormat(" P.COD_PACIENTE IN ( {0} ) ", sbCod.ToString.Substring(1))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds the consumption filters in order: team, JCP, MT, date range, lot, patient list, then
    ''' Motivo. ConsultaConsumo passes bWhere as True because its base query already ends in a WHERE
    ''' clause, so every condition appended here starts with AND.
    ''' </summary>
    Protected Shared Sub MontaFiltrosConsumo(ByVal Filtro As FiltroConsultaLancamentoMateriais, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodEquipe.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @COD_EQUIPE ")
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", Filtro.CodEquipe.Value)
            End If

            If Filtro.CodJCP.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	JCP.COD_JCP = @CodJCP ")
                oCmd.Parameters.AddWithValue("@CodJCP", Filtro.CodJCP.Value)
            End If

            If Filtro.CodMT.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT = @CodMT ")
                oCmd.Parameters.AddWithValue("@CodMT", Filtro.CodMT.Value)
            End If

            If Filtro.DataConsumoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' As with the patient dates, the start is inclusive and the end below is
                ' exclusive, both on the registration timestamp.
                sb.Append("	P.DATAHORA_REGISTRO >= @DataConsumoI ")
                oCmd.Parameters.AddWithValue("@DataConsumoI", Filtro.DataConsumoI.Value)
            End If
            If Filtro.DataConsumoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_REGISTRO < @DataConsumoF ")
                oCmd.Parameters.AddWithValue("@DataConsumoF", Filtro.DataConsumoF.Value)
            End If

            ' An empty lot string is treated the same as Nothing and adds no condition.
            If String.IsNullOrEmpty(Filtro.Lote) = False Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LOTE = @Lote ")
                oCmd.Parameters.AddWithValue("@Lote", Filtro.Lote)
            End If

            If Filtro.ListaCodPaciente IsNot Nothing AndAlso Filtro.ListaCodPaciente.Count > 0 Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                Dim sbCod As New Text.StringBuilder()
                For Each c As Integer In Filtro.ListaCodPaciente
                    sbCod.AppendFormat(",{0}", c)
                Next
                sb.AppendFormat(" P.COD_PACIENTE IN ( {0} ) ", sbCod.ToString.Substring(1))
            End If

            ' Motivo binds no parameter and only tests COD_USUARIO for null.
            If Filtro.Motivo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A value of 0 keeps rows that have a user code, which the SELECT labels
                ' 'Atendido'. Any other value keeps rows with a null user code, labeled 'Em
                ' Atendimento'.
                If Filtro.Motivo.Value = 0 Then
                    sb.AppendFormat(" P.COD_USUARIO IS NOT NULL ")
                Else
                    sb.AppendFormat(" P.COD_USUARIO IS NULL ")
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' When Opcoes is Nothing, the method falls back to the MAT database. A MaxReg of zero or less
    ''' adds no TOP clause. bWhere starts False because this base query has no WHERE clause of its
    ''' own.
    ''' </summary>
    Public Shared Function ConsultaPacientes(ByVal Filtro As FiltroConsultaLancamentoMateriais, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaLancamentoMateriais)
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim Lista As New List(Of BOConsultaLancamentoMateriais)
        If Opcoes Is Nothing Then Opcoes = New BOOpcoes With {.UseDB = eDatabases.MAT}
        Opcoes.InicializaConnection(ML.Valor("frmConsultaLancamentoMateriais_text"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder()
                sb.Append("SELECT ")
                If MaxReg > 0 Then
                    ' For example, MaxReg 50 yields "SELECT TOP 50 P.COD_PACIENTE, ...".
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString())
                End If
                sb.Append("P.COD_PACIENTE, P.COD_CHAMADO, P.NOME, C.HORA_INICIO ")
                sb.Append("FROM PACIENTES P ")
                sb.Append("INNER JOIN CHAMADOS C ON C.COD_CHAMADO = P.COD_CHAMADO ")
                MontaFiltrosPacientes(Filtro, sb, oCmd, bWhere)
                Using dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                    While dr.Read
                        Lista.Add(CarregaPacientesDR(dr))
                    End While
                End Using
            End Using
        Catch ex1 As Exception
            ' The converted exception is stored rather than thrown, so FinalizaConnection runs on
            ' both success and failure before the rethrow below.
            ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection()
        If ex IsNot Nothing Then Throw ex
        Return Lista
    End Function

    ''' <summary>
    ''' Copies each column only when it is not DBNull, so a null column leaves that property at its
    ''' default. The reader must expose all four columns named here, or the indexer fails.
    ''' </summary>
    Public Shared Function CarregaPacientesDR(ByVal dr As SqlClient.SqlDataReader) As BOConsultaLancamentoMateriais
        Dim Obj As New BOConsultaLancamentoMateriais
        If dr("COD_PACIENTE") IsNot DBNull.Value Then Obj.CodPaciente = dr("COD_PACIENTE")
        If dr("COD_CHAMADO") IsNot DBNull.Value Then Obj.CodChamado = dr("COD_CHAMADO")
        If dr("NOME") IsNot DBNull.Value Then Obj.NomePaciente = dr("NOME")
        If dr("HORA_INICIO") IsNot DBNull.Value Then Obj.DataAtendimento = dr("HORA_INICIO")
        Return Obj
    End Function


    Public Shared Function ConsultaConsumo(ByVal Filtro As FiltroConsultaLancamentoMateriais, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaLancamentoMateriais)
        Dim ex As ApplicationException = Nothing
        ' Starts True because the WHERE on NAO_UTILIZADO below is always present, so every added
        ' filter is joined with AND.
        Dim bWhere As Boolean = True
        Dim Lista As New List(Of BOConsultaLancamentoMateriais)
        If Opcoes Is Nothing Then Opcoes = New BOOpcoes With {.UseDB = eDatabases.MAT}
        Opcoes.InicializaConnection(ML.Valor("frmConsultaLancamentoMateriais_text"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder()
                sb.Append("SELECT ")
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString())
                End If
                sb.Append("P.COD_PACIENTE, P.LOTE, P.DATA_VALIDADE, P.DATAHORA_REGISTRO, P.QUANTIDADE,  ")
                sb.Append("P.COD_MT, P.COD_UM, P.COD_EQUIPE, JCP.COD_JCP,  ")
                sb.Append("CASE  ")
                sb.Append("    WHEN P.COD_USUARIO IS NULL THEN 'Em Atendimento' ")
                sb.Append("    ELSE 'Atendido' ")
                sb.Append("END AS MOTIVO ")
                sb.Append("FROM MATERIAIS_CONSUMO P ")
                sb.Append("INNER JOIN MATERIAIS_TIPOS MT ON MT.COD_MT = P.COD_MT ")
                ' The left joins keep consumption rows that have no closing record. For those rows
                ' COD_JCP comes back null. Setting the CodJCP filter drops such rows, since the
                ' comparison with null is never true.
                sb.Append("LEFT OUTER JOIN FECHAMENTO_CONSUMO FC ON FC.COD_PACIENTE = P.COD_PACIENTE ")
                sb.Append("LEFT OUTER JOIN JUSTIFICATIVAS_CHECAGENS_PRESCRICOES JCP ON JCP.COD_JCP = FC.COD_JCP ")
                ' ISNULL counts a null NAO_UTILIZADO as 0, so rows with no flag are included
                ' alongside rows flagged 0.
                sb.Append("WHERE ISNULL(P.NAO_UTILIZADO,0) = 0 ")
                MontaFiltrosConsumo(Filtro, sb, oCmd, bWhere)
                Using dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                    While dr.Read
                        Lista.Add(CarregaConsumoDR(dr))
                    End While
                End Using
            End Using
        Catch ex1 As Exception
            ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection()
        If ex IsNot Nothing Then Throw ex
        Return Lista
    End Function

    ''' <summary>
    ''' Reads the ten columns produced by ConsultaConsumo's SELECT, including the computed MOTIVO.
    ''' Any null column leaves the matching property unset.
    ''' </summary>
    Public Shared Function CarregaConsumoDR(ByVal dr As SqlClient.SqlDataReader) As BOConsultaLancamentoMateriais
        Dim Obj As New BOConsultaLancamentoMateriais
        If dr("COD_PACIENTE") IsNot DBNull.Value Then Obj.CodPaciente = dr("COD_PACIENTE")
        If dr("COD_EQUIPE") IsNot DBNull.Value Then Obj.CodEquipe = dr("COD_EQUIPE")
        If dr("COD_MT") IsNot DBNull.Value Then Obj.CodMT = dr("COD_MT")
        If dr("LOTE") IsNot DBNull.Value Then Obj.Lote = dr("LOTE")
        If dr("DATAHORA_REGISTRO") IsNot DBNull.Value Then Obj.DataConsumo = dr("DATAHORA_REGISTRO")
        If dr("QUANTIDADE") IsNot DBNull.Value Then Obj.Quantidade = dr("QUANTIDADE")
        If dr("DATA_VALIDADE") IsNot DBNull.Value Then Obj.Validade = dr("DATA_VALIDADE")
        If dr("COD_JCP") IsNot DBNull.Value Then Obj.CodJCP = dr("COD_JCP")
        If dr("COD_UM") IsNot DBNull.Value Then Obj.CodUM = dr("COD_UM")
        ' MOTIVO comes from the CASE expression, which always yields one of its two labels, so
        ' this check never skips it.
        If dr("MOTIVO") IsNot DBNull.Value Then Obj.Motivo = dr("MOTIVO")
        Return Obj
    End Function

End Class
