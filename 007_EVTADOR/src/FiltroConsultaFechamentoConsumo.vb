''' <summary>
''' Carries ListaCodPaciente, a list of integer codes, as its only criterion. The list starts as
''' Nothing.
''' </summary>
Public Class FiltroConsultaFechamentoConsumo

#Region "Declarações"
    Public ListaCodPaciente As List(Of Integer)
#End Region

End Class
