' Reads street rows from CORREIOS_LOGRADOUROS. CarregaList takes the SqlSelect text, optionally
' adds TOP, lets MontaFiltros append WHERE conditions and their parameters to the same SqlCommand,
' adds an ORDER BY and turns each row into a BOCorreiosLogradouro with CarregaDR. The bWhere flag,
' passed by reference, tells each filter step whether WHERE was already written. Query errors are
' held until the connection is released and are then thrown wrapped.
Imports System.Data.SqlClient
Imports System.Text

Namespace Logradouro
''' <summary>
''' Classe de Conexão com o DB dos Logradouros dos Correios
''' </summary>
Public Class DBCorreiosLogradouro


#Region "MontaFiltros"
    ''' <summary>
    ''' A Nothing Filtro adds no conditions; each set field adds one condition, the first prefixed
    ''' with WHERE and the rest with AND.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroCorreiosLogradouro, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Not String.IsNullOrWhiteSpace(Filtro.UfeSg) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.UFE_SG = @UfeSg ")
                oCmd.Parameters.AddWithValue("@UfeSg", Filtro.UfeSg)

                ' LocNo is only used when UfeSg is set, because its subquery reuses the @UfeSg
                ' parameter; a LocNo alone is ignored.
                If Not String.IsNullOrWhiteSpace(Filtro.LocNo) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Keeps streets whose locality code belongs to a locality with that exact name
                    ' in the same state.
                    sb.Append("	P.LOC_NU IN ( SELECT LOC_NU FROM CORREIOS_LOCALIDADES WHERE LOC_NO = @LocNo AND UFE_SG = @UfeSg ) ")
                    oCmd.Parameters.AddWithValue("@LocNo", Filtro.LocNo)
                End If

            End If

            ' LogNo is a loose contains-style match built by AjustaLike, while LogNoExato below
            ' needs equality; both may apply together.
            If Not String.IsNullOrWhiteSpace(Filtro.LogNo) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LOG_NO LIKE @LogNo ")
                oCmd.Parameters.AddWithValue("@LogNo", AjustaLike(Filtro.LogNo))
            End If

            If Not String.IsNullOrWhiteSpace(Filtro.LogNoExato) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LOG_NO = @LogNoExato ")
                oCmd.Parameters.AddWithValue("@LogNoExato", Filtro.LogNoExato)
            End If

            If Filtro.MunNu.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MUN_NU = @MunNu ")
                oCmd.Parameters.AddWithValue("@MunNu", Filtro.MunNu.Value)
            End If

        End If
    End Sub
#End Region

#Region "CarregaDR"
    ''' <summary>
    ''' Expects the reader on a row holding the eight columns of SqlSelect; a DBNull becomes 0 for
    ''' numbers and an empty string for text.
    ''' </summary>
    Protected Shared Function CarregaDR(oDR As SqlDataReader) As BOCorreiosLogradouro

        Dim oResultado As New BOCorreiosLogradouro()
        If oDR("BAI_NO") IsNot DBNull.Value Then oResultado.BaiNo = CStr(oDR("BAI_NO")) Else oResultado.BaiNo = String.Empty
        If oDR("BAI_NU") IsNot DBNull.Value Then oResultado.BaiNu = CInt(oDR("BAI_NU")) Else oResultado.BaiNu = 0
        If oDR("LOC_NU") IsNot DBNull.Value Then oResultado.LocNu = CInt(oDR("LOC_NU")) Else oResultado.LocNu = 0
        If oDR("LOG_NO") IsNot DBNull.Value Then oResultado.LogNo = CStr(oDR("LOG_NO")) Else oResultado.LogNo = String.Empty
        If oDR("LOG_NU") IsNot DBNull.Value Then oResultado.LogNu = CInt(oDR("LOG_NU")) Else oResultado.LogNu = 0
        If oDR("MUN_NU") IsNot DBNull.Value Then oResultado.MunNu = CInt(oDR("MUN_NU")) Else oResultado.MunNu = 0
        If oDR("TLO_TX") IsNot DBNull.Value Then oResultado.TloTx = CStr(oDR("TLO_TX")) Else oResultado.TloTx = String.Empty
        If oDR("UFE_SG") IsNot DBNull.Value Then oResultado.UfeSg = CStr(oDR("UFE_SG")) Else oResultado.UfeSg = String.Empty

        Return oResultado

    End Function
#End Region

#Region "Seleção de Dados"

    ''' <summary>
    ''' The alias P is what the filter and ORDER BY clauses refer to, and the leading SELECT is the
    ''' word CarregaList rewrites for TOP.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Return "SELECT 
                 LOG_NU,
                 UFE_SG,
                 LOC_NU,
                 MUN_NU,
                 BAI_NU,
                 BAI_NO,
                 LOG_NO,
                 TLO_TX
                FROM CORREIOS_LOGRADOUROS P"
    End Function

#End Region

#Region "CarregaList"
    Public Shared Function CarregaList(Filtro As FiltroCorreiosLogradouro, Optional nMaxReg As Integer = 0) As List(Of BOCorreiosLogradouro)

        Dim oCnx As SqlConnection = Nothing
        Try
            ' A connection failure is wrapped and thrown before anything else is held.
            oCnx = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException("Correios Logradouros: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Dim oResultado As New List(Of BOCorreiosLogradouro)
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oExp As ApplicationException = Nothing

        Try
            Using oCmd As New SqlCommand

                Dim Sql As New System.Text.StringBuilder
                Sql.Append(SqlSelect)

                ' Replace changes every SELECT in the builder, so it must run before MontaFiltros
                ' adds the locality subquery. Example: nMaxReg 50 gives "SELECT TOP 50 LOG_NU,
                ' ...".
                If nMaxReg > 0 Then
                    Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, Sql, oCmd, bWhere)

                ' With a LogNo search, shorter names come first, so "Rua Flores" sorts ahead of
                ' "Rua Flores da Cunha" for the term "flores".
                If Filtro IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Filtro.LogNo) Then
                    Sql.Append(" ORDER BY LEN(P.LOG_NO), P.LOG_NO, P.BAI_NO ")
                Else
                    Sql.Append(" ORDER BY P.LOG_NO, P.BAI_NO ")
                End If

                oCmd.CommandText = Sql.ToString
                oCmd.Connection = oCnx

                oDR = oCmd.ExecuteReader
                While oDR.Read()

                    oResultado.Add(CarregaDR(oDR))

                End While

                ' Setting oDR to Nothing after closing leaves nothing for the catch block to hand
                ' to FechaDataReader.
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception

            ' The error is stored rather than thrown, so the connection is released below on both
            ' paths.
            DBControl.FechaDataReader(oDR)
            oExp = New ApplicationException("Erro durante a consulta dos logradouros dos Correios.", ex)

        End Try

        DBControl.ReleaseDBConnection(oCnx)

        If Not oExp Is Nothing Then
            Throw oExp
        End If

        Return oResultado

    End Function
#End Region

    ''' <summary>
    ''' Turns spaces into % and wraps the term in %, so the words must appear in order with anything
    ''' between them. Example: "av paulista" becomes "%av%paulista%"; "%centro" keeps its leading %
    ''' and gains a trailing one.
    ''' </summary>
    Private Shared Function AjustaLike(termo As String) As String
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
