' Builds and runs a filtered SQL Server query that lists bulletin print requests together with
' their team, patient and delivering-user names. SqlSelect extends the base select of
' DBImpressaoBoletim with extra columns and joins. MontaFiltros appends WHERE conditions to that
' same text and binds their parameters on the same command. Consulta calls these in that order,
' runs the command, and turns each row into an object through CarregaDR.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBConsultaImpressaoBoletim

    ''' <summary>
    ''' Appends one condition per filter field that is set, to the SQL in sb and to the parameters
    ''' of oCmd. bWhere carries the state across calls: the first condition opens with WHERE and
    ''' later ones with AND. A Nothing filter adds nothing, so every row is returned.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaImpressaoBoletim,
                                      ByRef sb As StringBuilder,
                                      ByRef oCmd As SqlCommand,
                                      ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' The call codes are joined as text straight into the IN list, not bound as
            ' parameters. For example, 5 and 9 give PAC.COD_CHAMADO IN (5,9). An empty list is
            ' skipped so that an invalid IN () is never produced.
            If Filtro.ListaCodChamado IsNot Nothing AndAlso Filtro.ListaCodChamado.Count > 0 Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PAC.COD_CHAMADO IN (")
                sb.Append(String.Join(",", Filtro.ListaCodChamado.ToArray()))
                sb.Append(") ")
            End If

            If Filtro.ComPendencia IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' When True, only requests with at least one pending delivery are kept: a
                ' download, physical copy or email that was requested but has no timestamp yet.
                ' When False, NOT inverts the group, so only requests with nothing pending are
                ' kept.
                If Not Filtro.ComPendencia Then
                    sb.Append(" NOT ")
                End If
                sb.Append(" ( ")
                sb.Append(" (P.SOLICITACAO_DOWNLOAD = 1 AND P.DATAHORA_DOWNLOAD IS NULL ) OR ")
                sb.Append(" (P.SOLICITACAO_COPIA_FISICA = 1 AND P.DATAHORA_COPIA_FISICA IS NULL ) OR ")
                sb.Append(" (P.SOLICITACAO_EMAIL = 1 AND P.DATAHORA_EMAIL IS NULL )  ")
                sb.Append(" ) ")
            End If

            If Filtro.DatahoraSolicitacao IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_SOLICITACAO = @DatahoraSolicitacao ")
                oCmd.Parameters.AddWithValue("@DatahoraSolicitacao", Filtro.DatahoraSolicitacao.Value)
            End If

            If Filtro.DatahoraSolicitacaoI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_SOLICITACAO >= @DatahoraSolicitacaoI ")
                oCmd.Parameters.AddWithValue("@DatahoraSolicitacaoI", Filtro.DatahoraSolicitacaoI.Value)
            End If

            If Filtro.DatahoraSolicitacaoF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_SOLICITACAO <= @DatahoraSolicitacaoF ")
                oCmd.Parameters.AddWithValue("@DatahoraSolicitacaoF", Filtro.DatahoraSolicitacaoF.Value)
            End If

            If String.IsNullOrWhiteSpace(Filtro.NomeEquipe) = False Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' LIKE uses the value as given, so the caller supplies any % or _ wildcards.
                ' Without them the filter matches only the exact team name.
                sb.Append("	E.NOME LIKE @NomeEquipe ")
                oCmd.Parameters.AddWithValue("@NomeEquipe", Filtro.NomeEquipe)
            End If

            ' Each of the three request flags filters on its stored bit value only when that flag
            ' is set.
            If Filtro.SolicitacaoCopiaFisica IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SOLICITACAO_COPIA_FISICA = @SolicitacaoCopiaFisica ")
                oCmd.Parameters.AddWithValue("@SolicitacaoCopiaFisica", Filtro.SolicitacaoCopiaFisica.Value)
            End If

            If Filtro.SolicitacaoDownload IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SOLICITACAO_DOWNLOAD = @SolicitacaoDownload ")
                oCmd.Parameters.AddWithValue("@SolicitacaoDownload", Filtro.SolicitacaoDownload.Value)
            End If

            If Filtro.SolicitacaoEmail IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SOLICITACAO_EMAIL = @SolicitacaoEmail ")
                oCmd.Parameters.AddWithValue("@SolicitacaoEmail", Filtro.SolicitacaoEmail.Value)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Reuses the base bulletin select and widens it with team, patient and user columns. The
    ''' filters added later by MontaFiltros can therefore refer to the aliases P, E and PAC.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As String

        sSql = DBImpressaoBoletim.SqlSelect()

        'Mudar o select do banco
        Dim idx As Integer = sSql.IndexOf("FROM	IMPRESSOES_BOLETINS P ")
        Dim sb As New Text.StringBuilder()
        sb.AppendLine(" , E.NOME AS EQUIPE_NOME ")
        sb.AppendLine(" , PAC.COD_CHAMADO ")
        sb.AppendLine(" , PAC.NOME AS PACIENTE_NOME ")
        ' The person's name is preferred, and the login is used when there is no linked person.
        ' The value is NULL when no user is recorded, and CarregaDR turns that into an empty
        ' string.
        sb.AppendLine(" , ISNULL(PCF.NOME, UCF.LOGIN) AS USUARIO_COPIA_FISICA ")
        sb.AppendLine(" , ISNULL(PM.NOME, UM.LOGIN) AS USUARIO_EMAIL ")
        ' Each inserted line starts with a comma, so inserting at idx adds the lines to the end of
        ' the base column list, just before FROM. This relies on the base text containing that
        ' exact FROM fragment, tab included. Otherwise IndexOf returns -1 and Insert throws.
        sSql = sSql.Insert(idx, sb.ToString())

        'Acresentar os joins
        Dim sbF As New Text.StringBuilder()
        ' The joins go at the very end, so the base select must finish with its FROM clause and
        ' have no WHERE clause. The inner joins drop requests that have no matching team or
        ' patient. The outer joins keep requests that have no copy or email user.
        sbF.AppendLine(" INNER JOIN EQUIPES E   ON P.COD_EQUIPE_SOLICITACAO = E.COD_EQUIPE ")
        sbF.AppendLine(" INNER JOIN PACIENTES PAC   On P.COD_PACIENTE = PAC.COD_PACIENTE ")
        sbF.AppendLine(" LEFT OUTER JOIN USUARIOS UCF   On P.COD_USUARIO_COPIA_FISICA = UCF.COD_USUARIO ")
        sbF.AppendLine(" LEFT OUTER JOIN PESSOAS PCF   On UCF.COD_PESSOA = PCF.COD_PESSOA ")
        sbF.AppendLine(" LEFT OUTER JOIN USUARIOS UM   On P.COD_USUARIO_EMAIL = UM.COD_USUARIO ")
        sbF.AppendLine(" LEFT OUTER JOIN PESSOAS PM   On UM.COD_PESSOA = PM.COD_PESSOA ")

        Return String.Format("{0}{1}", sSql, sbF.ToString())
    End Function
    ''' <summary>
    ''' Fills the nested bulletin object through the base loader first, then the added columns. The
    ''' column names must match the aliases produced by SqlSelect. A DBNull call code becomes
    ''' Nothing, and the other DBNull values become empty strings.
    ''' </summary>
    Public Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOConsultaImpressaoBoletim)
        obj.ImpressaoBoletim = New BOImpressaoBoletim

        DBImpressaoBoletim.CarregaDR(oDR, obj.ImpressaoBoletim)

        If Not (oDR("COD_CHAMADO") Is System.DBNull.Value) Then
            obj.CodChamado = oDR("COD_CHAMADO")
        Else
            obj.CodChamado = Nothing
        End If

        If Not (oDR("EQUIPE_NOME") Is System.DBNull.Value) Then
            obj.EquipeNome = oDR("EQUIPE_NOME")
        Else
            obj.EquipeNome = String.Empty
        End If

        If Not (oDR("PACIENTE_NOME") Is System.DBNull.Value) Then
            obj.PacienteNome = oDR("PACIENTE_NOME")
        Else
            obj.PacienteNome = String.Empty
        End If

        If Not (oDR("USUARIO_COPIA_FISICA") Is System.DBNull.Value) Then
            obj.UsuarioCopiaFisica = oDR("USUARIO_COPIA_FISICA")
        Else
            obj.UsuarioCopiaFisica = String.Empty
        End If

        If Not (oDR("USUARIO_EMAIL") Is System.DBNull.Value) Then
            obj.UsuarioEmail = oDR("USUARIO_EMAIL")
        Else
            obj.UsuarioEmail = String.Empty
        End If

    End Sub
    ''' <summary>
    ''' Returns the matching rows as an array, which is empty when no row matches. A positive
    ''' nMaxReg limits the number of rows returned.
    ''' </summary>
    Public Shared Function Consulta(ByVal Filtro As FiltroConsultaImpressaoBoletim,
                             Optional ByVal nMaxReg As Integer = 0,
                             Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOConsultaImpressaoBoletim()
        Dim oCn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oObj As BOConsultaImpressaoBoletim
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArrayList As New ArrayList()

        Try
            ' A connection failure is wrapped and thrown at once, because there is nothing to
            ' close yet.
            oCn = DBControl.GetDBConnection(UseDB)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabIMPRESSOES_BOLETINSSingular")), ex)
        End Try

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' For example, nMaxReg 50 turns SELECT into SELECT TOP 50. A value of zero or
                    ' less leaves the query unlimited.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' bWhere starts False here because the text from SqlSelect has no WHERE clause.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                oCmd.CommandText = sSql.ToString()
                oCmd.Connection = oCn

                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    oObj = New BOConsultaImpressaoBoletim()
                    CarregaDR(oDR, oObj)
                    oArrayList.Add(oObj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            ' A query or mapping error is stored in oEx rather than thrown here, so that Finally
            ' can dispose the connection first.
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabIMPRESSOES_BOLETINSSingular")), ex)
        Finally
            If oCn IsNot Nothing Then
                oCn.Dispose()
            End If
        End Try

        ' The stored error is rethrown only after the connection has been released.
        If Not oEx Is Nothing Then
            Throw oEx
        End If

        ' ToArray with the element type produces a typed array, which the cast then exposes as
        ' BOConsultaImpressaoBoletim().
        Return DirectCast(oArrayList.ToArray(GetType(BOConsultaImpressaoBoletim)), BOConsultaImpressaoBoletim())
    End Function
End Class
