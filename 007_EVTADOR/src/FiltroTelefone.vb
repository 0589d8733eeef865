''' <summary>
''' Search filter for phones. CodCliente is a String, not Integer?. CodSingular and
''' sListaCodSingular are separate fields, and setting one does not set the other.
''' </summary>
Public Class FiltroTelefone
  Public CodBairro As Integer?
  Public CodBairroI As Integer?
  Public CodBairroF As Integer?
  Public CodCliente As String
  Public CodEquipe As Integer?
  Public CodFone As Integer?
  Public CodFoneI As Integer?
  Public CodFoneF As Integer?
  Public Complemento As String
  Public Ddd As String
  Public Descricao As String
  Public Endereco As String
  Public Bairro6 As String
  Public Cidade6 As String
  Public Numeral As String
  Public Numero As String
  Public TipoTelefone As Integer?
  Public TipoTelefoneI As Integer?
  Public TipoTelefoneF As Integer?
  Public CodHospital As Integer?
  Public ClienteIdentificado As Boolean?
  Public CodClienteReadOnly As Boolean?
  Public CodSingular As Integer?
  Public sListaCodSingular As String

End Class
