' Lists bulletin printings for patients of SOS calls, returning one BOSOSBoletim per row with the
' call, patient and call start time. Consulta builds the text from SqlSelect and adds TOP when a
' limit is given. It then passes the StringBuilder, command and bWhere flag by reference to
' MontaFiltros, so each filter picks WHERE or AND and adds its parameter, and CarregaDR copies
' each row. The connection is released before any query error is rethrown. Only calls whose
' completed SOS call has OUTRA_PESSOA null or zero are included.
Namespace SOSDaldaren
Public Class DBSOSBoletim
    ''' <summary> Consulta as avaliações de boletim efetuadas por SOS </summary>
    Public Shared Function Consulta(ByVal Filtro As FiltroSOSBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao) As BOSOSBoletim()

        Dim db As SqlClient.SqlConnection = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim sb As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim array As New ArrayList()
        Dim item As BOSOSBoletim

        Try
            db = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException("SOS Boletim: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New Text.StringBuilder()
                sb.Append(SqlSelect())

                ' An nMaxReg of 20 turns the start into "SELECT TOP 20", while zero or less leaves
                ' it unlimited. StringBuilder.Replace changes every "SELECT", and the base text
                ' contains exactly one.
                If (nMaxReg > 0) Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = db

                dr = oCmd.ExecuteReader()

                Do While dr.Read()
                    item = New BOSOSBoletim
                    CarregaDR(dr, item)
                    array.Add(item)
                Loop

                dr.Close()
                dr = Nothing

            End Using
        Catch ex As Exception
            ' As in the connection step, the error is kept and thrown only after
            ' ReleaseDBConnection, so a failing query does not leave the connection held.
            DBControl.FechaDataReader(dr)
            erro = New ApplicationException("Erro durante a carga do array de SOS Boletim. ", ex)
        End Try

        DBControl.ReleaseDBConnection(db)

        If (Not erro Is Nothing) Then
            Throw erro
        End If

        ' When no rows match, the result is an empty array.
        Return array.ToArray(GetType(BOSOSBoletim))
    End Function

    ''' <summary> Método para montar a parte dos filtros da SQL </summary>
    ''' <param name="Filtro"> Critérios do filtro </param>
    ''' <param name="sb">     SQLBuilder que será usado </param>
    ''' <param name="oCmd">   SqlCommand que receberá os parametros </param>
    ''' <param name="bWhere">  Indica se já foi inserido o WHERE da consulta (ou se deve ser usado AND) </param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSBoletim, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' With Filtro Nothing, or with neither Dias nor Identificador set, the query has no WHERE
        ' at all.
        If Not (Filtro Is Nothing) Then

            'Dias
            If (Filtro.Dias.HasValue) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	C.HORA_INICIO >= @DataInicial ")
                ' The lower bound is truncated to midnight. With Dias = 7 and a current time of
                ' 15:40, the cutoff is 00:00 seven days earlier, so the whole of that day is
                ' included. The current time comes from BOMisc.DataHoraAtual, not from the SQL
                ' server clock.
                oCmd.Parameters.AddWithValue("@DataInicial", BOMisc.DataHoraAtual(Nothing, Nothing).AddDays(-Filtro.Dias).Date)
            End If

            'Identificador
            If Not String.IsNullOrWhiteSpace(Filtro.Identificador) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The identifier is passed as a parameter, not concatenated into the text. A blank
                ' or whitespace value skips this filter.
                sb.Append("	S.IDENTIFICADOR = @IDENTIFICADOR ")
                oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)
            End If
        End If

    End Sub

    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder()

        ' The query starts from IMPRESSOES_BOLETINS, so a patient and call can appear once for
        ' each matching printing row.
        sb.Append("SELECT	P.COD_CHAMADO, P.COD_PACIENTE, P.NOME, C.HORA_INICIO ")
        sb.Append("FROM	IMPRESSOES_BOLETINS I ")
        sb.Append(" INNER JOIN PACIENTES P  ON I.COD_PACIENTE = P.COD_PACIENTE ")
        sb.Append(" INNER JOIN SOS_CHAMADOS S  ON P.COD_CHAMADO = S.COD_CHAMADO ")
        sb.Append(" INNER JOIN CHAMADOS C   ON S.COD_CHAMADO = C.COD_CHAMADO ")
        sb.Append(" INNER JOIN SOS_LIGACOES_COMPLETADAS L   ON S.COD_SOS_LIGACAO_COMPLETADA = L.COD_SOS_LIGACAO_COMPLETADA AND ISNULL(L.OUTRA_PESSOA,0) = 0 ")

        Return sb.ToString
    End Function

    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOSOSBoletim)

        ' Null columns fall back to 0, an empty string and Date.MinValue. The column names here
        ' must match those selected in SqlSelect.
        If (oDR.Item("COD_CHAMADO") IsNot DBNull.Value) Then
            obj.CodChamado = oDR.Item("COD_CHAMADO")
        Else
            obj.CodChamado = 0
        End If

        If (oDR.Item("COD_PACIENTE") IsNot DBNull.Value) Then
            obj.CodPaciente = oDR.Item("COD_PACIENTE")
        Else
            obj.CodPaciente = 0
        End If

        If (oDR.Item("NOME") IsNot DBNull.Value) Then
            obj.NomePaciente = oDR.Item("NOME")
        Else
            obj.NomePaciente = String.Empty
        End If

        If (oDR.Item("HORA_INICIO") IsNot DBNull.Value) Then
            obj.Data = oDR.Item("HORA_INICIO")
        Else
            obj.Data = Date.MinValue
        End If


    End Sub

End Class
End Namespace
