Public Class FiltroConsultaLancamentoMateriais

#Region "Declarações"
    Public DataAtendimentoI As Date?
    Public DataAtendimentoF As Date?
    Public DataConsumoI As Date?
    Public DataConsumoF As Date?
    Public CodJCP As Integer?
    Public CodMT As Integer?
    Public TipoRegistro As Integer?
    Public CodEquipe As Integer?
    Public Lote As String
    Public Motivo As Integer?
    ''' <summary>
    ''' The list stays Nothing until a caller creates it.
    ''' </summary>
    Public ListaCodPaciente As List(Of Integer)
#End Region

End Class
