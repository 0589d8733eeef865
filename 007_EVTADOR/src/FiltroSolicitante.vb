''' <summary>
''' Plain data holder of optional criteria for solicitante records: nullable codes in base/I/F
''' triples, text fields, nullable flags and a service code, with no logic of its own.
''' </summary>
Public Class FiltroSolicitante
  Public CodBairro As Integer?
  Public CodBairroI As Integer?
  Public CodBairroF As Integer?
  Public CodSolicitante As Integer?
  Public CodSolicitanteI As Integer?
  Public CodSolicitanteF As Integer?
  Public Endereco As String
  Public Nome As String
  Public Numeral As String
  Public Referencia As String
  Public Transporte As Boolean?
  Public Ativo As Boolean?
  Public SemRestricaoDeTipoDeCliente As Boolean?
  Public CodServico As Integer?


End Class
