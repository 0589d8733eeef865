' Builds a state's list of active cities, each paired with the first matching municipality link if
' one exists. The list items normalize the city name once when built. ToString lays out the link's
' Municipio and the city name as two tab-separated columns.
Namespace Torvilia
Public Class CidadeLista

    Public ReadOnly Cidade As BOCidade
    Public Vinculo As BOTorviliaMunicipio

    Private _nomeNormalizado As String

    Public ReadOnly Property NomeNormalizado As String
        Get
            Return _nomeNormalizado
        End Get
    End Property

    Public Sub New(cidade As BOCidade,
                   vinculo As BOTorviliaMunicipio)
        Me.Cidade = cidade
        Me.Vinculo = vinculo
        Me._nomeNormalizado = BOMisc.Normaliza(cidade.Nome)
    End Sub

    Public Shared Function CarregaListaUF(CodEstado As Integer,
                                          vinculos As List(Of BOTorviliaMunicipio)) As List(Of CidadeLista)
        Dim retorno = From x In BOCidade.CarregaArray(New FiltroCidade With {.CodEstado = CodEstado,
                                                                             .Ativo = True}, 0, Nothing)
                      Select New CidadeLista(x, vinculos.Where(Function(y) y.CodCidade.Value = x.CodCidade.Value).FirstOrDefault)
        Return retorno.ToList
    End Function

    Public Overrides Function ToString() As String
        If Me.Vinculo IsNot Nothing Then
            Return Me.Vinculo.Municipio & " " & ChrW(9) & Me.Cidade.Nome
        Else
            ' Seven spaces fill the column where the Municipio would be, so unlinked rows still
            ' keep the tab in place.
            Return New String(Chr(32), 7) & " " & ChrW(9) & Me.Cidade.Nome
        End If
    End Function

End Class
End Namespace
