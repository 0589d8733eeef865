''' <summary>
''' Holds only public fields with no behavior. The Boolean? and Integer? fields can remain Nothing,
''' which differs from False or zero. The two DateTime? fields form an Inicio/Fim pair by name, and
''' the two String fields also start as Nothing.
''' </summary>
Public Class FiltroConsultaDecisoes
    Public DataHoraDecisaoInicio As DateTime?
    Public DataHoraDecisaoFim As DateTime?
    Public PacienteDecisao As String
    Public SomenteNecSemMeios As Boolean?
    Public Medicalizado As Boolean?
    Public LeitoConfirmado As Boolean?
    Public Decisao As Integer?
    Public CodServico As Integer?
    Public Motivo As Integer?
    Public Situacao As Integer?
    Public CodHospitalOrigem As Integer?
    Public CodHospitalDestino As Integer?
    Public CodChamado As Integer?
    Public CodUsuarioDecisao As Integer?
    Public NomeUsuarioDecisao As String
    Public EncaminhadosVagaZero As Boolean?
End Class
