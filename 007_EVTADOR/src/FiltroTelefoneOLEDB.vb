''' <summary>
''' Holds phone search criteria as public string fields. DBTelefoneOLEDB.MontaFiltros uses only
''' CodCliente.
''' </summary>
Public Class FiltroTelefoneOLEDB
    Public CodCliente As String
    Public Complemento As String
    Public Ddd As String
    Public Descricao As String
    Public Endereco As String
    Public Bairro6 As String
    Public Cidade6 As String
    Public Numeral As String
    Public Numero As String
End Class
