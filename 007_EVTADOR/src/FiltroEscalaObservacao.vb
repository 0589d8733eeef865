Imports System.Data.SqlClient


''' <summary>
''' Four code triples plus a Descricao String. None has a starting value other than Nothing.
''' </summary>
Public Class FiltroEscalaObservacao
    Public CodEscala As Integer?
    Public CodEscalaI As Integer?
    Public CodEscalaF As Integer?
    Public CodEscalasObservacoes As Integer?
    Public CodEscalasObservacoesI As Integer?
    Public CodEscalasObservacoesF As Integer?
    Public CodObservacaoTipo As Integer?
    Public CodObservacaoTipoI As Integer?
    Public CodObservacaoTipoF As Integer?
    Public CodPessoaResponsavel As Integer?
    Public CodPessoaResponsavelI As Integer?
    Public CodPessoaResponsavelF As Integer?
    Public Descricao As String
End Class
