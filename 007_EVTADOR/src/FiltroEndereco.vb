Imports System.Data.SqlClient

Public Class FiltroEndereco
    Public BairroStr As String
    Public Cep As String
    Public Cidade As String
    Public CodBairro As Nullable(Of Integer)
    Public CodBairroI As Nullable(Of Integer)
    Public CodBairroF As Nullable(Of Integer)
    Public CodCliente As String
    Public CodEnd As Nullable(Of Integer)
    Public CodEndI As Nullable(Of Integer)
    Public CodEndF As Nullable(Of Integer)
    Public Complemento As String
    Public Descricao As String
    Public Endereco As String
    Public Numeral As String
    Public Pais As String
    Public Referencia As String
    Public TipoEndereco As Nullable(Of Integer)
    Public TipoEnderecoI As Nullable(Of Integer)
    Public TipoEnderecoF As Nullable(Of Integer)
    Public UF As String
    ''' <summary>
    ''' CodSingular holds one nullable integer. sListaCodSingular beside it is a String rather than
    ''' a collection type, so it is unset when Nothing.
    ''' </summary>
    Public CodSingular As Integer?
    Public sListaCodSingular As String
End Class
