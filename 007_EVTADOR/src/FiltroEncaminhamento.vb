' Carries optional values in public fields, mixing nullable integer and date triples with many
' single String members. Unset members stay Nothing, so a zero, a default date or an empty string
' stays distinguishable from an absent value.
Imports System.Data.SqlClient

Public Class FiltroEncaminhamento
    Public CodChamado As Integer?
    Public CodChamadoI As Integer?
    Public CodChamadoF As Integer?
    Public CodEncaminhamento As Integer?
    Public CodEncaminhamentoI As Integer?
    Public CodEncaminhamentoF As Integer?
    Public CodHospitalDestino As Integer?
    Public CodHospitalDestinoI As Integer?
    Public CodHospitalDestinoF As Integer?
    Public CodHospitalOrigem As Integer?
    Public CodHospitalOrigemI As Integer?
    Public CodHospitalOrigemF As Integer?
    Public CodPaciente As Integer?
    Public CodPacienteI As Integer?
    Public CodPacienteF As Integer?
    Public Consciencia As String
    Public DatahoraEvento As Date?
    Public DatahoraEventoI As Date?
    Public DatahoraEventoF As Date?
    Public DatahoraInclusao As Date?
    Public DatahoraInclusaoI As Date?
    Public DatahoraInclusaoF As Date?
    Public Descricao As String
    Public Equipe As String
    Public Evento As String
    Public Exposicao As String
    ''' <summary>
    ''' Idade is a nullable integer triple. Consciencia, Pulso, Gravidade and similar members here
    ''' are Strings, so they hold text rather than numeric codes.
    ''' </summary>
    Public Idade As Integer?
    Public IdadeI As Integer?
    Public IdadeF As Integer?
    Public NomeHospitalDestino As String
    Public NomePaciente As String
    Public Pulso As String
    Public Sexo As String
    Public TipoEquipe As String
    Public TsDescricao As String
    Public ViasAereas As String
    Public Gravidade As String
    Public NomeCentral As String
    Public Removido As String
    ''' <summary>
    ''' UltimosNDias and CodUsuario are single nullable integers with no I/F variants.
    ''' </summary>
    Public UltimosNDias As Integer?
    Public CodUsuario As Integer?
End Class
