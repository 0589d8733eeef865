' Reads from the database the SOS calls that are candidates for a satisfaction survey and returns
' them as BOSOSAvaliacao objects. Consulta takes the base query from SqlSelect and optionally adds
' TOP. It then lets MontaFiltros append WHERE or AND clauses and parameters to the same
' StringBuilder and command, and maps each row through CarregaDR. The bWhere flag is passed by
' reference so each filter knows whether to open the WHERE or continue with AND. The base join
' only keeps SOS calls whose completed call has OUTRA_PESSOA null or zero.
Namespace SOSDaldaren
Public Class DBSOSAvaliacao
    ''' <summary> Consulta os SOS que devem realizar pesquisa de satisfação </summary>
    Public Shared Function Consulta(ByVal Filtro As FiltroSOSAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao) As BOSOSAvaliacao()

        Dim db As SqlClient.SqlConnection = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim sb As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim array As New ArrayList()
        Dim item As BOSOSAvaliacao

        ' A connection failure is rethrown at once, since there is no connection yet to release.
        Try
            db = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException("SOS Avaliação: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New Text.StringBuilder()
                sb.Append(SqlSelect())

                ' TOP is inserted before MontaFiltros runs, so the SELECT of the NOT EXISTS
                ' subquery appended later is not rewritten. With nMaxReg = 50 the text starts
                ' "SELECT TOP 50", and zero or a negative value means no limit.
                If (nMaxReg > 0) Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = db

                dr = oCmd.ExecuteReader()

                Do While dr.Read()
                    item = New BOSOSAvaliacao
                    CarregaDR(dr, item)
                    array.Add(item)
                Loop

                dr.Close()
                dr = Nothing

            End Using
        Catch ex As Exception
            ' Errors during the query are kept in erro instead of thrown, so the connection is
            ' released below before the exception leaves the method.
            DBControl.FechaDataReader(dr)
            erro = New ApplicationException("Erro durante a carga do array de SOS Boletim. ", ex)
        End Try

        DBControl.ReleaseDBConnection(db)

        If (Not erro Is Nothing) Then
            Throw erro
        End If

        ' When no rows match, the result is an empty array, not Nothing.
        Return array.ToArray(GetType(BOSOSAvaliacao))
    End Function

    ''' <summary> Método para montar a parte dos filtros da SQL </summary>
    ''' <param name="Filtro"> Critérios do filtro </param>
    ''' <param name="sb">     SQLBuilder que será usado </param>
    ''' <param name="oCmd">   SqlCommand que receberá os parametros </param>
    ''' <param name="bWhere">  Indica se já foi inserido o WHERE da consulta (ou se deve ser usado AND) </param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSAvaliacao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' A Nothing filter adds no clause, so every row of the base join is returned, limited only
        ' by TOP.
        If Not (Filtro Is Nothing) Then

            If Filtro.SemPesquisaSatisfacao Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The two situations are written into the text as literals from CStr rather than
                ' as parameters. The NOT EXISTS that follows is chained with AND inside the same
                ' filter, so it needs no bWhere check of its own.
                sb.AppendFormat("	( C.SITUACAO = '{0}' OR C.SITUACAO = '{1}' ) ", CStr(eSituacaoChamado.Encerrado), CStr(eSituacaoChamado.AvaliacaoSOS))

                'Cláusula que pega somente os chamados que ainda não possuem um registro em SOS_SATISFACAO_RESPOSTAS
                sb.Append(" AND NOT EXISTS ( SELECT 1 FROM SOS_SATISFACAO_RESPOSTAS R WHERE R.COD_CHAMADO = C.COD_CHAMADO ) ")
            End If

            'Identificador
            If Not String.IsNullOrWhiteSpace(Filtro.Identificador) Then
                If (bWhere = False) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	S.IDENTIFICADOR = @IDENTIFICADOR ")
                oCmd.Parameters.AddWithValue("@Identificador", Filtro.Identificador)
            End If
        End If

    End Sub

    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder()

        sb.Append("SELECT	C.COD_CHAMADO, C.HORA_INICIO ")
        sb.Append("FROM	SOS_CHAMADOS S ")
        sb.Append(" INNER JOIN CHAMADOS C   ON S.COD_CHAMADO = C.COD_CHAMADO ")
        sb.Append(" INNER JOIN SOS_LIGACOES_COMPLETADAS L   ON S.COD_SOS_LIGACAO_COMPLETADA = L.COD_SOS_LIGACAO_COMPLETADA AND ISNULL(L.OUTRA_PESSOA,0) = 0 ")

        Return sb.ToString
    End Function

    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOSOSAvaliacao)

        ' Null columns become 0 and Date.MinValue instead of raising an error. The column names
        ' read here must match those selected in SqlSelect.
        If (oDR.Item("COD_CHAMADO") IsNot DBNull.Value) Then
            obj.CodChamado = oDR.Item("COD_CHAMADO")
        Else
            obj.CodChamado = 0
        End If

        If (oDR.Item("HORA_INICIO") IsNot DBNull.Value) Then
            obj.Data = oDR.Item("HORA_INICIO")
        Else
            obj.Data = Date.MinValue
        End If

    End Sub

End Class
End Namespace
