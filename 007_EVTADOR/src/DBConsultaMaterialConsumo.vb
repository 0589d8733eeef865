' Reads consumption-material rows that have a patient from MATERIAIS_CONSUMO into
' BOConsultaMaterialConsumo objects. The result can be capped in count and bounded by a half-open
' time window. Consulta builds the SQL and its parameters, lets MontaFiltros append the date
' conditions, and runs the command through the BOOpcoes connection wrapper. It then maps each row
' with CarregaDR and always finalizes the connection before returning or rethrowing.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

#Region "Business Object"
Public Class DBConsultaMaterialConsumo

#Region "Build DR"

  ''' <summary>
  ''' Copies a column only when it is not DBNull, so a null column leaves that property as a new
  ''' BOConsultaMaterialConsumo holds it.
  ''' </summary>
  Public Shared Function CarregaDR(ByVal dr As SqlDataReader) As BOConsultaMaterialConsumo
    Dim bo As New BOConsultaMaterialConsumo

    If dr("DATAHORA_REGISTRO") IsNot DBNull.Value Then
      bo.DataHoraRegistro = dr("DATAHORA_REGISTRO")
    End If
    If dr("COD_PACIENTE") IsNot DBNull.Value Then
      bo.CodPaciente = dr("COD_PACIENTE")
    End If
    If dr("COD_MC") IsNot DBNull.Value Then
      bo.CodMC = dr("COD_MC")
    End If

    Return bo
  End Function

#End Region

#Region "Consulta"

  ''' <summary>
  ''' A MaxReg of zero or below means no row limit; MaxReg = 50 produces "SELECT TOP 50  COD_MC,
  ''' ...".
  ''' </summary>
  Public Shared Function Consulta(ByVal Filtro As FiltroConsultaMaterialConsumo, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As List(Of BOConsultaMaterialConsumo)
    Dim Registros As New List(Of BOConsultaMaterialConsumo)
    Dim excRes As ApplicationException = Nothing

    ' When no options are given, a default BOOpcoes aimed at the MAT database is used.
    If Opcoes Is Nothing Then
      Opcoes = New BOOpcoes()
      Opcoes.UseDB = eDatabases.MAT
    End If
    Opcoes.InicializaConnection(ML.Valor("frmConsultaRegistrosConsumo_text"), eGenero.Masculino)

    Try

      Using oCmd As New SqlCommand
        Dim sb As StringBuilder
        Dim bWhere As Boolean = False

        sb = New StringBuilder
        sb.Append("SELECT ")
        If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString)

        sb.Append(" COD_MC, ")
        sb.Append(" DATAHORA_REGISTRO, ")
        sb.Append(" COD_PACIENTE ")

        sb.Append("FROM MATERIAIS_CONSUMO ")
        sb.Append("WHERE COD_PACIENTE IS NOT NULL ")

        ' The fixed COD_PACIENTE condition has already opened the WHERE clause, so this flag makes
        ' MontaFiltros join its conditions with AND.
        bWhere = True

        ' Adiciona Filtros ...
        MontaFiltros(Filtro, sb, oCmd, bWhere)

        Using oDR As IDataReader = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

          While oDR.Read()

            Registros.Add(CarregaDR(oDR))

          End While

        End Using

      End Using

    Catch exc As Exception

      ' The translated exception is held, not thrown, so that FinalizaConnection below still runs;
      ' it is thrown afterwards.
      excRes = Opcoes.ExceptionInConsulta(exc, eMetodoDaException.Consulta)

    End Try

    Opcoes.FinalizaConnection(False)

    If excRes IsNot Nothing Then
      Throw excRes
    End If

    Return Registros
  End Function

#End Region

#Region "Auxiliares"

  ''' <summary>
  ''' Dates go in as SqlCommand parameters, not as text. Inicio is inclusive and Fim exclusive, so
  ''' adjacent windows never share a row. A null Filtro or unset bounds add nothing.
  ''' </summary>
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroConsultaMaterialConsumo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Filtro IsNot Nothing Then

      If Filtro.Inicio.HasValue Then

        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append(vbTab & "DATAHORA_REGISTRO >= @Inicio ")
        oCmd.Parameters.AddWithValue("@Inicio", Filtro.Inicio.Value)

      End If

      If Filtro.Fim.HasValue Then

        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append(vbTab & "DATAHORA_REGISTRO < @Fim ")
        oCmd.Parameters.AddWithValue("@Fim", Filtro.Fim.Value)

      End If


    End If
  End Sub

#End Region

End Class
#End Region

#Region "Filtro"
''' <summary>
''' Either bound may be left empty; an empty bound adds no condition.
''' </summary>
Public Class FiltroConsultaMaterialConsumo
  Public Inicio As Date?
  Public Fim As Date?
End Class
#End Region
