' Bulletin query rows holding a call, a patient code and a patient name. The shared functions pass
' a filter to DBConsultaBoletim to get either the total count or one page of rows.
Namespace SAPHGestao
Public Class BOConsultaBoletim

#Region "Propriedades básicas"

    Public Property CodChamado As Integer
    Public Property CodPaciente As Integer
    Public Property NomePaciente As String

#End Region

#Region "Membros compartilhados"

    Public Shared Function ConsultaQuantidade(ByVal filtro As FiltroConsultaBoletim) As Integer

        Return DBConsultaBoletim.ConsultaQuantidade(filtro)

    End Function

    ''' <summary>
    ''' The start and end record numbers are passed through unchanged. ConsultaQuantidade gives the
    ''' total needed to size the pages.
    ''' </summary>
    Public Shared Function CarregaArrayPaginado(ByVal filtro As FiltroConsultaBoletim, ByVal registroInicial As Integer, ByVal registroFinal As Integer) As BOConsultaBoletim()

        Return DBConsultaBoletim.CarregaArrayPaginado(filtro, registroInicial, registroFinal)

    End Function

#End Region

End Class
End Namespace
