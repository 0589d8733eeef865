''' <summary>
''' Field holder whose two TimeSpan fields are not nullable and so start at zero, while the other
''' fields start as Nothing.
''' </summary>
Public Class FiltroTurnoHorario
  Public Abreviatura As String
  Public Ativo As Boolean?
  Public CodTurnoHorarios As Integer?
  Public CodTurnoHorariosI As Integer?
  Public CodTurnoHorariosF As Integer?
  Public Descricao As String
  Public HorarioFinal As TimeSpan
  Public HorarioInicio As TimeSpan

End Class
