''' <summary>
''' Search filter for BOTermoAssinatura.CarregaArray. CodPaciente selects the signatures of
''' every term of the patient, through TERMOS_PACIENTES.
''' </summary>
Public Class FiltroTermoAssinatura
    Public CodPaciente As Integer?
    Public CodTermoAssinatura As Integer?
    Public CodTermoPaciente As Integer?
    Public Documento As String
    Public Responsavel As String
    Public Timestamp As Integer?
    Public TipoPessoa As Integer?
End Class
