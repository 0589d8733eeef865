''' <summary>
''' Plain field holder in which every field starts as Nothing, including the Login and Senha
''' strings.
''' </summary>
Public Class FiltroUsuario
  Public Ativo As Boolean?
  Public CodPessoa As Integer?
  Public CodPessoaI As Integer?
  Public CodPessoaF As Integer?
  Public CodUsuario As Integer?
  Public CodUsuarioI As Integer?
  Public CodUsuarioF As Integer?
  Public Login As String
  Public Senha As String
  Public CodPessoaNull As Boolean?
  Public CodPerfil As Integer?
  Public NomePessoa As String
  Public FuncaoPessoa As Integer?
  Public Timestamp As Integer?
  Public GestaoCodCidade As Integer?
  Public GestaoCodRegiao As Integer?
  Public GestaoCodServico As Integer?
  ''' <summary>
  ''' The list is not created here, so it stays Nothing until a caller assigns one, and any code
  ''' that reads it must allow for that.
  ''' </summary>
  Public ListaCodUsuario As List(Of Integer)

End Class
