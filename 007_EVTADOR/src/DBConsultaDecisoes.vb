' Searches rows of CHAMADOS joined with their patients' decisions and returns one result object
' per matching decision, newest first. ConsultaDecisoesDT builds the SELECT text. It passes the
' same StringBuilder and command to MontaFiltros, so each WHERE condition and its parameter are
' added together. It then executes the query through Opcoes and maps each reader row into an
' object with CarregaDR. Opcoes opens the connection before the query and finalizes it afterwards
' whether or not the query failed, and any error is converted by Opcoes and thrown only after that
' cleanup.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex.ML

Public Class DBConsultaDecisoes

    ''' <summary>
    ''' Returns a zero-length array when nothing matches. MaxReg defaults to Nothing, which for an
    ''' Integer is 0, so no TOP clause is emitted and every matching row is read; a negative value
    ''' is handled the same way.
    ''' </summary>
    Public Shared Function ConsultaDecisoesDT(ByVal Filtro As FiltroConsultaDecisoes, _
                                             ByVal Opcoes As BOOpcoes, _
                                             Optional ByVal MaxReg As Integer = Nothing) As BOConsultaDecisoes()
        Dim sb As StringBuilder
        ' Holds the converted error so the connection can be finalized before the error is thrown.
        Dim oApplicationException As ApplicationException = Nothing
        ' Starts False because the base query has no WHERE yet; MontaFiltros sets it on the first
        ' condition it adds, so later conditions are joined with AND.
        Dim bParamWhere As Boolean = False
        Dim rsLeitura As SqlDataReader = Nothing
        Dim ArrRet As New ArrayList
        Dim Obj As BOConsultaDecisoes
        ' Runs outside the Try, so a failure here is not converted and FinalizaConnection is not
        ' reached.
        Opcoes.InicializaConnection(Valor("TabConsultaDecisoesSingular"), eGenero.Masculino)
        Try
            Using cmd As New SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT	")
                ' For example, MaxReg = 50 yields "SELECT TOP 50 P.COD_CHAMADO ...".
                If (MaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("P.COD_CHAMADO ")
                sb.Append(", P1.NOME ")
                sb.Append(", D.DATAHORA ")
                sb.Append(", P.SITUACAO ")
                sb.Append(", P.MOTIVO ")
                sb.Append(", PA.NOME AS PACIENTE ")
                ' Scalar subqueries resolve the hospital name of the call's destination and origin
                ' locations. ISNULL turns a missing location into an empty string, and a subquery
                ' that returned more than one row would make the whole statement fail.
                sb.Append(", ISNULL((SELECT H.NOME FROM HOSPITAIS H WITH (NOLOCK) INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_HOSPITAL = H.COD_HOSPITAL WHERE L.COD_LOCAL = P.COD_DESTINO),'') AS HOSPITALDESTINO ")
                sb.Append(", ISNULL((SELECT H.NOME FROM HOSPITAIS H WITH (NOLOCK) INNER JOIN LOCAIS L WITH (NOLOCK) ON L.COD_HOSPITAL = H.COD_HOSPITAL WHERE L.COD_LOCAL = P.COD_ORIGEM),'') AS HOSPITALORIGEM ")
                sb.Append(", D.DECISAO ")
                sb.Append(", P.ENDERECO ")
                sb.Append(", P.NUMERAL ")
                sb.Append(", P.REFERENCIA ")
                sb.Append(", C.NOME AS CIDADE ")
                sb.Append(", B.NOME AS BAIRRO ")
                sb.Append(", P.DESCRICAO ")
                sb.Append(", P.TELEFONE ")
                ' READPAST makes SQL Server skip rows of CHAMADOS that other transactions
                ' currently hold locked instead of waiting, so those rows are absent from the
                ' result.
                sb.Append("FROM	CHAMADOS P WITH(READPAST) ")
                ' The inner joins produce one row per decision. A call with two patients holding
                ' three decisions each yields six rows, and calls with no patient, decision, user
                ' or person are left out.
                sb.Append("     INNER JOIN PACIENTES PA	    ON P.COD_CHAMADO = PA.COD_CHAMADO ")
                sb.Append("     INNER JOIN DECISOES D	    ON PA.COD_PACIENTE = D.COD_PACIENTE ")
                sb.Append("     INNER JOIN USUARIOS U       ON D.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     INNER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
                ' Outer joins keep rows whose district is missing. The city is reached through the
                ' district, so without a district CIDADE is null as well.
                sb.Append("     LEFT OUTER JOIN BAIRROS B   ON P.COD_BAIRRO = B.COD_BAIRRO ")
                sb.Append("     LEFT OUTER JOIN CIDADES C   ON B.COD_CIDADE = C.COD_CIDADE ")
                sb.Append("     LEFT OUTER JOIN SOLICITANTES S  ON P.COD_SOLICITANTE = S.COD_SOLICITANTE ")
                ' Must run after the FROM clause and before ORDER BY, because it appends WHERE/AND
                ' text straight onto sb and registers the matching parameters on cmd.
                MontaFiltros(Filtro, sb, cmd, bParamWhere)
                sb.Append(" ORDER BY D.DATAHORA DESC ")

                ' The same cmd carries the parameters that MontaFiltros added.
                rsLeitura = Opcoes.ExecutaDataReader(cmd, sb.ToString)

                ' CarregaDR reads columns by name, so the aliases in the SELECT list must match
                ' the names it looks up.
                While rsLeitura.Read
                    Obj = New BOConsultaDecisoes
                    CarregaDR(rsLeitura, Obj)
                    ArrRet.Add(Obj)
                End While
                rsLeitura.Close()
                rsLeitura = Nothing

            End Using

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        ' Runs on both the success and the failure path, before any stored error is thrown.
        Opcoes.FinalizaConnection(False)

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        ' Converts the untyped list into a typed array; zero rows give a zero-length array.
        Return CType(ArrRet.ToArray(GetType(BOConsultaDecisoes)), BOConsultaDecisoes())

    End Function

    ''' <summary>
    ''' Appends one condition for each set field of Filtro and adds the matching named parameter to
    ''' oCmd. Each condition is preceded by WHERE while bWhere is still False, or by AND otherwise.
    ''' A Nothing filter adds nothing. Conditions are combined only with AND, in the fixed order of
    ''' the checks below.
    ''' </summary>
    Protected Shared Sub MontaFiltros(
            ByVal Filtro As FiltroConsultaDecisoes,
            ByRef sb As StringBuilder,
            ByRef oCmd As SqlCommand,
            ByRef bWhere As Boolean)


        If Not Filtro Is Nothing Then

            ' Both date bounds are inclusive, and either may be set alone for an open-ended range.
            If Filtro.DataHoraDecisaoInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.DATAHORA >= @DataHoraDecisaoInicio ")
                oCmd.Parameters.AddWithValue("@DataHoraDecisaoInicio", Filtro.DataHoraDecisaoInicio.Value)
            End If
            If Filtro.DataHoraDecisaoFim.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.DATAHORA <= @DataHoraDecisaoFim ")
                oCmd.Parameters.AddWithValue("@DataHoraDecisaoFim", Filtro.DataHoraDecisaoFim.Value)
            End If
            ' In Visual Basic a Nothing string compares equal to String.Empty, so both skip this
            ' filter. The value is passed to LIKE unchanged, so it matches exactly unless the
            ' caller includes wildcard characters.
            If Not Filtro.PacienteDecisao = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	PA.NOME LIKE @PacienteDecisao ")
                oCmd.Parameters.AddWithValue("@PacienteDecisao", Filtro.PacienteDecisao)
            End If
            ' Applied only when the flag is set and True; False and unset both leave rows
            ' unfiltered. The literal codes need no parameter. The subquery keeps a row only when
            ' the patient has no decision with TIPO_DECISAO = 1 and DECISAO = 1.
            If Filtro.SomenteNecSemMeios.HasValue AndAlso Filtro.SomenteNecSemMeios.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" D.DECISAO = 2 AND (SELECT COUNT(*) FROM DECISOES D1 WHERE D1.COD_PACIENTE = PA.COD_PACIENTE AND D1.TIPO_DECISAO = 1 AND D1.DECISAO = 1) < 1 ")
            End If
            ' Because the check requires Value to be True, @Medicalizado is always True when
            ' added, and False behaves like unset.
            If Filtro.Medicalizado.HasValue AndAlso Filtro.Medicalizado.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.MEDICALIZADO = @Medicalizado ")
                oCmd.Parameters.AddWithValue("@Medicalizado", Filtro.Medicalizado.Value)
            End If
            ' Follows the same True-only rule. The subquery keeps a row only when P.COD_DESTINO
            ' equals the decision's D.COD_LOCAL and that location's LEITO_CONFIRMADO equals the
            ' parameter.
            If Filtro.LeitoConfirmado.HasValue AndAlso Filtro.LeitoConfirmado.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_DESTINO IN (SELECT L.COD_LOCAL FROM LOCAIS L WHERE L.COD_LOCAL = D.COD_LOCAL AND L.LEITO_CONFIRMADO = @LeitoConfirmado)	")
                oCmd.Parameters.AddWithValue("@LeitoConfirmado", Filtro.LeitoConfirmado.Value)
            End If
            ' Unlike the flag filters above, the numeric filters apply whenever HasValue is True,
            ' including a value of zero.
            If Filtro.Decisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.DECISAO = @Decisao ")
                oCmd.Parameters.AddWithValue("@Decisao", Filtro.Decisao.Value)
            End If
            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            If Filtro.Motivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MOTIVO = @Motivo ")
                oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo.Value)
            End If
            If Filtro.Situacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If
            ' Hospital filters go through LOCAIS because COD_ORIGEM and COD_DESTINO hold location
            ' codes; any location belonging to the given hospital matches.
            If Filtro.CodHospitalOrigem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ORIGEM IN (SELECT L.COD_LOCAL FROM LOCAIS L WHERE L.COD_HOSPITAL = @CodHospitalOrigem) ")
                oCmd.Parameters.AddWithValue("@CodHospitalOrigem", Filtro.CodHospitalOrigem.Value)
            End If
            If Filtro.CodHospitalDestino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DESTINO IN (SELECT L.COD_LOCAL FROM LOCAIS L WHERE L.COD_HOSPITAL = @CodHospitalDestino) ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestino", Filtro.CodHospitalDestino.Value)
            End If
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Filtro.CodUsuarioDecisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	D.COD_USUARIO = @UsuarioDecisao ")
                oCmd.Parameters.AddWithValue("@UsuarioDecisao", Filtro.CodUsuarioDecisao.Value)
            End If
            ' Matches the deciding user's person name from the P1 join, with the same
            ' Nothing/empty and LIKE rules as the patient name.
            If Not Filtro.NomeUsuarioDecisao = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P1.NOME LIKE @NomeUsuarioDecisao ")
                oCmd.Parameters.AddWithValue("@NomeUsuarioDecisao", Filtro.NomeUsuarioDecisao)
            End If
            ' Keeps only the patient's latest decision, taken as the highest COD_DECISAO, and only
            ' when that decision's EM_VAGA_ZERO matches. For decisions 10, 11 and 12 of one
            ' patient, the rows for 10 and 11 are dropped, and 12 stays only if its flag is set.
            If Filtro.EncaminhadosVagaZero.HasValue AndAlso Filtro.EncaminhadosVagaZero.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" D.COD_DECISAO = ( ")
                sb.Append(" SELECT D1.COD_DECISAO ")
                sb.Append(" FROM DECISOES D1 ")
                sb.Append(" WHERE D1.EM_VAGA_ZERO = @EncaminhadosVagaZero ")
                sb.Append("   AND D1.COD_DECISAO = ")
                sb.Append(" ( ")
                sb.Append(" SELECT TOP 1 DE.COD_DECISAO ")
                sb.Append(" FROM DECISOES DE ")
                sb.Append(" WHERE DE.COD_PACIENTE = D.COD_PACIENTE ")
                sb.Append(" ORDER BY DE.COD_DECISAO DESC) ")
                sb.Append(" ) ")
                oCmd.Parameters.AddWithValue("@EncaminhadosVagaZero", Filtro.EncaminhadosVagaZero.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies one reader row into obj, field by field. Database nulls become Nothing for the
    ''' nullable numeric and date fields and String.Empty for the text fields, so callers never see
    ''' DBNull. The reader must be positioned on a row, and every column name looked up here must
    ''' exist in the SELECT list, or the lookup throws.
    ''' </summary>
    Protected Shared Sub CarregaDR(
           ByVal oDR As SqlDataReader,
           ByRef obj As BOConsultaDecisoes)

        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj.CodChamado = CType(oDR("COD_CHAMADO"), Int32?)
        Else
            obj.CodChamado = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj.Nome = CType(oDR("NOME"), String)
        Else
            obj.Nome = String.Empty
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj.DataHora = CType(oDR("DATAHORA"), DateTime?)
        Else
            obj.DataHora = Nothing
        End If
        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj.Situacao = CType(oDR("SITUACAO"), Int32?)
        Else
            obj.Situacao = Nothing
        End If
        If oDR("MOTIVO") IsNot DBNull.Value Then
            obj.Motivo = CType(oDR("MOTIVO"), Int32?)
        Else
            obj.Motivo = Nothing
        End If
        If oDR("PACIENTE") IsNot DBNull.Value Then
            obj.Paciente = CType(oDR("PACIENTE"), String)
        Else
            obj.Paciente = String.Empty
        End If
        ' The query already wraps these two columns in ISNULL, so their null branches are reached
        ' only if that wrapping is removed.
        If oDR("HOSPITALDESTINO") IsNot DBNull.Value Then
            obj.HospitalDestino = CType(oDR("HOSPITALDESTINO"), String)
        Else
            obj.HospitalDestino = String.Empty
        End If
        If oDR("HOSPITALORIGEM") IsNot DBNull.Value Then
            obj.HospitalOrigem = CType(oDR("HOSPITALORIGEM"), String)
        Else
            obj.HospitalOrigem = String.Empty
        End If
        If oDR("DECISAO") IsNot DBNull.Value Then
            obj.Decisao = CType(oDR("DECISAO"), Int32?)
        Else
            obj.Decisao = Nothing
        End If
        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj.Endereco = CType(oDR("ENDERECO"), String)
        Else
            obj.Endereco = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj.Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj.Numeral = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj.Referencia = CType(oDR("REFERENCIA"), String)
        Else
            obj.Referencia = String.Empty
        End If
        If oDR("CIDADE") IsNot DBNull.Value Then
            obj.Cidade = CType(oDR("CIDADE"), String)
        Else
            obj.Cidade = String.Empty
        End If
        If oDR("BAIRRO") IsNot DBNull.Value Then
            obj.Bairro = CType(oDR("BAIRRO"), String)
        Else
            obj.Bairro = String.Empty
        End If
        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj.Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj.Descricao = String.Empty
        End If
        If oDR("TELEFONE") IsNot DBNull.Value Then
            obj.Telefone = CType(oDR("TELEFONE"), String)
        Else
            obj.Telefone = String.Empty
        End If

    End Sub

End Class
