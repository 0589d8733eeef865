Imports System.Data.SqlClient

Public Class FiltroEscalaLog
    Public CodEscala As Integer?
    Public CodEscalaI As Integer?
    Public CodEscalaF As Integer?
    Public CodEscalasGeracao As Integer?
    Public CodEscalasGeracaoI As Integer?
    Public CodEscalasGeracaoF As Integer?
    Public CodEscalasLog As Integer?
    Public CodEscalasLogI As Integer?
    Public CodEscalasLogF As Integer?
    Public CodObservacao As Integer?
    Public CodObservacaoI As Integer?
    Public CodObservacaoF As Integer?
    Public CodPessoaResponsavel As Integer?
    Public CodPessoaResponsavelI As Integer?
    Public CodPessoaResponsavelF As Integer?
    Public CodPessoainserida As Integer?
    Public CodPessoainseridaI As Integer?
    Public CodPessoainseridaF As Integer?
    Public CodPessoaremovida As Integer?
    Public CodPessoaremovidaI As Integer?
    Public CodPessoaremovidaF As Integer?
    ''' <summary>
    ''' HoraAlteracao and its variants are full Date values, so they carry both date and time
    ''' components.
    ''' </summary>
    Public HoraAlteracao As Date?
    Public HoraAlteracaoI As Date?
    Public HoraAlteracaoF As Date?
    ''' <summary>
    ''' Operacao is free text rather than a numeric code, so nothing at the type level limits what
    ''' it holds.
    ''' </summary>
    Public Operacao As String
End Class
