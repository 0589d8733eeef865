''' <summary>
''' Holds address search criteria as public fields. DBEnderecoOLEDB.MontaFiltros reads only
''' CodCliente from it.
''' </summary>
Public Class FiltroEnderecoOLEDB
    Public Bairro As String
    Public Cep As String
    Public Cidade As String
    Public CodCliente As String
    Public Complemento As String
    Public Descricao As String
    Public Endereco As String
    Public Numeral As String
    Public Pais As String
    Public Referencia As String
    Public TipoEndereco As Integer?
    Public TipoEnderecoI As Integer?
    Public TipoEnderecoF As Integer?
    Public UF As String
End Class
