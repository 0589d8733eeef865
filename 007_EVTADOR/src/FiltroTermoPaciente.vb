''' <summary>
''' Search filter for BOTermoPaciente.CarregaArray. Timestamp keeps rows whose TSTAMP is greater.
''' </summary>
Public Class FiltroTermoPaciente
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public CodTermoBoletim As Integer?
    Public CodTermoBoletimI As Integer?
    Public CodTermoBoletimF As Integer?
    Public CodTermoPaciente As Integer?
    Public CodTermoPacienteI As Integer?
    Public CodTermoPacienteF As Integer?
    Public Datahora As Date?
    Public DatahoraI As Date?
    Public DatahoraF As Date?
    Public Documento As String
    Public Responsavel As String
    Public Timestamp As Integer?
    Public TipoPessoa As Integer?
    Public TipoPessoaI As Integer?
    Public TipoPessoaF As Integer?
End Class
