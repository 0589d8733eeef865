''' <summary>
''' Code and range fields are Integer?, so any of them can be left as Nothing while others are set.
''' </summary>
Public Class FiltroPrescricaoProcedimento
    Public CodConduta As Integer?
    Public CodCondutaI As Integer?
    Public CodCondutaF As Integer?
    Public CodDecisao As Integer?
    Public CodDecisaoI As Integer?
    Public CodDecisaoF As Integer?
    Public CodEquipe As Integer?
    Public CodEquipeI As Integer?
    Public CodEquipeF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public CodPrescricaoProcedimento As Integer?
    Public CodPrescricaoProcedimentoI As Integer?
    Public CodPrescricaoProcedimentoF As Integer?
    Public CodProcedimentoTipo As Integer?
    Public CodProcedimentoTipoI As Integer?
    Public CodProcedimentoTipoF As Integer?
    ''' <summary>
    ''' Observacoes and Uid are Strings and default to Nothing, not to an empty string.
    ''' </summary>
    Public Observacoes As String
    Public Timestamp As Integer?
    Public Uid As String
End Class
