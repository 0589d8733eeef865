Imports System.Data.SqlClient

''' <summary>
''' Holds only public fields; each Integer? field can be Nothing, apart from zero.
''' </summary>
Public Class FiltroEscalaRegraEntidade
    Public Argumento As String
    Public CodEscalasEntidade As Integer?
    Public CodEscalasEntidadeI As Integer?
    Public CodEscalasEntidadeF As Integer?
    Public CodEscalasRegras As Integer?
    Public CodEscalasRegrasI As Integer?
    Public CodEscalasRegrasF As Integer?
    Public CodFp As Integer?
    Public CodFpI As Integer?
    Public CodFpF As Integer?
    Public CodPessoa As Integer?
    Public CodPessoaI As Integer?
    Public CodPessoaF As Integer?
    Public Descricao As String
    Public Peso As Integer?
    Public PesoI As Integer?
    Public PesoF As Integer?
    ''' <summary>
    ''' Sentido is a nullable Boolean, so Nothing is distinct from False.
    ''' </summary>
    Public Sentido As Nullable(Of Boolean)
    Public TipoParametro As Integer?
    Public TipoParametroI As Integer?
    Public TipoParametroF As Integer?
End Class
