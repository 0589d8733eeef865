' Searches imported street records within a city and wraps each match as a small display object.
' Both Pesquisa overloads build the same filter from UF and the search term. One then adds the
' municipality code and the other the locality name, before asking
' BOCorreiosLogradouro.CarregaList for at most LIMITE_RESULTADOS (50) rows.
Imports EVTADOR.Conexao
Imports EVTADOR.Conexao.eDatabases

Namespace Logradouro
Public Class PesquisaLogradouros
  Private Const LIMITE_RESULTADOS As Integer = 50
  Public ReadOnly Property Tipo As String
  Public ReadOnly Property Logradouro As String
  Public ReadOnly Property NomeBairro As String
  Public ReadOnly Property Bairro As Integer

  Public Sub New(ByVal Tipo As String, ByVal Logradouro As String, ByVal NomeBairro As String, ByVal Bairro As Integer)
    Me._Tipo = Tipo
    Me._Logradouro = Logradouro
    Me._NomeBairro = NomeBairro
    Me._Bairro = Bairro
  End Sub

  Public Shared Function Pesquisa(ByVal UF As String, ByVal Cidade As Integer, ByVal Termo As String) As List(Of PesquisaLogradouros)
    Dim Filtro As FiltroCorreiosLogradouro = MontaFiltro(UF, Termo)
    Filtro.MunNu = Cidade
    Return (From itm In BOCorreiosLogradouro.CarregaList(Filtro, LIMITE_RESULTADOS)
            Select New PesquisaLogradouros(itm.TloTx, itm.LogNo, itm.BaiNo, itm.BaiNu)).ToList()
  End Function

  Public Shared Function Pesquisa(ByVal UF As String, ByVal Cidade As String, ByVal Termo As String) As List(Of PesquisaLogradouros)
    Dim Filtro As FiltroCorreiosLogradouro = MontaFiltro(UF, Termo)
    Filtro.LocNo = Cidade
    Return (From itm In BOCorreiosLogradouro.CarregaList(Filtro, LIMITE_RESULTADOS)
            Select New PesquisaLogradouros(itm.TloTx, itm.LogNo, itm.BaiNo, itm.BaiNu)).ToList()
  End Function

  Private Shared Function MontaFiltro(ByVal UF As String, ByVal Termo As String) As FiltroCorreiosLogradouro
    MontaFiltro = New FiltroCorreiosLogradouro With {.UfeSg = UF}
    ' Terms of three or more characters go to LogNo and shorter ones to LogNoExato. For example,
    ' "Rua" sets LogNo and "Av" sets LogNoExato. Termo must not be Nothing, since its Length is
    ' read.
    If (Termo.Length >= 3) Then
      MontaFiltro.LogNo = Termo
    Else
      MontaFiltro.LogNoExato = Termo
    End If
  End Function

  Public Overrides Function ToString() As String
    ' Gives text such as "Rua Augusta - Centro" from type, street name and neighbourhood name.
    Return String.Format("{0} {1} - {2}", Tipo, Me.Logradouro, NomeBairro)
  End Function
End Class
End Namespace
