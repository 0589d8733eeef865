' Lists patients found in procedure prescriptions, consumption closings or both, with the
' closing's COD_JCP and a flag telling whether a prescription exists. Consulta joins
' PRESCRICOES_PROCEDIMENTOS and FECHAMENTO_CONSUMO with a FULL OUTER JOIN, narrows the result
' through MontaFiltros and maps each row with CarregaDR.
Imports System.Text
Imports TeldeRex

Public Class DBConsultaFechamentoConsumo

#Region "MONTA FILTROS"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaFechamentoConsumo, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            If Not Filtro.ListaCodPaciente Is Nothing Then

                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.ListaCodPaciente.Count > 0 Then
                    Dim listCodPacientes As New StringBuilder
                    Dim indice As Integer = 0
                    For Each codPaciente In Filtro.ListaCodPaciente
                        Dim nomeParametro As String = String.Format("@CodPaciente{0}", indice)
                        listCodPacientes.AppendFormat(",{0}", nomeParametro)
                        oCmd.Parameters.AddWithValue(nomeParametro, codPaciente)
                        indice += 1
                    Next
                    ' ISNULL takes the patient code from whichever side of the outer join has one,
                    ' so rows with only a closing and rows with only a prescription are both
                    ' filtered.
                    sb.AppendFormat("	ISNULL(F.COD_PACIENTE, P.COD_PACIENTE) IN ( {0} ) ", listCodPacientes.ToString.Substring(1))
                Else
                    sb.Append(" 1= 0 ")
                End If
            End If

        End If
    End Sub
#End Region ' MONTA FILTROS

#Region "CARREGA DR"
    ''' <summary>
    ''' Assigns only non-DBNull columns, so a prescription-only row, which has a NULL COD_JCP,
    ''' leaves CodJCP at the object's default.
    ''' </summary>
    Public Shared Function CarregaDR(dr As SqlClient.SqlDataReader) As BOConsultaFechamentoConsumo
        Dim bo As New BOConsultaFechamentoConsumo
        If dr("COD_PACIENTE") IsNot DBNull.Value Then
            bo.CodPaciente = dr("COD_PACIENTE")
        End If
        If dr("POSSUI_PRESCRICAO") IsNot DBNull.Value Then
            bo.PossuiPrescricao = dr("POSSUI_PRESCRICAO")
        End If
        If dr("COD_JCP") IsNot DBNull.Value Then
            bo.CodJCP = CType(dr("COD_JCP"), Integer?)
        End If

        Return bo
    End Function
#End Region ' CARREGA DR

#Region "CONSULTA"
    Public Shared Function Consulta(Filtro As FiltroConsultaFechamentoConsumo,
                                    Opcoes As BOOpcoes,
                                    Optional ByVal MaxReg As Integer = 0) _
                                    As List(Of BOConsultaFechamentoConsumo)

        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim al As New List(Of BOConsultaFechamentoConsumo)
        If Opcoes Is Nothing Then
            Opcoes = New BOOpcoes
            Opcoes.UseDB = eDatabases.MAT
        End If
        Opcoes.InicializaConnection(ML.Valor("frmConsultaRegistrosConsumo_text"), eGenero.Masculino)
        Try

            Using oCmd As New System.Data.SqlClient.SqlCommand
                'Select específico 

                sb = New StringBuilder

                ' DISTINCT merges the repeated rows a patient gets from several prescriptions or
                ' closings. The TOP limit is placed after DISTINCT, as SQL Server's syntax
                ' requires.
                sb.Append("SELECT DISTINCT ")
                If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                sb.Append(" F.COD_JCP, ")
                sb.Append(" ISNULL(F.COD_PACIENTE, P.COD_PACIENTE) AS COD_PACIENTE, ")
                ' The flag is 1 when a prescription row matched and 0 when the row comes only from
                ' FECHAMENTO_CONSUMO.
                sb.Append(" CASE WHEN P.COD_PACIENTE IS NULL THEN 0 ELSE 1 END POSSUI_PRESCRICAO ")
                sb.Append("FROM PRESCRICOES_PROCEDIMENTOS P ")
                sb.Append(" FULL OUTER JOIN FECHAMENTO_CONSUMO F" & vbTab & "ON P.COD_PACIENTE = F.COD_PACIENTE ")
                'WHERE / JOIN Implementação especifica da customização

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                Using dr As IDataReader = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                    While dr.Read
                        Dim bo As BOConsultaFechamentoConsumo = DBConsultaFechamentoConsumo.CarregaDR(dr)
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

End Class
