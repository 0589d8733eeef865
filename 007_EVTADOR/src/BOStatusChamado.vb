''' <summary>
''' The two CHAMADOS.SITUACAO values of a closed call, as BOChamado reads them: a call is closed
''' when it is Encerrado or Interrompido.
''' </summary>
Public Class BOStatusChamado
    Public Const FechaCliSistema As eSituacaoChamado = eSituacaoChamado.Encerrado
    Public Const FechaEmpresaSistema As eSituacaoChamado = eSituacaoChamado.Interrompido
End Class
