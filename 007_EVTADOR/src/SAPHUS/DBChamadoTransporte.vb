' Reads transport calls from the database, both as a list and as a count. SqlSelect builds the
' shared SELECT and joins, with either the full column list or COUNT(*). MontaFiltros then appends
' the WHERE conditions and adds their parameters to the same SqlCommand. Consulta orders the rows
' and turns each one into a BOChamadoTransporte through CarregaDR, while Contagem runs the counted
' form as a scalar. Both public methods open a connection through DBControl and wrap any query
' error in an ApplicationException. They release the connection before rethrowing, so a failed
' query still hands its connection back.
Option Explicit On

Imports System.Data.SqlClient
Imports EVTADOR.SAPHUS

Namespace SAPHUS
Public Class DBChamadoTransporte

#Region "Protected"

    ''' <summary>
    ''' Each filter value that is set adds one condition and one parameter. The ByRef bWhere makes
    ''' the first condition open with WHERE and every later one with AND, and it is left True for
    ''' the caller once any condition has been added. A Nothing filter, or one with no values set,
    ''' adds nothing, so the query is unfiltered. The text and oCmd must stay paired, because the
    ''' conditions name parameters that exist only on that command.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamadoTransporte, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Not String.IsNullOrWhiteSpace(Filtro.NomePaciente) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @NomePaciente ")
                ' AjustaLike turns the name into a contains pattern, so a partial name anywhere in
                ' P.NOME matches.
                oCmd.Parameters.AddWithValue("@NomePaciente", AjustaLike(Filtro.NomePaciente))
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.HoraInicioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' HoraInicioI is inclusive and HoraInicioF is exclusive, which gives a half-open
                ' range. With a start of 08:00 and an end of 09:00, a call starting at 08:00 is
                ' included but one starting at 09:00 is not.
                sb.Append("	C.HORA_INICIO >= @HoraInicioI ")
                oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI.Value)
            End If

            If Filtro.HoraInicioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_INICIO < @HoraInicioF ")
                oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF.Value)
            End If

            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The same half-open rule applies to T.DATAHORA through DatahoraI and DatahoraF.
                sb.Append("	T.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	T.DATAHORA < @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            If Filtro.Gravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' D comes from a left join. When this filter is set, any call whose patient has no
                ' decision has a NULL GRAVIDADE and drops out.
                sb.Append("	D.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade.Value)
            End If

            If Filtro.Situacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.Situacao = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If

            If Not String.IsNullOrWhiteSpace(Filtro.CnesDestino) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CD and MD are also left-joined. Setting a destination filter therefore removes
                ' calls that have no matching destination row.
                sb.Append("	CD.CNES = @CnesDestino ")
                oCmd.Parameters.AddWithValue("@CnesDestino", Filtro.CnesDestino)
            End If

            If Not String.IsNullOrWhiteSpace(Filtro.CnesOrigem) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	CO.CNES = @CnesOrigem ")
                oCmd.Parameters.AddWithValue("@CnesOrigem", Filtro.CnesOrigem)
            End If

            If Filtro.IdESPortaEntradaOrigem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CO is inner-joined, so the origin filters only narrow rows that already have an
                ' origin hospital.
                sb.Append("	CO.ID_ES_PORTA_ENTRADA = @IdEsPortaEntradaOrigem ")
                oCmd.Parameters.AddWithValue("@IdEsPortaEntradaOrigem", Filtro.IdESPortaEntradaOrigem.Value)
            End If

            If Filtro.IdESPortaEntradaDestino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	CD.ID_ES_PORTA_ENTRADA = @IdEsPortaEntradaDestino ")
                oCmd.Parameters.AddWithValue("@IdEsPortaEntradaDestino", Filtro.IdESPortaEntradaDestino.Value)
            End If

            If Filtro.MunicipioDestino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	MD.MUNICIPIO = @MunicipioDestino ")
                oCmd.Parameters.AddWithValue("@MunicipioDestino", Filtro.MunicipioDestino.Value)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the current row by the column aliases that SqlSelect gives, so renaming a column there
    ''' needs the same change here. The caller must already have called Read. A NULL becomes 0 for
    ''' the call and patient codes, an empty string for the name and both CNES values, and Nothing
    ''' for the rest.
    ''' </summary>
    Protected Shared Function CarregaDR(ByVal oDR As SqlDataReader)

        Dim oBo As New BOChamadoTransporte

        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            oBo.CodChamado = CInt(oDR("COD_CHAMADO"))
        Else
            oBo.CodChamado = 0
        End If

        If oDR("HORA_INICIO") IsNot DBNull.Value Then
            oBo.HoraInicio = CDate(oDR("HORA_INICIO"))
        Else
            oBo.HoraInicio = Nothing
        End If

        If oDR("DATAHORA") IsNot DBNull.Value Then
            oBo.Datahora = CDate(oDR("DATAHORA"))
        Else
            oBo.Datahora = Nothing
        End If

        If oDR("SITUACAO") IsNot DBNull.Value Then
            oBo.Situacao = CByte(oDR("SITUACAO"))
        Else
            oBo.Situacao = Nothing
        End If

        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            oBo.CodPaciente = CInt(oDR("COD_PACIENTE"))
        Else
            oBo.CodPaciente = 0
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            oBo.NomePaciente = CStr(oDR("NOME"))
        Else
            oBo.NomePaciente = String.Empty
        End If

        If oDR("GRAVIDADE") IsNot DBNull.Value Then
            oBo.Gravidade = CByte(oDR("GRAVIDADE"))
        Else
            oBo.Gravidade = Nothing
        End If

        If oDR("CNES_ORIGEM") IsNot DBNull.Value Then
            oBo.CnesOrigem = CStr(oDR("CNES_ORIGEM"))
        Else
            oBo.CnesOrigem = String.Empty
        End If

        If oDR("CNES_DESTINO") IsNot DBNull.Value Then
            oBo.CnesDestino = CStr(oDR("CNES_DESTINO"))
        Else
            oBo.CnesDestino = String.Empty
        End If

        If oDR("ID_ES_PORTA_ENTRADA_ORIGEM") IsNot DBNull.Value Then
            ' SqlClient returns a uniqueidentifier column as a boxed Guid, which converts directly
            ' to the nullable type.
            oBo.IdESPortaEntradaOrigem = CType(oDR("ID_ES_PORTA_ENTRADA_ORIGEM"), Guid?)
        Else
            oBo.IdESPortaEntradaOrigem = Nothing
        End If

        If oDR("ID_ES_PORTA_ENTRADA_DESTINO") IsNot DBNull.Value Then
            oBo.IdESPortaEntradaDestino = CType(oDR("ID_ES_PORTA_ENTRADA_DESTINO"), Guid?)
        Else
            oBo.IdESPortaEntradaDestino = Nothing
        End If

        If oDR("MUNICIPIO_DESTINO") IsNot DBNull.Value Then
            oBo.MunicipioDestino = CType(oDR("MUNICIPIO_DESTINO"), Integer?)
        Else
            oBo.MunicipioDestino = Nothing
        End If

        If oDR("BAIRRO_DESTINO") IsNot DBNull.Value Then
            oBo.BairroDestino = CType(oDR("BAIRRO_DESTINO"), Integer?)
        Else
            oBo.BairroDestino = Nothing
        End If


        Return oBo

    End Function

#End Region

#Region "Public"

    ''' <summary>
    ''' Returns the statement without WHERE or ORDER BY so that MontaFiltros and the caller can
    ''' append them. Only the TORVILIA_ tables get a prefix, and only for DataWarehouse: the owner
    ''' schema, plus the linked server name when UtilizarLinkServer is set.
    ''' </summary>
    Protected Shared Function SqlSelect(ByVal database As eDatabases, Optional ByVal contagem As Boolean = False) As String
        Dim stm As New Text.StringBuilder
        Dim tDb As String = String.Empty

        If database = eDatabases.DataWarehouse Then
            If DBControl.UtilizarLinkServer Then
                tDb = "SAPH_Producao." & DBControl.User & ".dbo."
            Else
                tDb = DBControl.User & ".dbo."
            End If
        End If
        stm.AppendLine("SELECT ")
        ' The counted form keeps the same FROM and joins. For the same filter and with no row
        ' limit, the count therefore equals the number of rows Consulta returns.
        If contagem Then
            stm.AppendLine("	COUNT(*) ")
        Else
            stm.AppendLine("	C.COD_CHAMADO,")
            stm.AppendLine("	C.HORA_INICIO,")
            stm.AppendLine("	T.DATAHORA AS DATAHORA,")
            stm.AppendLine("	C.SITUACAO,")
            stm.AppendLine("	P.COD_PACIENTE,")
            stm.AppendLine("	P.NOME,")
            stm.AppendLine("	D.GRAVIDADE,")
            stm.AppendLine("	CO.CNES AS CNES_ORIGEM,")
            stm.AppendLine("	CD.CNES AS CNES_DESTINO,")
            stm.AppendLine("	CO.ID_ES_PORTA_ENTRADA AS ID_ES_PORTA_ENTRADA_ORIGEM,")
            stm.AppendLine("	CD.ID_ES_PORTA_ENTRADA AS ID_ES_PORTA_ENTRADA_DESTINO,")
            stm.AppendLine("	MD.MUNICIPIO AS MUNICIPIO_DESTINO,")
            stm.AppendLine("	CBD.BAIRRO AS BAIRRO_DESTINO")
        End If
        stm.AppendLine("FROM CHAMADOS C WITH (NOLOCK)")
        stm.AppendLine("	INNER JOIN TRANSPORTES_INFORMACOES T WITH (NOLOCK)	ON C.COD_CHAMADO = T.COD_CHAMADO")
        stm.AppendLine("	INNER JOIN PACIENTES P WITH (NOLOCK)	ON C.COD_CHAMADO = P.COD_CHAMADO")
        ' Only the patient's latest decision is joined, because the subquery picks the highest
        ' DATAHORA among that patient's DECISOES rows. A patient with no decisions still appears,
        ' with NULL decision columns.
        stm.AppendLine("	LEFT OUTER JOIN DECISOES D WITH (NOLOCK) ON P.COD_PACIENTE  = D.COD_PACIENTE AND D.DATAHORA = (")
        stm.AppendLine("		SELECT MAX(DATAHORA) ")
        stm.AppendLine("		FROM DECISOES DD WITH (NOLOCK)")
        stm.AppendLine("		WHERE DD.COD_PACIENTE = P.COD_PACIENTE	)")
        ' The origin must be a location linked to a hospital in TORVILIA_ES, otherwise the call is
        ' excluded.
        stm.AppendLine("	INNER JOIN LOCAIS LO WITH (NOLOCK)		ON C.COD_ORIGEM = LO.COD_LOCAL")
        ' AppendFormat and Append add no line break. Each of these join lines therefore ends with
        ' a space to keep it apart from the next clause.
        stm.AppendFormat("	INNER JOIN {0}TORVILIA_ES CO WITH (NOLOCK)	ON LO.COD_HOSPITAL = CO.COD_HOSPITAL ", tDb)
        stm.AppendLine("	LEFT OUTER JOIN LOCAIS LD WITH (NOLOCK)	ON C.COD_DESTINO = LD.COD_LOCAL")
        stm.Append("	LEFT OUTER JOIN BAIRROS BD WITH (NOLOCK)	ON LD.COD_BAIRRO = BD.COD_BAIRRO ")
        stm.AppendFormat("	LEFT OUTER JOIN {0}TORVILIA_ES CD WITH (NOLOCK)	ON LD.COD_HOSPITAL = CD.COD_HOSPITAL ", tDb)
        ' CBD is matched directly on the destination location's COD_BAIRRO, while MD is reached
        ' through BD's COD_CIDADE. As a result, MD stays NULL whenever LD or BD found no match.
        stm.AppendFormat("	LEFT OUTER JOIN {0}TORVILIA_BAIRROS CBD WITH (NOLOCK)	ON LD.COD_BAIRRO = CBD.COD_BAIRRO ", tDb)
        stm.AppendFormat("	LEFT OUTER JOIN {0}TORVILIA_MUNICIPIOS MD WITH (NOLOCK)	ON BD.COD_CIDADE = MD.COD_CIDADE ", tDb)
        Return stm.ToString
    End Function
    ''' <summary>
    ''' Returns the matching calls as an array ordered by COD_CHAMADO, or an empty array when
    ''' nothing matches. An nMaxReg of 0 or less means no limit. A connection failure is thrown at
    ''' once, since nothing needs releasing yet. A failure while querying is held in oApp until the
    ''' connection has been released.
    ''' </summary>
    Public Shared Function Consulta(ByVal Filtro As FiltroChamadoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao) As BOChamadoTransporte()

        Dim oCn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As Text.StringBuilder
        Dim oApp As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Lista As New List(Of BOChamadoTransporte)

        Try
            oCn = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException("Chamados Geração Boletos: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            oCmd = New SqlCommand
            Try

                sb = New Text.StringBuilder()
                sb.Append(SqlSelect(database))
                If nMaxReg > 0 Then
                    ' StringBuilder.Replace rewrites every occurrence of SELECT, including the one
                    ' in the subquery. With nMaxReg 50, both read SELECT TOP 50.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere enters as False because SqlSelect emits no WHERE of its own.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' ORDER BY has to follow every condition, so it is appended only after
                ' MontaFiltros has finished.
                sb.Append(" ORDER BY C.COD_CHAMADO ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCn

                oDR = oCmd.ExecuteReader()
                Do While oDR.Read()
                    Lista.Add(CarregaDR(oDR))
                Loop
                ' oDR is cleared after closing so that the catch block is not handed a reader that
                ' is already closed.
                oDR.Close()
                oDR = Nothing
            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' A failure during execution or reading can leave the reader open, so it is closed
            ' before the connection is released below.
            DBControl.FechaDataReader(oDR)
            oApp = New ApplicationException("Erro durante a consulta dos chamados de transporte.", ex)
        End Try
        DBControl.ReleaseDBConnection(oCn)
        If oApp IsNot Nothing Then
            Throw oApp
        End If

        Return Lista.ToArray
    End Function

    ''' <summary>
    ''' Runs the COUNT(*) form with the same filters. No ORDER BY is added because a single
    ''' aggregate row comes back, and CInt converts the boxed scalar. Errors are held and rethrown
    ''' after the release, as in Consulta.
    ''' </summary>
    Public Shared Function Contagem(ByVal Filtro As FiltroChamadoTransporte, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao) As Integer

        Dim oCn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As Text.StringBuilder
        Dim oApp As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim nValor As Integer

        Try
            oCn = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException("Chamados Geração Boletos: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            oCmd = New SqlCommand
            Try

                sb = New Text.StringBuilder()
                sb.Append(SqlSelect(database, True))

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCn

                nValor = CInt(oCmd.ExecuteScalar)

            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            oApp = New ApplicationException("Erro durante a consulta dos chamados de transporte.", ex)
        End Try

        DBControl.ReleaseDBConnection(oCn)

        If oApp IsNot Nothing Then
            Throw oApp
        End If

        Return nValor
    End Function

#End Region

    ''' <summary>
    ''' Turns a search term into a LIKE pattern: every space becomes %, and a % is added at either
    ''' end unless one is already there. For example, abc def becomes %abc%def%, and %abc gains only
    ''' a trailing % to give %abc%. Other characters in the term, such as _, pass through unchanged.
    ''' </summary>
    Private Shared Function AjustaLike(ByVal termo As String) As String
        termo = termo.Replace(" ", "%")
        If Not termo.StartsWith("%") Then
            termo = "%" & termo
        End If
        If Not termo.EndsWith("%") Then
            termo = termo & "%"
        End If

        Return termo
    End Function
End Class
End Namespace
