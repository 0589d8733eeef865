' Turns team status changes into restriction rows saved in the production database, and fills the
' outgoing Restricao model from those rows. AvaliaEvento compares the incoming team with its
' stored copy to find the transition. Marking first closes every open row for the team and then
' saves a new Atualizar row. Unmarking only closes the open rows. CriaRestricaoTorvilia and
' AjustaRemocaoRestricaoTorvilia read a saved row's event and user to fill the model's creation or
' manual-removal fields.
Namespace Torvilia
''' <summary>
''' Keeps local restriction rows in step with team status: Acao Atualizar marks a restriction
''' and Acao Remover removes it.
''' </summary>
Public Class ControleRestricao

    ''' <summary>
    ''' These hours are added to the event's Datahora to give PrevisaoFim. For example, an event at
    ''' 10:00 gives 14:00.
    ''' </summary>
    Private Const HORAS_RESTRICAO As Integer = 4

    Public Shared Sub AvaliaEvento(equipe As BOEquipe,
                                   evento As BOEvento,
                                   trans As Object)
        If TorviliaManager.UtilizarRestricoes Then
            ' Teams without a 7-character CNES are skipped silently, while CriaRestricaoTorvilia
            ' throws for the same case.
            If Not String.IsNullOrWhiteSpace(equipe.Cnes) AndAlso
           equipe.Cnes.Length = 7 Then
                Dim equipeAtual As New BOEquipe
                ' The incoming equipe already carries the new Situacao. Reloading the stored team
                ' in the same transaction gives the old one to compare against. If the load fails,
                ' nothing is done.
                If equipeAtual.Carrega(equipe.CodEquipe.Value, trans) Then
                    ' Only Operacional→ForaDeAcao and back act; every other change is ignored.
                    If equipeAtual.Situacao = eSituacaoEquipe.Operacional AndAlso
                    equipe.Situacao = eSituacaoEquipe.ForaDeAcao Then
                        'Sai de disponível para bloqueada, devemos marcar restrição
                        MarcaRestricaoEquipe(equipe, evento, trans)
                        Exit Sub
                    End If
                    If equipeAtual.Situacao = eSituacaoEquipe.ForaDeAcao AndAlso
                    equipe.Situacao = eSituacaoEquipe.Operacional Then
                        'Sai de bloqueada para disponível, devemos desmarcar restrição
                        DesmarcaRestricaoEquipe(equipe, evento, trans)
                        Exit Sub
                    End If
                End If
            End If
        End If
    End Sub

    Public Shared Function CriaRestricaoTorvilia(restricaoSAPH As BOTorviliaRestricao) As RedeAssistencial.Modelo.Restricao.V1.Restricao
        Dim restricaoTorvilia As New RedeAssistencial.Modelo.Restricao.V1.Restricao
        Dim central As New BOCentral
        Dim equipe As New BOEquipe
        Dim evento As New BOEvento
        Dim usuario As New BOUsuario
        ' All loads here pass Nothing as the transaction, so they run outside any caller's
        ' transaction.
        If Not equipe.Carrega(restricaoSAPH.CodEquipe.Value, Nothing) Then
            Throw New ApplicationException("Equipe não encontrada.")
        End If
        If String.IsNullOrWhiteSpace(equipe.Cnes) OrElse
            equipe.Cnes.Length <> 7 Then
            Throw New ApplicationException("Equipe com CNES nulo ou inválido.")
        End If
        ' The event is looked up in the default database first and then in the DataWarehouse. The
        ' method throws only when both lookups miss.
        If Not evento.Carrega(restricaoSAPH.CodEvento.Value, Nothing, Nothing) Then
            evento.CurrentDB = eDatabases.DataWarehouse
            If Not evento.Carrega(restricaoSAPH.CodEvento.Value, Nothing, Nothing) Then
                Throw New ApplicationException("Evento não encontrado.")
            End If
        End If
        ' The default central's name becomes NomeClienteOrigem.
        central.CarregaPadrao(Nothing)
        If Not usuario.Carrega(evento.CodUsuario.Value, Nothing) Then
            Throw New ApplicationException("Usuário do evento não encontrado.")
        End If

        ' The creator is shown by the linked person's name when the user has one, otherwise by the
        ' login.
        If usuario.CodPessoa IsNot Nothing Then
            restricaoTorvilia.NomeUsuarioCriacao = usuario.Pessoa.Nome
        Else
            restricaoTorvilia.NomeUsuarioCriacao = usuario.Login
        End If
        restricaoTorvilia.Cnes = equipe.Cnes
        restricaoTorvilia.Criacao = evento.Datahora
        restricaoTorvilia.Justificativa = evento.Descricao
        restricaoTorvilia.NivelRestricao = RedeAssistencial.Modelo.Restricao.V1.Restricao.NiveisRestricao.Bloqueado
        restricaoTorvilia.NomeClienteOrigem = central.Nome
        ' This needs the event to have a Datahora value.
        restricaoTorvilia.PrevisaoFim = evento.Datahora.Value.AddHours(HORAS_RESTRICAO)
        restricaoTorvilia.TipoRestricao = RedeAssistencial.Modelo.Restricao.V1.Restricao.TiposRestricao.ES
        Return restricaoTorvilia
    End Function

    ''' <summary>
    ''' RemocaoManual takes the row's HorarioRegistro, which DesmarcaTodasRestricoesEquipe sets to
    ''' the current time when it closes the row.
    ''' </summary>
    Public Shared Sub AjustaRemocaoRestricaoTorvilia(restricaoSAPH As BOTorviliaRestricao, restricao As RedeAssistencial.Modelo.Restricao.V1.Restricao)
        Dim evento As New BOEvento
        Dim usuario As New BOUsuario
        If Not evento.Carrega(restricaoSAPH.CodEvento.Value, Nothing, Nothing) Then
            evento.CurrentDB = eDatabases.DataWarehouse
            If Not evento.Carrega(restricaoSAPH.CodEvento.Value, Nothing, Nothing) Then
                Throw New ApplicationException("Evento não encontrado.")
            End If
        End If
        If Not usuario.Carrega(evento.CodUsuario.Value, Nothing) Then
            Throw New ApplicationException("Usuário do evento não encontrado.")
        End If

        If usuario.CodPessoa IsNot Nothing Then
            restricao.NomeUsuarioRemocaoManual = usuario.Pessoa.Nome
        Else
            restricao.NomeUsuarioRemocaoManual = usuario.Login
        End If
        restricao.JustificativaRemocaoManual = "Equipe operacional"
        restricao.RemocaoManual = restricaoSAPH.HorarioRegistro
    End Sub

    Private Shared Sub DesmarcaRestricaoEquipe(equipe As BOEquipe,
                                               evento As BOEvento,
                                               trans As Object)
        DesmarcaTodasRestricoesEquipe(equipe, evento, trans)
    End Sub

    Private Shared Sub DesmarcaTodasRestricoesEquipe(equipe As BOEquipe,
                                                         evento As BOEvento,
                                                         trans As Object)
        ' A row without CodEventoRemocao is still open. With no such rows, the loop does nothing.
        Dim restricoes = BOTorviliaRestricao.CarregaArray(New FiltroTorviliaRestricao With {.CodEquipe = equipe.CodEquipe,
                                                                                        .CodEventoRemocaoNull = True},
                                                    0,
                                                    trans,
                                                    eDatabases.Producao)
        For Each r In restricoes
            ' Each open row becomes a Remover action tied to the closing event. Its error count is
            ' reset and it is stamped with the current time.
            r.Acao = eAcaoRestricao.Remover
            r.CodEventoRemocao = evento.CodEvento
            r.Erros = 0
            r.HorarioRegistro = BOMisc.DataHoraAtual(trans, Nothing)
            r.Salva(trans)
        Next
    End Sub

    Private Shared Sub MarcaRestricaoEquipe(equipe As BOEquipe,
                                                evento As BOEvento,
                                                trans As Object)
        ' Closing the open rows first leaves the new row as the team's only one without a removal
        ' event, within this transaction.
        DesmarcaTodasRestricoesEquipe(equipe, evento, trans)

        ' The new row has no CodEventoRemocao, so a later unmark will find and close it.
        Dim r As New BOTorviliaRestricao With {
            .Acao = eAcaoRestricao.Atualizar,
            .CodEquipe = equipe.CodEquipe,
            .CodEvento = evento.CodEvento,
            .Erros = 0,
            .HorarioRegistro = BOMisc.DataHoraAtual(trans, Nothing)
        }
        r.Salva(trans)
    End Sub

End Class
End Namespace
