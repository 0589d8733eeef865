''' <summary>
''' Plain holder of nullable filter fields; Nothing lets an unset field differ from False or zero.
''' </summary>
Public Class FiltroAlertaTerceirizada
    Public CodAlertaTerceirizada As Integer?
    Public CodChamado As Integer?
    Public DatahoraI As DateTime?
    Public DatahoraF As DateTime?
    Public NaoPerturbar As Boolean?
    Public TipoAlerta As Integer?
    Public Status As Integer?
    Public ChamadoAberto As Boolean?
End Class
