Imports System.Data.SqlClient

Public Class FiltroEscalaAlocacao
    Public CodEscalas As Integer?
    Public CodEscalasI As Integer?
    Public CodEscalasF As Integer?
    Public CodEscalasAlocacao As Integer?
    Public CodEscalasAlocacaoI As Integer?
    Public CodEscalasAlocacaoF As Integer?
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?
    ''' <summary>
    ''' CodPessoaEmTreinamento has its own triple, separate from CodPessoa, so both can be set
    ''' together.
    ''' </summary>
    Public CodPessoaEmTreinamento As Integer?
    Public CodPessoaEmTreinamentoI As Integer?
    Public CodPessoaEmTreinamentoF As Integer?
    Public Descricao As String
End Class
