' Enforces a rule, switched on by the EquipeConsistirTipoVeiculo parameter: a team's vehicle must
' have a vehicle type linked to the team's type. PodeAssociar and PodeDesassociar report
' violations by throwing ApplicationException and do nothing while the parameter is off.
' AvaliaHabilitarParametro checks every existing team regardless of the parameter. It returns a
' message naming the offenders, or an empty string when there are none.
Namespace Parametros
Public Class Parametro128

#Region "Propriedades"
  Private Shared ReadOnly Property Ativo() As Boolean
    Get
      Return BOParametro.ExtraiValorBoolean(eParametros.EquipeConsistirTipoVeiculo).Value
    End Get
  End Property
#End Region

#Region "Métodos"
  Public Shared Sub PodeAssociar(ByVal equipe As BOEquipe, ByVal veiculo As BOVeiculo, ByVal trans As Object)
    ' AndAlso evaluates Ativo last, so the parameter is not read when either object is Nothing.
    If equipe IsNot Nothing AndAlso veiculo IsNot Nothing AndAlso Ativo Then
      Dim TipoVeicTipoEqui As New BOTipoVeiculoTipoEquipe
      ' A vehicle without a type is always rejected. Otherwise the link is accepted only when
      ' CarregaAK1 returns True for the pair of vehicle type and team type.
      If (Not veiculo.CodTipoVeiculo.HasValue OrElse Not TipoVeicTipoEqui.CarregaAK1(veiculo.CodTipoVeiculo, equipe.CodTipoEquipe, trans)) Then
        Throw New ApplicationException(String.Format("Não é possível registrar o veículo com um tipo incompatível com o tipo da equipe {0}.", equipe.Nome))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Refuses to drop a vehicle-type/team-type pairing while any team of that team type currently
  ''' uses a vehicle of that vehicle type.
  ''' </summary>
  Public Shared Sub PodeDesassociar(ByVal CodTipoEquipe As Integer, ByVal CodTipoVeiculo As Integer, ByVal trans As Object)
    If Ativo Then
      Dim Equipes As List(Of BOEquipe) = BOEquipe.CarregaArray(New FiltroEquipe With {.CodTipoEquipe = CodTipoEquipe}, , trans).ToList
      Dim Veiculos As List(Of BOVeiculo) = BOVeiculo.CarregaArray(New FiltroVeiculo With {.CodTipoVeiculo = CodTipoVeiculo}, , trans).ToList
      ' Teams without a vehicle compare as code 0 through GetValueOrDefault. Offending team names
      ' are joined with commas.
      Dim Problema As String = String.Join(",", (From itm In Equipes
                                                 Where Veiculos.Any(Function(x) x.CodVeiculo.Value = itm.CodVeiculo.GetValueOrDefault(0))
                                                 Select itm.Nome).ToArray)
      If Not String.IsNullOrWhiteSpace(Problema) Then
        Dim TipoVeiculo As New BOTipoVeiculo
        TipoVeiculo.Carrega(CodTipoVeiculo, trans)
        Throw New ApplicationException(String.Format("As equipes {0} utilizam veículos do tipo {1}", Problema, TipoVeiculo.Nome))
      End If
    End If
  End Sub

  Public Shared Function AvaliaHabilitarParametro() As String
    Dim Equipes As List(Of BOEquipe) = BOEquipe.CarregaArray(New FiltroEquipe).ToList
    Dim Veiculos As List(Of BOVeiculo) = BOVeiculo.CarregaArray(New FiltroVeiculo).ToList
    Dim TiposEsperados As List(Of BOTipoVeiculoTipoEquipe) = BOTipoVeiculoTipoEquipe.CarregaArray(New FiltroTipoVeiculoTipoEquipe).ToList
    ' A team counts only when it has a vehicle, and that vehicle either has no type or has a type
    ' with no link row for the team's type. Teams without a vehicle are skipped. Names are sorted
    ' alphabetically before joining.
    Dim Problemas As String = String.Join(",", (From itm In Equipes
                                                Where (If(itm.CodVeiculo.HasValue,
                                                          (Not (From vei In Veiculos
                                                                Where vei.CodVeiculo = itm.CodVeiculo
                                                                Select vei.CodTipoVeiculo.HasValue AndAlso
                                                                       ((From jun In TiposEsperados
                                                                         Where jun.CodTipoVeiculo = vei.CodTipoVeiculo AndAlso jun.CodTipoEquipe = itm.CodTipoEquipe
                                                                         Select jun).Any)).First),
                                                          False))
                                                Select itm.Nome).OrderBy(Function(x) x).ToArray)
    If Not String.IsNullOrWhiteSpace(Problemas) Then
      Return String.Format("As equipes {0} utilizam veículos que não atendem o tipo esperado.", Problemas)
    Else
      Return String.Empty
    End If
  End Function
#End Region

End Class
End Namespace
