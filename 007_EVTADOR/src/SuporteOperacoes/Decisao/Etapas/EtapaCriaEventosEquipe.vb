' Part of the team-events step, holding a helper that marks the patient as finalized, saves it in
' the shared transaction and reloads it. The helper returns the same registro so calls can be
' chained.
Imports EVTADOR.SAPH
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Etapas
    Partial Public Class EtapaCriaEventosEquipe
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Private Shared Function FinalizaPaciente(registro As RegistroDecisaoDadosTrabalho) As RegistroDecisaoDadosTrabalho
            With registro
                .Paciente.Situacao = eSituacaoPaciente.Finalizado
                .Paciente.Salva(.Transacao)
                ' The reload makes the in-memory patient match what was saved for the steps that
                ' follow.
                .Paciente.Carrega(.Paciente.CodPaciente, .Transacao)
            End With

            Return registro
        End Function
    End Class
End Namespace
