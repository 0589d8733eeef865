' Builds and runs a filtered SELECT over calls, their patients and the patients' decisions,
' returning one object per result row. Consulta opens the connection through Opcoes, writes the
' fixed query with a situation restriction, lets MontaFiltros append optional criteria and
' parameters, and maps each row with CarregaDR. Any error is converted and held until the
' connection has been finalized, then thrown.
Imports TeldeRex

Public Class DBConsultaRegistrosConsumo

    ''' <summary>
    ''' Appends each criterion present in Filtro, using bWhere to choose between WHERE and AND.
    ''' bWhere is ByRef so the caller sees whether a WHERE now exists. A Nothing filter adds
    ''' nothing.
    ''' </summary>
    Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaRegistrosConsumo,
                                                ByRef sb As System.Text.StringBuilder,
                                                ByRef oCmd As System.Data.SqlClient.SqlCommand,
                                                ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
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

            If Filtro.Motivo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	C.MOTIVO = @Motivo ")
                oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo.Value)
            End If

            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' This limits which patients appear, not which decision rows join. A matching
                ' patient still returns rows for every team in its decisions.
                sb.Append("	P.COD_PACIENTE IN (SELECT X.COD_PACIENTE FROM DECISOES X WHERE X.COD_PACIENTE = P.COD_PACIENTE AND X.COD_EQUIPE = @CodEquipe ) ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            If Not Filtro.ListaCodPaciente Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' An empty list yields the always-false " 1 = 0 ", so the query returns no rows,
                ' rather than producing an invalid "IN ( )".
                If Filtro.ListaCodPaciente.Count = 0 Then
                    sb.Append(" 1 = 0 ")
                    Exit Sub
                End If

                ' Codes are written into the SQL as integer literals, not as parameters. For {3,
                ' 7} the builder holds ",3,7", and Substring(1) drops the leading comma to give
                ' "3,7".
                Dim sIn As New System.Text.StringBuilder
                For Each CodPaciente As Integer In Filtro.ListaCodPaciente
                    sIn.AppendFormat(",{0}", CodPaciente)
                Next

                sb.AppendFormat("	P.COD_PACIENTE IN ( {0} ) ", sIn.ToString.Substring(1))
            End If



        End If
    End Sub

    ''' <summary>
    ''' Reads one row of the current reader position. A NULL column leaves the matching property at
    ''' its default value.
    ''' </summary>
    Public Shared Function CarregaDR(ByVal dr As SqlClient.SqlDataReader) As BOConsultaRegistrosConsumo
        Dim oMD As New BOConsultaRegistrosConsumo
        If Not dr("COD_CHAMADO") Is DBNull.Value Then oMD.CodChamado = dr("COD_CHAMADO")
        If Not dr("HORA_INICIO") Is DBNull.Value Then oMD.HoraInicio = dr("HORA_INICIO")
        If Not dr("MOTIVO") Is DBNull.Value Then oMD.Motivo = dr("MOTIVO")
        If Not dr("COD_PACIENTE") Is DBNull.Value Then oMD.CodPaciente = dr("COD_PACIENTE")
        If Not dr("NOME") Is DBNull.Value Then oMD.Paciente = dr("NOME")
        If Not dr("COD_EQUIPE") Is DBNull.Value Then oMD.CodEquipe = dr("COD_EQUIPE")

        Return oMD
    End Function

    Public Overloads Shared Function Consulta(ByVal Filtro As FiltroConsultaRegistrosConsumo,
                                               ByVal Opcoes As BOOpcoes) As List(Of BOConsultaRegistrosConsumo)
        Dim bOK As Boolean = False
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim BO As New List(Of BOConsultaRegistrosConsumo)
        ' Runs before the Try, so a failure here skips FinalizaConnection.
        Opcoes.InicializaConnection(ML.Valor("frmConsultaRegistrosConsumo_text"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand()
                Dim sb As New System.Text.StringBuilder

                'SELECT
                sb.Append("SELECT DISTINCT ")
                sb.Append(" C.COD_CHAMADO, ")
                sb.Append(" C.HORA_INICIO, ")
                sb.Append(" C.MOTIVO, ")
                sb.Append(" P.COD_PACIENTE, ")
                sb.Append(" P.NOME, ")
                sb.Append(" D.COD_EQUIPE ")

                'FROM
                sb.Append("FROM CHAMADOS C ")
                ' DISTINCT covers all six columns, so a call with several patients or teams still
                ' returns one row per distinct combination.
                sb.Append(" INNER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO ")
                sb.Append(" INNER JOIN DECISOES	D	ON P.COD_PACIENTE = D.COD_PACIENTE ")

                'WHERE
                sb.AppendFormat("WHERE C.SITUACAO in ( {0}, {1} ) ", 5, 6)
                ' The WHERE clause already exists, so every filter from MontaFiltros is joined
                ' with AND.
                bWhere = True
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                Using dr As IDataReader = Opcoes.ExecutaDataReader(oCmd, sb.ToString())
                    While dr.Read()
                        BO.Add(CarregaDR(dr))
                    End While
                End Using
            End Using
        Catch Ex As Exception
            ' The converted exception is kept rather than thrown, so the connection is finalized
            ' before the exception propagates.
            oEx = Opcoes.ExceptionInConsulta(Ex, eMetodoDaException.Consulta)
        End Try

        ' Runs on both success and failure, before any held exception is thrown.
        Opcoes.FinalizaConnection(bOK)
        If oEx IsNot Nothing Then Throw oEx

        Return BO
    End Function
End Class
