''' <summary>
''' Public-field holder for a beneficiary's name, card code, phone and address, with linked address
''' and client objects.
''' </summary>
Public Class BODadosBeneficiario
    Public NomeBeneficiario, CodigoCarteiraAtual, Telefone1, DescricaoCidade, Bairro, Logradouro, Numero, Complemento, TipoTelefone As String
    Public Classe
    Public Endereco As BOEndereco
    Public Cliente As BOCliente
End Class
