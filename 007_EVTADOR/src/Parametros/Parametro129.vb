' Enforces a rule, switched on by EquipeConsistirCidadeVeiculo: a team's vehicle must be
' registered in the same city as the team's base, and the base's city is taken from its
' neighbourhood record. PodeAssociar checks a single team/vehicle pair. PodeAlterarCidade checks a
' base whose neighbourhood is being edited. Both throw ApplicationException on violation and do
' nothing while the parameter is off. AvaliaHabilitarParametro scans every team regardless of the
' parameter and returns a message naming the offenders, or an empty string.
Namespace Parametros
Public Class Parametro129

#Region "Propriedades"
  Private Shared ReadOnly Property Ativo() As Boolean
    Get
      Return BOParametro.ExtraiValorBoolean(eParametros.EquipeConsistirCidadeVeiculo).Value
    End Get
  End Property
#End Region

#Region "Métodos"
  ''' <summary>
  ''' Avalia se o veículo pode ser associado à equipe
  ''' </summary>
  ''' <param name="equipe">A equipe</param>
  ''' <param name="veiculo">O veículo</param>
  ''' <param name="trans">A transação</param>
  ''' <remarks>O veículo precisa estar na mesma cidade de sua base</remarks>
  Public Shared Sub PodeAssociar(ByVal equipe As BOEquipe, ByVal veiculo As BOVeiculo, ByVal trans As Object)
    ' The parameter is read only when both objects are present.
    If equipe IsNot Nothing AndAlso veiculo IsNot Nothing AndAlso Ativo Then
      Dim Base As New EVTADOR.BOBase
      ' The city is found through the chain team, then base, then neighbourhood. A failed Carrega
      ' at either step aborts with its own message before any comparison.
      If (Not Base.Carrega(equipe.CodBase, trans)) Then
        Throw New ApplicationException("Problemas para carregar as informações da base da equipe.")
      Else
        Dim Bairro As New EVTADOR.BOBairro
        If (Not Bairro.Carrega(Base.CodBairro, trans)) Then
          Throw New ApplicationException("Problemas ao carregar as informações da localização da base da equipe.")
        Else
          ' The neighbourhood's city is compared with the vehicle's CodCidade through
          ' BOMisc.Mudou; a True result refuses the association.
          If BOMisc.Mudou(Bairro.CodCidade, veiculo.CodCidade) Then
            Throw New ApplicationException(String.Format("Não é possível registrar o veículo em cidade diferente da base da equipe {0}.", equipe.Nome))
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' base carries the edited values. The stored copy is loaded by CodBase so the old and new
  ''' neighbourhoods can be compared.
  ''' </summary>
  Public Shared Sub PodeAlterarCidade(ByVal base As EVTADOR.BOBase, ByVal trans As Object)
    If Ativo Then
      Dim BaseAtual As New EVTADOR.BOBase
      BaseAtual.Carrega(base.CodBase, trans)
      ' Work continues only when the neighbourhood differs. Even then, the check applies only if
      ' the two neighbourhoods belong to different cities, so a move within one city passes.
      If (BOMisc.Mudou(BaseAtual.CodBairro, base.CodBairro)) Then
        Dim BairroAtual As New EVTADOR.BOBairro
        Dim BairroNovo As New EVTADOR.BOBairro
        BairroAtual.Carrega(BaseAtual.CodBairro)
        BairroNovo.Carrega(base.CodBairro)
        If (BOMisc.Mudou(BairroAtual.CodCidade, BairroNovo.CodCidade)) Then
          'Há mudança de cidade
          Dim Equipes As List(Of BOEquipe) = BOEquipe.CarregaArray(New FiltroEquipe With {.CodBase = BaseAtual.CodBase}, , trans).ToList
          ' Vehicles are restricted to the base's current city. A team of this base using one of
          ' them would stay tied to the old city after the move. For example, if the base moves
          ' from city 5 to city 7 and one of its teams uses vehicle 12 registered in city 5, the
          ' change is refused.
          Dim Veiculos As List(Of BOVeiculo) = BOVeiculo.CarregaArray(New FiltroVeiculo With {.CodCidade = BairroAtual.CodCidade}, , trans).ToList
          ' Teams without a vehicle compare as code 0 through GetValueOrDefault. Offending names
          ' are joined with commas.
          Dim Problema As String = String.Join(",", (From itm In Equipes
                                                     Where Veiculos.Any(Function(x) x.CodVeiculo.Value = itm.CodVeiculo.GetValueOrDefault(0))
                                                     Select itm.Nome).ToArray)
          If Not String.IsNullOrWhiteSpace(Problema) Then
            Dim Cidade As New BOCidade
            ' The city name loaded here is used only to build the error message.
            Cidade.Carrega(BairroAtual.CodCidade.Value)
            Throw New ApplicationException(String.Format("As equipes {0} estão na base {1} e utilizam veículos lotados na cidade de {2}", Problema, BaseAtual.Nome, Cidade.Nome))
          End If
        End If
      End If
    End If
  End Sub

  Public Shared Function AvaliaHabilitarParametro() As String
    Dim Equipes As List(Of BOEquipe) = BOEquipe.CarregaArray(New FiltroEquipe).ToList
    Dim Veiculos As List(Of BOVeiculo) = BOVeiculo.CarregaArray(New FiltroVeiculo).ToList
    Dim Bases As List(Of BOBase) = BOBase.CarregaArray(New FiltroBase).ToList
    ' Neighbourhoods are cached by code, so each one is loaded at most once however many bases
    ' share it.
    Dim ColecaoBairros As New Dictionary(Of Integer, BOBairro)
    Dim Problemas As String = String.Join(",", Equipes.Where(Function(itm)
                                                               ' A team without a vehicle never counts as a
                                                               ' problem.
                                                               If itm.CodVeiculo.HasValue Then
                                                                 Dim VeiculoEquipe As BOVeiculo = (From vei In Veiculos Where vei.CodVeiculo = itm.CodVeiculo).First
                                                                 If VeiculoEquipe.CodCidade.HasValue Then
                                                                   Dim BaseEquipe As BOBase = (From bas In Bases Where bas.CodBase = itm.CodBase).First
                                                                   Dim BairroBase As BOBairro
                                                                   ' The cache is checked before loading, so a repeated
                                                                   ' neighbourhood code reuses the earlier BOBairro.
                                                                   If ColecaoBairros.ContainsKey(BaseEquipe.CodBairro.Value) Then
                                                                     BairroBase = ColecaoBairros(BaseEquipe.CodBairro.Value)
                                                                   Else
                                                                     BairroBase = New BOBairro
                                                                     BairroBase.Carrega(BaseEquipe.CodBairro.Value)
                                                                     ColecaoBairros.Add(BaseEquipe.CodBairro.Value, BairroBase)
                                                                   End If
                                                                   ' The team is flagged when BOMisc.Mudou returns True
                                                                   ' for the vehicle's city and the base
                                                                   ' neighbourhood's city.
                                                                   Return BOMisc.Mudou(VeiculoEquipe.CodCidade, BairroBase.CodCidade)
                                                                 Else
                                                                   ' A vehicle with no city always flags its team.
                                                                   Return True
                                                                 End If
                                                               Else
                                                                 Return False
                                                               End If
                                                             End Function).Select(Function(x) x.Nome).OrderBy(Function(x) x).ToArray)


    If Not String.IsNullOrWhiteSpace(Problemas) Then
      Return String.Format("As equipes {0} utilizam veículos que não estão lotados na mesma cidade da sua base.", Problemas)
    Else
      Return String.Empty
    End If
  End Function
#End Region

End Class
End Namespace
