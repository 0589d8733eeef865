Imports TeldeRex

Public Class BOSolicitacaoPrioridade

    ''' <summary>
    '''  Verifica se já não existe uma reserva setada para o parametro passado
    '''  Cria/Atualiza Solicitação para a CodChamado escolhida
    ''' </summary>
    Public Shared Sub SolicitarPrioridade(CodChamado As Integer)
        ' The request is recorded only when ChamadoEstaEmReserva returns Nothing; a ticket already
        ' in reserve raises an error instead.
        Dim ocham As BOChamadoTicket = BOChamadoTicket.ChamadoEstaEmReserva(CodChamado)
        If ocham Is Nothing Then
            DBSolicitacaoPrioridade.SolicitarPrioridade(CodChamado)
        Else
            ' Message is the localized text, a space, then the holder's name.
            Throw New ApplicationException(String.Format("{0} {1}", ML.Valor("ChamadoEmAtendimentoPor"), ocham.Usuario.Pessoa.Nome))
        End If
    End Sub

    ''' <summary>
    ''' Remove a solicitação para a CodChamado escolhido
    ''' </summary>
    Public Shared Sub RemoverSolicitacao(CodChamado As Integer, Optional ByVal trans As Object = Nothing)
        ' trans goes through unchanged so the removal can join a caller's transaction.
        DBSolicitacaoPrioridade.RemoverSolicitacao(CodChamado, trans)
    End Sub

    ''' <summary>
    ''' Retorna lista CodChamados com solicitação existente 
    ''' </summary>
    Public Shared Function SolicitacoesPrioridade() As List(Of Integer)
        Return DBSolicitacaoPrioridade.CarregaListCodChamado()
    End Function

End Class
